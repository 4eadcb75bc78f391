' Stand-in for an Excel range: values go to its worksheet; formatting is accepted and held.
Public Class Range
    Private m_Sheet As Worksheet
    Private m_nRow1, m_nCol1, m_nRow2, m_nCol2 As Integer

    Friend Sub New(ByVal sheet As Worksheet, ByVal nRow1 As Integer, ByVal nCol1 As Integer, ByVal nRow2 As Integer, ByVal nCol2 As Integer)
        m_Sheet = sheet
        m_nRow1 = nRow1
        m_nCol1 = nCol1
        m_nRow2 = nRow2
        m_nCol2 = nCol2
    End Sub

    Public Property VerticalAlignment As Object
    Public Property HorizontalAlignment As Object
    Public Property RowHeight As Object
    Public Property MergeCells As Object
    Public ReadOnly Property Font As New Font
    Public ReadOnly Property Borders As New Borders

    ''' <summary>Setting it fills every cell of the range.</summary>
    Public WriteOnly Property Value As Object
        Set(ByVal value As Object)
            For r = m_nRow1 To m_nRow2
                For c = m_nCol1 To m_nCol2
                    m_Sheet.SetValue(r, c, value)
                Next
            Next
        End Set
    End Property

    Public WriteOnly Property NumberFormat As Object
        Set(ByVal value As Object)
            m_Sheet.SetFormat(m_nRow1, m_nCol1, m_nRow2, m_nCol2, value)
        End Set
    End Property

    Public ReadOnly Property EntireColumn As Range
        Get
            Return New Range(m_Sheet, 1, m_nCol1, Worksheet.MaxRow, m_nCol2)
        End Get
    End Property

    ''' <summary>
    ''' This stub only sets MergeCells; Excel merges the cells into one and keeps just the
    ''' upper-left value.
    ''' </summary>
    Public Sub Merge(Optional ByVal Across As Object = Nothing)
        MergeCells = True
    End Sub

    Public Sub ApplyOutlineStyles()
    End Sub

    ''' <summary>
    ''' This stub does nothing here, while Excel resizes the range to fit its contents.
    ''' </summary>
    Public Sub Autofit()
    End Sub
End Class

Public Class Font
    Public Property Size As Object
    Public Property Bold As Object
End Class

Public Class Borders
    Public Property LineStyle As Object
    Public Property Weight As Object
End Class

Public Enum XlLineStyle
    xlContinuous = 1
End Enum

Public Enum XlBorderWeight
    xlThin = 2
    xlThick = 4
End Enum
