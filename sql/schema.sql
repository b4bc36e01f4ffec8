-- The database that the library's own code calls: the tables and stored procedures of
-- clsMxSQLServerData and the table dbo.aipsPlansFeaturesID of DB24JULY2026, in their plainest
-- working form. Batches are separated by GO lines (MSSQLDBHelperE.RunScriptFile); loading it again
-- starts the tables afresh. A PK_ column is a uniqueidentifier key.

DROP TABLE IF EXISTS dbo.aipsMails;
CREATE TABLE dbo.aipsMails (
    PK_aipsMails UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID() PRIMARY KEY,
    Email NVARCHAR(256) NOT NULL,
    UserName NVARCHAR(128),
    Phone NVARCHAR(32),
    Password NVARCHAR(128),
    LoginRole NVARCHAR(32),
    AdminEmail NVARCHAR(256),
    Status NVARCHAR(32),
    Comments NVARCHAR(MAX),
    KYCStatus NVARCHAR(32),
    KYCComments NVARCHAR(MAX),
    DND BIT NOT NULL DEFAULT 0,
    OnlineStatus BIT NOT NULL DEFAULT 0,
    LastSeen DATETIME,
    ProfilePic VARBINARY(MAX),
    AuthPersonName NVARCHAR(128),
    AuthPersonDesignation NVARCHAR(128),
    AuthPersonDocType NVARCHAR(64),
    AuthPersonDocNum NVARCHAR(64),
    AuthPersonEmail NVARCHAR(256),
    AuthPersonPhone NVARCHAR(32),
    CreatedOn DATETIME NOT NULL DEFAULT GETDATE()
);
GO

DROP TABLE IF EXISTS dbo.aipsSerialsPlans;
CREATE TABLE dbo.aipsSerialsPlans (
    PK_aipsSerialsPlans UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID() PRIMARY KEY,
    PlanID NVARCHAR(64),
    PlanName NVARCHAR(128),
    MxP NVARCHAR(128),
    MxPP NVARCHAR(128),
    SPN NVARCHAR(128),
    PlanInfo NVARCHAR(MAX)
);
GO

DROP TABLE IF EXISTS dbo.aipsSerials;
CREATE TABLE dbo.aipsSerials (
    PK_aipsSerials UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID() PRIMARY KEY,
    Serial NVARCHAR(64) NOT NULL,
    SerialKey NVARCHAR(128),
    Provider NVARCHAR(128),
    Product NVARCHAR(128),
    AG NVARCHAR(128),
    PlanName NVARCHAR(128),
    PK_aipsSerialsPlans UNIQUEIDENTIFIER,
    BeginDate DATETIME,
    EndDate DATETIME,
    Status NVARCHAR(32),
    Comments NVARCHAR(MAX),
    IsBlock BIT NOT NULL DEFAULT 0,
    IsBlockAdmin BIT NOT NULL DEFAULT 0,
    BoundByUserID NVARCHAR(128),
    SessionID NVARCHAR(128),
    SerialInfo NVARCHAR(MAX),
    ConnectionString NVARCHAR(MAX),
    AdminEmail NVARCHAR(256),
    Email NVARCHAR(256),
    Phone NVARCHAR(32),
    OnlineStatus BIT NOT NULL DEFAULT 0,
    LastSeen DATETIME,
    Activated BIT NOT NULL DEFAULT 0,
    ActivatedOn DATETIME,
    A NVARCHAR(128),
    ID NVARCHAR(128),
    IDT NVARCHAR(128),
    PC NVARCHAR(128),
    US NVARCHAR(128),
    SYSFAM NVARCHAR(128),
    SYSMFR NVARCHAR(128),
    SYSPRO NVARCHAR(128),
    SYSSKU NVARCHAR(128),
    SYSVER NVARCHAR(128),
    OSF NVARCHAR(128),
    OSP NVARCHAR(128),
    OSV NVARCHAR(128),
    LCDN NVARCHAR(128),
    Latitude FLOAT,
    Longitude FLOAT,
    Altitude FLOAT,
    LocAddress NVARCHAR(MAX),
    LocAddressUserName NVARCHAR(128),
    LocAddressUserPhone NVARCHAR(32),
    LocType NVARCHAR(32)
);
GO

DROP TABLE IF EXISTS dbo.aipsPlansFeaturesID;
CREATE TABLE dbo.aipsPlansFeaturesID (
    PK_aipsPlansFeaturesID UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID() PRIMARY KEY,
    PlanID NVARCHAR(64) NOT NULL,
    FeatureID NVARCHAR(64) NOT NULL,
    FeatureName NVARCHAR(256),
    FeatureModule NVARCHAR(128),
    Status NVARCHAR(1) NOT NULL DEFAULT 'A'
);
GO

DROP TABLE IF EXISTS dbo.aipsSerialsActiveServers;
CREATE TABLE dbo.aipsSerialsActiveServers (
    PK_aipsSerialsActiveServers UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID() PRIMARY KEY,
    PK_aipsSerials UNIQUEIDENTIFIER NOT NULL,
    MxM NVARCHAR(128),
    MxPP NVARCHAR(128),
    LastSeen DATETIME NOT NULL DEFAULT GETDATE()
);
GO

DROP TABLE IF EXISTS dbo.aipsSerialsActiveUsers;
CREATE TABLE dbo.aipsSerialsActiveUsers (
    PK_aipsSerialsActiveUsers UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID() PRIMARY KEY,
    PK_aipsSerials UNIQUEIDENTIFIER NOT NULL,
    MxAU NVARCHAR(128) NOT NULL,
    MxAU_Name NVARCHAR(128),
    MxAU_Category NVARCHAR(64),
    sauPassword NVARCHAR(128),
    sauPhone NVARCHAR(32),
    sauEmail NVARCHAR(256),
    DOB DATETIME,
    Gender NVARCHAR(16)
);
GO

DROP TABLE IF EXISTS dbo.aipsLoginTrack;
CREATE TABLE dbo.aipsLoginTrack (
    PK_aipsLoginTrack UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    LoginRole NVARCHAR(32),
    LoginMode NVARCHAR(32),
    Email NVARCHAR(256),
    IPA NVARCHAR(64),
    LoginOn DATETIME NOT NULL DEFAULT GETDATE()
);
GO

DROP TABLE IF EXISTS dbo.aipsUninstallTrack;
CREATE TABLE dbo.aipsUninstallTrack (
    PK_aipsUninstallTrack UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    Reason NVARCHAR(256),
    Description NVARCHAR(MAX),
    ProductName NVARCHAR(128),
    ProductCode NVARCHAR(128),
    ProductID NVARCHAR(128),
    ProductVersion NVARCHAR(64),
    ComputerName NVARCHAR(128),
    UserName NVARCHAR(128),
    ProductLanguage NVARCHAR(64),
    UninstalledOn DATETIME NOT NULL DEFAULT GETDATE()
);
GO

DROP TABLE IF EXISTS dbo.aipsCaptureSMS;
CREATE TABLE dbo.aipsCaptureSMS (
    PK_aipsCaptureSMS UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    SMSBody NVARCHAR(MAX),
    CapturedOn DATETIME NOT NULL DEFAULT GETDATE()
);
GO

DROP TABLE IF EXISTS dbo.aipsElrivikAPI;
CREATE TABLE dbo.aipsElrivikAPI (
    PK_aipsElrivikAPI UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID() PRIMARY KEY,
    FileName NVARCHAR(256) NOT NULL,
    API NVARCHAR(MAX)
);
GO

DROP TABLE IF EXISTS dbo.aipsMobilesLinks;
CREATE TABLE dbo.aipsMobilesLinks (
    PK_aipsMobilesLinks UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID() PRIMARY KEY,
    BoundByUserID NVARCHAR(128) NOT NULL,
    LinkName NVARCHAR(128),
    LinkURL NVARCHAR(MAX)
);
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsMailsLogin
    @LoginRole NVARCHAR(256),
    @Email NVARCHAR(256),
    @Password NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsMails WHERE LoginRole = @LoginRole AND Email = @Email AND Password = @Password COLLATE Latin1_General_CS_AS;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsAdminLogin
    @Email NVARCHAR(256),
    @Password NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsMails WHERE LoginRole = 'Admin' AND Email = @Email AND Password = @Password COLLATE Latin1_General_CS_AS;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsCustomerLogin
    @Email NVARCHAR(256),
    @Password NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsMails WHERE LoginRole = 'Customer' AND Email = @Email AND Password = @Password COLLATE Latin1_General_CS_AS;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsMailsIfExistsPhone
    @Phone NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT PK_aipsMails, Email, Phone FROM dbo.aipsMails WHERE Phone = @Phone;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsMailsIfExistsUserName
    @UserName NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT PK_aipsMails, Email, UserName FROM dbo.aipsMails WHERE UserName = @UserName;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsMailsIfExistsEmailAddress
    @Email NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT PK_aipsMails, Email FROM dbo.aipsMails WHERE Email = @Email;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsMailsFindByPK
    @PK_aipsMails UNIQUEIDENTIFIER
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsMails WHERE PK_aipsMails = @PK_aipsMails;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsMailsFindByEmail
    @Email NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsMails WHERE Email = @Email;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsAdminMyMails
    @AdminEmail NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsMails WHERE AdminEmail = @AdminEmail ORDER BY Email;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsMailsStatusUpd
    @PK_aipsMails UNIQUEIDENTIFIER,
    @Status NVARCHAR(256),
    @Comments NVARCHAR(MAX)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsMails SET Status = @Status, Comments = @Comments WHERE PK_aipsMails = @PK_aipsMails;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsMailsKYCStatusUpd
    @PK_aipsMails UNIQUEIDENTIFIER,
    @KYCStatus NVARCHAR(256),
    @KYCComments NVARCHAR(MAX)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsMails SET KYCStatus = @KYCStatus, KYCComments = @KYCComments WHERE PK_aipsMails = @PK_aipsMails;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsMailsDNDUpd
    @Email NVARCHAR(256),
    @DND BIT
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsMails SET DND = @DND WHERE Email = @Email;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsMailsOnlineStatusIns
    @LoginRole NVARCHAR(256),
    @Email NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsMails SET OnlineStatus = 1, LastSeen = GETDATE() WHERE LoginRole = @LoginRole AND Email = @Email;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsMailsOnlineStatusDel
    @LoginRole NVARCHAR(256),
    @Email NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsMails SET OnlineStatus = 0, LastSeen = GETDATE() WHERE LoginRole = @LoginRole AND Email = @Email;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsCustomerChangePassword
    @Email NVARCHAR(256),
    @Password NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsMails SET Password = @Password WHERE LoginRole = 'Customer' AND Email = @Email;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsAdminChangePassword
    @Email NVARCHAR(256),
    @Password NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsMails SET Password = @Password WHERE LoginRole = 'Admin' AND Email = @Email;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsCustomerMyProfileAuthPersonUpd
    @Email NVARCHAR(256),
    @AuthPersonName NVARCHAR(256),
    @AuthPersonDesignation NVARCHAR(256),
    @AuthPersonDocType NVARCHAR(256),
    @AuthPersonDocNum NVARCHAR(256),
    @AuthPersonEmail NVARCHAR(256),
    @AuthPersonPhone NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsMails SET AuthPersonName = @AuthPersonName, AuthPersonDesignation = @AuthPersonDesignation, AuthPersonDocType = @AuthPersonDocType,
        AuthPersonDocNum = @AuthPersonDocNum, AuthPersonEmail = @AuthPersonEmail, AuthPersonPhone = @AuthPersonPhone
    WHERE Email = @Email;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsLoginTrackInsert
    @PK_aipsLoginTrack UNIQUEIDENTIFIER OUTPUT,
    @LoginRole NVARCHAR(256),
    @LoginMode NVARCHAR(256),
    @Email NVARCHAR(256),
    @IPA NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SET @PK_aipsLoginTrack = NEWID();
    INSERT INTO dbo.aipsLoginTrack (PK_aipsLoginTrack, LoginRole, LoginMode, Email, IPA) VALUES (@PK_aipsLoginTrack, @LoginRole, @LoginMode, @Email, @IPA);
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsMailsProfilePicUpd
    @Email NVARCHAR(256),
    @ProfilePic VARBINARY(MAX)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsMails SET ProfilePic = @ProfilePic WHERE Email = @Email;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsProfilePic
    @Email NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT ProfilePic FROM dbo.aipsMails WHERE Email = @Email;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsAdminProfilePicUpd
    @Email NVARCHAR(256),
    @ProfilePic VARBINARY(MAX)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsMails SET ProfilePic = @ProfilePic WHERE LoginRole = 'Admin' AND Email = @Email;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsAdminProfilePic
    @Email NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT ProfilePic FROM dbo.aipsMails WHERE LoginRole = 'Admin' AND Email = @Email;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsGetSerialFromUserID
    @BoundByUserID NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT PK_aipsSerials, Serial FROM dbo.aipsSerials WHERE BoundByUserID = @BoundByUserID;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsFindBySessionID
    @SessionID NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsSerials WHERE SessionID = @SessionID;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsSelectBySerial
    @S NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsSerials WHERE Serial = @S;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsBoundByUserIDIfExists
    @BoundByUserID NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT PK_aipsSerials, Serial, BoundByUserID FROM dbo.aipsSerials WHERE BoundByUserID = @BoundByUserID;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsBoundByUserIDExists
    @BoundByUserID NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT CASE WHEN EXISTS (SELECT 1 FROM dbo.aipsSerials WHERE BoundByUserID = @BoundByUserID) THEN 1 ELSE 0 END;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsCommandsSEP
    @Serial NVARCHAR(256),
    @Email NVARCHAR(256),
    @Phone NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsSerials WHERE Serial = @Serial AND Email = @Email AND Phone = @Phone;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsAdminMySerials
    @AdminEmail NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsSerials WHERE AdminEmail = @AdminEmail ORDER BY Serial;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsCustomerMySerials
    @Email NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsSerials WHERE Email = @Email ORDER BY Serial;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsCustomerMySerials_Activated
    @Email NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsSerials WHERE Email = @Email AND Activated = 1 ORDER BY Serial;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsCustomerMySerials_DeActivated
    @Email NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsSerials WHERE Email = @Email AND Activated = 0 ORDER BY Serial;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsCustomerMySerialInfo
    @PK_aipsSerials UNIQUEIDENTIFIER
AS
BEGIN
    SET NOCOUNT ON;
    SELECT SerialInfo FROM dbo.aipsSerials WHERE PK_aipsSerials = @PK_aipsSerials;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsCustomerMySerialInfoFullByPK
    @PK_aipsSerials UNIQUEIDENTIFIER
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsSerials WHERE PK_aipsSerials = @PK_aipsSerials;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsCustomerMySerialInfoFullByPKShare
    @PK_aipsSerials UNIQUEIDENTIFIER
AS
BEGIN
    SET NOCOUNT ON;
    SELECT 'Serial: ' + Serial + ', Plan: ' + ISNULL(PlanName, '') + ', Info: ' + ISNULL(SerialInfo, '')
    FROM dbo.aipsSerials WHERE PK_aipsSerials = @PK_aipsSerials;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsStatusUpd
    @PK_aipsSerials UNIQUEIDENTIFIER,
    @Status NVARCHAR(256),
    @Comments NVARCHAR(MAX)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsSerials SET Status = @Status, Comments = @Comments WHERE PK_aipsSerials = @PK_aipsSerials;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsDeActivatedUpd
    @Serial NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsSerials SET Activated = 0 WHERE Serial = @Serial;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsValidityUpd
    @PK_aipsSerials UNIQUEIDENTIFIER,
    @BeginDate DATETIME,
    @EndDate DATETIME
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsSerials SET BeginDate = @BeginDate, EndDate = @EndDate WHERE PK_aipsSerials = @PK_aipsSerials;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsPlanUpd
    @PK_aipsSerialsPlans UNIQUEIDENTIFIER OUTPUT,
    @Serial NVARCHAR(256),
    @PlanName NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT @PK_aipsSerialsPlans = PK_aipsSerialsPlans FROM dbo.aipsSerialsPlans WHERE PlanName = @PlanName;
    UPDATE dbo.aipsSerials SET PlanName = @PlanName, PK_aipsSerialsPlans = @PK_aipsSerialsPlans WHERE Serial = @Serial;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsSerialInfoUpd
    @PK_aipsSerials UNIQUEIDENTIFIER,
    @SerialInfo NVARCHAR(MAX)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsSerials SET SerialInfo = @SerialInfo WHERE PK_aipsSerials = @PK_aipsSerials;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsConnectionStringUpd
    @PK_aipsSerials UNIQUEIDENTIFIER,
    @ConnectionString NVARCHAR(MAX)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsSerials SET ConnectionString = @ConnectionString WHERE PK_aipsSerials = @PK_aipsSerials;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsSerialKeyUpd
    @PK_aipsSerials UNIQUEIDENTIFIER,
    @SerialKey NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsSerials SET SerialKey = @SerialKey WHERE PK_aipsSerials = @PK_aipsSerials;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsBoundByUserIDUpd
    @PK_aipsSerials UNIQUEIDENTIFIER,
    @BoundByUserID NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsSerials SET BoundByUserID = @BoundByUserID WHERE PK_aipsSerials = @PK_aipsSerials;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsLocAddressUpd
    @PK_aipsSerials UNIQUEIDENTIFIER,
    @LocAddress NVARCHAR(MAX)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsSerials SET LocAddress = @LocAddress WHERE PK_aipsSerials = @PK_aipsSerials;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsBlock
    @PK_aipsSerials UNIQUEIDENTIFIER,
    @IsBlock BIT
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsSerials SET IsBlock = @IsBlock WHERE PK_aipsSerials = @PK_aipsSerials;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsBlockAdmin
    @PK_aipsSerials UNIQUEIDENTIFIER,
    @IsBlockadmin BIT
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsSerials SET IsBlockAdmin = @IsBlockadmin WHERE PK_aipsSerials = @PK_aipsSerials;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsOnlineStatusIns
    @Serial NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsSerials SET OnlineStatus = 1, LastSeen = GETDATE() WHERE Serial = @Serial;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsOnlineStatusDel
    @Serial NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsSerials SET OnlineStatus = 0, LastSeen = GETDATE() WHERE Serial = @Serial;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsInformation
    @Provider NVARCHAR(256),
    @Product NVARCHAR(256),
    @AG NVARCHAR(256),
    @S NVARCHAR(256),
    @K NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsSerials WHERE Provider = @Provider AND Product = @Product AND AG = @AG AND Serial = @S AND SerialKey = @K;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsInformation_guru
    @S NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsSerials WHERE Serial = @S;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsActivatedUpd
    @AG NVARCHAR(256),
    @A NVARCHAR(256),
    @S NVARCHAR(256),
    @ID NVARCHAR(256),
    @IDT NVARCHAR(256),
    @PC NVARCHAR(256),
    @US NVARCHAR(256),
    @SYSFAM NVARCHAR(256),
    @SYSMFR NVARCHAR(256),
    @SYSPRO NVARCHAR(256),
    @SYSSKU NVARCHAR(256),
    @SYSVER NVARCHAR(256),
    @OSF NVARCHAR(256),
    @OSP NVARCHAR(256),
    @OSV NVARCHAR(256),
    @LCDN NVARCHAR(256),
    @Latitude FLOAT,
    @Longitude FLOAT,
    @Altitude FLOAT,
    @LocAddress NVARCHAR(MAX),
    @LocAddressUserName NVARCHAR(256),
    @LocAddressUserPhone NVARCHAR(256),
    @LocType NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsSerials SET Activated = 1, ActivatedOn = GETDATE(),
        A = @A,
        ID = @ID,
        IDT = @IDT,
        PC = @PC,
        US = @US,
        SYSFAM = @SYSFAM,
        SYSMFR = @SYSMFR,
        SYSPRO = @SYSPRO,
        SYSSKU = @SYSSKU,
        SYSVER = @SYSVER,
        OSF = @OSF,
        OSP = @OSP,
        OSV = @OSV,
        LCDN = @LCDN,
        Latitude = @Latitude,
        Longitude = @Longitude,
        Altitude = @Altitude,
        LocAddress = @LocAddress,
        LocAddressUserName = @LocAddressUserName,
        LocAddressUserPhone = @LocAddressUserPhone,
        LocType = @LocType
    WHERE AG = @AG AND Serial = @S;
    SELECT * FROM dbo.aipsSerials WHERE AG = @AG AND Serial = @S;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsActivatedUpd2
    @AG NVARCHAR(256),
    @A NVARCHAR(256),
    @S NVARCHAR(256),
    @ID NVARCHAR(256),
    @IDT NVARCHAR(256),
    @PC NVARCHAR(256),
    @US NVARCHAR(256),
    @SYSFAM NVARCHAR(256),
    @SYSMFR NVARCHAR(256),
    @SYSPRO NVARCHAR(256),
    @SYSSKU NVARCHAR(256),
    @SYSVER NVARCHAR(256),
    @OSF NVARCHAR(256),
    @OSP NVARCHAR(256),
    @OSV NVARCHAR(256),
    @LCDN NVARCHAR(256),
    @Latitude FLOAT,
    @Longitude FLOAT,
    @Altitude FLOAT,
    @LocAddress NVARCHAR(MAX),
    @LocAddressUserName NVARCHAR(256),
    @LocAddressUserPhone NVARCHAR(256),
    @LocType NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    EXEC dbo.prs_aipsSerialsActivatedUpd @AG, @A, @S, @ID, @IDT, @PC, @US, @SYSFAM, @SYSMFR, @SYSPRO, @SYSSKU, @SYSVER, @OSF, @OSP, @OSV, @LCDN, @Latitude, @Longitude, @Altitude, @LocAddress, @LocAddressUserName, @LocAddressUserPhone, @LocType;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsLicense
    @AG NVARCHAR(256),
    @S NVARCHAR(256),
    @K NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT Serial, SerialKey, Provider, Product, PlanName, BeginDate, EndDate, Status, IsBlock, IsBlockAdmin, Activated
    FROM dbo.aipsSerials WHERE AG = @AG AND Serial = @S AND SerialKey = @K;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsLicenseQR1
    @S NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT Serial, Provider, Product, PlanName, BeginDate, EndDate, Status, Activated FROM dbo.aipsSerials WHERE Serial = @S;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsActiveServers
    @Provider NVARCHAR(256),
    @Product NVARCHAR(256),
    @AG NVARCHAR(256),
    @S NVARCHAR(256),
    @K NVARCHAR(256),
    @MxM NVARCHAR(256),
    @MxPP NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT v.* FROM dbo.aipsSerialsActiveServers v JOIN dbo.aipsSerials s ON s.PK_aipsSerials = v.PK_aipsSerials
    WHERE s.Provider = @Provider AND s.Product = @Product AND s.AG = @AG AND s.Serial = @S AND s.SerialKey = @K AND v.MxM = @MxM AND v.MxPP = @MxPP;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsCustomerMyPlanInfo
    @MxP NVARCHAR(256),
    @MxPP NVARCHAR(256),
    @SPN NVARCHAR(256),
    @PlanName NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT PlanInfo FROM dbo.aipsSerialsPlans WHERE MxP = @MxP AND MxPP = @MxPP AND SPN = @SPN AND PlanName = @PlanName;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSelectForProviderProductPlan
    @MxP NVARCHAR(256),
    @MxPP NVARCHAR(256),
    @PlanName NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsSerialsPlans WHERE MxP = @MxP AND MxPP = @MxPP AND PlanName = @PlanName;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsActiveFeatures
    @sauCustomisation BIT,
    @ConnectPro NVARCHAR(256),
    @MxPP NVARCHAR(256),
    @SPN NVARCHAR(256),
    @PlanName NVARCHAR(256),
    @MxAU_Category NVARCHAR(256),
    @SerialClient NVARCHAR(256),
    @Culture_WithoutSign NVARCHAR(256),
    @OptionalCommands NVARCHAR(MAX)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT f.FeatureID, f.FeatureName, f.FeatureModule FROM dbo.aipsPlansFeaturesID f JOIN dbo.aipsSerialsPlans p ON (f.PlanID = p.PlanID OR f.PlanID = 'All')
    WHERE p.MxPP = @MxPP AND p.SPN = @SPN AND p.PlanName = @PlanName AND f.Status = 'A' ORDER BY f.FeatureName;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsActiveModules
    @MxP NVARCHAR(256),
    @MxPP NVARCHAR(256),
    @SPN NVARCHAR(256),
    @PlanName NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT DISTINCT f.FeatureModule FROM dbo.aipsPlansFeaturesID f JOIN dbo.aipsSerialsPlans p ON (f.PlanID = p.PlanID OR f.PlanID = 'All')
    WHERE p.MxP = @MxP AND p.MxPP = @MxPP AND p.SPN = @SPN AND p.PlanName = @PlanName AND f.Status = 'A' ORDER BY f.FeatureModule;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsAdminMyServerInfoFullByPK
    @PK_aipsSerialsActiveServers UNIQUEIDENTIFIER
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsSerialsActiveServers WHERE PK_aipsSerialsActiveServers = @PK_aipsSerialsActiveServers;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsAdminMyUserInfoFullByPK
    @PK_aipsSerialsActiveUsers UNIQUEIDENTIFIER
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsSerialsActiveUsers WHERE PK_aipsSerialsActiveUsers = @PK_aipsSerialsActiveUsers;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsSerialsActiveUsersUpdateProfile
    @MxAU NVARCHAR(256),
    @MxAU_Name NVARCHAR(256),
    @sauPassword NVARCHAR(256),
    @sauPhone NVARCHAR(256),
    @sauEmail NVARCHAR(256),
    @DOB DATETIME,
    @Gender NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.aipsSerialsActiveUsers SET MxAU_Name = @MxAU_Name, sauPassword = @sauPassword, sauPhone = @sauPhone, sauEmail = @sauEmail, DOB = @DOB, Gender = @Gender
    WHERE MxAU = @MxAU;
    SELECT * FROM dbo.aipsSerialsActiveUsers WHERE MxAU = @MxAU;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsCaptureSMSInsert
    @PK_aipsCaptureSMS UNIQUEIDENTIFIER OUTPUT,
    @SMSBody NVARCHAR(MAX)
AS
BEGIN
    SET NOCOUNT ON;
    SET @PK_aipsCaptureSMS = NEWID();
    INSERT INTO dbo.aipsCaptureSMS (PK_aipsCaptureSMS, SMSBody) VALUES (@PK_aipsCaptureSMS, @SMSBody);
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsUninstallTrack
    @PK_aipsUninstallTrack UNIQUEIDENTIFIER OUTPUT,
    @Reason NVARCHAR(256),
    @Description NVARCHAR(MAX),
    @ProductName NVARCHAR(256),
    @ProductCode NVARCHAR(256),
    @ProductID NVARCHAR(256),
    @ProductVersion NVARCHAR(256),
    @ComputerName NVARCHAR(256),
    @UserName NVARCHAR(256),
    @ProductLanguage NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SET @PK_aipsUninstallTrack = NEWID();
    INSERT INTO dbo.aipsUninstallTrack (PK_aipsUninstallTrack, Reason, Description, ProductName, ProductCode, ProductID, ProductVersion, ComputerName, UserName, ProductLanguage)
    VALUES (@PK_aipsUninstallTrack, @Reason, @Description, @ProductName, @ProductCode, @ProductID, @ProductVersion, @ComputerName, @UserName, @ProductLanguage);
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsElrivikAPIGetAPIFromFileName
    @FileName NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsElrivikAPI WHERE FileName = @FileName;
END
GO

CREATE OR ALTER PROCEDURE dbo.prs_aipsMobilesLinksSelect
    @BoundByUserID NVARCHAR(256)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.aipsMobilesLinks WHERE BoundByUserID = @BoundByUserID ORDER BY LinkName;
END
GO
