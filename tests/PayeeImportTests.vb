Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports MyDBTools
Imports UI.QuataVex.Web
Imports Xunit

' The jobs of the payee import page, run through the site started by run.sh (nginx, Mono and the
' SQL Server stand-in); the database is checked through SqlClient.
Public Class PayeeImportTests
    ''' <summary>
    ''' Every request goes to this one local address; NewClient sets it as BaseAddress, so the bare
    ''' page names used below resolve against it.
    ''' </summary>
    Private Shared ReadOnly site As New Uri("http://127.0.0.1:8080/")
    ''' <summary>
    ''' Shared with client, so the session and sign-in cookies set by one call are sent on the next
    ''' call made by the same test.
    ''' </summary>
    Private ReadOnly cookies As New CookieContainer()
    Private ReadOnly client As HttpClient = NewClient(cookies)

    ''' <summary>
    ''' Redirects are not followed, so the tests can check the 302 status and Location header
    ''' themselves; taking the cookie container as a parameter lets a second client be built with a
    ''' chosen set of cookies.
    ''' </summary>
    Private Shared Function NewClient(ByVal objCookies As CookieContainer) As HttpClient
        Return New HttpClient(New HttpClientHandler With {.CookieContainer = objCookies, .AllowAutoRedirect = False}) With {.BaseAddress = site}
    End Function

    ''' <summary>
    ''' Maps each hidden input's name to its value, so a postback can send them back as the page
    ''' sent them; the regex only matches attributes in the order type, name, id, value, and two
    ''' inputs with one name would make ToDictionary throw.
    ''' </summary>
    Private Shared Function HiddenFields(ByVal strHtml As String) As Dictionary(Of String, String)
        Return Regex.Matches(strHtml, "<input type=""hidden"" name=""(\w+)"" id=""\w+"" value=""([^""]*)""").Cast(Of Match)().ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
    End Function

    Private Function GetPage(ByVal strUrl As String) As HttpResponseMessage
        ' Blocks on the task, so every request in a test runs in order.
        Return client.GetAsync(strUrl).Result
    End Function

    ' Signs in through the sign-in stand-in and returns the page's form.
    Private Function SignIn() As String
        Dim res = GetPage("UpdatePayName.aspx")
        ' Without sign-in the page answers 302, and the return address is encoded with a
        ' lower-case %2f.
        Assert.Equal(HttpStatusCode.Found, res.StatusCode)
        Assert.Equal("/Login.aspx?ReturnUrl=%2fUpdatePayName.aspx", res.Headers.Location.OriginalString)
        ' The login form is posted back with its own hidden fields plus the user name and the
        ' button's caption, just as a button click would send it.
        Dim fields = HiddenFields(GetPage(res.Headers.Location.OriginalString).Content.ReadAsStringAsync().Result)
        fields("txtUserName") = "tester"
        fields("btnLogin") = "登入"
        res = client.PostAsync(res.Headers.Location.OriginalString, New FormUrlEncodedContent(fields)).Result
        Assert.Equal("/UpdatePayName.aspx", res.Headers.Location.OriginalString)
        ' The page HTML after sign-in is returned so Upload can take its hidden fields.
        Return GetPage("UpdatePayName.aspx").Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>
    ''' Each name in options is a checkbox sent as "on"; the sign-in happens only when the page does
    ''' not answer 200. The reply body is returned for Alerts to read.
    ''' </summary>
    Private Function Upload(ByVal strFileName As String, ByVal bytes As Byte(), ParamArray options As String()) As String
        Dim form As New MultipartFormDataContent()
        Dim res = GetPage("UpdatePayName.aspx")
        For Each kv In HiddenFields(If(res.StatusCode = HttpStatusCode.OK, res.Content.ReadAsStringAsync().Result, SignIn()))
            form.Add(New StringContent(kv.Value), kv.Key)
        Next
        For Each strOption In options
            form.Add(New StringContent("on"), strOption)
        Next
        ' The button's name and caption must be present for the page to run its upload handler.
        form.Add(New StringContent("上傳匯入"), "btnUpload")
        ' As a browser sends it: filename="" when no file is chosen.
        Dim objFile As New ByteArrayContent(bytes)
        objFile.Headers.Add("Content-Disposition", "form-data; name=""fuFile""; filename=""" & strFileName & """")
        ' No name is passed here because the Content-Disposition header set above already carries
        ' it.
        form.Add(objFile)
        Return client.PostAsync("UpdatePayName.aspx", form).Result.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>
    ''' Takes the string argument of each alert("...") call, allowing backslash escapes inside it;
    ''' Regex.Unescape then turns them back into characters, so alert("a\"b") gives a"b.
    ''' </summary>
    Private Shared Function Alerts(ByVal strHtml As String) As String()
        Return Regex.Matches(strHtml, "alert\(""((?:[^""\\]|\\.)*)""\)").Cast(Of Match)().Select(Function(m) Regex.Unescape(m.Groups(1).Value)).ToArray()
    End Function

    Private Shared Function Query(ByVal strSql As String, ParamArray values As Object()) As DataTable
        Dim dt As New DataTable
        Using cn = DBSQLTool.NewCn(), cmd As New SqlCommand(strSql, cn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            dt.Load(cmd.ExecuteReader())
        End Using
        Return dt
    End Function

    Private Shared Function TempTables() As String()
        ' Lists the create statements of tables whose names start with ZExcelData, read from
        ' sqlite_master; tests compare the count before and after an import.
        Return Query("Select sql From sqlite_master Where name Like 'ZExcelData%'").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).ToArray()
    End Function

    Private Shared Function Payees(ByVal strSql As String) As String()
        ' Each row becomes its values joined by "|", with DBNull giving an empty field, as in
        ' "E002|".
        Return Query(strSql).Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
    End Function

    ' Bank codes with hyphens on one side each; employee E001 in department D1, mapped to A100.
    Private Shared Sub SeedCodeTables()
        ' @p4 and @p6 are used twice, tying E001 to D1 and E002 to D2; D2 maps to an empty code.
        ' The import later pairs 700-0001 with code 7000001, so bank codes match with hyphens
        ' removed.
        Query("Delete From codBankPostName; Insert Into codBankPostName Values (@p0, @p1), (@p2, @p3);" &
              "Delete From codExchangeDepCode; Insert Into codExchangeDepCode Values (@p4, @p5), (@p6, '');" &
              "Delete From vw_TrlData; Insert Into vw_TrlData Values (@p7, @p4), (@p8, @p6)",
              "7000001", "台北郵局", "700-0002", "新竹郵局", "D1", "A100", "D2", "E001", "E002")
    End Sub

    <Fact>
    Public Sub SignInThenPageShowsForm()
        Dim strHtml = SignIn()
        Assert.Contains("<input type=""file"" name=""fuFile""", strHtml)
        Assert.Contains("<meta http-equiv=""Pragma"" content=""no-cache""", strHtml)
        ' Still signed in, but the session is lost: back to sign-in.
        Dim objLost As New CookieContainer()
        ' Copies every cookie except the session id into a separate container, leaving this test's
        ' own cookies as they were.
        For Each objCookie As Cookie In cookies.GetCookies(site)
            If objCookie.Name <> "ASP.NET_SessionId" Then objLost.Add(objCookie)
        Next
        Dim res = NewClient(objLost).GetAsync("UpdatePayName.aspx").Result
        Assert.StartsWith("/Login.aspx?ReturnUrl=", res.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub UploadMistakesShowAlerts()
        Assert.Equal({"您尚未指定上傳檔案。"}, Alerts(Upload("", {})))
        Assert.Equal({"上傳檔案類型不符。本單元只能上傳Excel檔案類型。"}, Alerts(Upload("payees.pdf", {37, 80, 68, 70})))
        ' Only the last alert is checked, so others may come before it.
        Assert.Equal("檔案格式不正確或是找不到頁籤。", Alerts(Upload("payees.xlsx", {80, 75, 1, 2})).Last())
        ' A sheet without pno: SQL refuses the batch, so no payee is deleted, and the temp table
        ' is dropped all the same.
        SeedCodeTables()
        ' One KEEP row shows whether the delete ran.
        Query("Delete From basPayName; Insert Into basPayName (payCode) Values (@p0)", "KEEP")
        Dim intTables = TempTables().Length
        Dim strAlerts = Alerts(Upload("nopno.xlsx", File.ReadAllBytes("Data/nopno.xlsx"), "CBDeleteTempTable"))
        Assert.Contains("pno", Assert.Single(strAlerts))
        Assert.Equal({"KEEP"}, Payees("Select payCode From basPayName"))
        ' An unchanged count means the table made for the upload was dropped.
        Assert.Equal(intTables, TempTables().Length)
    End Sub

    <Fact>
    Public Sub ImportXlsxReplacesPayees()
        SeedCodeTables()
        Query("Delete From basPayName; Insert Into basPayName (payCode) Values (@p0)", "OLD")
        Dim intTables = TempTables().Length
        Dim strHtml = Upload("payees.xlsx", File.ReadAllBytes("Data/payees.xlsx"))
        Assert.Equal({"匯入完成。"}, Alerts(strHtml))
        ' The label shows the saved file's server path: an 8-digit and a 6-digit group, a
        ' 36-character GUID and the upload's extension, under UploadFiles.
        Dim strSaved = Regex.Match(strHtml, "<span id=""lbFilePath"">([^<]+)</span>").Groups(1).Value
        Assert.Matches("\\UploadFiles\\\d{8}-\d{6}-[-0-9a-f]{36}\.xlsx$", strSaved)
        Assert.True(File.Exists(strSaved))
        ' Sheet names are listed with a trailing $, and the first sheet is selected.
        Assert.Contains("<option selected=""selected"" value=""Payees$"">Payees$</option>", strHtml)
        Assert.Contains("<option value=""Other$"">Other$</option>", strHtml)
        ' The ZExcelData table stays, its columns twice the longest value; rows without bnkno1 stay.
        Assert.Equal(intTables + 1, TempTables().Length)
        ' Three-character names give varchar(6).
        Assert.Contains("[pname] [varchar](6) NULL", TempTables().Last())
        ' E002 gets an empty dptCode because D2 maps to an empty code, and E003 gets one because
        ' it has no department; the create user is a fixed text and the modify user is the
        ' signed-in name.
        Assert.Equal({"E001|1|A123456789|王小明|ming@example.com|台北市中正區|A100|Excel匯入|tester",
                      "E002|1|B223456789|陳美麗|mei@example.com|新竹市東區||Excel匯入|tester",
                      "E003|1|C123456789|林大同||台中市西區||Excel匯入|tester"},
                     Payees("Select payCode, payKind, payID, payName, payEMail, payAddress, dptCode, payCreateUser, payModifyUser From basPayName Order By payCode"))
        ' Bank names are found on both sides of the hyphen rule, and E003, with no bank number,
        ' keeps empty bank fields.
        Assert.Equal({"E001|700|700-0001|0001234567|台北郵局|王小明|A123456789|tester",
                      "E002|700|7000002|0007654321|新竹郵局|陳美麗|B223456789|tester",
                      "E003|700||||林大同|C123456789|tester"},
                     Payees("Select payCode, paydBankNo, paydBankSubNo, paydDepositorNo, paydBankName, paydDepositor, paydDepOfID, paydModifyUser From basPayBank Order By payCode"))
        Dim dt = Query("Select payCreateDTime, payModifyDTime From basPayName Union Select paydCreateDTime, paydModifyDTime From basPayBank")
        ' Union drops duplicate pairs, so a single row means every create and modify time in both
        ' tables is the same instant.
        Assert.Equal(CDate(dt.Rows(0)(0)), CDate(Assert.Single(dt.Rows)(1)))
        Assert.InRange(CDate(dt.Rows(0)(0)), Now.AddMinutes(-1), Now)
    End Sub

    <Fact>
    Public Sub XlsImportWithOptionsLeavesOutRowsWithoutPostCodeAndDropsTempTable()
        SeedCodeTables()
        Dim intTables = TempTables().Length
        ' With CBNoPostCode, E003, which has no post code, is left out.
        Dim strHtml = Upload("payees.xls", File.ReadAllBytes("Data/payees.xls"), "CBNoPostCode", "CBDeleteTempTable")
        Assert.Equal({"匯入完成。"}, Alerts(strHtml))
        Assert.Equal({"E001|A100", "E002|"}, Payees("Select payCode, dptCode From basPayName Order By payCode"))
        Assert.Equal({"E001|台北郵局", "E002|新竹郵局"}, Payees("Select payCode, paydBankName From basPayBank Order By payCode"))
        Assert.Equal(intTables, TempTables().Length)
    End Sub

    <Fact>
    Public Sub SqlBulkCopyDataV2CopiesCsvIntoNewTable()
        ' A new GUID folder keeps runs from sharing a file.
        Dim strFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(strFolder)
        File.WriteAllText(strFolder & "\payees.csv", "pno,pname" & vbLf & "E1,甲" & vbLf & "E2," & vbLf)
        ' Calls the page class directly, without the site, and gets back the name of the table it
        ' made.
        Dim strTable = New FrmUpdatePayName().SqlBulkCopyDataV2(strFolder & "\payees.csv")
        Assert.Matches("^ExcelData\d{17}$", strTable)
        ' DataNo numbers the rows from 1, an empty pname stays empty, and each row ends with one
        ' more empty column.
        Assert.Equal({"1|E1|甲|", "2|E2||"}, Payees("Select * From " & strTable & " Order By DataNo"))
    End Sub
End Class
