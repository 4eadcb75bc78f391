''' <summary>
''' MSSQL against the server that CLIBRARY_MSSQL names as "host,port" (test.sh starts the SQL
''' Server stand-in there). Each test works in tables of its own.
''' </summary>
Public Class MSSQLTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own MSSQL built from the
    ''' "host,port" in CLIBRARY_MSSQL.
    ''' </summary>
    Private ReadOnly m_Sql As New MSSQL(Environment.GetEnvironmentVariable("CLIBRARY_MSSQL"), "CLibrary", "sa", "secret")

    <Fact>
    Public Sub ExecuteSQLIsTrueOnlyWhenRowsChange()
        ' szResult starts as "unchanged" so the first assertions can prove that a statement
        ' changing no rows leaves it untouched.
        Dim szResult = "unchanged", szError = ""
        ' CREATE TABLE changes no rows, so the result is expected to be False even though no error
        ' occurs.
        Assert.False(m_Sql.ExecuteSQL("CREATE TABLE exec_t (id INTEGER, name TEXT)", szResult, szError))
        Assert.Equal("unchanged", szResult)
        Assert.Equal("", szError)

        Assert.True(m_Sql.ExecuteSQL("INSERT INTO exec_t VALUES (1, 'a')", szResult, szError))
        Assert.Equal("Query Result : 1rows", szResult)

        ' The table holds only id 1, so this UPDATE matches nothing; False here comes with an
        ' empty szError, so False does not by itself mean failure.
        Assert.False(m_Sql.ExecuteSQL("UPDATE exec_t SET name = 'b' WHERE id = 2", szResult, szError))
        Assert.Equal("", szError)
    End Sub

    <Fact>
    Public Sub GetDataTableReturnsTheRows()
        m_Sql.ExecuteSQL("CREATE TABLE table_t (id INTEGER, name TEXT)")
        m_Sql.ExecuteSQL("INSERT INTO table_t VALUES (1, 'a'), (2, 'b')")
        Dim szResult = ""
        Dim table = m_Sql.GetDataTable("SELECT id, name FROM table_t ORDER BY id", szResult)
        Assert.Equal("Query Result : 2rows", szResult)
        ' Each row is joined as "id name" and compared in order against the expected sequence.
        Assert.Equal({"1 a", "2 b"}, table.Rows.Cast(Of DataRow).Select(Function(r) r(0) & " " & r(1)))
    End Sub

    <Fact>
    Public Sub GetDataValueReadsTheFirstRow()
        m_Sql.ExecuteSQL("CREATE TABLE value_t (id INTEGER, name TEXT, price REAL)")
        m_Sql.ExecuteSQL("INSERT INTO value_t VALUES (1, 'a', 2.5), (2, NULL, NULL)")
        ' Column index 2 of the first row (id 1) is the price, 2.5.
        Assert.Equal(2.5, m_Sql.GetDataValue("SELECT * FROM value_t ORDER BY id", 2))
        ' A query with no rows is expected to give "", not Nothing.
        Assert.Equal("", m_Sql.GetDataValue("SELECT * FROM value_t WHERE id = 3", 1))
        ' A NULL cell in an existing row is expected to come back as DBNull.Value, unlike the
        ' empty-result case above.
        Assert.Equal(DBNull.Value, m_Sql.GetDataValue("SELECT name FROM value_t WHERE id = 2", 0))
    End Sub

    <Fact>
    Public Sub CallersConnectionServesEveryOverload()
        Using connection = m_Sql.GetConnection()
            Dim szError = ""
            ' The connection has not been opened yet, and the test expects ExecuteSQL to report an
            ' error for it instead of opening it.
            Assert.False(m_Sql.ExecuteSQL("CREATE TABLE conn_t (id INTEGER)", connection, "", szError))
            Assert.NotEqual("", szError)

            ' GetDataTable is expected to work on the same still-closed connection.
            Assert.Equal(1, m_Sql.GetDataTable("SELECT 1 AS one", connection).Rows.Count)
            connection.Open()
            ' The earlier CREATE failed, so the table is created here for the first time.
            m_Sql.ExecuteSQL("CREATE TABLE conn_t (id INTEGER)", connection)
            Assert.True(m_Sql.ExecuteSQL("INSERT INTO conn_t VALUES (7)", connection))
            ' 7L is expected because the server sends an all-integer column as bigint, which reads
            ' back as a Long.
            Assert.Equal(7L, m_Sql.GetDataValue("SELECT id FROM conn_t", 0, connection))
        End Using
    End Sub

    <Fact>
    Public Sub BadSqlReportsTheSqlException()
        Dim szError = "", szNothing As String = Nothing
        ' The misspelled keyword makes the batch fail; an empty table with no columns is expected,
        ' and szError is expected to hold the exception type and its message.
        Dim table = m_Sql.GetDataTable("SELEC nothing", "", szError)
        Assert.Equal(0, table.Columns.Count)
        Assert.Contains("SqlException", szError)
        Assert.Contains("syntax error", szError)

        ' With a Nothing error argument, the test expects it to stay Nothing after the failure.
        m_Sql.GetDataTable("SELEC nothing", "", szNothing)
        Assert.Null(szNothing)
    End Sub
End Class
