Imports System.Data.Common
Imports System.Data.OleDb
Imports System.IO

Namespace Global.MyFileEngineFun
    Public Class EnumFun
        ''' <summary>
        ''' DetectVersion: decided by the file's extension. Xlsx stands for both .xls and .xlsx.
        ''' </summary>
        Public Enum FileExtensionType
            DetectVersion
            Xlsx
            Csv
            Txt
        End Enum
    End Class

    Public Class FileBaseFun
        ''' <summary>
        ''' The extension without its dot, in lower case ("" when there is none).
        ''' </summary>
        Public Shared Function GetExtensionStr(ByVal parFileName As String) As String
            Return Path.GetExtension(parFileName).TrimStart("."c).ToLower()
        End Function

        Public Shared Function GetEnumFileExtensionType(ByVal parFileName As String) As EnumFun.FileExtensionType
            Select Case GetExtensionStr(parFileName)
                Case "xls", "xlsx"
                    Return EnumFun.FileExtensionType.Xlsx
                Case "csv"
                    Return EnumFun.FileExtensionType.Csv
                Case "txt"
                    Return EnumFun.FileExtensionType.Txt
            End Select
            Return EnumFun.FileExtensionType.DetectVersion
        End Function

        ''' <summary>
        ''' A table whose first column holds the names of the file's tables: the sheets
        ''' ("Sheet1$"), or for a text file its own name.
        ''' </summary>
        Public Shared Function GeAllTableName(ByVal parCn As OleDbConnection, ByVal parFileName As String, ByVal parType As EnumFun.FileExtensionType) As DataTable
            If parType = EnumFun.FileExtensionType.Csv OrElse parType = EnumFun.FileExtensionType.Txt Then
                Dim dt As New DataTable
                dt.Columns.Add("TABLE_NAME")
                dt.Rows.Add(Path.GetFileName(parFileName))
                Return dt
            End If
            Return parCn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, Nothing).DefaultView.ToTable(False, "TABLE_NAME")
        End Function
    End Class

    Public Class FileCnFun
        ''' <summary>
        ''' An open connection on the file: the Excel provider on parFolder &amp; parFileName, or
        ''' the text driver on parFolder for .csv and .txt.
        ''' </summary>
        Public Shared Function GetFileCn(ByVal parFolder As String, ByVal parFileName As String, ByVal parType As EnumFun.FileExtensionType, ByVal parHDR As Boolean) As OleDbConnection
            Dim objCNStr As New OleDbConnectionStringBuilder()
            Dim cn As OleDbConnection
            If parType = EnumFun.FileExtensionType.DetectVersion Then parType = FileBaseFun.GetEnumFileExtensionType(parFileName)
            objCNStr.Provider = "Microsoft.Ace.OLEDB.12.0"
            If parType = EnumFun.FileExtensionType.Csv OrElse parType = EnumFun.FileExtensionType.Txt Then
                objCNStr.DataSource = parFolder
                objCNStr.Add("Extended Properties", "Text; HDR=" & If(parHDR, "YES", "NO") & "; FMT=Delimited")
            Else
                objCNStr.DataSource = parFolder & parFileName
                objCNStr.Add("Extended Properties", "Excel 12.0; HDR=" & If(parHDR, "YES", "NO") & "; IMEX=1")
            End If
            cn = New OleDbConnection(objCNStr.ConnectionString)
            cn.Open()
            Return cn
        End Function

        Public Shared Function GetFileDataReader(ByVal parSql As String, ByVal parCn As OleDbConnection) As DbDataReader
            Return New OleDbCommand(parSql, parCn).ExecuteReader()
        End Function
    End Class
End Namespace
