' Stand-in for SQL Server: one client's TDS 7.4 conversation. PRELOGIN (no encryption), LOGIN7, SQL
' batches run on SQLite with their results sent back as TDS tokens, and attention.
Public Class TdsSession
    Private Const PacketSize As Integer = 4096

    Private m_Stream As Stream
    Private m_Db As SqliteConnection

    Public Sub New(ByVal stream As Stream, ByVal db As SqliteConnection)
        m_Stream = stream
        m_Db = db
    End Sub

    Public Sub Run()
        Try
            Dim payload As Byte() = Nothing
            Dim nType = ReadMessage(payload)
            Do While nType >= 0
                Select Case nType
                    Case &H12 ' PRELOGIN: VERSION 11.0 and ENCRYPTION 0x02, not supported
                        Send({0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7
                        ' The LOGIN7 payload is never read, so every login succeeds, unlike SQL
                        ' Server, which checks the login.
                        Send(AddressOf WriteLoginAck)
                    Case &H1 ' SQL batch after its ALL_HEADERS
                        Dim nHeaders = BitConverter.ToInt32(payload, 0)
                        Dim szSQL = Encoding.Unicode.GetString(payload, nHeaders, payload.Length - nHeaders)
                        Send(Sub(w) Execute(szSQL, w))
                    Case &H6 ' attention: acknowledged with DONE_ATTN
                        Send(Sub(w) WriteDone(w, &H20, 0))
                End Select
                nType = ReadMessage(payload)
            Loop
        Catch ex As IOException
        Finally
            m_Stream.Dispose()
        End Try
    End Sub

    ''' <summary>Runs the batch on SQLite: result sets as COLMETADATA and ROW tokens, or an ERROR.</summary>
    Private Sub Execute(ByVal szSQL As String, ByVal w As BinaryWriter)
        ' One lock over the shared database runs every session's batches one at a time, where SQL
        ' Server runs sessions concurrently.
        SyncLock m_Db
            Try
                ' The batch runs as SQLite SQL, not Transact-SQL, so syntax that only SQL Server
                ' accepts comes back as an ERROR token.
                Using cmd As New SqliteCommand(szSQL, m_Db), reader = cmd.ExecuteReader()
                    Dim nRows As Long = -1
                    Do
                        If reader.FieldCount > 0 Then
                            If nRows >= 0 Then WriteDone(w, &H11, nRows) ' the previous result set, with more to come
                            nRows = WriteResultSet(reader, w)
                        End If
                    Loop While reader.NextResult()
                    Dim szVerb = szSQL.TrimStart().Split(New Char() {}, 2)(0).ToUpperInvariant
                    If nRows >= 0 Then
                        WriteDone(w, &H10, nRows)
                    ElseIf {"INSERT", "UPDATE", "DELETE", "REPLACE"}.Contains(szVerb) Then
                        ' A row count is sent only for statements starting with these verbs; SQL
                        ' Server reports counts by what the statement did, not by its first word.
                        WriteDone(w, &H10, reader.RecordsAffected)
                    Else
                        WriteDone(w, 0, 0)
                    End If
                End Using
            Catch ex As SqliteException
                ' The SQLite error code is sent as the error number, not one of SQL Server's own
                ' numbers.
                WriteError(w, CInt(ex.ErrorCode), ex.Message)
                WriteDone(w, &H2, 0)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' A column whose values are all integers goes as a bigint (INTN), all numbers as a float
    ''' (FLTN), anything else as nvarchar text. Returns the row count for the DONE that follows.
    ''' </summary>
    Private Function WriteResultSet(ByVal reader As SqliteDataReader, ByVal w As BinaryWriter) As Long
        Dim rows As New List(Of Object())
        Do While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        Loop
        Dim types(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For c = 0 To reader.FieldCount - 1
            Dim nCol = c
            Dim cells = rows.Select(Function(r) r(nCol)).Where(Function(v) Not IsDBNull(v)).ToList
            ' Types come from the values sent, not from declared column types as in SQL Server. A
            ' column that is empty or wholly NULL passes the first All check and goes as bigint.
            types(c) = If(cells.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte), &H26,
                       If(cells.All(Function(v) IsNumeric(v) AndAlso Not TypeOf v Is String), &H6D, &HE7))
            w.Write(0UI) ' user type
            w.Write(CUShort(1)) ' nullable
            w.Write(types(c))
            If types(c) = &HE7 Then
                w.Write(CUShort(8000))
                w.Write(New Byte() {&H9, &H4, &HD0, &H0, &H34}) ' collation
            Else
                w.Write(CByte(8))
            End If
            ' WriteBVarChar writes the character count as one byte, so a column name longer than
            ' 255 characters gives a wrong length.
            WriteBVarChar(w, reader.GetName(c))
        Next
        For Each values In rows
            w.Write(CByte(&HD1))
            For c = 0 To values.Length - 1
                If IsDBNull(values(c)) Then
                    If types(c) = &HE7 Then w.Write(&HFFFFUS) Else w.Write(CByte(0))
                ElseIf types(c) = &H26 Then
                    w.Write(CByte(8))
                    w.Write(Convert.ToInt64(values(c)))
                ElseIf types(c) = &H6D Then
                    w.Write(CByte(8))
                    w.Write(Convert.ToDouble(values(c)))
                Else
                    Dim text = Encoding.Unicode.GetBytes(Convert.ToString(values(c), Globalization.CultureInfo.InvariantCulture))
                    w.Write(CUShort(text.Length))
                    w.Write(text)
                End If
            Next
        Next
        Return rows.Count
    End Function

    Private Shared Sub WriteLoginAck(ByVal w As BinaryWriter)
        Const szName = "SQLite"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + 2 * szName.Length + 4))
        w.Write(CByte(1)) ' SQL_TSQL
        w.Write(New Byte() {&H74, 0, 0, 4}) ' TDS 7.4
        WriteBVarChar(w, szName)
        w.Write(New Byte() {11, 0, 0, 0}) ' server version 11.0.0
        WriteDone(w, 0, 0)
    End Sub

    Private Shared Sub WriteError(ByVal w As BinaryWriter, ByVal nNumber As Integer, ByVal szMessage As String)
        Const szServer = "SQLite"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + 2 * szMessage.Length + 1 + 2 * szServer.Length + 1 + 4))
        w.Write(nNumber)
        w.Write(CByte(1)) ' state
        w.Write(CByte(16)) ' class: an error the user can correct
        w.Write(CUShort(szMessage.Length))
        w.Write(Encoding.Unicode.GetBytes(szMessage))
        WriteBVarChar(w, szServer)
        WriteBVarChar(w, "") ' procedure
        w.Write(1) ' line number
    End Sub

    Private Shared Sub WriteDone(ByVal w As BinaryWriter, ByVal nStatus As Integer, ByVal nCount As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(nStatus))
        w.Write(CUShort(0))
        w.Write(nCount)
    End Sub

    Private Shared Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>Reads the packets of one message; returns its type, or -1 when the client has gone.</summary>
    Private Function ReadMessage(ByRef payload As Byte()) As Integer
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(header) Then Return -1
            Dim data((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(data) Then Return -1
            message.Write(data, 0, data.Length)
        Loop Until (header(1) And 1) = 1
        payload = message.ToArray
        Return header(0)
    End Function

    Private Function ReadFully(ByVal buffer As Byte()) As Boolean
        Dim nRead = 0
        Do While nRead < buffer.Length
            Dim n = m_Stream.Read(buffer, nRead, buffer.Length - nRead)
            If n = 0 Then Return False
            nRead += n
        Loop
        Return True
    End Function

    Private Sub Send(ByVal body As Byte())
        Send(Sub(w) w.Write(body))
    End Sub

    ''' <summary>Sends what write produces as a reply message (type 0x04), split into packets.</summary>
    Private Sub Send(ByVal write As Action(Of BinaryWriter))
        Dim message As New MemoryStream
        write(New BinaryWriter(message))
        Dim data = message.ToArray
        Dim nOffset = 0, nPacket = 1
        Do
            Dim nLength = Math.Min(PacketSize - 8, data.Length - nOffset)
            Dim bLast = nOffset + nLength = data.Length
            Dim nTotal = nLength + 8
            m_Stream.Write({4, CByte(If(bLast, 1, 0)), CByte(nTotal >> 8), CByte(nTotal And &HFF), 0, 0, CByte(nPacket And &HFF), 0}, 0, 8)
            m_Stream.Write(data, nOffset, nLength)
            nOffset += nLength
            nPacket += 1
        Loop Until nOffset = data.Length
        m_Stream.Flush()
    End Sub
End Class
