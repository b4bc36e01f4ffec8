Imports System
Imports System.Data
Imports System.Convert
Imports DevExpress.Xtra.Utils
Imports System.Xml.Serialization
Imports System.Runtime.CompilerServices
Imports System.Linq
Imports System.Web
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.Dynamic
Imports System.Data.SqlClient
Imports Newtonsoft
''' <summary>
''' Shared data-access methods over dbo.aipsPlansFeaturesID; each one runs a single parameterized
''' statement through the inherited Execute helpers and passes any exception to ThrowError together
''' with its own name.
''' </summary>
Public Class DB24JULY2026
    Inherits DB24JUL2026_2
    ''' <summary>
    ''' A row matches when its PlanID equals the given plan or is the literal 'All', so shared
    ''' features show up under every plan; rows must also be in the given module and have Status
    ''' 'A'. For example, PlanID "P1" returns the active P1 rows plus the active 'All' rows of that
    ''' module, sorted by FeatureName.
    ''' </summary>
    Public Shared Function GetFeaturesByModule(ByVal CS As String, ByVal PlanID As String, ByVal FeatureModule As String) As DataTable
        Try

            ' The SQL is written as an XML literal and .Value yields its text, so the statement
            ' can span lines without string concatenation; the values still travel as parameters.
            Return ExecuteTable(CS,
            <SQL>
            SELECT
                *
            FROM
                dbo.aipsPlansFeaturesID
            WHERE
                (PlanID=@PlanID OR PlanID='All')
            AND
                FeatureModule=@FeatureModule
            AND
                Status='A'
            ORDER BY
                FeatureName
        </SQL>.Value, New SqlClient.SqlParameter("@PlanID", PlanID), New SqlClient.SqlParameter("@FeatureModule", FeatureModule))

        Catch ex As Exception
            ThrowError(ex, "GetFeaturesByModule")
        End Try
    End Function

    ''' <summary>
    ''' Uses exactly the WHERE clause of GetFeaturesByModule, so for the same arguments and
    ''' unchanged data the count equals that method's row count.
    ''' </summary>
    Public Shared Function CountFeatures(ByVal CS As String, ByVal PlanID As String, ByVal FeatureModule As String) As Integer
        Try

            Return ExecuteCount(CS,
            <SQL>
            SELECT
                COUNT(*)
            FROM
                dbo.aipsPlansFeaturesID
            WHERE
                (PlanID=@PlanID OR PlanID='All')
            AND
                FeatureModule=@FeatureModule
            AND
                Status='A'
        </SQL>.Value, New SqlClient.SqlParameter("@PlanID", PlanID), New SqlClient.SqlParameter("@FeatureModule", FeatureModule))

        Catch ex As Exception
            ThrowError(ex, "CountFeatures")
        End Try
    End Function
    ''' <summary>
    ''' Unlike the two queries above, this matches PlanID exactly and ignores Status: an 'All' row
    ''' does not count for a specific plan, while an inactive row does.
    ''' </summary>
    Public Shared Function FeatureExists(ByVal CS As String, ByVal PlanID As String, ByVal FeatureID As String) As Boolean
        Try

            Return ExecuteExists(CS,
        <SQL>
            SELECT
                COUNT(*)
            FROM
                dbo.aipsPlansFeaturesID
            WHERE
                PlanID=@PlanID
            AND
                FeatureID=@FeatureID
        </SQL>.Value, New SqlClient.SqlParameter("@PlanID", PlanID), New SqlClient.SqlParameter("@FeatureID", FeatureID))

        Catch ex As Exception
            ThrowError(ex, "FeatureExists")
        End Try
    End Function
    ''' <summary>
    ''' New rows always get Status 'A', so GetFeaturesByModule and CountFeatures pick them up at
    ''' once.
    ''' </summary>
    Public Shared Function InsertFeature(ByVal CS As String, ByVal PlanID As String, ByVal FeatureID As String, ByVal FeatureName As String, ByVal FeatureModule As String) As Integer
        Try

            Return ExecuteInsert(CS,
    <SQL>
        INSERT INTO dbo.aipsPlansFeaturesID
        (
        PlanID,
        FeatureID,
        FeatureName,
        FeatureModule,
        Status
        )
        VALUES
        (
        @PlanID,
        @FeatureID,
        @FeatureName,
        @FeatureModule,
        'A'
        )
    </SQL>.Value,
            New SqlClient.SqlParameter("@PlanID", PlanID),
            New SqlClient.SqlParameter("@FeatureID", FeatureID),
            New SqlClient.SqlParameter("@FeatureName", FeatureName),
            New SqlClient.SqlParameter("@FeatureModule", FeatureModule))

        Catch ex As Exception
            ThrowError(ex, "InsertFeature")
        End Try
    End Function

    ''' <summary>
    ''' Filters on FeatureID alone, so when the same FeatureID is stored under several plans every
    ''' one of those rows is renamed.
    ''' </summary>
    Public Shared Function UpdateFeature(ByVal CS As String, ByVal FeatureID As String, ByVal FeatureName As String) As Boolean
        Try

            Return ExecuteUpdate(CS,
    <SQL>
        UPDATE
            dbo.aipsPlansFeaturesID
        SET
            FeatureName=@FeatureName
        WHERE
            FeatureID=@FeatureID
    </SQL>.Value,
        New SqlClient.SqlParameter("@FeatureID", FeatureID),
        New SqlClient.SqlParameter("@FeatureName", FeatureName))

        Catch ex As Exception
            ThrowError(ex, "UpdateFeature")
        End Try
    End Function

    ''' <summary>
    ''' Also keyed on FeatureID alone, so it removes the feature from every plan, including any
    ''' 'All' row with that ID.
    ''' </summary>
    Public Shared Function DeleteFeature(ByVal CS As String, ByVal FeatureID As String) As Boolean
        Try

            Return ExecuteDelete(CS,
    <SQL>
        DELETE
        FROM
            dbo.aipsPlansFeaturesID
        WHERE
            FeatureID=@FeatureID
    </SQL>.Value,
        New SqlClient.SqlParameter("@FeatureID", FeatureID))

        Catch ex As Exception
            ThrowError(ex, "DeleteFeature")
        End Try
    End Function

    Public Shared Function GetFeature(ByVal CS As String, ByVal FeatureID As String) As DataRow
        Try

            ' The query has no ORDER BY, so when a FeatureID occurs under several plans the order
            ' in which SQL Server returns those rows is unspecified.
            Return ExecuteFirst(CS,
    <SQL>
        SELECT
            *
        FROM
            dbo.aipsPlansFeaturesID
        WHERE
            FeatureID=@FeatureID
    </SQL>.Value,
        New SqlClient.SqlParameter("@FeatureID", FeatureID))

        Catch ex As Exception
            ThrowError(ex, "GetFeature")
        End Try
    End Function

End Class
