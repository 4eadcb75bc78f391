' Copies the visible columns and rows of a DataGridView into an Excel workbook through Office COM
' interop. The export methods share one pattern: count the grid's visible columns, start Excel,
' write cells one at a time, format them, then either show Excel to the user or, in SaveFile, save
' the workbook to disk and quit. Every cell address is built by GetCellName from the column-letter
' table that the constructor fills, so the constructor must run before any export. Hidden grid
' columns are skipped, and the remaining columns are packed left with no gaps.
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.Office.Interop


''' <summary>
''' The only instance state is the column-letter table, which is never changed after construction,
''' so one instance can serve any number of exports.
''' </summary>
Public Class SaveToExcel
    ''' <summary>
    ''' Maps a 1-based column number to its Excel letters. Index 0 is never filled.
    ''' </summary>
    Private szColHeader() As String

    ''' <summary>
    ''' Fills indexes 1 to 26 with A to Z, then 27 to 702 with AA to ZZ in row-major order. For
    ''' example, 27 is AA, 52 is AZ and 53 is BA. Indexes 703 to 1000 stay Nothing.
    ''' </summary>
    Public Sub New()
        Dim nCount, i, j As Integer
        ReDim szColHeader(1000)
        nCount = 1
        For i = 65 To 90
            szColHeader(nCount) = Chr(i)
            nCount = nCount + 1
        Next
        ' The outer letter is the first character and the inner letter the second, so AA, AB … AZ
        ' come before BA.
        For i = 65 To 90
            For j = 65 To 90
                szColHeader(nCount) = Chr(i) + Chr(j)
                nCount = nCount + 1
            Next
        Next
    End Sub

    ''' <summary>
    ''' Joins the column letters with the row number. For example, GetCellName(5, 28) returns "AB5".
    ''' Only columns 1 to 702 have letters; a column above 1000 raises an index error.
    ''' </summary>
    Public Function GetCellName(ByVal nRow As Integer, ByVal nCol As Integer) As String
        Return szColHeader(nCol) & nRow.ToString
    End Function

    ''' <summary>
    ''' Layout: the title goes in row 1 and row 2 stays blank. Subtitles take rows 3 onward, headers
    ''' sit at row 3+n and data starts at row 4+n, where n is the subtitle count. With 2 subtitles
    ''' and 10 rows, headers are in row 5, data in rows 6–15 and the optional totals in row 16. The
    ''' summary start and end are 1-based positions among the visible columns.
    ''' </summary>
    Public Sub Export(ByVal szTitle As String, ByVal szSubTitle() As String, ByVal gridData As DataGridView, _
                      Optional ByVal bSummary As Boolean = False, Optional ByVal nSummeryStart As Integer = -1, Optional ByVal nSummaryEnd As Integer = -1)

        Dim xlApp As Microsoft.Office.Interop.Excel.Application
        Dim xlWorkBook As Microsoft.Office.Interop.Excel.Workbook
        Dim xlWorkSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim xlRange As Excel.Range
        Dim i, j, k, l As Integer
        Dim nColCount As Integer
        Dim nSubTitleCount As Integer

        Try
            nColCount = 0

            ' The visible-column count sets the width of every merged row and bordered block
            ' below.
            For i = 0 To gridData.ColumnCount - 1
                If gridData.Columns(i).Visible = True Then
                    nColCount = nColCount + 1
                End If
            Next

            ' An empty array gives no subtitle rows, and headers then land in row 3. Nothing here
            ' raises an exception, which the Catch below reports.
            nSubTitleCount = szSubTitle.Length

            ' CreateObject starts a separate Excel instance. It stays hidden while the sheet is
            ' filled cell by cell and is shown only after the completion or error message.
            xlApp = CreateObject("Excel.Application")
            xlApp.Visible = False

            ' Worksheets.Add inserts a new sheet into the new workbook, and all output goes to
            ' that sheet.
            xlWorkBook = xlApp.Workbooks.Add
            xlWorkSheet = xlWorkBook.Worksheets.Add

            xlWorkSheet.Cells(1, 1) = szTitle

            ' The title is written to A1 first, then merged across all visible columns so it spans
            ' the table width.
            xlRange = xlWorkSheet.Range(GetCellName(1, 1), GetCellName(1, nColCount))
            xlRange.Merge(True)
            xlRange.VerticalAlignment = -4108
            xlRange.HorizontalAlignment = -4108
            xlRange.RowHeight = 30
            xlRange.Font.Size = 20
            xlRange.Font.Bold = True


            ' Each subtitle gets its own row, merged across the table width and left-aligned,
            ' unlike the title and the headers.
            For i = 0 To nSubTitleCount - 1
                xlRange = xlWorkSheet.Range(GetCellName(3 + i, 1), GetCellName(3 + i, nColCount))
                xlRange.Merge(True)
                xlRange.VerticalAlignment = -4108
                xlRange.HorizontalAlignment = -4131
                xlRange.Font.Bold = True
                xlWorkSheet.Cells(3 + i, 1) = szSubTitle(i)

            Next

            ' j counts only visible columns, so a hidden grid column leaves no empty sheet column.
            j = 1
            For k = 0 To gridData.ColumnCount - 1
                If gridData.Columns(k).Visible = True Then
                    xlRange = xlWorkSheet.Range(GetCellName(3 + nSubTitleCount, j), GetCellName(3 + nSubTitleCount, j))
                    xlRange.Value() = gridData.Columns(k).HeaderText
                    xlRange.VerticalAlignment = -4108
                    xlRange.HorizontalAlignment = -4108
                    xlRange.Font.Bold = True
                    j = j + 1
                End If
            Next


            ' Sheet row 4+n+i holds grid row i. If RowCount includes the grid's new-row
            ' placeholder, that row is exported too.
            For i = 0 To gridData.RowCount - 1
                j = 1
                For k = 0 To gridData.ColumnCount - 1
                    If gridData.Columns(k).Visible = True Then
                        xlRange = xlWorkSheet.Range(GetCellName(4 + nSubTitleCount + i, j), GetCellName(4 + nSubTitleCount + i, j))
                        ' The raw value is written without string conversion, so numbers stay
                        ' numeric and the SUM formulas below can add them.
                        xlRange.Value() = gridData.Rows(i).Cells(k).Value
                        xlRange.VerticalAlignment = -4108
                        ' Only MiddleLeft and MiddleRight carry over, as -4131 and -4152. Every
                        ' other grid alignment, including top and bottom variants, falls back to
                        ' -4108, the value the headers use.
                        If gridData.Columns(k).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft Then
                            xlRange.HorizontalAlignment = -4131
                        ElseIf gridData.Columns(k).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                            xlRange.HorizontalAlignment = -4152
                        Else
                            xlRange.HorizontalAlignment = -4108
                        End If

                        j = j + 1
                    End If
                Next
            Next

            ' Totals are written only when requested and both bounds are positive. If the end is
            ' less than the start, the label row is still written but no column gets a formula.
            If bSummary = True And nSummeryStart > 0 And nSummaryEnd > 0 Then
                ' The totals row sits directly under the last data row: 3+n+RowCount+1.
                xlWorkSheet.Cells(3 + nSubTitleCount + gridData.RowCount + 1, 1) = "합계"
                ' The totals label is merged across columns 1 to nSummeryStart-1, so it sits to
                ' the left of the first summed column. When totals start at column 1, the label
                ' keeps column 1 alone and the first sum takes its place.
                xlRange = xlWorkSheet.Range(GetCellName(3 + nSubTitleCount + gridData.RowCount + 1, 1), GetCellName(3 + nSubTitleCount + gridData.RowCount + 1, Math.Max(nSummeryStart - 1, 1)))
                xlRange.Merge(True)
                xlRange.VerticalAlignment = -4108
                xlRange.HorizontalAlignment = -4108
                xlRange.Font.Bold = True

                j = 1
                For l = 0 To gridData.ColumnCount - 1
                    If gridData.Columns(l).Visible = True Then
                        ' The test uses the visible-column position j, not the grid index l. Start
                        ' 3 and end 4 therefore mean the 3rd and 4th visible columns.
                        If j >= nSummeryStart And j <= nSummaryEnd Then
                            ' A string that begins with "=" assigned to a cell becomes a formula.
                            ' With n=2, 10 rows and j=3, the cell gets "=SUM(C6:C15)".
                            xlWorkSheet.Cells(3 + nSubTitleCount + gridData.RowCount + 1, j) = String.Format("=SUM({0}:{1})", GetCellName(4 + nSubTitleCount, j), GetCellName(3 + nSubTitleCount + gridData.RowCount, j))
                        End If
                        j = j + 1
                    End If
                Next

                ' After the formulas are written, the whole totals row is re-styled bold and
                ' centered, including the summed cells.
                xlRange = xlWorkSheet.Range(GetCellName(3 + nSubTitleCount + gridData.RowCount + 1, 1), GetCellName(3 + nSubTitleCount + gridData.RowCount + 1, nColCount))
                xlRange.VerticalAlignment = -4108
                xlRange.HorizontalAlignment = -4108
                xlRange.Font.Bold = True
            End If


            Try
                ' Column widths are fitted to the written content. Any Autofit failure is ignored
                ' so the export still finishes.
                xlWorkSheet.Columns("A:ZZ").Autofit()
            Catch ex As Exception
            End Try
            ' Header row: thin continuous borders.
            xlRange = xlWorkSheet.Range(GetCellName(3 + nSubTitleCount, 1), GetCellName(3 + nSubTitleCount, nColCount))

            xlRange.Borders.LineStyle = Excel.XlLineStyle.xlContinuous
            xlRange.Borders.Weight = Excel.XlBorderWeight.xlThin
            xlRange.ApplyOutlineStyles()

            ' With totals, the thick-bordered block reaches one row further to include the totals
            ' row.
            If bSummary = True And nSummeryStart > 0 And nSummaryEnd > 0 Then
                xlRange = xlWorkSheet.Range(GetCellName(4 + nSubTitleCount, 1), GetCellName(4 + nSubTitleCount + gridData.RowCount, nColCount))
            Else
                xlRange = xlWorkSheet.Range(GetCellName(4 + nSubTitleCount, 1), GetCellName(3 + nSubTitleCount + gridData.RowCount, nColCount))
            End If
            xlRange.Borders.LineStyle = Excel.XlLineStyle.xlContinuous
            xlRange.Borders.Weight = Excel.XlBorderWeight.xlThick
            xlRange.ApplyOutlineStyles()

            ' The message box blocks until dismissed, and Excel is made visible only afterward.
            ' The workbook is left open and unsaved for the user.
            MsgBox("엑셀저장 완료!!!.", vbOKOnly, "엑셀저장")
            xlApp.Visible = True

            ' Only the local references are cleared. Excel keeps running because it is visible and
            ' owned by the user.
            xlRange = Nothing
            xlWorkSheet = Nothing
            xlWorkBook = Nothing
            xlApp = Nothing
        Catch ex As Exception
            ' The full exception text is shown. Excel is revealed with whatever was written so
            ' far, provided it had started.
            MsgBox(ex.ToString)
            If xlApp IsNot Nothing Then xlApp.Visible = True
        End Try
    End Sub


    ''' <summary>
    ''' The plain form: headers in row 1, data from row 2, no title, subtitle or totals. It has no
    ''' Try, so any failure goes to the caller, and a started Excel instance stays hidden.
    ''' </summary>
    Public Sub Export(ByVal gridData As DataGridView)

        Dim xlApp As Microsoft.Office.Interop.Excel.Application
        Dim xlWorkBook As Microsoft.Office.Interop.Excel.Workbook
        Dim xlWorkSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim xlRange As Excel.Range
        Dim i, j, k As Integer
        Dim nColCount As Integer

        nColCount = 0

        For i = 0 To gridData.ColumnCount - 1
            If gridData.Columns(i).Visible = True Then
                nColCount = nColCount + 1
            End If
        Next

        xlApp = CreateObject("Excel.Application")
        xlApp.Visible = False

        xlWorkBook = xlApp.Workbooks.Add
        xlWorkSheet = xlWorkBook.Worksheets.Add

        ' Header row 1 takes the visible columns in grid order.
        j = 1
        For i = 0 To gridData.ColumnCount - 1
            If gridData.Columns(i).Visible = True Then
                xlRange = xlWorkSheet.Range(GetCellName(1, j), GetCellName(1, j))
                xlRange.Value() = gridData.Columns(i).HeaderText
                xlRange.VerticalAlignment = -4108
                xlRange.HorizontalAlignment = -4108
                xlRange.Font.Bold = True
                j = j + 1
            End If
        Next


        For i = 0 To gridData.RowCount - 1
            j = 1
            For k = 0 To gridData.ColumnCount - 1
                If gridData.Columns(k).Visible = True Then
                    ' Grid row i goes to sheet row 2+i.
                    xlRange = xlWorkSheet.Range(GetCellName(2 + i, j), GetCellName(2 + i, j))
                    xlRange.VerticalAlignment = -4108
                    ' Concatenating with "" hands Excel a string, and a Nothing cell becomes an
                    ' empty string instead of failing.
                    xlRange.Value() = gridData.Rows(i).Cells(k).Value & ""
                    If gridData.Columns(k).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft Then
                        xlRange.HorizontalAlignment = -4131
                    ElseIf gridData.Columns(k).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                        xlRange.HorizontalAlignment = -4152
                    Else
                        xlRange.HorizontalAlignment = -4108
                    End If

                    j = j + 1
                End If
            Next
        Next

        Try
            xlWorkSheet.Columns("A:ZZ").Autofit()
        Catch ex As Exception
        End Try
        xlRange = xlWorkSheet.Range(GetCellName(1, 1), GetCellName(1, nColCount))

        xlRange.Borders.LineStyle = Excel.XlLineStyle.xlContinuous
        xlRange.Borders.Weight = Excel.XlBorderWeight.xlThin
        xlRange.ApplyOutlineStyles()

        ' Data block: rows 2 to 1+RowCount, thick borders. With zero rows, this range becomes rows
        ' 2 to 1, the header row.
        xlRange = xlWorkSheet.Range(GetCellName(2, 1), GetCellName(1 + gridData.RowCount, nColCount))
        xlRange.Borders.LineStyle = Excel.XlLineStyle.xlContinuous
        xlRange.Borders.Weight = Excel.XlBorderWeight.xlThick
        xlRange.ApplyOutlineStyles()

        ' As in the titled export, the user confirms the message before Excel appears, unsaved.
        MsgBox("엑셀저장 완료!!!", vbOKOnly, "엑셀저장")
        xlApp.Visible = True

        xlRange = Nothing
        xlWorkSheet = Nothing
        xlWorkBook = Nothing
        xlApp = Nothing
    End Sub

    ''' <summary>
    ''' 2010.7.8일 문자열로 저장하기위해 문자열추가 
    ''' </summary>
    Public Sub ExportToString(ByVal szTitle As String, ByVal szSubTitle() As String, ByVal gridData As DataGridView, _
                      Optional ByVal bSummary As Boolean = False, Optional ByVal nSummeryStart As Integer = -1, Optional ByVal nSummaryEnd As Integer = -1)

        Dim xlApp As Microsoft.Office.Interop.Excel.Application
        Dim xlWorkBook As Microsoft.Office.Interop.Excel.Workbook
        Dim xlWorkSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim xlRange As Excel.Range
        Dim i, j, k, l As Integer
        Dim nColCount As Integer
        Dim nSubTitleCount As Integer

        ' Same layout and totals as the titled Export, except that every data column is formatted
        ' as text before values are written. Values are then kept exactly as given rather than
        ' converted by Excel.
        Try
            nColCount = 0

            For i = 0 To gridData.ColumnCount - 1
                If gridData.Columns(i).Visible = True Then
                    nColCount = nColCount + 1
                End If
            Next

            nSubTitleCount = szSubTitle.Length

            xlApp = CreateObject("Excel.Application")
            xlApp.Visible = False

            xlWorkBook = xlApp.Workbooks.Add
            xlWorkSheet = xlWorkBook.Worksheets.Add

            xlWorkSheet.Cells(1, 1) = szTitle

            xlRange = xlWorkSheet.Range(GetCellName(1, 1), GetCellName(1, nColCount))
            xlRange.Merge(True)
            xlRange.VerticalAlignment = -4108
            xlRange.HorizontalAlignment = -4108
            xlRange.RowHeight = 30
            xlRange.Font.Size = 20
            xlRange.Font.Bold = True


            For i = 0 To nSubTitleCount - 1
                xlRange = xlWorkSheet.Range(GetCellName(3 + i, 1), GetCellName(3 + i, nColCount))
                xlRange.Merge(True)
                xlRange.VerticalAlignment = -4108
                xlRange.HorizontalAlignment = -4131
                xlRange.Font.Bold = True
                xlWorkSheet.Cells(3 + i, 1) = szSubTitle(i)

            Next

            j = 1
            For k = 0 To gridData.ColumnCount - 1
                If gridData.Columns(k).Visible = True Then
                    xlRange = xlWorkSheet.Range(GetCellName(3 + nSubTitleCount, j), GetCellName(3 + nSubTitleCount, j))
                    xlRange.Value() = gridData.Columns(k).HeaderText
                    xlRange.VerticalAlignment = -4108
                    xlRange.HorizontalAlignment = -4108
                    xlRange.Font.Bold = True
                    j = j + 1
                End If
            Next


            For i = 0 To gridData.RowCount - 1
                j = 1
                For k = 0 To gridData.ColumnCount - 1
                    If gridData.Columns(k).Visible = True Then
                        xlRange = xlWorkSheet.Range(GetCellName(4 + nSubTitleCount + i, j), GetCellName(4 + nSubTitleCount + i, j))
                        ' The format is applied to the whole column before the value lands.
                        ' Setting it after writing would not turn an already-converted value back
                        ' into its original text. Each row repeats this for the same column, which
                        ' has no further effect.
                        xlRange.EntireColumn.NumberFormat = "@" '문자열로 지정해준다.
                        xlRange.Value() = gridData.Rows(i).Cells(k).Value
                        xlRange.VerticalAlignment = -4108
                        If gridData.Columns(k).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft Then
                            xlRange.HorizontalAlignment = -4131
                        ElseIf gridData.Columns(k).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                            xlRange.HorizontalAlignment = -4152
                        Else
                            xlRange.HorizontalAlignment = -4108
                        End If

                        j = j + 1
                    End If
                Next
            Next

            If bSummary = True And nSummeryStart > 0 And nSummaryEnd > 0 Then
                ' The label placement and merge follow the same rule as in the titled Export.
                xlWorkSheet.Cells(3 + nSubTitleCount + gridData.RowCount + 1, 1) = "합계"
                xlRange = xlWorkSheet.Range(GetCellName(3 + nSubTitleCount + gridData.RowCount + 1, 1), GetCellName(3 + nSubTitleCount + gridData.RowCount + 1, Math.Max(nSummeryStart - 1, 1)))
                xlRange.Merge(True)
                xlRange.VerticalAlignment = -4108
                xlRange.HorizontalAlignment = -4108
                xlRange.Font.Bold = True

                j = 1
                For l = 0 To gridData.ColumnCount - 1
                    If gridData.Columns(l).Visible = True Then
                        If j >= nSummeryStart And j <= nSummaryEnd Then
                            ' The column is text ("@"), so the totals cell goes back to General
                            ' first; Excel would keep the formula as text otherwise.
                            xlWorkSheet.Range(GetCellName(3 + nSubTitleCount + gridData.RowCount + 1, j), GetCellName(3 + nSubTitleCount + gridData.RowCount + 1, j)).NumberFormat = "General"
                            ' The SUM range spans only the data rows of this column. The header
                            ' and totals rows fall outside it.
                            xlWorkSheet.Cells(3 + nSubTitleCount + gridData.RowCount + 1, j) = String.Format("=SUM({0}:{1})", GetCellName(4 + nSubTitleCount, j), GetCellName(3 + nSubTitleCount + gridData.RowCount, j))
                        End If
                        j = j + 1
                    End If
                Next

                xlRange = xlWorkSheet.Range(GetCellName(3 + nSubTitleCount + gridData.RowCount + 1, 1), GetCellName(3 + nSubTitleCount + gridData.RowCount + 1, nColCount))
                xlRange.VerticalAlignment = -4108
                xlRange.HorizontalAlignment = -4108
                xlRange.Font.Bold = True
            End If


            Try
                xlWorkSheet.Columns("A:ZZ").Autofit()
            Catch ex As Exception
            End Try
            xlRange = xlWorkSheet.Range(GetCellName(3 + nSubTitleCount, 1), GetCellName(3 + nSubTitleCount, nColCount))

            xlRange.Borders.LineStyle = Excel.XlLineStyle.xlContinuous
            xlRange.Borders.Weight = Excel.XlBorderWeight.xlThin
            xlRange.ApplyOutlineStyles()

            If bSummary = True And nSummeryStart > 0 And nSummaryEnd > 0 Then
                ' The border extent matches the titled Export, so the totals row is included when
                ' present.
                xlRange = xlWorkSheet.Range(GetCellName(4 + nSubTitleCount, 1), GetCellName(4 + nSubTitleCount + gridData.RowCount, nColCount))
            Else
                xlRange = xlWorkSheet.Range(GetCellName(4 + nSubTitleCount, 1), GetCellName(3 + nSubTitleCount + gridData.RowCount, nColCount))
            End If
            xlRange.Borders.LineStyle = Excel.XlLineStyle.xlContinuous
            xlRange.Borders.Weight = Excel.XlBorderWeight.xlThick
            xlRange.ApplyOutlineStyles()

            ' Excel is shown only after the message is confirmed, and the workbook stays unsaved.
            MsgBox("엑셀저장 완료!!!.", vbOKOnly, "엑셀저장")
            xlApp.Visible = True

            xlRange = Nothing
            xlWorkSheet = Nothing
            xlWorkBook = Nothing
            xlApp = Nothing
        Catch ex As Exception
            MsgBox(ex.ToString)
            If xlApp IsNot Nothing Then xlApp.Visible = True
        End Try
    End Sub


    ''' <summary>
    ''' 2010.7.8일 문자열로 저장하기위해 문자열추가 
    ''' </summary>
    Public Sub ExportToString(ByVal gridData As DataGridView)

        ' Plain layout like Export(grid): headers in row 1, data from row 2, with each data column
        ' formatted as text first. It has no Try, so errors reach the caller.
        Dim xlApp As Microsoft.Office.Interop.Excel.Application
        Dim xlWorkBook As Microsoft.Office.Interop.Excel.Workbook
        Dim xlWorkSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim xlRange As Excel.Range
        Dim i, j, k As Integer
        Dim nColCount As Integer

        nColCount = 0

        For i = 0 To gridData.ColumnCount - 1
            If gridData.Columns(i).Visible = True Then
                nColCount = nColCount + 1
            End If
        Next

        xlApp = CreateObject("Excel.Application")
        xlApp.Visible = False

        xlWorkBook = xlApp.Workbooks.Add
        xlWorkSheet = xlWorkBook.Worksheets.Add

        j = 1
        For i = 0 To gridData.ColumnCount - 1
            If gridData.Columns(i).Visible = True Then
                xlRange = xlWorkSheet.Range(GetCellName(1, j), GetCellName(1, j))
                xlRange.Value() = gridData.Columns(i).HeaderText
                xlRange.VerticalAlignment = -4108
                xlRange.HorizontalAlignment = -4108
                xlRange.Font.Bold = True
                j = j + 1
            End If
        Next


        For i = 0 To gridData.RowCount - 1
            j = 1
            For k = 0 To gridData.ColumnCount - 1
                If gridData.Columns(k).Visible = True Then
                    xlRange = xlWorkSheet.Range(GetCellName(2 + i, j), GetCellName(2 + i, j))
                    ' Set before the value is written so the value is stored as text. The header
                    ' row shares the column and gets the text format as well.
                    xlRange.EntireColumn.NumberFormat = "@" '문자열로 지정해준다.
                    xlRange.VerticalAlignment = -4108
                    ' The "" concatenation turns Nothing into an empty string and passes every
                    ' value as a string.
                    xlRange.Value() = gridData.Rows(i).Cells(k).Value & ""
                    If gridData.Columns(k).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft Then
                        xlRange.HorizontalAlignment = -4131
                    ElseIf gridData.Columns(k).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                        xlRange.HorizontalAlignment = -4152
                    Else
                        xlRange.HorizontalAlignment = -4108
                    End If

                    j = j + 1
                End If
            Next
        Next

        Try
            xlWorkSheet.Columns("A:ZZ").Autofit()
        Catch ex As Exception
        End Try
        xlRange = xlWorkSheet.Range(GetCellName(1, 1), GetCellName(1, nColCount))

        xlRange.Borders.LineStyle = Excel.XlLineStyle.xlContinuous
        xlRange.Borders.Weight = Excel.XlBorderWeight.xlThin
        xlRange.ApplyOutlineStyles()

        ' Thick borders around rows 2 to 1+RowCount, the same as the plain Export.
        xlRange = xlWorkSheet.Range(GetCellName(2, 1), GetCellName(1 + gridData.RowCount, nColCount))
        xlRange.Borders.LineStyle = Excel.XlLineStyle.xlContinuous
        xlRange.Borders.Weight = Excel.XlBorderWeight.xlThick
        xlRange.ApplyOutlineStyles()

        MsgBox("엑셀저장 완료!!!", vbOKOnly, "엑셀저장")
        xlApp.Visible = True

        xlRange = Nothing
        xlWorkSheet = Nothing
        xlWorkBook = Nothing
        xlApp = Nothing
    End Sub

    ''' <summary>
    ''' 2010.7.14
    ''' 파일선택다이어로그 추가 후 저장
    ''' </summary>
    Public Sub SaveFile(ByVal gridData As DataGridView)

        ' Asks for a target path and writes the plain text-formatted layout straight to that file.
        ' Excel is never shown, and Excel is closed before the result message appears.
        Dim fileSave As New SaveFileDialog
        fileSave.Title = "엑셀 저장"
        fileSave.InitialDirectory = "C:\"
        ' The pattern pre-fills the name box, and the filter limits the listing to .xlsx files.
        fileSave.FileName = "*.xlsx"
        fileSave.Filter = "ExcelFile|*.xlsx"

        ' Any result other than OK, such as Cancel or closing the dialog, skips all Excel work and
        ' shows only the cancel message.
        If fileSave.ShowDialog() = Windows.Forms.DialogResult.OK Then

            Dim i As Integer
            Dim nColCount As Integer
            nColCount = 0

            For i = 0 To gridData.ColumnCount - 1
                If gridData.Columns(i).Visible = True Then
                    nColCount = nColCount + 1
                End If
            Next

            ' Missing.Value tells Workbooks.Add to use its default template.
            Dim valueDefault As Object = System.Reflection.Missing.Value

            ' Excel started here stays invisible throughout, since Visible is never set.
            Dim xlApp As Excel.Application = New Excel.Application
            Dim xlWb As Excel.Workbook = xlApp.Workbooks.Add(valueDefault)
            ' The default sheet is looked up by name, so this depends on Excel naming the first
            ' sheet that way.
            Dim xlSheet As Excel.Worksheet = xlWb.Sheets("sheet1")

            Dim xlRange As Excel.Range
            Dim nowCol As Integer
            Dim r, c As Integer

            nowCol = 1
            For c = 0 To gridData.ColumnCount - 1
                If gridData.Columns(c).Visible = True Then
                    xlRange = xlSheet.Range(GetCellName(1, nowCol), GetCellName(1, nowCol))
                    xlRange.Value() = gridData.Columns(c).HeaderText
                    xlRange.VerticalAlignment = -4108
                    xlRange.HorizontalAlignment = -4108
                    xlRange.Font.Bold = True
                    nowCol = nowCol + 1
                End If
            Next


            For r = 0 To gridData.RowCount - 1

                nowCol = 1
                For c = 0 To gridData.ColumnCount - 1
                    If gridData.Columns(c).Visible = True Then
                        xlRange = xlSheet.Range(GetCellName(2 + r, nowCol), GetCellName(2 + r, nowCol))
                        ' The whole column is set to text before each value, as in ExportToString,
                        ' so what is saved keeps the grid's text.
                        xlRange.EntireColumn.NumberFormat = "@" '문자열로 지정해준다.
                        xlRange.VerticalAlignment = -4108
                        xlRange.Value() = gridData.Rows(r).Cells(c).Value & ""
                        If gridData.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft Then
                            xlRange.HorizontalAlignment = -4131
                        ElseIf gridData.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                            xlRange.HorizontalAlignment = -4152
                        Else
                            xlRange.HorizontalAlignment = -4108
                        End If
                        nowCol = nowCol + 1
                    End If
                Next
            Next

            Try
                xlSheet.Columns("A:ZZ").Autofit()
            Catch ex As Exception
            End Try
            xlRange = xlSheet.Range(GetCellName(1, 1), GetCellName(1, nColCount))

            xlRange.Borders.LineStyle = Excel.XlLineStyle.xlContinuous
            xlRange.Borders.Weight = Excel.XlBorderWeight.xlThin
            xlRange.ApplyOutlineStyles()

            ' With zero grid rows, this range becomes rows 2 to 1 and borders the header row
            ' instead.
            xlRange = xlSheet.Range(GetCellName(2, 1), GetCellName(1 + gridData.RowCount, nColCount))
            xlRange.Borders.LineStyle = Excel.XlLineStyle.xlContinuous
            xlRange.Borders.Weight = Excel.XlBorderWeight.xlThick
            xlRange.ApplyOutlineStyles()


            ' Saving before Close means the workbook has no unsaved changes when it is closed. If
            ' the save fails, the workbook is closed without saving and Excel still quits.
            Try
                xlSheet.SaveAs(fileSave.FileName)
            Finally
                xlWb.Close(False)
                xlApp.Quit()

                ' Each object is passed through ReleaseComObject and then a forced garbage
                ' collection. This runs after Quit, even when SaveAs fails.
                releaseObject(xlApp)
                releaseObject(xlWb)
                releaseObject(xlSheet)
            End Try

            ' Reached only when SaveAs succeeded. A failure skips this line and goes to the caller
            ' once the cleanup has run.
            MsgBox("파일을 저장하였습니다 : " & fileSave.FileName)
        Else
            MsgBox("파일저장을 취소했습니다.")
        End If


    End Sub

    ''' <summary>
    ''' 2011.2.25 요약정보 삭제
    ''' 2010.7.23 요약정보 조건 삭제
    ''' </summary>
    Public Sub ExportDataOnly(ByVal gridData As DataGridView)

        ' Writes only grid cell values, starting at A1, with no header row, borders or column
        ' fitting. Each value is passed as a string, and Excel is shown unsaved after the message.
        Dim xlApp As Microsoft.Office.Interop.Excel.Application
        Dim xlWorkBook As Microsoft.Office.Interop.Excel.Workbook
        Dim xlWorkSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim xlRange As Excel.Range
        Dim i, j, k As Integer
        Dim nColCount As Integer

        nColCount = 0

        For i = 0 To gridData.ColumnCount - 1
            If gridData.Columns(i).Visible = True Then
                nColCount = nColCount + 1
            End If
        Next

        xlApp = CreateObject("Excel.Application")
        xlApp.Visible = False

        xlWorkBook = xlApp.Workbooks.Add
        xlWorkSheet = xlWorkBook.Worksheets.Add


        j = 1
        For i = 0 To gridData.RowCount - 1
            j = 1
            For k = 0 To gridData.ColumnCount - 1
                If gridData.Columns(k).Visible = True Then
                    ' Grid row i maps to sheet row 1+i because no header row is written.
                    xlRange = xlWorkSheet.Range(GetCellName(1 + i, j), GetCellName(1 + i, j))
                    xlRange.VerticalAlignment = -4108
                    xlRange.Value() = gridData.Rows(i).Cells(k).Value & ""
                    If gridData.Columns(k).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft Then
                        xlRange.HorizontalAlignment = -4131
                    ElseIf gridData.Columns(k).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                        xlRange.HorizontalAlignment = -4152
                    Else
                        xlRange.HorizontalAlignment = -4108
                    End If

                    j = j + 1
                End If
            Next
        Next


        ' The message blocks until confirmed, and Excel becomes visible afterward.
        MsgBox("엑셀저장 완료!!!", vbOKOnly, "엑셀저장")
        xlApp.Visible = True

        xlRange = Nothing
        xlWorkSheet = Nothing
        xlWorkBook = Nothing
        xlApp = Nothing
    End Sub

    ''' <summary>
    ''' 2011.2.25 요약정보 삭제
    ''' 2010.7.23 요약정보 조건 삭제
    ''' 2010.7.16일 data only map file 
    ''' </summary>
    Public Sub ExportDataOnlyString(ByVal gridData As DataGridView)

        ' Same data-only layout as ExportDataOnly, but each column is set to text format before
        ' its values are written.
        Dim xlApp As Microsoft.Office.Interop.Excel.Application
        Dim xlWorkBook As Microsoft.Office.Interop.Excel.Workbook
        Dim xlWorkSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim xlRange As Excel.Range
        Dim i, j, k As Integer
        Dim nColCount As Integer

        nColCount = 0

        For i = 0 To gridData.ColumnCount - 1
            If gridData.Columns(i).Visible = True Then
                nColCount = nColCount + 1
            End If
        Next

        xlApp = CreateObject("Excel.Application")
        xlApp.Visible = False

        xlWorkBook = xlApp.Workbooks.Add
        xlWorkSheet = xlWorkBook.Worksheets.Add


        j = 1
        For i = 0 To gridData.RowCount - 1
            j = 1
            For k = 0 To gridData.ColumnCount - 1
                If gridData.Columns(k).Visible = True Then
                    xlRange = xlWorkSheet.Range(GetCellName(1 + i, j), GetCellName(1 + i, j))
                    xlRange.VerticalAlignment = -4108
                    ' Formatting the entire column before assigning the value keeps it as text.
                    ' The format is reapplied on every row for the same column.
                    xlRange.EntireColumn.NumberFormat = "@" '문자열로 지정해준다.
                    xlRange.Value() = gridData.Rows(i).Cells(k).Value & ""
                    If gridData.Columns(k).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft Then
                        xlRange.HorizontalAlignment = -4131
                    ElseIf gridData.Columns(k).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                        xlRange.HorizontalAlignment = -4152
                    Else
                        xlRange.HorizontalAlignment = -4108
                    End If

                    j = j + 1
                End If
            Next
        Next


        ' Excel is left open and unsaved for the user once the message is dismissed.
        MsgBox("엑셀저장 완료!!!", vbOKOnly, "엑셀저장")
        xlApp.Visible = True

        xlRange = Nothing
        xlWorkSheet = Nothing
        xlWorkBook = Nothing
        xlApp = Nothing
    End Sub

    ''' <summary>
    ''' Releases one COM wrapper, then forces a garbage collection. Any release error is ignored so
    ''' the remaining objects still get released.
    ''' </summary>
    Private Sub releaseObject(ByVal obj As Object)
        Try
            ' ReleaseComObject decrements the runtime wrapper's reference count for this object.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        Finally
            ' Runs whether or not the release succeeded, so each call triggers a full collection.
            GC.Collect()
        End Try
    End Sub

End Class
