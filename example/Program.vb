' Example: keeps a small price list in SQL Server with MSSQL and shows it in Excel with SaveToExcel.
' Usage: Example.exe host,port database user password
Module Program
    Sub Main(ByVal args As String())
        Dim sql As New MSSQL(args(0), args(1), args(2), args(3))
        Dim szResult = "", szError = ""

        sql.ExecuteSQL("DROP TABLE IF EXISTS fruit", szResult, szError)
        sql.ExecuteSQL("CREATE TABLE fruit (name NVARCHAR(20), price INT)", szResult, szError)
        sql.ExecuteSQL("INSERT INTO fruit VALUES ('apple', 3), ('pear', 4), ('plum', 5)", szResult, szError)
        Dim table = sql.GetDataTable("SELECT name, price FROM fruit ORDER BY name", szResult, szError)
        Console.WriteLine(szResult)
        Console.WriteLine("Dearest: {0}", sql.GetDataValue("SELECT name FROM fruit ORDER BY price DESC", 0))
        If szError <> "" Then Console.WriteLine(szError)

        Dim grid As New DataGridView With {.AllowUserToAddRows = False}
        For Each column As DataColumn In table.Columns
            grid.Columns.Add(column.ColumnName, column.ColumnName)
        Next
        For Each row As DataRow In table.Rows
            grid.Rows.Add(row.ItemArray)
        Next
        ' Totals over the price column, the second visible one.
        Call New SaveToExcel().Export("Fruit", {"Prices"}, grid, True, 2, 2)
    End Sub
End Module
