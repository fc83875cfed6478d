' Stand-in for Microsoft SQL Server: runs the T-SQL this project sends on SQLite, after the
' fewest rewrites that give it SQL Server's meaning, and answers SqlBulkCopy.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Partial Class Session
    Private strBulkTable As String

    Private Shared ReadOnly rewrites As String(,) = {
        {"\[dbo\]\.", ""},
        {"\[?int\]?\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)", "INTEGER"},
        {"\bNULL\s+CONSTRAINT\b", "NULL, CONSTRAINT"},
        {"\bCLUSTERED\b|\bON\s+\[PRIMARY\]", ""},
        {"\bIsNull\s*\(", "IfNull("},
        {"\bSELECT\b([^;]*?)\bINTO\s+#(\w+)", "CREATE TEMP TABLE $2 AS SELECT$1"},
        {"\bUPDATE\s+(\w+)\s+SET\s+([^;]*?)\s+FROM\s+([^;]*?)\s+JOIN\s+\1\s+(\w+)\s+On\s+", "UPDATE $1 AS $4 SET $2 FROM $3 WHERE "},
        {"#(\w+)", "$1"}}

    ' T-SQL to SQLite: no [dbo]., IDENTITY is a rowid column, a constraint after a column is one
    ' of the table, IsNull is IfNull, SELECT ... INTO #t makes a temp table, and UPDATE t ... FROM
    ' x JOIN t a On ... updates t itself.
    Friend Shared Function Rewrite(ByVal strSql As String) As String
        For i As Integer = 0 To rewrites.GetUpperBound(0)
            strSql = Regex.Replace(strSql, rewrites(i, 0), rewrites(i, 1), RegexOptions.IgnoreCase)
        Next
        Return strSql
    End Function

    Private Shared Function Quote(ByVal strName As String) As String
        Return """" & strName.Replace("""", """""") & """"
    End Function

    Private Shared Function Unbracket(ByVal strName As String) As String
        Return strName.Trim().Split("."c).Last().Trim("["c, "]"c)
    End Function

    ' A batch runs whole or not at all: it runs in a transaction that a failure rolls back, and
    ' the reply then carries the error instead of any result.
    Private Sub Execute(ByVal strSql As String, ByVal params As Dictionary(Of String, Object), ByVal bytDone As Byte)
        Dim lngStart As Long = outBuf.Position
        Dim lngRows As Long = 0
        Dim m As Match = Regex.Match(strSql, "SET FMTONLY ON\s+select \* from (.+?)\s+SET FMTONLY OFF", RegexOptions.IgnoreCase)
        Dim mBulk As Match = Regex.Match(strSql, "^\s*insert\s+bulk\s+(\S+)", RegexOptions.IgnoreCase)
        Try
            If m.Success Then
                SendTableMeta(Unbracket(m.Groups(1).Value))
            ElseIf mBulk.Success Then
                strBulkTable = Unbracket(mBulk.Groups(1).Value)
            Else
                Using tran As SqliteTransaction = db.BeginTransaction(), cmd As New SqliteCommand(Rewrite(strSql), db, tran)
                    For Each kv As KeyValuePair(Of String, Object) In params
                        cmd.Parameters.AddWithValue(kv.Key, kv.Value)
                    Next
                    Using rd As SqliteDataReader = cmd.ExecuteReader()
                        Do
                            If rd.FieldCount > 0 Then SendReader(rd)
                        Loop While rd.NextResult()
                        lngRows = Math.Max(0, rd.RecordsAffected)
                    End Using
                    tran.Commit()
                End Using
            End If
            Done(bytDone, &H10, lngRows)
        Catch ex As Exception
            outBuf.SetLength(lngStart)
            SendError(ex.Message)
            Done(bytDone, 2, 0)
        End Try
    End Sub

    Private Sub SendReader(ByVal rd As SqliteDataReader)
        Dim rows As New List(Of Object())
        Dim names(rd.FieldCount - 1) As String
        Dim isInt(rd.FieldCount - 1) As Boolean
        While rd.Read()
            Dim vals(rd.FieldCount - 1) As Object
            rd.GetValues(vals)
            rows.Add(vals)
        End While
        For i As Integer = 0 To names.Length - 1
            Dim intCol As Integer = i
            names(i) = rd.GetName(i)
            isInt(i) = rows.All(Function(r) r(intCol) Is DBNull.Value OrElse TypeOf r(intCol) Is Long OrElse TypeOf r(intCol) Is Integer) AndAlso
                       (rows.Any(Function(r) r(intCol) IsNot DBNull.Value) OrElse rd.GetDataTypeName(i).ToUpper().Contains("INT"))
        Next
        SendResult(names, isInt, rows)
    End Sub

    ' SqlBulkCopy's first query: @@trancount, the table's columns without rows, and a row per
    ' column for sp_tablecollations_100 (no collation named).
    Private Sub SendTableMeta(ByVal strTable As String)
        Dim cols As New List(Of Object())
        Using cmd As New SqliteCommand("SELECT name, type FROM pragma_table_info(@table)", db)
            cmd.Parameters.AddWithValue("@table", strTable)
            Using rd As SqliteDataReader = cmd.ExecuteReader()
                While rd.Read()
                    cols.Add(New Object() {rd.GetString(0), rd.GetString(1).ToUpper().Contains("INT")})
                End While
            End Using
        End Using
        If cols.Count = 0 Then Throw New Exception("Invalid object name '" & strTable & "'.")
        SendResult({""}, {True}, New List(Of Object()) From {New Object() {0L}})
        SendResult(cols.Select(Function(c) CStr(c(0))).ToArray(), cols.Select(Function(c) CBool(c(1))).ToArray(), New List(Of Object()))
        SendResult({"colid", "name", "tds_collation_100", "collation_name"}, {True, False, False, False},
                   cols.Select(Function(c, i) New Object() {CLng(i + 1), c(0), DBNull.Value, DBNull.Value}).ToList())
    End Sub

    ' Bulk load into the table of the last "insert bulk": COLMETADATA, then ROW tokens up to DONE.
    Private Sub BulkLoad(ByVal r As BinaryReader)
        Dim lngRows As Long = 0
        Try
            r.ReadByte()
            Dim cols As Integer()() = New Integer(r.ReadUInt16() - 1)() {}
            Dim names(cols.Length - 1) As String
            For i As Integer = 0 To cols.Length - 1
                r.ReadBytes(6)
                cols(i) = ReadTypeInfo(r)
                names(i) = Quote(Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)))
            Next
            Using tran As SqliteTransaction = db.BeginTransaction(), cmd As New SqliteCommand("INSERT INTO " & Quote(strBulkTable) & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")", db, tran)
                While r.ReadByte() = &HD1
                    cmd.Parameters.Clear()
                    For i As Integer = 0 To cols.Length - 1
                        cmd.Parameters.AddWithValue("@p" & i, ReadValue(r, cols(i)))
                    Next
                    lngRows += cmd.ExecuteNonQuery()
                End While
                tran.Commit()
            End Using
            Done(&HFD, &H10, lngRows)
        Catch ex As Exception
            SendError(ex.Message)
            Done(&HFD, 2, 0)
        End Try
    End Sub
End Class
