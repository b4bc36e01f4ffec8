Imports DevExpress.PelvoVik
Imports Xunit
Imports DB = DevExpress.PelvoVik.MSSQLDBHelperE

''' <summary>clsMxSQLServerData and DB24JULY2026 on the database of sql/schema.sql, with rows each test puts in.</summary>
<Collection("db")>
Public Class DataClassTests
    Private ReadOnly cs As String
    Private ReadOnly mx As clsMxSQLServerData

    Public Sub New(server As StandIn)
        cs = server.ConnectionString
        DB.ConnectionString = cs
        ' The object initializer gives mx the same connection string as DB. So rows inserted
        ' through DB are what the prs_ methods read.
        mx = New clsMxSQLServerData With {.MOSXMAAcsWACS = cs}
    End Sub

    ''' <summary>
    ''' Every row gets a new Guid under the column PK_ plus the table name. The arguments are taken
    ''' as name, value, name, value, so there must be an even number of them. A repeated name keeps
    ''' its last value. The key is returned so tests can look the row up.
    ''' </summary>
    Private Shared Function Add(table As String, ParamArray pairs As Object()) As Guid
        Dim key = Guid.NewGuid()
        Dim row As New Dictionary(Of String, Object) From {{"PK_" & table, key}}
        For i = 0 To pairs.Length - 1 Step 2
            row(CStr(pairs(i))) = pairs(i + 1)
        Next
        DB.InsertDict(table, row)
        Return key
    End Function

    Private Shared Function Rows(ds As DataSet) As DataRowCollection
        ' The procedures return a DataSet, and the tests only read its first table.
        Return ds.Tables(0).Rows
    End Function

    <Fact>
    Public Sub PlanFeatures()
        ' InsertFeature returns the number of rows written.
        Assert.Equal(1, DB24JULY2026.InsertFeature(cs, "P45", "F45a", "Export", "Reports"))
        DB24JULY2026.InsertFeature(cs, "All", "F45b", "Print", "Reports")
        DB24JULY2026.InsertFeature(cs, "P45x", "F45c", "Other", "Reports")
        Try
            ' Plan P45 gets its own feature plus the one under All, but not the feature of P45x.
            ' The result comes in name order, Export before Print, and the count below follows the
            ' same rule.
            Assert.Equal({"Export", "Print"}, DB24JULY2026.GetFeaturesByModule(cs, "P45", "Reports").Rows.Cast(Of DataRow)().Select(Function(r) r("FeatureName")))
            Assert.Equal(2, DB24JULY2026.CountFeatures(cs, "P45", "Reports"))
            Assert.True(DB24JULY2026.FeatureExists(cs, "P45", "F45a"))
            Assert.False(DB24JULY2026.FeatureExists(cs, "P45", "F45c"))
            ' Update returns True, and the first delete returns True. A second delete of the same
            ' id returns False, and GetFeature then returns Nothing.
            Assert.True(DB24JULY2026.UpdateFeature(cs, "F45a", "Export all"))
            Assert.Equal("Export all", DB24JULY2026.GetFeature(cs, "F45a")("FeatureName"))
            Assert.True(DB24JULY2026.DeleteFeature(cs, "F45a"))
            Assert.False(DB24JULY2026.DeleteFeature(cs, "F45a"))
            Assert.Null(DB24JULY2026.GetFeature(cs, "F45a"))
            ' With an unreachable server, the Exception message carries both method names, the
            ' outer one first.
            Dim ex = Assert.Throws(Of Exception)(Function() DB24JULY2026.CountFeatures("Server=127.0.0.1,1;Connect Timeout=1", "P45", "Reports"))
            Assert.StartsWith("CountFeatures: ExecuteCount: ", ex.Message)
        Finally
            ' F45a was already deleted in the Try block, so only the other two features are
            ' removed to keep the table clean for later tests.
            DB24JULY2026.DeleteFeature(cs, "F45b")
            DB24JULY2026.DeleteFeature(cs, "F45c")
        End Try
    End Sub

    <Fact>
    Public Sub Accounts()
        Add("aipsMails", "Email", "c47@x", "UserName", "u47", "Phone", "47", "Password", "Secret", "LoginRole", "Customer", "AdminEmail", "a47@x")
        Add("aipsMails", "Email", "a47@x", "Password", "Admin1", "LoginRole", "Admin")
        ' The password check is case-sensitive: the lower-cased password finds no row.
        Assert.Equal(1, Rows(mx.prs_aipsMailsLogin("Customer", "c47@x", "Secret")).Count)
        Assert.Equal(0, Rows(mx.prs_aipsMailsLogin("Customer", "c47@x", "secret")).Count)
        Assert.Equal(1, Rows(mx.prs_aipsAdminLogin("a47@x", "Admin1")).Count)
        ' A customer's email and password do not pass the admin login.
        Assert.Equal(0, Rows(mx.prs_aipsAdminLogin("c47@x", "Secret")).Count)
        ' CustomerLogin matches the email regardless of case, and the user-name lookup below does
        ' the same.
        Assert.Equal(1, Rows(mx.prs_aipsCustomerLogin("C47@X", "Secret")).Count)
        Assert.Equal(1, Rows(mx.prs_aipsMailsIfExistsPhone("47")).Count)
        Assert.Equal(1, Rows(mx.prs_aipsMailsIfExistsUserName("U47")).Count)
        Assert.Equal(0, Rows(mx.prs_aipsMailsIfExistsEmailAddress("nobody@x")).Count)
        ' The key is read back as text, because the ...ByPK and ...Upd methods take it as a
        ' string.
        Dim pk = Rows(mx.prs_aipsMailsFindByEmail("c47@x"))(0)("PK_aipsMails").ToString()
        ' SQL Server error 201 is the one for a procedure parameter that was not supplied. So a
        ' Nothing email is not sent as NULL.
        Assert.Equal(201, Assert.Throws(Of SqlClient.SqlException)(Function() mx.prs_aipsMailsFindByEmail(Nothing)).Number)
        Assert.Equal("c47@x", Rows(mx.prs_aipsMailsFindByPK(pk))(0)("Email"))
        ' The admin's list contains the customer whose AdminEmail points at that admin.
        Assert.Equal("c47@x", Rows(mx.prs_aipsAdminMyMails("a47@x"))(0)("Email"))
        mx.prs_aipsMailsStatusUpd(pk, "Active", "ok")
        mx.prs_aipsMailsKYCStatusUpd(pk, "Verified", "docs")
        mx.prs_aipsMailsDNDUpd("c47@x", True)
        mx.prs_aipsMailsOnlineStatusIns("Customer", "c47@x")
        mx.prs_aipsCustomerMyProfileAuthPersonUpd("c47@x", "Ann", "CEO", "Passport", "P1", "ann@x", "1")
        Dim row = Rows(mx.prs_aipsMailsFindByPK(pk))(0)
        ' DND and OnlineStatus are compared through ToString, so the BIT values must read "True".
        Assert.Equal({"Active", "ok", "Verified", "docs", "True", "True", "Ann", "ann@x"},
                     {row("Status"), row("Comments"), row("KYCStatus"), row("KYCComments"), row("DND").ToString(), row("OnlineStatus").ToString(), row("AuthPersonName"), row("AuthPersonEmail")})
        mx.prs_aipsMailsOnlineStatusDel("Customer", "c47@x")
        ' The ...Del method clears OnlineStatus and leaves the account row in place.
        Assert.False(CBool(Rows(mx.prs_aipsMailsFindByPK(pk))(0)("OnlineStatus")))
        mx.prs_aipsCustomerChangePassword("c47@x", "New1")
        mx.prs_aipsAdminChangePassword("a47@x", "Admin2")
        Assert.Equal(1, Rows(mx.prs_aipsCustomerLogin("c47@x", "New1")).Count)
        Assert.Equal(1, Rows(mx.prs_aipsAdminLogin("a47@x", "Admin2")).Count)
        mx.prs_aipsLoginTrackInsert("Customer", "Password", "c47@x", "127.0.0.1")
        ' The IP address given to the login track ends up in the IPA column.
        Assert.Equal("127.0.0.1", DB.Scalar("SELECT IPA FROM aipsLoginTrack WHERE Email = 'c47@x'"))
    End Sub

    <Fact>
    Public Sub ProfilePictures()
        Add("aipsMails", "Email", "c48@x", "LoginRole", "Customer")
        Add("aipsMails", "Email", "a48@x", "LoginRole", "Admin")
        mx.prs_aipsMailsProfilePicUpd("c48@x", {1, 2, 3})
        ' The bytes stored by the update are read back unchanged from the first cell.
        Assert.Equal(New Byte() {1, 2, 3}, Rows(mx.prs_aipsProfilePic("c48@x"))(0)(0))
        ' The default update sets the picture to NULL.
        mx.prs_aipsMailsProfilePicDefaultUpd("c48@x")
        Assert.Equal(DBNull.Value, Rows(mx.prs_aipsProfilePic("c48@x"))(0)(0))
        mx.prs_aipsAdminProfilePicUpd("a48@x", {9})
        ' The admin update aimed at a customer's email changes nothing. AdminProfilePic returns no
        ' row for that email, and the customer's picture stays NULL.
        mx.prs_aipsAdminProfilePicUpd("c48@x", {8})
        Assert.Equal(New Byte() {9}, Rows(mx.prs_aipsAdminProfilePic("a48@x"))(0)(0))
        Assert.Equal(0, Rows(mx.prs_aipsAdminProfilePic("c48@x")).Count)
        Assert.Equal(DBNull.Value, Rows(mx.prs_aipsProfilePic("c48@x"))(0)(0))
        mx.prs_aipsAdminProfilePicDefaultUpd("a48@x")
        Assert.Equal(DBNull.Value, Rows(mx.prs_aipsAdminProfilePic("a48@x"))(0)(0))
    End Sub

    <Fact>
    Public Sub SerialsRead()
        ' Two serials share one customer and one admin. Only S49A has user, session and phone
        ' data, and only S49A is activated.
        Dim a = Add("aipsSerials", "Serial", "S49A", "Email", "c49@x", "AdminEmail", "a49@x", "BoundByUserID", "u49", "SessionID", "s49",
                    "Activated", True, "Phone", "p49", "SerialInfo", "info A", "PlanName", "Gold")
        Add("aipsSerials", "Serial", "S49B", "Email", "c49@x", "AdminEmail", "a49@x", "Activated", False)
        Assert.Equal("S49A", Rows(mx.prs_aipsGetSerialFromUserID("u49"))(0)("Serial"))
        Assert.Equal("S49A", Rows(mx.prs_aipsSerialsFindBySessionID("s49"))(0)("Serial"))
        Assert.Equal("c49@x", Rows(mx.prs_aipsSerialsSelectBySerial("S49B"))(0)("Email"))
        Assert.Equal(1, Rows(mx.prs_aipsBoundByUserIDIfExists("u49")).Count)
        Assert.True(mx.prs_aipsSerialsBoundByUserIDExists("u49"))
        Assert.False(mx.prs_aipsSerialsBoundByUserIDExists("nobody"))
        ' SEP matches only when serial, email and phone all agree, so a different phone gives no
        ' row.
        Assert.Equal(1, Rows(mx.prs_aipsSerialsCommandsSEP("S49A", "c49@x", "p49")).Count)
        Assert.Equal(0, Rows(mx.prs_aipsSerialsCommandsSEP("S49A", "c49@x", "other")).Count)
        ' The admin and the customer each see both serials, and the two lists below split them by
        ' Activated.
        Assert.Equal(2, Rows(mx.prs_aipsAdminMySerials("a49@x")).Count)
        Assert.Equal(2, Rows(mx.prs_aipsCustomerMySerials("c49@x")).Count)
        Assert.Equal("S49A", Rows(mx.prs_aipsCustomerMySerials_Activated("c49@x"))(0)("Serial"))
        Assert.Equal("S49B", Rows(mx.prs_aipsCustomerMySerials_DeActivated("c49@x"))(0)("Serial"))
        Assert.Equal("info A", mx.prs_aipsCustomerMySerialInfo(a.ToString()))
        Assert.Equal(a, Rows(mx.prs_aipsCustomerMySerialInfoFullByPK(a.ToString()))(0)("PK_aipsSerials"))
        ' The share text is built from the serial, plan name and info of the row found by its key.
        Assert.Equal("Serial: S49A, Plan: Gold, Info: info A", mx.prs_aipsCustomerMySerialInfoFullByPKShare(a.ToString()))
    End Sub

    <Fact>
    Public Sub SerialsWrite()
        Dim pk = Add("aipsSerials", "Serial", "S50")
        Dim plan = Add("aipsSerialsPlans", "PlanName", "Gold50")
        Dim pkText = pk.ToString()
        mx.prs_aipsSerialsStatusUpd(pkText, "Hold", "why")
        mx.prs_aipsSerialsValidityUpd(pkText, New Date(2026, 1, 1), New Date(2026, 12, 31))
        ' PlanUpd finds the plan by name and returns its key as text. The row check below shows it
        ' also copied the plan's name and key into the serial.
        Assert.Equal(plan.ToString(), mx.prs_aipsSerialsPlanUpd("S50", "Gold50"))
        mx.prs_aipsSerialsSerialInfoUpd(pkText, "info")
        mx.prs_aipsSerialsConnectionStringUpd(pkText, "Server=x")
        mx.prs_aipsSerialsSerialKeyUpd(pkText, "K50")
        mx.prs_aipsSerialsBoundByUserIDUpd(pkText, "u50")
        mx.prs_aipsSerialsLocAddressUpd(pkText, "Street 1")
        mx.prs_aipsSerialsBlock(pkText, True)
        mx.prs_aipsSerialsBlockAdmin(pkText, True)
        mx.prs_aipsSerialsOnlineStatusIns("S50")
        ' Activated is set directly first, so the final False in the row check proves
        ' DeActivatedUpd cleared it.
        DB.Execute("UPDATE aipsSerials SET Activated = 1 WHERE Serial = 'S50'")
        mx.prs_aipsSerialsDeActivatedUpd("S50")
        ' All the updates above are checked against one read of the row, in the order the expected
        ' array lists them.
        Dim row = DB.GetById("aipsSerials", "PK_aipsSerials", pk)
        Assert.Equal(New Object() {"Hold", "why", New Date(2026, 1, 1), New Date(2026, 12, 31), "Gold50", plan, "info", "Server=x", "K50", "u50", "Street 1", True, True, True, False},
                     {row("Status"), row("Comments"), row("BeginDate"), row("EndDate"), row("PlanName"), row("PK_aipsSerialsPlans"), row("SerialInfo"), row("ConnectionString"),
                      row("SerialKey"), row("BoundByUserID"), row("LocAddress"), row("IsBlock"), row("IsBlockAdmin"), row("OnlineStatus"), row("Activated")})
        ' As with accounts, ...Del clears OnlineStatus and keeps the row.
        mx.prs_aipsSerialsOnlineStatusDel("S50")
        Assert.False(CBool(DB.Scalar("SELECT OnlineStatus FROM aipsSerials WHERE Serial = 'S50'")))
    End Sub

    <Fact>
    Public Sub ActivationAndLicence()
        ' The serial carries the provider, product, AG and key that the lookups below must match,
        ' and the server row links to it by key.
        Dim pk = Add("aipsSerials", "Serial", "S51", "SerialKey", "K51", "Provider", "Prov", "Product", "Prod", "AG", "AG51", "PlanName", "Basic")
        Add("aipsSerialsActiveServers", "PK_aipsSerials", pk, "MxM", "M1", "MxPP", "PP")
        ' All five values must match: the wrong serial key gives no row. The ...guru lookup below
        ' needs only the serial.
        Assert.Equal(1, Rows(mx.prs_aipsSerialsInformation("Prov", "Prod", "AG51", "S51", "K51")).Count)
        Assert.Equal(0, Rows(mx.prs_aipsSerialsInformation("Prov", "Prod", "AG51", "S51", "wrong")).Count)
        Assert.Equal("K51", Rows(mx.prs_aipsSerialsInformation_guru("S51"))(0)("SerialKey"))
        ' Activation returns the updated row, with Activated set, the device fields stored and the
        ' latitude kept as 12.5.
        Dim activated = Rows(mx.prs_aipsSerialsActivatedUpd("AG51", "A1", "S51", "ID1", "IDT", "PC1", "US1", "fam", "mfr", "pro", "sku", "ver",
                                                             "osf", "osp", "osv", "lcdn", 12.5, 77.25, 900, "Street", "Ann", "123", "Office"))(0)
        Assert.Equal({"True", "ID1", "PC1", "12.5", "Office", "K51"}, {activated("Activated").ToString(), activated("ID"), activated("PC"), activated("Latitude").ToString(), activated("LocType"), activated("SerialKey")})
        ' A second activation of the same serial overwrites the device ID and location type.
        Dim again = Rows(mx.prs_aipsSerialsActivatedUpd2("AG51", "A2", "S51", "ID2", "IDT", "PC2", "US1", "fam", "mfr", "pro", "sku", "ver",
                                                          "osf", "osp", "osv", "lcdn", 1, 2, 3, "Street", "Ann", "123", "Home"))(0)
        Assert.Equal({"ID2", "Home"}, {again("ID"), again("LocType")})
        ' A wrong AG value finds no serial, so nothing is activated and no row comes back.
        Assert.Equal(0, Rows(mx.prs_aipsSerialsActivatedUpd("other", "A1", "S51", "ID9", "", "", "", "", "", "", "", "", "", "", "", "", 0, 0, 0, "", "", "", "")).Count)
        ' The licence is granted only when AG, serial and key match, and it reports the plan and
        ' activation state.
        Dim licence = Rows(mx.prs_aipsSerialsLicense("AG51", "S51", "K51"))
        Assert.Equal({"Basic", "True"}, {licence(0)("PlanName"), licence(0)("Activated").ToString()})
        Assert.Equal(0, Rows(mx.prs_aipsSerialsLicense("AG51", "S51", "K00")).Count)
        Assert.Equal("Basic", Rows(mx.prs_aipsSerialsLicenseQR1("S51"))(0)("PlanName"))
        ' The server lookup also needs the machine value to match the stored server row.
        Assert.Equal("M1", Rows(mx.prs_aipsSerialsActiveServers("Prov", "Prod", "AG51", "S51", "K51", "M1", "PP"))(0)("MxM"))
        Assert.Equal(0, Rows(mx.prs_aipsSerialsActiveServers("Prov", "Prod", "AG51", "S51", "K51", "M2", "PP")).Count)
    End Sub

    <Fact>
    Public Sub PlansFeaturesAndUsers()
        Add("aipsSerialsPlans", "PlanID", "P52", "PlanName", "Pro52", "MxP", "Prov52", "MxPP", "Prod52", "SPN", "SPN52", "PlanInfo", "Pro plan")
        DB24JULY2026.InsertFeature(cs, "P52", "F52a", "Backup", "Tools")
        DB24JULY2026.InsertFeature(cs, "P52", "F52b", "Sync", "Cloud")
        ' Plan info is found by provider, product, SPN and plan name together.
        Assert.Equal("Pro plan", mx.prs_aipsCustomerMyPlanInfo("Prov52", "Prod52", "SPN52", "Pro52"))
        Assert.Equal("P52", Rows(mx.prs_aipsSelectForProviderProductPlan("Prov52", "Prod52", "Pro52"))(0)("PlanID"))
        ' Both features of the plan come back in name order.
        Assert.Equal({"Backup", "Sync"}, Rows(mx.prs_aipsSerialsActiveFeatures(False, "cp", "Prod52", "SPN52", "Pro52", "cat", "client", "en", "")).Cast(Of DataRow)().Select(Function(r) r("FeatureName")))
        ' The module names come back sorted: Cloud before Tools.
        Assert.Equal({"Cloud", "Tools"}, Rows(mx.prs_aipsSerialsActiveModules("Prov52", "Prod52", "SPN52", "Pro52")).Cast(Of DataRow)().Select(Function(r) r(0)))
        Dim serial = Add("aipsSerials", "Serial", "S52")
        ' The server and user rows both point at the new serial through its key column.
        Dim server = Add("aipsSerialsActiveServers", "PK_aipsSerials", serial, "MxM", "M52")
        Dim user = Add("aipsSerialsActiveUsers", "PK_aipsSerials", serial, "MxAU", "mxau52")
        Assert.Equal("M52", Rows(mx.prs_aipsAdminMyServerInfoFullByPK(server.ToString()))(0)("MxM"))
        Assert.Equal("mxau52", Rows(mx.prs_aipsAdminMyUserInfoFullByPK(user.ToString()))(0)("MxAU"))
        ' Updating a user's profile returns the updated row, checked field by field below.
        Dim updated = Rows(mx.prs_aipsSerialsActiveUsersUpdateProfile("mxau52", "Ann", "pw", "123", "ann@x", New Date(1990, 5, 6), "F"))(0)
        Assert.Equal(New Object() {"Ann", "pw", New Date(1990, 5, 6), "F"}, {updated("MxAU_Name"), updated("sauPassword"), updated("DOB"), updated("Gender")})
    End Sub

    <Fact>
    Public Sub TrackingAndLookups()
        mx.prs_aipsCaptureSMSInsert("hello 53")
        ' The count arrives as an Integer, which matches 1 directly.
        Assert.Equal(1, DB.Scalar("SELECT COUNT(*) FROM aipsCaptureSMS WHERE SMSBody = 'hello 53'"))
        mx.prs_aipsUninstallTrack("slow", "too slow", "App53", "pc", "pid", "1.0", "box", "ann", "en")
        Dim row = DB.Table("SELECT * FROM aipsUninstallTrack WHERE ProductName = 'App53'").Rows(0)
        ' The arguments map to Reason, ProductID and ProductLanguage in the positions shown.
        Assert.Equal(New Object() {"slow", "pid", "en"}, {row("Reason"), row("ProductID"), row("ProductLanguage")})
        Add("aipsElrivikAPI", "FileName", "f53.dll", "API", "https://api.example/53")
        ' The file name matches despite different case.
        Assert.Equal("https://api.example/53", Rows(mx.prs_aipsElrivikAPIGetAPIFromFileName("F53.DLL"))(0)("API"))
        Add("aipsMobilesLinks", "BoundByUserID", "u53", "LinkName", "b", "LinkURL", "2")
        Add("aipsMobilesLinks", "BoundByUserID", "u53", "LinkName", "a", "LinkURL", "1")
        ' The links were added in the order b then a but come back sorted by LinkName.
        Assert.Equal({"a", "b"}, Rows(mx.prs_aipsMobilesLinksSelect("u53")).Cast(Of DataRow)().Select(Function(r) r("LinkName")))
    End Sub

End Class
