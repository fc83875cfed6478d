' Stand-in for the ACE OLE DB provider (Excel 12.0 and the text driver) and for the few
' System.Data.OleDb types this project calls, which Mono does not implement. Open reads the file
' (ExcelDataReader, or TextFieldParser for .csv/.txt) into an in-memory SQLite database, one
' table per sheet ("Sheet1$") or text file, every cell as text; queries then run there.
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports ExcelDataReader
Imports Microsoft.VisualBasic.FileIO
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbConnectionStringBuilder
        Inherits DbConnectionStringBuilder

        ' The keyword's value, "" when it is not set.
        Friend Function Value(ByVal strKey As String) As String
            Return If(ContainsKey(strKey), CStr(Me(strKey)), "")
        End Function

        Public Property DataSource As String
            Get
                Return Value("Data Source")
            End Get
            Set(ByVal value As String)
                Me("Data Source") = value
            End Set
        End Property

        Public Property Provider As String
            Get
                Return Value("Provider")
            End Get
            Set(ByVal value As String)
                Me("Provider") = value
            End Set
        End Property
    End Class

    Public NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
    End Class

    Public Class OleDbConnection
        Implements IDisposable

        Private ReadOnly objCNStr As New OleDbConnectionStringBuilder()
        Friend db As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            objCNStr.ConnectionString = connectionString
        End Sub

        Public Sub Open()
            ' Of Extended Properties only the Text prefix and HDR=NO are read; Provider, IMEX and
            ' the Excel version are ignored, and the whole file is loaded here at Open rather than
            ' read when queried.
            Dim strProps As String = objCNStr.Value("Extended Properties")
            Dim blnHdr As Boolean = Not Regex.IsMatch(strProps, "HDR\s*=\s*NO", RegexOptions.IgnoreCase)
            db = New SqliteConnection("Data Source=:memory:")
            db.Open()
            Try
                If strProps.StartsWith("Text", StringComparison.OrdinalIgnoreCase) Then
                    For Each strFile As String In Directory.GetFiles(objCNStr.DataSource)
                        If Not Regex.IsMatch(strFile, "\.(csv|txt)$", RegexOptions.IgnoreCase) Then Continue For
                        Dim rows As New List(Of Object())
                        Using tfp As New TextFieldParser(strFile)
                            tfp.SetDelimiters(",")
                            While Not tfp.EndOfData
                                rows.Add(tfp.ReadFields())
                            End While
                        End Using
                        AddTable(Path.GetFileName(strFile), rows, blnHdr)
                    Next
                Else
                    Using fs As FileStream = File.OpenRead(objCNStr.DataSource), rd As IExcelDataReader = ExcelReaderFactory.CreateReader(fs)
                        Do
                            Dim rows As New List(Of Object())
                            While rd.Read()
                                Dim vals(rd.FieldCount - 1) As Object
                                rd.GetValues(vals)
                                rows.Add(vals)
                            End While
                            AddTable(rd.Name & "$", rows, blnHdr)
                        Loop While rd.NextResult()
                    End Using
                End If
            Catch
                db.Dispose()
                Throw
            End Try
        End Sub

        Private Shared Function Quote(ByVal strName As String) As String
            Return """" & strName.Replace("""", """""") & """"
        End Function

        Private Shared Function CellText(ByVal objValue As Object) As Object
            Dim strValue As String = Convert.ToString(objValue, CultureInfo.InvariantCulture)
            Return If(strValue = "", DBNull.Value, strValue)
        End Function

        ' The first row names the columns (HDR=YES); a blank header, or HDR=NO, gives F1, F2, ...
        Private Sub AddTable(ByVal strTable As String, ByVal rows As List(Of Object()), ByVal blnHdr As Boolean)
            Dim intCols As Integer = Math.Max(1, rows.Select(Function(r) r.Length).DefaultIfEmpty(0).Max())
            Dim names As New List(Of String)
            For i As Integer = 0 To intCols - 1
                Dim objHead As Object = If(blnHdr AndAlso rows.Count > 0 AndAlso i < rows(0).Length, CellText(rows(0)(i)), DBNull.Value)
                names.Add(Quote(If(objHead Is DBNull.Value, "F" & (i + 1), CStr(objHead))))
            Next
            If blnHdr AndAlso rows.Count > 0 Then rows.RemoveAt(0)
            ' Every column is TEXT and every cell its invariant-culture string, blank as NULL, so
            ' readers get strings where the ACE Excel provider would type columns from their rows.
            Using cmd As New SqliteCommand("CREATE TABLE " & Quote(strTable) & " (" & String.Join(", ", names.Select(Function(n) n & " TEXT")) & ")", db)
                cmd.ExecuteNonQuery()
                cmd.CommandText = "INSERT INTO " & Quote(strTable) & " VALUES (" & String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")"
                For Each r As Object() In rows
                    cmd.Parameters.Clear()
                    For i As Integer = 0 To intCols - 1
                        cmd.Parameters.AddWithValue("@p" & i, If(i < r.Length, CellText(r(i)), DBNull.Value))
                    Next
                    cmd.ExecuteNonQuery()
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Only OleDbSchemaGuid.Tables: a row per sheet or text file with its TABLE_NAME.
        ''' </summary>
        Public Function GetOleDbSchemaTable(ByVal schema As Guid, ByVal restrictions As Object()) As DataTable
            Dim dt As New DataTable
            ' schema and restrictions are ignored and only TABLE_NAME comes back, where OLE DB
            ' gives TABLE_TYPE and the other schema columns and filters by restrictions.
            Using cmd As New SqliteCommand("SELECT name AS TABLE_NAME FROM sqlite_master WHERE type = 'table'", db)
                dt.Load(cmd.ExecuteReader())
            End Using
            Return dt
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If db IsNot Nothing Then db.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly strSql As String
        Private ReadOnly cn As OleDbConnection

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            strSql = cmdText
            cn = connection
        End Sub

        ' Jet SQL to SQLite: "Top 100 Percent" goes and Len becomes Length; the rest is SQLite already.
        Public Function ExecuteReader() As DbDataReader
            Dim strExec As String = Regex.Replace(strSql, "\bTop\s+100\s+Percent\b", "", RegexOptions.IgnoreCase)
            strExec = Regex.Replace(strExec, "\bLen\s*\(", "Length(", RegexOptions.IgnoreCase)
            Return New SqliteCommand(strExec, cn.db).ExecuteReader()
        End Function
    End Class
End Namespace
