' Takes an uploaded Excel workbook, saves it under a generated name in the upload folder, and
' rebuilds the payee tables from its contents. btnUpload_Click lists the workbook's sheets into
' ddl_WorkSheet and reads the selected sheet. SqlBulkCopyDataV2 then creates a new SQL table,
' sizing its varchar columns from a max-length query built by GetFieldDataMaxLen and GetSelectTxt,
' and bulk-copies the sheet rows into it. InsertDataFromTempData empties basPayName and basPayBank
' and refills them from that table, and UpdateBasPayNameDepCode then remaps department codes. The
' saved server path is passed between methods through lbFilePath.Text, so it must be set before
' GetRawDataDT runs.
Imports System.Data
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports MyWebTools.DDLTools
Imports MyWebTools
Imports MyWebTools.WebMsgBox
Imports MyWinTools
Imports MyWinTools.BaseComTools
Imports MyDBTools.DBOLETool
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
Imports MyFileEngineFun
Imports MyFileEngineFun.FileCnFun
Imports MySessionTools
Imports MyDBTools


Partial Class FrmUpdatePayName
    Inherits MyCoreTools.MyBasePage
    ''' <summary>
    ''' Name prefix passed to SqlBulkCopyDataV2 as parInitTempTableName; CreateExcelDataTempTable
    ''' turns it into the real table name through GetTempTableNameByDateTime.
    ''' </summary>
    Dim strDefInitTableName As String = "ZExcelData"
    ''' <summary>
    ''' These flags are properties of MyCoreTools.MyBasePage and are set during Init, so they are in
    ''' place before Page_Load and the button handler run.
    ''' </summary>
    Private Sub FrmUpdatePayName_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.CheckAuthentication = True
        Me.CheckSession = True
        Me.AddMetaNoCache = True
    End Sub

    ''' <summary>
    ''' Nothing happens on first load; all import work is driven by btnUpload_Click.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Me.IsPostBack = False Then
        End If
    End Sub

    Protected Sub btnUpload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpload.Click
        Dim cnExcel As OleDbConnection
        Dim strClientFullFile As String
        Dim strSaveFileName As String
        Dim strUpLoadSaveFolder As String  '上傳檔案存放之資料夾
        Dim strExtenName As String  '副檔名
        Dim strTempTableName As String
        Dim strFileName As String
        Dim strFolder As String
        Dim strFileStem As String
        Dim errmsg As String
        Dim dtExcel As DataTable
        Dim strExcelTableName As String

        ' Appending "" turns a missing setting (Nothing) into an empty string, so the next check
        ' covers both a missing and a blank DefUploadFolder.
        strUpLoadSaveFolder = ConfigTool.GetAppSettingVal("DefUploadFolder") & ""
        If strUpLoadSaveFolder = "" Then
            ' The default folder sits under the current page's directory and already ends with a
            ' backslash.
            strUpLoadSaveFolder = Server.MapPath(".") & "\UploadFiles\"
        Else
            ' A configured value is treated as a virtual path and mapped to a physical folder.
            strUpLoadSaveFolder = Server.MapPath(strUpLoadSaveFolder)
        End If
        ' The folder is later joined directly to the file name, so it has to end with a separator.
        strUpLoadSaveFolder = ChkPathFormat(strUpLoadSaveFolder)
        ' Creating the folder on demand keeps the SaveAs call below from failing on the first
        ' upload.
        If Not Directory.Exists(strUpLoadSaveFolder) Then
            Directory.CreateDirectory(strUpLoadSaveFolder)
        End If

        strClientFullFile = fuFile.PostedFile.FileName
        ' Splits the client path, e.g. "C:\a\b.xlsx": strFileName = "b.xlsx", strFolder =
        ' "C:\a\", strExtenName = "xlsx", strFileStem = "b." (the dot stays).
        strFileName = strClientFullFile.Split("\"c)(UBound(strClientFullFile.Split("\"c)))
        strFolder = Left(strClientFullFile, Len(strClientFullFile) - Len(strFileName))
        strExtenName = strFileName.Split("."c)(UBound(strFileName.Split("."c)))
        strFileStem = Left(strFileName, Len(strFileName) - Len(strExtenName))
        ' Comparing a String to Nothing with = treats Nothing as "", so this fires when the stem
        ' is empty: no file chosen gives FileName "", hence stem "". A name without a dot such as
        ' "abc" also gives extension "abc" and stem "", and takes this branch.
        If strFileStem = Nothing Then
            errmsg = "您尚未指定上傳檔案。"
            WebMsgBox.Show(errmsg)
        Else
            ' CheckFileExtension returns the literal "OK" on success, or the message to show
            ' otherwise.
            errmsg = CheckFileExtension(strFileName)
            If errmsg <> "OK" Then
                WebMsgBox.Show(errmsg)
            Else
                ' The new GUID keeps two uploads that share a client file name from overwriting
                ' each other. The client's extension is kept so the file type can still be
                ' detected from the saved name.
                strSaveFileName = Format(Today, "yyyyMMdd-HHmmss") & "-" & Guid.NewGuid().ToString() & "." & strExtenName
                fuFile.PostedFile.SaveAs(strUpLoadSaveFolder & strSaveFileName)

                ' GetRawDataDT reads the saved path back from this label, so it must be assigned
                ' before that call.
                lbFilePath.Text = strUpLoadSaveFolder & strSaveFileName
                ' Re-splits the server path so that strFolder ends with "\" as GetAllTableName
                ' expects.
                strFileName = lbFilePath.Text.Split("\"c)(UBound(lbFilePath.Text.Split("\"c)))
                strFolder = Left(lbFilePath.Text, Len(lbFilePath.Text) - Len(strFileName))

                '------------取得所有頁籤名稱------------
                Dim dt As DataTable

                ' If listing the sheets fails, the message shows folder, saved name and error
                ' text, and dt stays Nothing.
                Try
                    dt = GetAllTableName(strFolder, strSaveFileName)
                Catch ex As Exception
                    MyWebTools.WebMsgBox.Show(strFolder & ";" & strSaveFileName & ";" & ex.Message)
                End Try

                ' GetSelectSql takes its FROM target from ddl_WorkSheet.SelectedValue, so the
                ' sheet list must be bound before GetRawDataDT is called.
                MyWebTools.DDLTools.BindData(ddl_WorkSheet, dt, Nothing, Nothing, False, False)
                ' An empty sheet list stops the import before any database table is dropped or
                ' written.
                If ddl_WorkSheet.Items.Count = 0 Then
                    MyWebTools.WebMsgBox.Show("檔案格式不正確或是找不到頁籤。")
                    Return
                End If

                ' Reads every row of the sheet selected in ddl_WorkSheet from the saved file,
                ' through GetSelectSql and its own connection.
                dtExcel = GetRawDataDT()

                strTempTableName = "ZEmpData"

                ' Errors are swallowed, so a ZEmpData table that does not exist does not stop the
                ' import.
                Try
                    DBCreateTempDT.DropSqlTempTable(strTempTableName, Nothing, Nothing)
                Catch ex As Exception

                End Try

                Dim objCNStr As OleDbConnectionStringBuilder

                ' HDR=YES makes the first sheet row the column names, and IMEX=1 has the ACE
                ' provider read mixed-type columns as text.
                objCNStr = New OleDbConnectionStringBuilder()
                objCNStr.DataSource = strFolder & strFileName
                objCNStr.Provider = "Microsoft.Ace.OLEDB.12.0"
                objCNStr.Add("Extended Properties", "Excel 12.0; HDR=YES; IMEX=1")

                ' If the ACE provider cannot open the file, GetFileCn is tried with version
                ' detection. SqlBulkCopyDataV2 disposes whichever connection results.
                Try
                    cnExcel = New OleDbConnection(objCNStr.ConnectionString)
                    cnExcel.Open()
                Catch ex As Exception
                    cnExcel = MyFileEngineFun.FileCnFun.GetFileCn(strFolder, strFileName, EnumFun.FileExtensionType.DetectVersion, True)
                End Try

                '--將EXCEL所有頁簽匯入SQL--
                strExcelTableName = SqlBulkCopyDataV2(lbFilePath.Text, Nothing, Nothing, Nothing, strDefInitTableName, cnExcel, Nothing)
                '--將EXCEL所有頁簽匯入SQL End--

                InsertDataFromTempData(strExcelTableName, Me.CBNoPostCode.Checked)
                ' Runs after the insert because it updates basPayName rows the insert just wrote.
                ' InsertDataFromTempData catches its own errors, so this line runs even when the
                ' insert failed.
                UpdateBasPayNameDepCode()

            End If
        End If



    End Sub

    ''' <summary>
    ''' Builds a zero-row query to get the column names, measures each column's longest value,
    ''' creates a sized SQL table and streams all rows into it with SqlBulkCopy. It returns the new
    ''' table's name. Both connections are disposed in Finally, including ones supplied by the
    ''' caller.
    ''' </summary>
    Public Function SqlBulkCopyDataV2(ByVal parFullFilePath As String, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing _
                                            , Optional ByVal parInitTempTableName As String = "ExcelData", Optional ByVal ExcelCn As OleDb.OleDbConnection = Nothing, Optional ByVal objSqlCn As SqlClient.SqlConnection = Nothing) As String
        Dim drExcel As DbDataReader
        Dim strTempTable As String
        Dim strFileName As String
        Dim strFolder As String
        Dim strSelectTxt As String
        Dim EnumFileType As EnumFun.FileExtensionType
        Dim dtSheetName As DataTable
        Dim strExecSql As String
        Dim Mysheet As DataTable
        Dim strTargetTableName As String

        '整理成可以直接用的檔案名稱
        strFileName = Split(parFullFilePath, "\")(UBound(Split(parFullFilePath, "\")))
        ' strFolder keeps the trailing "\" from the path.
        strFolder = Left(parFullFilePath, Len(parFullFilePath) - Len(strFileName))

        '------------開啟檔案最基本的設定------------
        If ExcelCn Is Nothing Then
            ' A connection is opened here only when the caller supplied none.
            ExcelCn = MyFileEngineFun.FileCnFun.GetFileCn(strFolder, strFileName, EnumFun.FileExtensionType.DetectVersion, True)
        End If

        ' For CSV, TXT and every type other than Xlsx, the file name itself is the table named in
        ' the FROM clause.
        strTargetTableName = strFileName
        EnumFileType = MyFileEngineFun.FileBaseFun.GetEnumFileExtensionType(strFileName)

        If EnumFileType = EnumFun.FileExtensionType.Csv Or EnumFileType = EnumFun.FileExtensionType.Txt Then
            strTargetTableName = strFileName
        ElseIf EnumFileType = EnumFun.FileExtensionType.Xlsx Then
            ' Uses the first listed sheet. If none is listed, the file name stays as the table
            ' name.
            dtSheetName = MyFileEngineFun.FileBaseFun.GeAllTableName(ExcelCn, strFileName, EnumFileType)
            If dtSheetName.Rows.Count > 0 Then
                strTargetTableName = dtSheetName.Rows(0)(0)
            End If
        End If
        ' "And 1=2" makes the WHERE false, so the query returns the column set with no rows. With
        ' parWhereTxt Nothing, "" & Nothing is "" and the text becomes " Select Top 100 Percent *
        ' From [Sheet1$] Where 1=1  And 1=2  Order By  1 ".
        strSelectTxt = GetSelectTxt(strTargetTableName, parSelectTxt, "" & parWhereTxt & " And 1=2 ", parOrderTxt)
        Try
            '------------先取得資料欄位名稱------------
            Mysheet = MyDBTools.DBOLETool.GetDBTable(strSelectTxt, Nothing, ExcelCn)

            '------------取得欄位資料最大長度------------
            strExecSql = GetFieldDataMaxLen(Mysheet, strTargetTableName, parSelectTxt, parWhereTxt, parOrderTxt)
            ' The aggregate query returns exactly one row holding each column's longest value, which
            ' CreateExcelDataTempTable reads as Rows(0).
            Mysheet = MyDBTools.DBOLETool.GetDBTable(strExecSql, Nothing, ExcelCn)
            '------------取得欄位資料最大長度End------------

            strTempTable = CreateExcelDataTempTable(Mysheet, parInitTempTableName)
            ' Same query without the 1=2 guard, so the reader returns every row.
            strSelectTxt = GetSelectTxt(strTargetTableName, parSelectTxt, parWhereTxt, parOrderTxt)
            drExcel = MyFileEngineFun.FileCnFun.GetFileDataReader(strSelectTxt, ExcelCn)
            ' A caller's SqlConnection is reused; it must arrive closed, because Open on an
            ' already open SqlConnection throws.
            If objSqlCn Is Nothing Then objSqlCn = MyDBTools.DBSQLTool.NewCn()

            objSqlCn.Open()
            Dim sbc = New SqlClient.SqlBulkCopy(objSqlCn)
            sbc.DestinationTableName = strTempTable
            ' The mapped names are the max-length query's aliases, which match both the sheet
            ' headers and the created table's columns. DataNo (identity) and ImportFlag are left
            ' unmapped, so the server numbers the rows and ImportFlag stays NULL.
            For Each col As DataColumn In Mysheet.Columns
                '---說明 若在資料檔中有欄位名稱則ColumnName會帶入欄位名稱----
                sbc.ColumnMappings.Add(col.ColumnName, col.ColumnName)
            Next
            sbc.WriteToServer(drExcel)

            Return strTempTable
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on success and on error, so the reader and both connections are always
            ' released; an early error leaves the reader or the SQL connection unset.
            If drExcel IsNot Nothing Then drExcel.Close()
            ExcelCn.Dispose()
            If objSqlCn IsNot Nothing Then objSqlCn.Dispose()

        End Try


    End Function

    ''' <summary>
    ''' Builds "Select … From [table] Where 1=1 … Order By …". The constant 1=1 lets parWhereTxt
    ''' start with "And", and "Order By 1" sorts by the first column when no order is given.
    ''' </summary>
    Private Shared Function GetSelectTxt(ByVal parTableName As String, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strTmp1 As String

        If Not parSelectTxt = Nothing Then
            strTmp1 = parSelectTxt
        Else
            strTmp1 = " Select Top 100 Percent * "
        End If

        strTmp1 &= " From [" & parTableName & "] " & vbNewLine
        strTmp1 &= " Where 1=1 "
        If Not parWhereTxt = Nothing Then
            strTmp1 = strTmp1 & parWhereTxt
        End If

        strTmp1 &= " Order By "
        If Not parOrderTxt = Nothing Then
            strTmp1 = strTmp1 & parOrderTxt
        Else
            strTmp1 = strTmp1 & " 1 "
        End If

        Return strTmp1
    End Function

    ''' <summary>
    ''' parDT must be the one-row max-length result from GetFieldDataMaxLen, since each column's
    ''' width is read from Rows(0). Returns the generated table name.
    ''' </summary>
    Private Shared Function CreateExcelDataTempTable(ByVal parDT As DataTable, Optional ByVal parInitTableName As String = "ExcelData") As String
        Dim intLen As Integer
        Dim strExec As New StringBuilder
        Dim strTableName As String
        Dim dc As DataColumn

        ' A Nothing or empty prefix falls back to "ExcelData".
        If parInitTableName & "" = "" Then parInitTableName = "ExcelData"
        strTableName = MyDBTools.DBCreateTempDT.GetTempTableNameByDateTime(parInitTableName)

        strExec.Append("Create Table [dbo].[" & strTableName & "](" & vbNewLine)
        strExec.Append("      [DataNo] [int] IDENTITY(1,1) NOT NULL" & vbNewLine)
        intLen = 0
        For Each dc In parDT.Columns
            ' The width is doubled, e.g. a longest value of 37 characters gives varchar(74). A
            ' NULL or non-numeric length makes Val return 0, which becomes 100.
            intLen = CInt(Val(parDT.Rows(0)(dc.ColumnName) & "") * 2)
            If intLen = 0 Then intLen = 100
            ' Doubling "]" escapes it inside a bracketed identifier, so a header a]b becomes
            ' [a]]b].
            strExec.Append("      , [" & Replace(dc.ColumnName, "]", "]]") & "] [varchar](" & intLen & ") NULL" & vbNewLine)
        Next
        ' ImportFlag is an extra column outside the sheet; DataNo is the clustered primary key.
        strExec.Append("      , [ImportFlag] [varchar](1) NULL" & vbNewLine)
        strExec.Append("CONSTRAINT [PK_" & strTableName & "] PRIMARY KEY CLUSTERED " & vbNewLine)
        strExec.Append("  (" & vbNewLine)
        strExec.Append("      [DataNo] Asc" & vbNewLine)
        strExec.Append("  )" & vbNewLine)
        strExec.Append(") ON [PRIMARY]" & vbNewLine)

        Try
            MyDBTools.DBSQLTool.GetDBExec(strExec.ToString)
            Return strTableName
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Emits one Max(Len(...)) per column, aliased back to the column name, over the row query
    ''' wrapped as derived table DS. For columns pno and pname the result is "Max(Len([pno])) As
    ''' [pno], Max(Len([pname])) As [pname]".
    ''' </summary>
    Private Shared Function GetFieldDataMaxLen(ByVal parDT As DataTable, ByVal parTableName As String, ByVal parSelectTxt As String, ByVal parWhereTxt As String, _
                                               ByVal parOrderTxt As String) As String

        Dim strTmp1 As New StringBuilder
        Dim strtmp2 As String
        Dim dc As DataColumn

        For Each dc In parDT.Columns
            ' An empty builder compares equal to Nothing, so a comma goes before every column
            ' except the first.
            If Not strTmp1.ToString = Nothing Then strTmp1.Append(", ")
            strTmp1.Append("Max(Len([" & Replace(dc.ColumnName, "]", "]]") & "])) As [" & Replace(dc.ColumnName, "]", "]]") & "]" & vbNewLine)
        Next

        strtmp2 = " Select " & vbNewLine & strTmp1.ToString & vbNewLine

        strtmp2 &= "   From ( " & vbNewLine
        strtmp2 &= GetSelectTxt(parTableName, parSelectTxt, parWhereTxt, parOrderTxt)
        strtmp2 &= "   ) DS "


        Return strtmp2
    End Function

    ''' <summary>
    ''' 更新員工匯款資料檔的部門代碼
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateBasPayNameDepCode()
        ' Collects distinct employee/department pairs from vw_TrlData whose department maps to an
        ' actDepCode into #MyTempTable, then copies that code into basPayName.dptCode by payCode.
        ' Both statements go in one batch so the update runs in the session that owns the temp
        ' table.
        Dim strExec As New StringBuilder

        With strExec
            .AppendLine("")
            .AppendLine("Select DISTINCT")
            .AppendLine(vbTab & "T.員工代碼, T.部門代碼, E.actDepCode")
            .AppendLine("INTO #MyTempTable")
            .AppendLine("FROM vw_TrlData T ")
            .AppendLine(vbTab & "JOIN codExchangeDepCode E On T.部門代碼 =E.excDepCode")
            ' Excludes NULL and empty mapped codes, so dptCode is never overwritten with a blank.
            .AppendLine("WHERE IsNull(E.actDepCode,'')<>''")
            .AppendLine(";")
            .AppendLine("UPDATE basPayName")
            .AppendLine(vbTab & "SET dptCode=actDepCode")
            .AppendLine("FROM #MyTempTable T JOIN basPayName PN On T.員工代碼=PN.payCode")

            MyDBTools.DBSQLTool.GetDBExec(.ToString)
        End With
    End Sub

    ''' <summary>
    ''' Sends one batch that empties basPayName and basPayBank and refills both from the imported
    ''' table. Afterwards the two tables hold only the rows from this file.
    ''' </summary>
    Private Sub InsertDataFromTempData(ByVal parTempTableName As String, ByVal parFilterNoPostCode As Boolean)
        Dim objParams As DBBaseTool.ParameterCollection
        Dim strNow As String
        Dim strExec As New StringBuilder

        ' The formatted text is sent as a DateTime parameter, so every row of this import gets the
        ' same timestamp.
        strNow = Format(Now, "yyyy/MM/dd HH:mm:ss")

        With strExec
            .AppendLine("Delete From basPayName ;")
            .AppendLine("Delete From basPayBank ;")

            .AppendLine(" Insert Into basPayName (")
            .AppendLine("   payCode")
            .AppendLine(" , payKind")
            .AppendLine(" , payID")
            .AppendLine(" , payName")
            .AppendLine(" , payEMail")
            .AppendLine(" , payAddress")
            .AppendLine(" , payCreateDTime")
            .AppendLine(" , payCreateUser")
            .AppendLine(" , payModifyDTime")
            .AppendLine(" , payModifyUser")
            .AppendLine(" ) ")
            ' Distinct collapses identical rows repeated in the sheet.
            .AppendLine("Select Distinct ")
            .AppendLine("  Z.pno AS payCode")
            .AppendLine(" , '1' AS payKind")
            .AppendLine(" , Z.pid AS payID")
            .AppendLine(" , Z.pname AS payName")
            .AppendLine(" , email As payEMail")
            .AppendLine(" , [address] AS payAddress")
            .AppendLine(" , @parDTime AS payCreateDTime")
            .AppendLine(" , 'Excel匯入' As payCreateUser")
            .AppendLine(" , @parDTime As payModifyDTime")
            .AppendLine(" , @parLoginUserName  As payModifyUser")
            .AppendLine("FROM " & parTempTableName & " Z")
            .AppendLine(" Where 1=1 ")
            ' When checked, rows with a NULL or empty bnkNo1 are excluded. The same filter is
            ' applied to the bank insert below.
            If parFilterNoPostCode = True Then
                .AppendLine(" And IsNull(Z.bnkNo1,'') <>'' ")
            End If
            .AppendLine(";")


            '-------------------
            .AppendLine(" Insert Into basPayBank ( ")
            .AppendLine("   payCode")
            .AppendLine(" , paydBankNo")
            .AppendLine(" , paydBankSubNo")
            .AppendLine(" , paydDepositorNo")
            .AppendLine(" , paydBankName")
            .AppendLine(" , paydDepositor")
            .AppendLine(" , paydDepOfID")
            .AppendLine(" , paydCreateDTime")
            .AppendLine(" , paydCreateUser")
            .AppendLine(" , paydModifyDTime")
            .AppendLine(" , paydModifyUser")
            .AppendLine(" )")

            .AppendLine("Select Distinct ")
            .AppendLine("   Z.pno AS payCode")
            ' Every bank row gets the fixed bank number '700'.
            .AppendLine("  , '700' As paydBankNo")
            .AppendLine("  , Z.bnkno1 AS paydBankSubNo")
            .AppendLine("  , Z.accno1 As paydDepositorNo")
            .AppendLine("  , B.bnksBankSubName As paydBankName")
            .AppendLine("  , Z.pname As paydDepositor")
            .AppendLine("  , Z.pid As paydDepOfID")
            .AppendLine("  , @parDTime As paydCreateDTime")
            .AppendLine("  ,  'Excel匯入' As paydCreateUser")
            .AppendLine("  , @parDTime AS paydModifyDTime")
            .AppendLine("   ,  @parLoginUserName As paydModifyUser")
            .AppendLine("FROM " & parTempTableName & " Z ")
            ' Dashes are stripped on both sides, so "0001-2" matches "00012". The LEFT JOIN keeps
            ' rows without a matching branch, leaving paydBankName NULL.
            .AppendLine("   LEFT JOIN codBankPostName B ON replace(B.bnksBankSubNo,'-','') =Replace(Z.bnkno1, '-','') ")
            .AppendLine(" Where 1=1 ")
            If parFilterNoPostCode = True Then
                .AppendLine(" And IsNull(Z.bnkNo1,'') <>'' ")
            End If
            .AppendLine(";")

            ' The drop is placed at the end of the same batch, after both inserts.
            If CBDeleteTempTable.Checked = True Then
                .AppendLine("Drop Table " & parTempTableName)
            End If

            objParams = New DBBaseTool.ParameterCollection
            ' @parDTime is shared by the create and modify columns of both tables.
            objParams.Add(DBSQLTool.GetSqlParameter("@parDTime", strNow, SqlDbType.DateTime))
            objParams.Add(DBSQLTool.GetSqlParameter("@parLoginUserName", MySessionTools.SessionManager.Login_UserName, SqlDbType.NVarChar))

            Try
                MyDBTools.DBSQLTool.GetDBExec(.ToString, objParams)
                WebMsgBox.Show("匯入完成。")
            Catch ex As Exception
                ' When the batch fails, the drop is retried on its own. Its error is ignored so
                ' the original message is the one shown.
                Try
                    If CBDeleteTempTable.Checked = True Then
                        MyDBTools.DBSQLTool.GetDBExec("Drop Table " & parTempTableName)
                    End If
                Catch ex2 As Exception

                End Try

                WebMsgBox.Show(ex.Message)
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Returns "OK" for xls or xlsx; any other extension, including none, gets the rejection
    ''' message.
    ''' </summary>
    Private Function CheckFileExtension(ByVal parFileName As String) As String
        Dim strMsg As String = ""
        Dim strExtenName As String

        strExtenName = Trim(MyFileEngineFun.FileBaseFun.GetExtensionStr(parFileName))

        If Not (strExtenName = "xls" OrElse strExtenName = "xlsx") Then
            strMsg = "上傳檔案類型不符。本單元只能上傳Excel檔案類型。"
        End If

        If strMsg = "" Then
            strMsg = "OK"
        End If

        Return strMsg
    End Function

    ''' <summary>
    ''' parFolder must end with a separator, because the file name is appended to it directly.
    ''' </summary>
    Private Function GetAllTableName(ByVal parFolder As String, ByVal parFileName As String) As DataTable
        Dim objCNStr As OleDbConnectionStringBuilder
        Dim objExcelFileCn As OleDbConnection
        Dim dt As DataTable
        objCNStr = New OleDbConnectionStringBuilder()
        objCNStr.DataSource = parFolder & parFileName
        objCNStr.Provider = "Microsoft.Ace.OLEDB.12.0"
        objCNStr.Add("Extended Properties", "Excel 12.0; HDR=YES; IMEX=1")

        ' The connection is disposed in Finally, so it is closed even when reading the sheet list
        ' throws.
        objExcelFileCn = New OleDbConnection(objCNStr.ConnectionString)
        objExcelFileCn.Open()
        Try
            dt = MyFileEngineFun.FileBaseFun.GeAllTableName(objExcelFileCn, parFileName, MyFileEngineFun.FileBaseFun.GetEnumFileExtensionType(parFileName))
        Finally
            objExcelFileCn.Dispose()
        End Try
        ' DefaultView.ToTable returns a new DataTable built from the view.
        dt = dt.DefaultView.ToTable
        Return dt
    End Function

    ''' <summary>
    ''' 取得未經匯入之原始資料
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetRawDataDT(Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        ' Reads the saved file's path from lbFilePath.Text and the sheet from ddl_WorkSheet, so
        ' both must be set first. The connection is disposed in Finally.
        Dim objCNStr As OleDbConnectionStringBuilder
        Dim cnExcel As System.Data.OleDb.OleDbConnection
        Dim strFolder As String
        Dim strFileName As String
        Dim sqlRawData As String
        Dim dt As DataTable

        sqlRawData = GetSelectSql(parSelectTxt, parWhereTxt, parOrderTxt)

        strFileName = lbFilePath.Text.Split("\"c)(UBound(lbFilePath.Text.Split("\"c)))
        strFolder = Left(lbFilePath.Text, Len(lbFilePath.Text) - Len(strFileName))

        objCNStr = New OleDbConnectionStringBuilder()
        objCNStr.DataSource = strFolder & strFileName
        objCNStr.Provider = "Microsoft.Ace.OLEDB.12.0"
        objCNStr.Add("Extended Properties", "Excel 12.0; HDR=YES; IMEX=1")
        cnExcel = New OleDbConnection(objCNStr.ConnectionString)
        cnExcel.Open()
        Try
            dt = MyDBTools.DBOLETool.GetDBTable(sqlRawData, Nothing, cnExcel)
        Finally
            cnExcel.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Same query shape as GetSelectTxt, but the table is the sheet selected in ddl_WorkSheet and
    ''' there is no Top clause. An omitted ORDER BY becomes "Order By 1".
    ''' </summary>
    Private Function GetSelectSql(Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strTmp1 As String = ""

        If parSelectTxt <> Nothing Then
            strTmp1 = parSelectTxt
        Else
            strTmp1 = " Select " & vbNewLine
            strTmp1 = strTmp1 & "        * " & vbNewLine
        End If

        strTmp1 = strTmp1 & " From [" & ddl_WorkSheet.SelectedValue & "] " & vbNewLine
        strTmp1 = strTmp1 & " Where 1=1 "
        If parWhereTxt <> Nothing Then
            strTmp1 = strTmp1 & parWhereTxt
        End If

        strTmp1 = strTmp1 & " Order By "
        If parOrderTxt <> Nothing Then
            strTmp1 = strTmp1 & parOrderTxt
        Else
            strTmp1 = strTmp1 & " 1 "
        End If

        Return strTmp1
    End Function
End Class
