Imports System
Imports System.Data
Imports System.Data.OleDb

''' <summary>
''' MS Access Class
''' MS 엑세스용 클래스
''' </summary>
''' <remarks></remarks>
Public Class MSACCESS
    ''' <summary>
    ''' These fields are assigned only in the constructor, so the connection string stays fixed for
    ''' the life of the object.
    ''' </summary>
    Private m_szFilePath As String
    Private m_szPassword As String
    Private m_szConnection As String

    ''' <summary>
    ''' Class Constructor
    ''' 클래스 생성자
    ''' </summary>
    ''' <param name="szFilePath">MS Access File Path / MS 엑세스 파일 경로</param>
    ''' <param name="szPassword">MS Access Password / MS 엑세스 암호</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal szFilePath As String, ByVal szPassword As String)
        m_szFilePath = szFilePath
        m_szPassword = szPassword
        ' The Jet 4.0 provider is available only to 32-bit processes. Every method without a
        ' connection argument opens and closes its own connection from this string.
        m_szConnection = String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:Database Password={1};", m_szFilePath, m_szPassword)
    End Sub

    ''' <summary>
    ''' Get DataTable class using DataAdapter.Fill
    ''' 현재 설정된 연결에 SQL 실행 후 데이터 테이블 반환
    ''' </summary>
    ''' <param name="szSQL">SQL Query / SQL 쿼리</param>
    ''' <param name="szResult">Processing Result / 결과</param>
    ''' <param name="szError">Error Message / 오류 메시지</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetDataTable(ByVal szSQL As String, _
                                 Optional ByRef szResult As String = Nothing, _
                                 Optional ByRef szError As String = Nothing) As DataTable
        ' Any failure returns this table, which has no columns and no rows. Only szError tells an
        ' error apart from an empty result.
        Dim m_DataTable As New DataTable

        ' The OleDbException handler must stay above the general one, because the first matching
        ' Catch wins. Both handlers store ex.ToString, which includes the stack trace.
        Try
            Using m_Connection As New OleDbConnection(m_szConnection)
                m_Connection.Open()

                Using m_DataAdapter As New OleDbDataAdapter(szSQL, m_Connection)
                    Using m_DataSet As New DataSet("tempDataTable")
                        ' Fill stores the first result set under "tempDataTable", which the lookup
                        ' below relies on. Any further result sets get numbered names and are not
                        ' returned.
                        m_DataAdapter.Fill(m_DataSet, "tempDataTable")
                        m_DataTable = m_DataSet.Tables("tempDataTable")

                        ' szResult and szError are written only when the caller passes a
                        ' non-Nothing value such as an empty string. A variable holding Nothing
                        ' stays Nothing. For example, 5 rows gives "Query Result : 5rows".
                        If szResult IsNot Nothing Then
                            szResult = String.Format("Query Result : {0}rows", m_DataTable.Rows.Count)
                        End If
                    End Using
                End Using
            End Using
        Catch ex As OleDbException
            If szError IsNot Nothing Then
                szError = ex.ToString
            End If
        Catch ex As Exception
            If szError IsNot Nothing Then
                szError = ex.ToString
            End If
        End Try

        Return m_DataTable
    End Function

    ''' <summary>
    ''' Get Data Value using DataTable, the first row
    ''' DataTable을 사용하여 지정된 열, 행의 자료 반환
    ''' </summary>
    ''' <param name="szSQL">SQL Query / SQL 쿼리</param>
    ''' <param name="nCol">DataTable Column Index / DataTable 열 인덱스</param>
    ''' <param name="szResult">Processing Result / 결과</param>
    ''' <param name="szError">Error Message / 오류 메시지</param>
    ''' <returns>Object</returns>
    ''' <remarks></remarks>
    Public Function GetDataValue(ByVal szSQL As String, _
                                 ByVal nCol As Integer, _
                                 Optional ByRef szResult As String = Nothing, _
                                 Optional ByRef szError As String = Nothing) As Object
        ' With no rows, or after a failed query, the result is an empty string rather than
        ' Nothing. A null cell comes back as DBNull.Value.
        Dim m_Value As Object = ""

        Using m_DataTable As DataTable = GetDataTable(szSQL, szResult, szError)
            If m_DataTable.Rows.Count > 0 Then
                ' An nCol outside the returned columns throws here, outside any Try, so that
                ' exception reaches the caller.
                m_Value = m_DataTable.Rows(0).Item(nCol)
            End If
        End Using

        Return m_Value
    End Function

    ''' <summary>
    ''' Execute SQL using Connection
    ''' 연결을 사용하여 SQL 실행 (수정 및 수정)
    ''' </summary>
    ''' <param name="szSQL">SQL Query / SQL 쿼리</param>
    ''' <param name="szResult">Processing Result / 결과</param>
    ''' <param name="szError">Error Message / 오류 메시지</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function ExecuteSQL(ByVal szSQL As String, _
                               Optional ByRef szResult As String = Nothing, _
                               Optional ByRef szError As String = Nothing) As Boolean
        Dim bOK As Boolean = False

        Try
            Using m_Connection As New OleDbConnection(m_szConnection)
                m_Connection.Open()

                Using m_Command As New OleDbCommand(szSQL, m_Connection)
                    Dim m_nCount As Integer = m_Command.ExecuteNonQuery()
                    ' Only a positive affected-row count means success. An UPDATE that matches no
                    ' rows returns 0 and CREATE TABLE returns -1, so both give False and leave
                    ' szResult unchanged although no error occurred.
                    If m_nCount > 0 Then
                        If szResult IsNot Nothing Then
                            szResult = String.Format("Query Result : {0}rows", m_nCount)
                        End If
                        bOK = True
                    End If
                End Using
            End Using
        Catch ex As OleDbException
            If szError IsNot Nothing Then
                szError = ex.ToString
            End If
        Catch ex As Exception
            If szError IsNot Nothing Then
                szError = ex.ToString
            End If
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Get DataTable class using DataAdapter.Fill
    ''' 현재 설정된 연결에 SQL 실행 후 데이터 테이블 반환
    ''' </summary>
    ''' <param name="szSQL">SQL Query / SQL 쿼리</param>
    ''' <param name="pConnection">MS Access OleDbConnection</param>
    ''' <param name="szResult">Processing Result / 결과</param>
    ''' <param name="szError">Error Message / 오류 메시지</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetDataTable(ByVal szSQL As String, _
                                 ByVal pConnection As OleDbConnection, _
                                 Optional ByRef szResult As String = Nothing, _
                                 Optional ByRef szError As String = Nothing) As DataTable
        ' The caller owns pConnection and it is not disposed here. Fill opens a closed connection
        ' and closes it again afterwards, and leaves an already open one open.
        Dim m_DataTable As New DataTable

        Try
            Using m_DataAdapter As New OleDbDataAdapter(szSQL, pConnection)
                Using m_DataSet As New DataSet("tempDataTable")
                    m_DataAdapter.Fill(m_DataSet, "tempDataTable")
                    m_DataTable = m_DataSet.Tables("tempDataTable")

                    If szResult IsNot Nothing Then
                        szResult = String.Format("Query Result : {0}rows", m_DataTable.Rows.Count)
                    End If
                End Using
            End Using
        Catch ex As OleDbException
            If szError IsNot Nothing Then
                szError = ex.ToString
            End If
        Catch ex As Exception
            If szError IsNot Nothing Then
                szError = ex.ToString
            End If
        End Try

        Return m_DataTable
    End Function

    ''' <summary>
    ''' Get Data Value using DataTable, the first row
    ''' DataTable을 사용하여 지정된 열, 행의 자료 반환
    ''' </summary>
    ''' <param name="szSQL">SQL Query / SQL 쿼리</param>
    ''' <param name="nCol">DataTable Column Index / DataTable 열 인덱스</param>
    ''' <param name="pConnection">MS Access OleDbConnection</param>
    ''' <param name="szResult">Processing Result / 결과</param>
    ''' <param name="szError">Error Message / 오류 메시지</param>
    ''' <returns>Object</returns>
    ''' <remarks></remarks>
    Public Function GetDataValue(ByVal szSQL As String, _
                                 ByVal nCol As Integer, _
                                 ByVal pConnection As OleDbConnection, _
                                 Optional ByRef szResult As String = Nothing, _
                                 Optional ByRef szError As String = Nothing) As Object
        Dim m_Value As Object = ""

        ' This follows the same empty-string and DBNull rules as the overload that opens its own
        ' connection.
        Using m_DataTable As DataTable = GetDataTable(szSQL, pConnection, szResult, szError)
            If m_DataTable.Rows.Count > 0 Then
                m_Value = m_DataTable.Rows(0).Item(nCol)
            End If
        End Using

        Return m_Value
    End Function

    ''' <summary>
    ''' Execute SQL using Connection
    ''' 연결을 사용하여 SQL 실행 (수정 및 수정)
    ''' </summary>
    ''' <param name="szSQL">SQL Query / SQL 쿼리</param>
    ''' <param name="pConnection">MS Access OleDbConnection</param>
    ''' <param name="szResult">Processing Result / 결과</param>
    ''' <param name="szError">Error Message / 오류 메시지</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function ExecuteSQL(ByVal szSQL As String, _
                               ByVal pConnection As OleDbConnection, _
                               Optional ByRef szResult As String = Nothing, _
                               Optional ByRef szError As String = Nothing) As Boolean
        Dim bOK As Boolean = False

        Try
            ' ExecuteNonQuery needs pConnection to be open already. A closed one throws, which
            ' ends up in szError with a False result.
            Using m_Command As New OleDbCommand(szSQL, pConnection)
                Dim m_nCount As Integer = m_Command.ExecuteNonQuery()
                If m_nCount > 0 Then
                    If szResult IsNot Nothing Then
                        szResult = String.Format("Query Result : {0}rows", m_nCount)
                    End If
                    bOK = True
                End If
            End Using
        Catch ex As OleDbException
            If szError IsNot Nothing Then
                szError = ex.ToString
            End If
        Catch ex As Exception
            If szError IsNot Nothing Then
                szError = ex.ToString
            End If
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Get Connection classs for using OleDbAdapter, OleDbCommand and etc...
    ''' OleDbAdapter, OleDbCommand 및 기타 클래스에서 사용 가능한 OleDbConnection 클래스 반환
    ''' </summary>
    ''' <returns>OleDbConnection</returns>
    ''' <remarks></remarks>
    Public Function GetConnection() As OleDbConnection
        ' Each call returns a new, unopened connection that the caller must open and dispose.
        Return New OleDbConnection(m_szConnection)
    End Function
End Class
