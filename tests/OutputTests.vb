Imports DevExpress.PelvoVik
Imports Xunit

''' <summary>What the library makes without a database: DataTable output, the SQL log line, the query builder's text and the converters.</summary>
Public Class OutputTests

    ''' <summary>
    ''' Two rows: a name full of markup characters, and a second row whose Age is null.
    ''' </summary>
    Private Shared Function People() As DataTable
        Dim dt As New DataTable("People")
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Age", GetType(Integer))
        dt.Rows.Add("<Ann & ""Bo"">", 30)
        dt.Rows.Add("Cy", DBNull.Value)
        Return dt
    End Function

    <Fact>
    Public Sub HelperA_WritesJsonXmlAndHtml()
        Dim dt = People()
        ' The JSON keeps the raw text and writes 30 as a number. The null Age is still present as
        ' a key, with a null value.
        Dim rows = New Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of List(Of Dictionary(Of String, Object)))(MSSQLDBHelperA.ToJson(dt))
        Assert.Equal({"<Ann & ""Bo"">", 30, "Cy", Nothing}, {rows(0)("Name"), rows(0)("Age"), rows(1)("Name"), rows(1)("Age")})
        Assert.True(rows(1).ContainsKey("Age"))

        ' The root and row element names come from the arguments, and the table's own name is left
        ' unchanged.
        Dim xml = XElement.Parse(MSSQLDBHelperA.ToXml(dt, "People", "Person"))
        Assert.Equal("People", xml.Name.LocalName)
        Assert.Equal({"Cy"}, xml.Elements("Person").Skip(1).Select(Function(e) e.Element("Name").Value))
        Assert.Equal("People", dt.TableName)

        ' The class attribute and the cell text are HTML-escaped, and the null Age becomes an
        ' empty cell.
        Assert.Equal("<table class=""a&amp;b""><thead><tr><th>Name</th><th>Age</th></tr></thead><tbody>" &
                     "<tr><td>&lt;Ann &amp; &quot;Bo&quot;&gt;</td><td>30</td></tr><tr><td>Cy</td><td></td></tr></tbody></table>",
                     MSSQLDBHelperA.ToHtml(dt, "a&b"))
    End Sub

    <Fact>
    Public Sub SqlLogEntry_ShowsTimeDurationAndStatement()
        Dim entry As New SqlLogEntry With {.Sql = "SELECT 1", .DurationMs = 120, .Timestamp = New Date(2026, 1, 2, 9, 15, 2)}
        ' The time appears in brackets as hours, minutes and seconds, followed by the duration and
        ' the statement.
        Assert.Equal("[09:15:02] (120ms) SELECT 1", entry.ToString())
    End Sub

    <Fact>
    Public Sub SQLBuilder_BuildsSelectWhereOrder()
        Assert.Equal("SELECT * FROM Stock", MSSQLDBHelperE.From("Stock").ToSqlString())
        ' Select given before From still produces SELECT, FROM, WHERE and ORDER BY in that order.
        Assert.Equal("SELECT Id, Name FROM Stock WHERE Qty > @Q ORDER BY Name",
                     MSSQLDBHelperE.Query.Select("Id, Name").From("Stock").Where("Qty > @Q", MSSQLDBHelperE.P("@Q", 1)).OrderBy("Name").ToSqlString())
    End Sub

    Public Class Item
        Public Property Id As Integer
        Public Property Name As String
    End Class

    <Fact>
    Public Sub HelperF_ConvertsObjectsAndTables()
        ' The converters need no connection, so an unreachable server is enough.
        Dim f As New MSSQLDBHelperF("Server=127.0.0.1,1")
        Dim item As New Item With {.Id = 7, .Name = "Pen"}
        Dim back = f.JSONToObject(Of Item)(f.ObjectToJSON(item))
        ' String.Compare giving 0 means the name survived the round trip.
        Assert.Equal({7, 0}, {back.Id, String.Compare(back.Name, "Pen")})
        Dim fromXml = f.XMLToObject(Of Item)(f.ObjectToXML(item))
        Assert.Equal("Pen", fromXml.Name)

        Dim dt = People()
        ' The null Age is written as null, with a space after the colon.
        Assert.Contains("""Age"": null", f.DataTableToJSON(dt))
        Dim copy As New DataTable()
        copy.ReadXml(New IO.StringReader(f.DataTableToXML(dt)))
        ' Age reads back as Integer, so the XML carries its schema, and the escaped name comes
        ' back intact.
        Assert.Equal(GetType(Integer), copy.Columns("Age").DataType)
        Assert.Equal("<Ann & ""Bo"">", copy.Rows(0)("Name"))
    End Sub

End Class
