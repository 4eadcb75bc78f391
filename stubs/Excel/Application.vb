' Stand-in for Excel: no Excel runs. Showing the application (Visible = True) writes the active
' sheet to standard output, as Worksheet.Write lays it out.
<System.Runtime.InteropServices.ProgId("Excel.Application")>
Public Class Application
    Private m_bVisible As Boolean

    Public ReadOnly Property Workbooks As New Workbooks(Me)

    Friend Property ActiveWorkbook As Workbook

    Public Property Visible As Boolean
        Get
            Return m_bVisible
        End Get
        Set(ByVal value As Boolean)
            m_bVisible = value
            If value AndAlso ActiveWorkbook IsNot Nothing Then
                ActiveWorkbook.ActiveSheet.Write(Console.Out)
            End If
        End Set
    End Property

    Public Sub Quit()
        ActiveWorkbook = Nothing
    End Sub
End Class

Public Class Workbooks
    Private m_App As Application

    Friend Sub New(ByVal app As Application)
        m_App = app
    End Sub

    ''' <summary>A new workbook holds one sheet, "Sheet1", and becomes the active one.</summary>
    Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook
        m_App.ActiveWorkbook = New Workbook()
        Return m_App.ActiveWorkbook
    End Function
End Class

Public Class Workbook
    Public ReadOnly Property Sheets As New Sheets(Me)

    Friend Property ActiveSheet As Worksheet

    Public Sub New()
        Sheets.Add()
    End Sub

    Public ReadOnly Property Worksheets As Sheets
        Get
            Return Sheets
        End Get
    End Property

    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
    End Sub
End Class

Public Class Sheets
    Private m_Book As Workbook
    Private m_List As New List(Of Worksheet)

    Friend Sub New(ByVal book As Workbook)
        m_Book = book
    End Sub

    ''' <summary>Adds a sheet named SheetN and makes it the active one.</summary>
    Public Function Add() As Worksheet
        m_Book.ActiveSheet = New Worksheet("Sheet" & (m_List.Count + 1))
        m_List.Add(m_Book.ActiveSheet)
        Return m_Book.ActiveSheet
    End Function

    ''' <summary>Finds a sheet by its name, whatever its case.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
        Get
            Return m_List.Find(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
End Class
