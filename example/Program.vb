' A short tour of the library against a SQL Server (or the stand-in in stubs/SqlServer, see README.md):
' it loads sql/schema.sql, then runs a query, a transaction and stored procedures, printing what comes back.
Imports DevExpress.PelvoVik

Module Program

    Function Main(args As String()) As Integer
        Dim cs = If(args.Length > 0, args(0), "Server=127.0.0.1,14333;Database=backend;User ID=sa;Password=x")
        Dim schema = If(args.Length > 1, args(1), IO.Path.Combine("sql", "schema.sql"))

        MSSQLDBHelperE.ConnectionString = cs
        MSSQLDBHelperE.RunScriptFile(schema)
        Console.WriteLine("Loaded " & schema & ": " & MSSQLDBHelperE.GetTables().Rows.Count & " tables, " &
                          DB24JUL2026_2.GetProceduresAsync(cs).Result.Rows.Count & " procedures")

        ' A transaction: an account and its serial go in together, or not at all.
        Dim d As New MSSQLDBHelperD(cs)
        Dim serial = Guid.NewGuid()
        d.InTransactionAsync(Async Function(tx)
                                 Await tx.ExecuteAsync("INSERT INTO dbo.aipsMails (Email, Password, LoginRole) VALUES (@E, @P, 'Customer')",
                                                       MSSQLDBHelperD.P("@E", "ann@example.com"), MSSQLDBHelperD.P("@P", "Secret1"))
                                 Await tx.ExecuteAsync("INSERT INTO dbo.aipsSerials (PK_aipsSerials, Serial, Email, SerialInfo) VALUES (@K, 'S-1001', @E, 'Office licence')",
                                                       MSSQLDBHelperD.P("@K", serial), MSSQLDBHelperD.P("@E", "ann@example.com"))
                             End Function).Wait()
        Console.WriteLine("Transaction committed: serial key " & serial.ToString())

        ' A query with parameters.
        Dim rows = d.QueryAsync("SELECT Serial, SerialInfo FROM dbo.aipsSerials WHERE Email = @E", MSSQLDBHelperD.P("@E", "ANN@example.com")).Result
        For Each row As DataRow In rows.Rows
            Console.WriteLine("Query: " & row("Serial").ToString() & " - " & row("SerialInfo").ToString())
        Next

        ' Stored procedures through clsMxSQLServerData.
        Dim mx As New clsMxSQLServerData With {.MOSXMAAcsWACS = cs}
        Console.WriteLine("prs_aipsCustomerLogin with the right password: " & mx.prs_aipsCustomerLogin("ann@example.com", "Secret1").Tables(0).Rows.Count & " row")
        Console.WriteLine("prs_aipsCustomerLogin with a wrong password: " & mx.prs_aipsCustomerLogin("ann@example.com", "secret1").Tables(0).Rows.Count & " rows")
        Console.WriteLine("prs_aipsCustomerMySerialInfo: " & mx.prs_aipsCustomerMySerialInfo(serial.ToString()))
        Return 0
    End Function

End Module
