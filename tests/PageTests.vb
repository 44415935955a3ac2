Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The started program (test.sh starts it) as a browser sees it, with its own cookies.</summary>
Public Class Browser
    Public Const Site As String = "http://127.0.0.1:8080"
    ''' <summary>
    ''' Climbs four folders up from the test output folder to the checkout and into src.
    ''' </summary>
    Public Shared ReadOnly SrcFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src"))
    ''' <summary>
    ''' Each Browser keeps its own cookies, so a new instance acts as a new visitor with its own
    ''' session.
    ''' </summary>
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})

    Function Open(ByVal url As String) As String
        ' GetStringAsync throws on a non-success status. .Result blocks and wraps that error in an
        ' AggregateException.
        Return Client.GetStringAsync(Site & url).Result
    End Function

    ''' <summary>Submits the page's form with its hidden fields and the given ones.</summary>
    Function Submit(ByVal url As String, ByVal fields As Dictionary(Of String, String)) As String
        ' A GET first collects the hidden fields of ASP.NET WebForms, such as the view state, and
        ' these overwrite any given fields with the same name. The pattern only matches when the
        ' attributes appear in the order name, id, value.
        For Each m As Match In Regex.Matches(Open(url), "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            ' The attribute values are HTML-encoded in the page and must be posted decoded.
            fields(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        ' The form posts back to its own URL. PostAsync does not throw on an error status, so the
        ' body is read either way.
        Return Client.PostAsync(Site & url, New FormUrlEncodedContent(fields)).Result.Content.ReadAsStringAsync().Result
    End Function
End Class

Public Class PageTests
    Private ReadOnly Db As New clsDatahandling
    Private ReadOnly Reporting As String = Path.Combine(Browser.SrcFolder, "reporting")

    ''' <summary>A web user as the program makes one: provisional, then activated by its verify string.</summary>
    Friend Shared Function AddUser(ByVal db As clsDatahandling, ByVal name As String, ByVal usertype As Integer, Optional ByVal activate As Boolean = True) As Integer
        ' The user is removed by name first, so a rerun starts from the same state.
        db.Exec_Query("delete from web_user where username = '" & name & "'")
        db.Insert_Web_User(name, "geheim", usertype, 0, 0)
        Dim id = CInt(db.Get_Tabledata("select eintragnr from web_user where username = '" & name & "'", , True).Tables(0).Rows(0)(0))
        ' A known verify string lets the tests activate the user, or try to.
        db.UpdateTable("web_user", "verifystring", "key-" & name, True, "Eintragnr", id)
        If activate Then db.User_Activation("key-" & name)
        Return id
    End Function

    Private Function LoginMessage(ByVal user As String, ByVal password As String) As String
        Dim page = New Browser().Submit("/", New Dictionary(Of String, String) From {
            {"ctl00$MainContent$txtUserID", user}, {"ctl00$MainContent$txtPasswort", password}, {"ctl00$MainContent$Button1", "Anmelden"}})
        ' [^<]* also matches an empty label, which is what a successful login shows.
        Dim label = Regex.Match(page, "id=""ctl00_MainContent_lblMessage"">([^<]*)<")
        ' The page text becomes the failure message when the label is missing.
        Assert.True(label.Success, page)
        Return label.Groups(1).Value
    End Function

    <Fact>
    Sub J1_LoginAnswersEachKindOfUser()
        AddUser(Db, "j1typ1", 1)
        AddUser(Db, "j1typ2", 2)
        AddUser(Db, "j1prov", 1, False)
        Assert.Equal("", LoginMessage("j1typ1", "geheim"))
        Assert.Equal("Sie sind nicht berechtigt, diese Anwendung zu verwenden.", LoginMessage("j1typ2", "geheim"))
        ' An unknown name, a wrong password, a provisional user and empty fields all get the same
        ' message.
        For Each attempt In {({"niemand", "geheim"}), ({"j1typ1", "falsch"}), ({"j1prov", "geheim"}), ({"", ""})}
            Assert.Equal("Benutzer / Passwort unbekannt.", LoginMessage(attempt(0), attempt(1)))
        Next
    End Sub

    <Fact>
    Sub J2_EditreportShowsReport18InDesignModeOrNothing()
        File.WriteAllText(Path.Combine(Reporting, "j2.frx"), "<Report/>")
        Db.Exec_Query("delete from Web_Report where id = 18")
        Db.Exec_Query("insert into Web_Report (id, Reportdatei, sql, sqltype) values (18, 'j2.frx', '', '')")
        Dim page = New Browser().Open("/editreport.aspx")
        Assert.Contains("<div id=""DesignReport""", page)
        ' The page states the report file, the data source and the designer settings for report
        ' 18.
        Assert.Contains("Report j2.frx; data Daten (Schueler); designer ~/WebReportDesigner/index.html, locale en, save callback ~/Home/SaveDesignedReport", page)
        Db.UpdateTable("Web_Report", "Reportdatei", "fehlt.frx", True, "id", 18)
        ' If the file named in record 18 is missing, no designer is shown.
        Assert.DoesNotContain("DesignReport", New Browser().Open("/editreport.aspx"))
        File.Delete(Path.Combine(Reporting, "j2.frx"))
    End Sub

    <Fact>
    Sub J3_EditPageOpensWithItsReport()
        Assert.Contains("<div id=""WebReport1""", New Browser().Open("/edit.aspx"))
    End Sub

    <Fact>
    Sub J4_SaveCallbackRenamesOnlyInsideReporting()
        Dim saved = Guid.NewGuid().ToString()
        File.WriteAllText(Path.Combine(Reporting, saved), "<Report/>")
        File.Delete(Path.Combine(Reporting, "j4.frx"))
        ' The saved file, named by a GUID, is renamed to the ReportID inside reporting.
        Call New Browser().Open("/Home/SaveDesignedReport?ReportID=j4.frx&ReportUUID=" & saved)
        Assert.True(File.Exists(Path.Combine(Reporting, "j4.frx")))
        Assert.False(File.Exists(Path.Combine(Reporting, saved)))

        ' A ReportID that leads out of reporting with ../ leaves the existing j4.frx in place.
        Call New Browser().Open("/Home/SaveDesignedReport?ReportID=../j4.frx&ReportUUID=j4.frx")
        Assert.True(File.Exists(Path.Combine(Reporting, "j4.frx")))
        File.WriteAllText(Path.Combine(Browser.SrcFolder, "j4.txt"), "")
        ' A ReportUUID that points outside reporting leaves that file untouched.
        Call New Browser().Open("/Home/SaveDesignedReport?ReportID=j4b.frx&ReportUUID=../j4.txt")
        Assert.True(File.Exists(Path.Combine(Browser.SrcFolder, "j4.txt")))
        File.Delete(Path.Combine(Browser.SrcFolder, "j4.txt"))
        File.Delete(Path.Combine(Reporting, "j4.frx"))
    End Sub

    <Fact>
    Sub J5_ViewSwitcherSwitchesBetweenMobileAndDesktop()
        Dim visitor As New Browser()
        Dim mobile = visitor.Open("/SwitchView/Mobile?ReturnUrl=%2F")
        Assert.Contains("name=""viewport""", mobile)
        Assert.Contains("Mobile view", mobile)
        Dim link = Regex.Match(mobile, "<a href=""([^""]+)"">Switch to Desktop</a>")
        Assert.True(link.Success, mobile)
        ' The href is HTML-decoded because the query string is encoded in the page. The same
        ' visitor's cookie keeps the chosen view.
        Dim desktop = visitor.Open(WebUtility.HtmlDecode(link.Groups(1).Value))
        Assert.Contains("txtUserID", desktop)
        Assert.DoesNotContain("viewport", desktop)
        Assert.DoesNotContain("Switch to", desktop)
    End Sub

    <Fact>
    Sub J6_StartRegistersTheStylesheetBundle()
        ' The bundle link may carry a version query, so the whole href is captured and decoded.
        Dim link = Regex.Match(New Browser().Open("/"), "<link href=""(/Content/css[^""]*)"" rel=""stylesheet""")
        Assert.True(link.Success)
        ' The bundle must contain the view switcher's style rules.
        Assert.Contains("#viewSwitcher", New Browser().Open(WebUtility.HtmlDecode(link.Groups(1).Value)))
    End Sub
End Class
