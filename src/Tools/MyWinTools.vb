Imports System.Configuration

Namespace Global.MyWinTools
    Public Class BaseComTools
        ''' <summary>
        ''' The folder path ending with "\", so that a file name can be appended to it.
        ''' </summary>
        Public Shared Function ChkPathFormat(ByVal parPath As String) As String
            If Right(parPath, 1) <> "\" Then parPath &= "\"
            Return parPath
        End Function
    End Class

    Public Class ConfigTool
        ''' <summary>
        ''' The appSetting parKey; Nothing when it is missing.
        ''' </summary>
        Public Shared Function GetAppSettingVal(ByVal parKey As String) As String
            Return ConfigurationManager.AppSettings(parKey)
        End Function
    End Class
End Namespace
