''' <summary>
''' Runs SaveToExcel under UserInput, which presses OK on every message box, answers the save dialog
''' and captures what Application prints when it is made visible. Each test builds the same
''' three-column grid, whose hidden middle column is never expected in the output. Each test then
''' compares the tab-separated rows against fixed text. The numeric exports are expected to show
''' "007" as 7, because Worksheet.SetValue turns numeric-looking text into a number unless the
''' cell's format is "@". The string exports are expected to keep "007".
''' </summary>
Public Class SaveToExcelTests
    ''' <summary>Columns Code, Hidden (not visible) and Amount; rows ("007", "x", 5) and ("010", "y", 7).</summary>
    Private Shared Function NewGrid() As DataGridView
        Dim grid As New DataGridView With {.AllowUserToAddRows = False}
        grid.Columns.Add("Code", "Code")
        grid.Columns.Add("Hidden", "Hidden")
        grid.Columns.Add("Amount", "Amount")
        grid.Columns("Hidden").Visible = False
        grid.Rows.Add("007", "x", 5)
        grid.Rows.Add("010", "y", 7)
        Return grid
    End Function

    ''' <summary>The rows Excel showed, after the sheet's name, with their cells joined by tabs.</summary>
    Private Shared Function Lines(ByVal user As UserInput) As String()
        ' Skip(1) drops the sheet name that Worksheet.Write prints first; the final line break
        ' leaves an empty last element, which is why expected arrays end with "".
        Return user.Shown.Replace(vbCr, "").Split(CChar(vbLf)).Skip(1).ToArray
    End Function

    <Fact>
    Public Sub GetCellNameNamesColumnsUpToZZ()
        Dim excel As New SaveToExcel
        ' A to Z are columns 1 to 26, so AA is 27 and AB is 28.
        Assert.Equal("AB5", excel.GetCellName(5, 28))
        ' ZZ is 26 * 26 + 26 = 702.
        Assert.Equal("ZZ1", excel.GetCellName(1, 702))
    End Sub

    <Fact>
    Public Sub ExportShowsVisibleHeadersAndRows()
        Dim user = New UserInput().Run(Sub() Call New SaveToExcel().Export(NewGrid()))
        Assert.Equal({"엑셀저장 완료!!!"}, user.Messages)
        ' Only the visible columns Code and Amount appear, and "010" is printed as 10.
        Assert.Equal({"Code" & vbTab & "Amount", "7" & vbTab & "5", "10" & vbTab & "7", ""}, Lines(user))
    End Sub

    <Fact>
    Public Sub TitledExportPutsTotalsUnderVisibleColumns()
        Dim user = New UserInput().Run(Sub() Call New SaveToExcel().Export("Title", {"Sub1", "Sub2"}, NewGrid(), True, 2, 2))
        ' Expected order: title, a blank row, one row per subtitle, the header, the data and the
        ' totals row, where 12 = 5 + 7. The title row ends with a tab because the last used column
        ' is 2.
        Assert.Equal({"Title" & vbTab, vbTab, "Sub1" & vbTab, "Sub2" & vbTab, "Code" & vbTab & "Amount",
                      "7" & vbTab & "5", "10" & vbTab & "7", "합계" & vbTab & "12", ""}, Lines(user))

        user = New UserInput().Run(Sub() Call New SaveToExcel().Export("Title", {}, NewGrid(), True, 1, 2))
        Assert.Equal({"엑셀저장 완료!!!."}, user.Messages)
        ' Index 5 is the totals row when there are no subtitles; 17 = 7 + 10 from Code and 12 = 5
        ' + 7 from Amount, so here the totals are expected from the first visible column on.
        Assert.Equal("17" & vbTab & "12", Lines(user)(5))

        user = New UserInput().Run(Sub() Call New SaveToExcel().Export("Title", {"Sub1", "Sub2"}, NewGrid(), True, 2, -1))
        ' With -1 as the last argument, no totals row is expected.
        Assert.Equal({"Title" & vbTab, vbTab, "Sub1" & vbTab, "Sub2" & vbTab, "Code" & vbTab & "Amount",
                      "7" & vbTab & "5", "10" & vbTab & "7", ""}, Lines(user))
    End Sub

    <Fact>
    Public Sub StringExportsKeepTextAsGiven()
        Dim user = New UserInput().Run(Sub() Call New SaveToExcel().ExportToString("Title", {"Sub1"}, NewGrid(), True, 2, 2))
        ' Index 4 follows the title, the blank row, Sub1 and the header; the string export is
        ' expected to keep the leading zeros.
        Assert.Equal("007" & vbTab & "5", Lines(user)(4))
        Assert.Equal("합계" & vbTab & "12", Lines(user)(6))

        user = New UserInput().Run(Sub() Call New SaveToExcel().ExportToString(NewGrid()))
        ' Without title rows, the header is at index 0 and the first data row at index 1.
        Assert.Equal("007" & vbTab & "5", Lines(user)(1))
    End Sub

    <Fact>
    Public Sub DataOnlyExportsStartAtRowOne()
        Dim user = New UserInput().Run(Sub() Call New SaveToExcel().ExportDataOnly(NewGrid()))
        ' Neither a title nor a header is expected, so data starts on the sheet's first row.
        Assert.Equal({"7" & vbTab & "5", "10" & vbTab & "7", ""}, Lines(user))

        user = New UserInput().Run(Sub() Call New SaveToExcel().ExportDataOnlyString(NewGrid()))
        Assert.Equal({"007" & vbTab & "5", "010" & vbTab & "7", ""}, Lines(user))
    End Sub

    <Fact>
    Public Sub SaveFileWritesTheChosenFileOrNothing()
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Dim user = New UserInput With {.FileName = Path.Combine(folder, "grid.xlsx")}
        user.Run(Sub() Call New SaveToExcel().SaveFile(NewGrid()))
        Assert.Equal({"파일을 저장하였습니다 : " & user.FileName}, user.Messages)
        ' The file holds Worksheet.SaveAs text, not a real workbook, so it starts with the sheet
        ' name.
        Assert.Equal({"Sheet1", "Code" & vbTab & "Amount", "007" & vbTab & "5", "010" & vbTab & "7"}, File.ReadAllLines(user.FileName))

        ' With FileName left as Nothing, UserInput presses Cancel.
        Dim cancelled = New UserInput().Run(Sub() Call New SaveToExcel().SaveFile(NewGrid()))
        Assert.Equal({"파일저장을 취소했습니다."}, cancelled.Messages)
        ' The cancelled save must leave the folder holding only the first file.
        Assert.Equal({user.FileName}, Directory.GetFiles(folder))
    End Sub

    <Fact>
    Public Sub TitledExportReportsErrorsInAMessageBox()
        ' Nothing subtitles are expected to fail inside Export, report the exception in a message
        ' box and show no sheet.
        Dim user = New UserInput().Run(Sub() Call New SaveToExcel().Export("Title", Nothing, NewGrid()))
        Assert.Contains("NullReferenceException", Assert.Single(user.Messages))
        Assert.Equal("", user.Shown)
    End Sub
End Class
