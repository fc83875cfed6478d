Imports System.Configuration
Imports System.Data.OleDb
Imports System.Data.SqlClient

Namespace Global.MyDBTools
    Public Class DBBaseTool
        Public Class ParameterCollection
            Inherits List(Of SqlParameter)
        End Class
    End Class

    Public Class DBSQLTool
        ''' <summary>
        ''' A new, closed connection on the connection string DBConnectionString.
        ''' </summary>
        Public Shared Function NewCn() As SqlConnection
            Return New SqlConnection(ConfigurationManager.ConnectionStrings("DBConnectionString").ConnectionString)
        End Function

        ''' <summary>
        ''' Runs the batch on a connection of its own and returns the rows it affected.
        ''' </summary>
        Public Shared Function GetDBExec(ByVal parSql As String, Optional ByVal parParams As DBBaseTool.ParameterCollection = Nothing) As Integer
            Using cn As SqlConnection = NewCn(), cmd As New SqlCommand(parSql, cn)
                If parParams IsNot Nothing Then cmd.Parameters.AddRange(parParams.ToArray())
                cn.Open()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Shared Function GetSqlParameter(ByVal parName As String, ByVal parValue As Object, ByVal parType As SqlDbType) As SqlParameter
            Dim objParam As New SqlParameter(parName, parType)
            objParam.Value = parValue
            Return objParam
        End Function
    End Class

    Public Class DBCreateTempDT
        Public Shared Function GetTempTableNameByDateTime(ByVal parInitTableName As String) As String
            Return parInitTableName & Format(Now, "yyyyMMddHHmmssfff")
        End Function

        ''' <summary>
        ''' Drops the table, on parCn and parTran when given, else on a connection of its own.
        ''' Throws when there is no such table.
        ''' </summary>
        Public Shared Sub DropSqlTempTable(ByVal parTableName As String, ByVal parCn As SqlConnection, ByVal parTran As SqlTransaction)
            If parCn Is Nothing Then
                DBSQLTool.GetDBExec("Drop Table " & parTableName)
            Else
                Using cmd As New SqlCommand("Drop Table " & parTableName, parCn, parTran)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        End Sub
    End Class

    Public Class DBOLETool
        ''' <summary>
        ''' The query's result on the open connection parCn. OLE DB queries here take no
        ''' parameters: parParams must be Nothing.
        ''' </summary>
        Public Shared Function GetDBTable(ByVal parSql As String, ByVal parParams As Object, ByVal parCn As OleDbConnection) As DataTable
            Dim dt As New DataTable
            Using dr = New OleDbCommand(parSql, parCn).ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        End Function
    End Class
End Namespace
