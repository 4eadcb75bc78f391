Imports System
Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' MS-SQL Class
''' MS-SQL 클래스
''' </summary>
''' <remarks></remarks>
Public Class MSSQL
    ''' <summary>
    ''' These fields are assigned only in the constructors, so the connection string is fixed once
    ''' the object exists.
    ''' </summary>
    Private m_szServer As String
    Private m_nPort As Integer
    Private m_szDatabase As String
    Private m_szUserName As String
    Private m_szPassword As String
    Private m_szConnection As String

    ''' <summary>
    ''' Class Constructor
    ''' 클래스 생성자
    ''' </summary>
    ''' <param name="szServer">MS-SQL Server / MS-SQL 서버</param>
    ''' <param name="szDatabase">MS-SQL Database / MS-SQL 데이터베이스</param>
    ''' <param name="szUserName">MS-SQL User-ID / MS-SQL 사용자 ID</param>
    ''' <param name="szPassword">MS-SQL Password / MS-SQL 암호</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal szServer As String, _
                   ByVal szDatabase As String, _
                   ByVal szUserName As String, _
                   ByVal szPassword As String)
        m_szServer = szServer
        m_nPort = 1433
        m_szDatabase = szDatabase
        m_szUserName = szUserName
        m_szPassword = szPassword
        ' Integrated Security=false makes the server authenticate with the given user and
        ' password. Persist Security Info=false keeps the password out of the ConnectionString
        ' property after the connection opens. szServer is used as given, so it may carry an
        ' instance name.
        m_szConnection = String.Format("Data Source={0};Initial Catalog={1};Integrated Security=false;Persist Security Info=false;User ID={2};Password={3}", m_szServer, m_szDatabase, m_szUserName, m_szPassword)
    End Sub

    ''' <summary>
    ''' Class Constructor
    ''' 클래스 생성자
    ''' </summary>
    ''' <param name="szServer">MS-SQL Server / MS-SQL 서버</param>
    ''' <param name="nPort">MS-SQL Port / MS-SQL 포트</param>
    ''' <param name="szDatabase">MS-SQL Database / MS-SQL 데이터베이스</param>
    ''' <param name="szUserName">MS-SQL User-ID / MS-SQL 사용자 ID</param>
    ''' <param name="szPassword">MS-SQL Password / MS-SQL 암호</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal szServer As String, _
                   ByVal nPort As Integer, _
                   ByVal szDatabase As String, _
                   ByVal szUserName As String, _
                   ByVal szPassword As String)
        m_szServer = szServer
        m_nPort = nPort
        m_szDatabase = szDatabase
        m_szUserName = szUserName
        m_szPassword = szPassword
        ' The "server,port" form connects to that exact port, and DBMSSOCN selects TCP/IP. For
        ' example, "db01" and 1500 give "Data Source=db01,1500". Keywords that are not listed take
        ' their SqlClient defaults.
        m_szConnection = String.Format("Data Source={0},{1};Network Library=DBMSSOCN;Initial Catalog={2};User ID={3};Password={4};", m_szServer, m_nPort, m_szDatabase, m_szUserName, m_szPassword)
    End Sub

    ''' <summary>
    ''' Get DataTable Class using DataAdapter.Fill
    ''' 현재 설정된 연결에 SQL 실행 후 데이터 테이블 반환
    ''' </summary>
    ''' <param name="szSQL">MS-SQL Query / MS-SQL 쿼리</param>
    ''' <param name="szResult">Processing Result / 결과</param>
    ''' <param name="szError">Error Message / 오류 메시지</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetDataTable(ByVal szSQL As String, _
                                 Optional ByRef szResult As String = Nothing, _
                                 Optional ByRef szError As String = Nothing) As DataTable
        ' Any failure returns this table, which has no columns and no rows. Only szError separates
        ' an error from an empty result.
        Dim m_DataTable As New DataTable

        ' SqlException has to be caught before Exception, because the first matching Catch wins.
        ' Either handler stores ex.ToString, including the stack trace.
        Try
            Using m_Connection As New SqlConnection(m_szConnection)
                m_Connection.Open()

                Using m_DataAdapter As New SqlDataAdapter(szSQL, m_Connection)
                    Using m_DataSet As New DataSet("tempDataTable")
                        ' The first result set is named "tempDataTable" for the lookup below.
                        ' Additional result sets receive numbered names and are dropped.
                        m_DataAdapter.Fill(m_DataSet, "tempDataTable")
                        m_DataTable = m_DataSet.Tables("tempDataTable")

                        ' The ByRef strings are filled only when the caller passes something other
                        ' than Nothing, for example an empty string. With 12 rows the result is
                        ' "Query Result : 12rows".
                        If szResult IsNot Nothing Then
                            szResult = String.Format("Query Result : {0}rows", m_DataTable.Rows.Count)
                        End If
                    End Using
                End Using
            End Using
        Catch ex As SqlException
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
    ''' <param name="szSQL">MS-SQL Query / MS-SQL 쿼리</param>
    ''' <param name="nCol">DataTable Column Index / DataTable 열 인덱스</param>
    ''' <param name="szResult">Processing Result / 결과</param>
    ''' <param name="szError">Error Message / 오류 메시지</param>
    ''' <returns>Object</returns>
    ''' <remarks></remarks>
    Public Function GetDataValue(ByVal szSQL As String, _
                                 ByVal nCol As Integer, _
                                 Optional ByRef szResult As String = Nothing, _
                                 Optional ByRef szError As String = Nothing) As Object
        ' With no rows, or when the query failed, the result is an empty string, not Nothing. A
        ' null cell yields DBNull.Value.
        Dim m_Value As Object = ""

        Using m_DataTable As DataTable = GetDataTable(szSQL, szResult, szError)
            If m_DataTable.Rows.Count > 0 Then
                ' An out-of-range nCol throws here, outside any Try, so that exception reaches the
                ' caller.
                m_Value = m_DataTable.Rows(0).Item(nCol)
            End If
        End Using

        Return m_Value
    End Function

    ''' <summary>
    ''' Execute SQL using Connection
    ''' 연결을 사용하여 SQL 실행 (수정 및 수정)
    ''' </summary>
    ''' <param name="szSQL">MS-SQL Query / MS-SQL 쿼리</param>
    ''' <param name="szResult">Processing Result / 결과</param>
    ''' <param name="szError">Error Message / 오류 메시지</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function ExecuteSQL(ByVal szSQL As String, _
                               Optional ByRef szResult As String = Nothing, _
                               Optional ByRef szError As String = Nothing) As Boolean
        Dim bOK As Boolean = False

        Try
            Using m_Connection As New SqlConnection(m_szConnection)
                m_Connection.Open()

                Using m_Command As New SqlCommand(szSQL, m_Connection)
                    Dim m_nCount As Integer = m_Command.ExecuteNonQuery()
                    ' Success requires a positive count. A statement matching no rows gives 0,
                    ' while DDL or SET NOCOUNT ON gives -1. Both return False with szResult
                    ' unchanged even though they ran.
                    If m_nCount > 0 Then
                        If szResult IsNot Nothing Then
                            szResult = String.Format("Query Result : {0}rows", m_nCount)
                        End If
                        bOK = True
                    End If
                End Using
            End Using
        Catch ex As SqlException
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
    ''' Get DataTable Class using DataAdapter.Fill
    ''' 현재 설정된 연결에 SQL 실행 후 데이터 테이블 반환
    ''' </summary>
    ''' <param name="szSQL">MS-SQL Query / MS-SQL 쿼리</param>
    ''' <param name="pConnection">MS-SQL SqlConnection</param>
    ''' <param name="szResult">Processing Result / 결과</param>
    ''' <param name="szError">Error Message / 오류 메시지</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetDataTable(ByVal szSQL As String, _
                                 ByVal pConnection As SqlConnection, _
                                 Optional ByRef szResult As String = Nothing, _
                                 Optional ByRef szError As String = Nothing) As DataTable
        ' pConnection belongs to the caller and is not disposed here. Fill opens it if closed and
        ' closes it again afterwards, and leaves an already open connection open.
        Dim m_DataTable As New DataTable

        Try
            Using m_DataAdapter As New SqlDataAdapter(szSQL, pConnection)
                Using m_DataSet As New DataSet("tempDataTable")
                    m_DataAdapter.Fill(m_DataSet, "tempDataTable")
                    m_DataTable = m_DataSet.Tables("tempDataTable")

                    If szResult IsNot Nothing Then
                        szResult = String.Format("Query Result : {0}rows", m_DataTable.Rows.Count)
                    End If
                End Using
            End Using
        Catch ex As SqlException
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
    ''' <param name="szSQL">MS-SQL Query / MS-SQL 쿼리</param>
    ''' <param name="nCol">DataTable Column Index / DataTable 열 인덱스</param>
    ''' <param name="pConnection">MS-SQL SqlConnection</param>
    ''' <param name="szResult">Processing Result / 결과</param>
    ''' <param name="szError">Error Message / 오류 메시지</param>
    ''' <returns>Object</returns>
    ''' <remarks></remarks>
    Public Function GetDataValue(ByVal szSQL As String, _
                                 ByVal nCol As Integer, _
                                 ByVal pConnection As SqlConnection, _
                                 Optional ByRef szResult As String = Nothing, _
                                 Optional ByRef szError As String = Nothing) As Object
        Dim m_Value As Object = ""

        ' This follows the same empty-string and DBNull rules as the overload that builds its own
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
    ''' <param name="szSQL">MS-SQL Query / MS-SQL 쿼리</param>
    ''' <param name="pConnection">MS-SQL SqlConnection</param>
    ''' <param name="szResult">Processing Result / 결과</param>
    ''' <param name="szError">Error Message / 오류 메시지</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function ExecuteSQL(ByVal szSQL As String, _
                               ByVal pConnection As SqlConnection, _
                               Optional ByRef szResult As String = Nothing, _
                               Optional ByRef szError As String = Nothing) As Boolean
        Dim bOK As Boolean = False

        Try
            ' pConnection must already be open. Otherwise ExecuteNonQuery throws, and the method
            ' reports that through szError and returns False.
            Using m_Command As New SqlCommand(szSQL, pConnection)
                Dim m_nCount As Integer = m_Command.ExecuteNonQuery()
                If m_nCount > 0 Then
                    If szResult IsNot Nothing Then
                        szResult = String.Format("Query Result : {0}rows", m_nCount)
                    End If
                    bOK = True
                End If
            End Using
        Catch ex As SqlException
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
    ''' Get Connection classs for using SqlAdapter, SqlCommand and etc...
    ''' SqlAdapter, SqlCommand 및 기타 클래스에서 사용 가능한 SqlConnection 클래스 반환
    ''' </summary>
    ''' <returns>SqlConnection</returns>
    ''' <remarks></remarks>
    Public Function GetConnection() As SqlConnection
        ' Each call returns a new, unopened connection that the caller must open and dispose.
        Return New SqlConnection(m_szConnection)
    End Function
End Class
