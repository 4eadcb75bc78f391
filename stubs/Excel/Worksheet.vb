' Stand-in for an Excel worksheet: cell values and column number formats in memory.
Public Class Worksheet
    Friend Const MaxRow As Integer = 1048576

    Private m_Cells As New Dictionary(Of Long, Object)
    Friend ReadOnly ColumnFormats As New Dictionary(Of Integer, Object)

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

    ''' <summary>
    ''' In a text ("@") column the value is kept as given. Elsewhere numeric-looking text becomes a
    ''' number, as Excel converts it on assignment; other text, formulas included, stays text.
    ''' </summary>
    Friend Sub SetValue(ByVal nRow As Integer, ByVal nCol As Integer, ByVal value As Object)
        Dim key = CLng(nRow) << 16 Or nCol
        Dim number As Double
        If value Is Nothing OrElse TypeOf value Is String AndAlso CStr(value) = "" Then
            m_Cells.Remove(key)
            Return
        End If
        If TypeOf value Is String AndAlso Not "@".Equals(If(ColumnFormats.ContainsKey(nCol), ColumnFormats(nCol), Nothing)) _
           AndAlso Double.TryParse(CStr(value), NumberStyles.Float, CultureInfo.CurrentCulture, number) Then
            value = number
        End If
        m_Cells(key) = value
    End Sub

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
                cells(c - 1) = Convert.ToString(GetValue(r, c), CultureInfo.InvariantCulture)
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
        Return Tuple.Create(If(i < szCell.Length, Integer.Parse(szCell.Substring(i)), 1), nCol)
    End Function
End Class
