' Stand-in for Microsoft SQL Server: a small TDS 7.4 server that speaks the part of the protocol
' SqlClient uses for this project (PRELOGIN without encryption, LOGIN7 accepting any login, SQL
' batches, sp_executesql, bulk load, reset of pooled connections) and hands the T-SQL on to
' SQLite (Sql.vb). Usage: mono SqlServerStub.exe <port> <database file> <schema script>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

Module Program
    Friend strDbFile As String

    Sub Main(ByVal args As String())
        strDbFile = args(1)
        If Not File.Exists(strDbFile) Then
            Using cn As SqliteConnection = Session.OpenDb(), cmd As New SqliteCommand(Session.Rewrite(File.ReadAllText(args(2))), cn)
                cmd.ExecuteNonQuery()
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim objSession As New Session(listener.AcceptTcpClient())
            Dim t As New Thread(AddressOf objSession.Run)
            t.IsBackground = True
            t.Start()
        Loop
    End Sub
End Module

Partial Class Session
    Private ReadOnly client As TcpClient
    Private ReadOnly ns As NetworkStream
    Private ReadOnly outBuf As New MemoryStream
    Private ReadOnly w As New BinaryWriter(outBuf)
    Private db As SqliteConnection

    Sub New(ByVal objClient As TcpClient)
        client = objClient
        ns = client.GetStream()
    End Sub

    Friend Shared Function OpenDb() As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=" & strDbFile & ";Default Timeout=30")
        cn.Open()
        Return cn
    End Function

    Sub Run()
        Try
            db = OpenDb()
            Do
                Dim bytType As Byte, bytStatus As Byte
                Dim payload As Byte() = ReadMessage(bytType, bytStatus)
                If payload Is Nothing Then Exit Do
                ' RESETCONNECTION: a pooled connection is reused; its temp tables go.
                If (bytStatus And 8) <> 0 Then
                    db.Dispose()
                    db = OpenDb()
                End If
                Dim r As New BinaryReader(New MemoryStream(payload))
                Select Case bytType
                    Case &H12 ' PRELOGIN: VERSION 11.0, ENCRYPTION = not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7: any login; collation Latin1_General_CI_AS, LOGINACK for TDS 7.4
                        Token(&HE3, Sub() w.Write(New Byte() {7, 5, 9, 4, &HD0, 0, &H34, 0}))
                        Token(&HAD, Sub()
                                        w.Write(New Byte() {1, &H74, 0, 0, 4})
                                        BVarchar("SqlServerStub")
                                        w.Write(New Byte() {11, 0, 0, 0})
                                    End Sub)
                        Done(&HFD, 0, 0)
                    Case 1 ' SQL batch
                        SkipHeaders(r)
                        Execute(Encoding.Unicode.GetString(r.ReadBytes(payload.Length)), New Dictionary(Of String, Object), &HFD)
                    Case 3
                        Rpc(r)
                    Case 7
                        BulkLoad(r)
                End Select
                ' A message of any other type, attention included, gets an empty reply here, where
                ' SQL Server acknowledges attention with a DONE token.
                Flush()
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine(ex)
        Finally
            client.Close()
            If db IsNot Nothing Then db.Dispose()
        End Try
    End Sub

    Private Function ReadFull(ByVal buf As Byte()) As Boolean
        Dim intRead As Integer = 0
        While intRead < buf.Length
            Dim n As Integer = ns.Read(buf, intRead, buf.Length - intRead)
            If n = 0 Then Return False
            intRead += n
        End While
        Return True
    End Function

    ' A message is one or more packets: 8-byte header (type, status, big-endian length, ...);
    ' status bit 1 marks the last packet.
    Private Function ReadMessage(ByRef bytType As Byte, ByRef bytStatus As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim head(7) As Byte
        Do
            If Not ReadFull(head) Then Return Nothing
            If ms.Length = 0 Then
                bytType = head(0)
                bytStatus = head(1)
            End If
            Dim body(head(2) * 256 + head(3) - 9) As Byte
            If Not ReadFull(body) Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (head(1) And 1) = 1 Then Return ms.ToArray()
        Loop
    End Function

    ' Sends the tokens written to outBuf as a reply message (packet type 4).
    Private Sub Flush()
        Dim data As Byte() = outBuf.ToArray()
        Dim intPos As Integer = 0
        Dim blnLast As Boolean
        outBuf.SetLength(0)
        Do
            Dim n As Integer = Math.Min(4088, data.Length - intPos)
            blnLast = intPos + n >= data.Length
            ' SPID is always 0 and packet ID always 1; SQL Server sends the session's real SPID
            ' and numbers a message's packets in turn.
            Dim head As Byte() = {4, If(blnLast, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0}
            ns.Write(head, 0, 8)
            ns.Write(data, intPos, n)
            intPos += n
        Loop Until blnLast
    End Sub

    Private Shared Sub SkipHeaders(ByVal r As BinaryReader)
        r.ReadBytes(r.ReadInt32() - 4)
    End Sub

    Private Sub BVarchar(ByVal s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ' A token whose body starts with its length (USHORT).
    Private Sub Token(ByVal bytToken As Byte, ByVal body As Action)
        w.Write(bytToken)
        Dim lngAt As Long = outBuf.Position
        w.Write(CUShort(0))
        body()
        Dim lngEnd As Long = outBuf.Position
        outBuf.Position = lngAt
        w.Write(CUShort(lngEnd - lngAt - 2))
        outBuf.Position = lngEnd
    End Sub

    ' DONE (&HFD) or DONEPROC (&HFE); status 1 = more follows, 2 = error, &H10 = count is valid.
    Private Sub Done(ByVal bytToken As Byte, ByVal intStatus As Integer, ByVal lngRows As Long)
        w.Write(bytToken)
        w.Write(CUShort(intStatus))
        w.Write(CUShort(0))
        w.Write(lngRows)
    End Sub

    Private Sub SendError(ByVal strMsg As String)
        Token(&HAA, Sub()
                        w.Write(50000)
                        w.Write(New Byte() {1, 16})
                        w.Write(CUShort(strMsg.Length))
                        w.Write(Encoding.Unicode.GetBytes(strMsg))
                        BVarchar("SqlServerStub")
                        BVarchar("")
                        w.Write(1)
                    End Sub)
    End Sub

    ' COLMETADATA, ROW tokens and DONE. A column is INTN (bigint) or NVARCHAR(4000).
    Private Sub SendResult(ByVal names As String(), ByVal isInt As Boolean(), ByVal rows As List(Of Object()))
        w.Write(CByte(&H81))
        w.Write(CUShort(names.Length))
        For i As Integer = 0 To names.Length - 1
            w.Write(0)
            w.Write(CUShort(1))
            w.Write(If(isInt(i), New Byte() {&H26, 8}, New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}))
            BVarchar(names(i))
        Next
        For Each row As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To names.Length - 1
                If row(i) Is DBNull.Value Then
                    w.Write(If(isInt(i), New Byte() {0}, New Byte() {&HFF, &HFF}))
                ElseIf isInt(i) Then
                    w.Write(CByte(8))
                    w.Write(CLng(row(i)))
                Else
                    ' DateTime values go out as text in yyyy-MM-dd HH:mm:ss.fff and non-integer
                    ' numbers as invariant strings, so the client reads strings where SQL Server
                    ' would send datetime or float columns.
                    Dim b As Byte() = Encoding.Unicode.GetBytes(If(TypeOf row(i) Is DateTime, Format(row(i), "yyyy-MM-dd HH:mm:ss.fff"), Convert.ToString(row(i), Globalization.CultureInfo.InvariantCulture)))
                    w.Write(CUShort(b.Length))
                    w.Write(b)
                End If
            Next
        Next
        Done(&HFD, &H11, rows.Count)
    End Sub

    ' TYPE_INFO of the types SqlClient sends here: {type, max length}.
    Private Shared Function ReadTypeInfo(ByVal r As BinaryReader) As Integer()
        Dim intType As Integer = r.ReadByte()
        Select Case intType
            Case &H6F ' DATETIMN
                Return {intType, r.ReadByte()}
            Case &HE7, &HEF ' NVARCHAR, NCHAR
                Dim intLen As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Return {intType, intLen}
            Case &H63 ' NTEXT
                Dim intLen As Integer = r.ReadInt32()
                r.ReadBytes(5)
                Return {intType, intLen}
        End Select
        ' Other types, such as int or bit, are refused, unlike SQL Server; in an RPC this reaches
        ' Run and closes the connection, in a bulk load it comes back as an error.
        Throw New NotSupportedException("TDS type 0x" & Hex(intType) & " is not supported by this stand-in.")
    End Function

    Private Shared Function ReadValue(ByVal r As BinaryReader, ByVal typeInfo As Integer()) As Object
        Dim intLen As Long
        Select Case typeInfo(0)
            Case &H6F ' days since 1900-01-01, then 1/300 seconds
                If r.ReadByte() = 0 Then Return DBNull.Value
                Return New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddTicks(CLng(r.ReadUInt32()) * 100000 \ 3)
            Case &H63
                intLen = r.ReadInt32()
            Case Else
                If typeInfo(1) = &HFFFF Then ' (max): PLP chunks, ended by a chunk of length 0
                    If r.ReadInt64() = -1 Then Return DBNull.Value
                    Dim ms As New MemoryStream
                    Do
                        Dim intChunk As Integer = r.ReadInt32()
                        If intChunk = 0 Then Return Encoding.Unicode.GetString(ms.ToArray())
                        ms.Write(r.ReadBytes(intChunk), 0, intChunk)
                    Loop
                End If
                intLen = r.ReadUInt16()
                If intLen = &HFFFF Then intLen = -1
        End Select
        Return If(intLen < 0, DBNull.Value, Encoding.Unicode.GetString(r.ReadBytes(intLen)))
    End Function

    ' sp_executesql: the statement, the parameter declarations, then the named parameters.
    Private Sub Rpc(ByVal r As BinaryReader)
        SkipHeaders(r)
        Dim intNameLen As Integer = r.ReadUInt16()
        ' The procedure name or ID and the option flags are skipped unread, so every RPC is run as
        ' sp_executesql, whatever procedure SqlClient names.
        r.ReadBytes(If(intNameLen = &HFFFF, 2, intNameLen * 2) + 2)
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim strName As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(strName, ReadValue(r, ReadTypeInfo(r))))
        End While
        Execute(CStr(values(0).Value), values.Skip(2).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value), &HFE)
    End Sub
End Class
