' Stand-in for an Excel worksheet: cell values and number formats in memory.
Public Class Worksheet
    Friend Const MaxRow As Integer = 1048576

    Private m_Cells As New Dictionary(Of Long, Object)
    Private m_ColumnFormats As New Dictionary(Of Integer, Object)
    Private m_CellFormats As New Dictionary(Of Long, Object)

    ''' <summary>A formula as written; the sheet works out its value when it is shown.</summary>
    Private Class Formula
        Public Text As String
    End Class

    Public ReadOnly Property Name As String

    Friend Sub New(ByVal szName As String)
        Name = szName
    End Sub

    Public WriteOnly Property Cells(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Object
        Set(ByVal value As Object)
            SetValue(RowIndex, ColumnIndex, value)
        End Set
    End Property

    ''' <summary>Range("A1", "C3") covers A1 to C3.</summary>
    Public Function Range(ByVal Cell1 As Object, ByVal Cell2 As Object) As Range
        Dim first = ParseCell(CStr(Cell1)), last = ParseCell(CStr(Cell2))
        Return New Range(Me, first.Item1, first.Item2, last.Item1, last.Item2)
    End Function

    ''' <summary>Columns("A:ZZ") covers every row of columns A to ZZ.</summary>
    Public Function Columns(ByVal Index As Object) As Range
        Dim parts = CStr(Index).Split(":"c)
        Return New Range(Me, 1, ParseCell(parts(0)).Item2, MaxRow, ParseCell(parts(parts.Length - 1)).Item2)
    End Function

    Public Sub SaveAs(ByVal Filename As String)
        Using writer As New StreamWriter(Filename)
            Write(writer)
        End Using
    End Sub

    Friend Function GetValue(ByVal nRow As Integer, ByVal nCol As Integer) As Object
        Dim value As Object = Nothing
        m_Cells.TryGetValue(CLng(nRow) << 16 Or nCol, value)
        Return value
    End Function

    ''' <summary>A format is held for whole columns or for single cells; a cell's own format comes first.</summary>
    Friend Sub SetFormat(ByVal nRow1 As Integer, ByVal nCol1 As Integer, ByVal nRow2 As Integer, ByVal nCol2 As Integer, ByVal value As Object)
        For c = nCol1 To nCol2
            If nRow1 = 1 AndAlso nRow2 = MaxRow Then
                m_ColumnFormats(c) = value
            Else
                For r = nRow1 To nRow2
                    m_CellFormats(CLng(r) << 16 Or c) = value
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' In a text ("@") cell the value is kept as given. Elsewhere numeric-looking text becomes a
    ''' number, as Excel converts it on assignment, text starting with "=" is a formula, and other
    ''' text stays text.
    ''' </summary>
    Friend Sub SetValue(ByVal nRow As Integer, ByVal nCol As Integer, ByVal value As Object)
        Dim key = CLng(nRow) << 16 Or nCol
        Dim number As Double
        Dim format As Object = Nothing
        If value Is Nothing OrElse TypeOf value Is String AndAlso CStr(value) = "" Then
            m_Cells.Remove(key)
            Return
        End If
        If Not m_CellFormats.TryGetValue(key, format) Then m_ColumnFormats.TryGetValue(nCol, format)
        If TypeOf value Is String AndAlso Not "@".Equals(format) Then
            If Double.TryParse(CStr(value), NumberStyles.Float, CultureInfo.CurrentCulture, number) Then
                value = number
            ElseIf CStr(value).StartsWith("=") Then
                value = New Formula With {.Text = CStr(value)}
            End If
        End If
        m_Cells(key) = value
    End Sub

    ''' <summary>
    ''' "=SUM(B6:B7)", the only formula SaveToExcel writes, gives the total of the numbers in that
    ''' range, as Excel shows it; any other formula gives "#NAME?".
    ''' </summary>
    Private Function Evaluate(ByVal szFormula As String) As Object
        Dim total As Double = 0
        If Not szFormula.StartsWith("=SUM(", StringComparison.OrdinalIgnoreCase) OrElse Not szFormula.EndsWith(")") Then Return "#NAME?"
        Dim parts = szFormula.Substring(5, szFormula.Length - 6).Split(":"c)
        Dim first = ParseCell(parts(0)), last = ParseCell(parts(parts.Length - 1))
        For r = first.Item1 To last.Item1
            For c = first.Item2 To last.Item2
                Dim value = GetValue(r, c)
                If value IsNot Nothing AndAlso Not TypeOf value Is String AndAlso IsNumeric(value) Then total += CDbl(value)
            Next
        Next
        Return total
    End Function

    ''' <summary>
    ''' The sheet's name, then rows 1 to the last row used, each with its cells from column A to the
    ''' last column used, separated by tabs.
    ''' </summary>
    Friend Sub Write(ByVal writer As TextWriter)
        Dim nLastRow = 0, nLastCol = 0
        For Each key In m_Cells.Keys
            nLastRow = Math.Max(nLastRow, CInt(key >> 16))
            nLastCol = Math.Max(nLastCol, CInt(key And &HFFFF))
        Next
        writer.WriteLine(Name)
        For r = 1 To nLastRow
            Dim cells(nLastCol - 1) As String
            For c = 1 To nLastCol
                Dim value = GetValue(r, c)
                If TypeOf value Is Formula Then value = Evaluate(DirectCast(value, Formula).Text)
                cells(c - 1) = Convert.ToString(value, CultureInfo.InvariantCulture)
            Next
            writer.WriteLine(String.Join(vbTab, cells))
        Next
        writer.Flush()
    End Sub

    ''' <summary>"AB5" gives row 5, column 28.</summary>
    Private Shared Function ParseCell(ByVal szCell As String) As Tuple(Of Integer, Integer)
        Dim nCol = 0, i = 0
        Do While i < szCell.Length AndAlso Char.IsLetter(szCell(i))
            nCol = nCol * 26 + (AscW(Char.ToUpperInvariant(szCell(i))) - 64)
            i += 1
        Loop
        If nCol = 0 Then Throw New ArgumentException("Not a cell name: " & szCell)
        Return Tuple.Create(If(i < szCell.Length, Integer.Parse(szCell.Substring(i)), 1), nCol)
    End Function
End Class
