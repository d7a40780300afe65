Imports System.Data
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Xunit

' The web part's jobs on the served page (Default.aspx), through a browser's requests. Each test is a new
' user of the page: Web.config's LogonUser names that user, and the site's Web.config and template data
' file are put back as they were when the test ends.
Public Class WebPartTests
    Implements IDisposable

    ''' <summary>
    ''' The served site is ScandAllWP2003/src. Its Web.config and template data file are changed by
    ''' these tests and put back afterwards.
    ''' </summary>
    Private Shared ReadOnly SiteFolder As String = Path.Combine(Root, "ScandAllWP2003", "src")
    Private Shared ReadOnly DataFile As String = Path.Combine(SiteFolder, "wpresources", "ScandAll", "ScandAll2001.XML")
    Private Shared ReadOnly ConfigFile As String = Path.Combine(SiteFolder, "Web.config")
    ''' <summary>
    ''' This text must appear in the saved Web.config, because LogOn replaces it. Otherwise the
    ''' config is written unchanged and WaitForUser times out.
    ''' </summary>
    Private Const ConfiguredUser As String = "SCANDOMAIN\scanuser"
    Private Const InputError As String = "未入力の項目があります。全ての項目に値を入力して下さい。"
    Private Const DataLoadError As String = "テンプレート情報が不正です。コーディネータに連絡して下さい。"

    ''' <summary>
    ''' Field initializers run before the constructor body, so the copies are taken before LogOn
    ''' rewrites Web.config.
    ''' </summary>
    Private ReadOnly _savedData As Byte() = File.ReadAllBytes(DataFile)
    Private ReadOnly _savedConfig As Byte() = File.ReadAllBytes(ConfigFile)
    Private _user As String
    Private _browser As Browser

    Public Sub New()
        LogOn("TESTDOMAIN\u" & Guid.NewGuid().ToString("N").Substring(0, 8))
    End Sub

    ' Puts the files back once the site serves the part to the configured user again, so that the next
    ' requests don't meet the restarting site; that first visit's copy of the templates goes too.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Restoring Web.config restarts the site, and the wait visit may copy the default
        ' templates to the configured user. That is why the data file is written back a second
        ' time.
        File.WriteAllBytes(DataFile, _savedData)
        File.WriteAllBytes(ConfigFile, _savedConfig)
        WaitForUser(ConfiguredUser)
        File.WriteAllBytes(DataFile, _savedData)
    End Sub

    ' Names the logon user in Web.config and opens the page as that user.
    Private Sub LogOn(ByVal user As String)
        _user = user
        ' The replacement starts from the saved text, not the current file, so each LogOn names
        ' only the given user. Writing Web.config makes ASP.NET restart the application, and the
        ' restarted site reads LogonUser again.
        File.WriteAllText(ConfigFile, Encoding.UTF8.GetString(_savedConfig).Replace(ConfiguredUser, user))
        WaitForUser(user)
    End Sub

    ' Opens the page in a new browser until the restarted site serves it to the user: the part's script
    ' then names the user's workspace, the name after DOMAIN\.
    Private Sub WaitForUser(ByVal user As String)
        _browser = New Browser
        ' 120 tries 500 ms apart allow about a minute for the restart. A failed request surfaces
        ' as an AggregateException from Result and is retried.
        For attempt As Integer = 1 To 120
            Thread.Sleep(500)
            Try
                If _browser.Open("/").Contains("Workspace = """ & user.Split("\"c)(1) & """") Then Return
            Catch ex As AggregateException
            End Try
        Next
        Throw New TimeoutException("The site did not serve the part to " & user)
    End Sub

    ' The user's templates in the data file.
    Private Function Templates(Optional ByVal user As String = Nothing) As DataRow()
        Dim data As New DataSet
        data.ReadXml(DataFile, XmlReadMode.ReadSchema)
        Return data.Tables("Templates").Select("user_ID = '" & If(user, _user).Replace("\", ".") & "'")
    End Function

    Private Function Template(ByVal name As String) As DataRow
        ' Single throws when the name is missing or appears twice, so each use also checks that
        ' the name is unique.
        Return Templates().Single(Function(row) CStr(row("name")) = name)
    End Function

    ' The detail fields as the page shows them: name, save type, pixel type, resolution, paper size,
    ' orientation, paper supply.
    Private Function Detail() As String()
        ' The order is fixed, and the tests compare it with arrays such as {"Standard", "0", "1",
        ' "0", "1", "0", "1"}.
        Return {"TemplateName", "SaveType", "PixelType", "Resolution", "PaperSize", "Orientation", "PaperSupply"}.Select(Function(field) _browser.Value("WebPart1$" & field)).ToArray()
    End Function

    ' Adds a template on the detail page with the settings given.
    Private Sub AddTemplate(ByVal name As String, ByVal saveType As String, ByVal pixelType As String, ByVal resolution As String)
        ' Only these four fields and the button change. Paper size, orientation and paper supply
        ' are posted as the page currently shows them.
        _browser.Post("/", "WebPart1$TemplateName", name, "WebPart1$SaveType", saveType, "WebPart1$PixelType", pixelType, "WebPart1$Resolution", resolution, "WebPart1$AddBtm", "追加")
    End Sub

    Private Function DeleteEnabled() As Boolean
        ' Delete counts as enabled unless its input carries a disabled attribute after the name.
        Return Not RegularExpressions.Regex.IsMatch(_browser.Page, "name=""WebPart1\$DeleteBtm""[^>]*disabled")
    End Function

    Private Function Listed() As String()
        Dim list As String = RegularExpressions.Regex.Match(_browser.Page, "<select name=""WebPart1\$selTemp"".*?</select>", RegularExpressions.RegexOptions.Singleline).Value
        ' These are the option values of the template list, in page order.
        Return RegularExpressions.Regex.Matches(list, "value=""([^""]*)""").Cast(Of RegularExpressions.Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>
    ''' The \w+ in the pattern matches the random user suffix. The ids ending in WebPart1 are the
    ''' part's ClientID, which ReplaceTokens puts in place of _WPQ_, so no token is left in the
    ''' page.
    ''' </summary>
    <Fact> Public Sub Page_ShowsThePartWithItsControlsAndJoinedScript()
        Dim page As String = _browser.Page
        Assert.Matches("<input type=""text"" value=""TESTDOMAIN\\u\w+"" readonly=""ReadOnly"" name=""WebPart1\$LogonUser""", page)
        For Each name As String In {"Password", "FileName", "Folder", "Checkin", "selTemp", "TemplateName", "SaveType", "PixelType", "Resolution", "PaperSize", "Orientation", "PaperSupply", "AddBtm", "DeleteBtm", "SaveCancelBtm"}
            Assert.Contains("name=""WebPart1$" & name & """", page)
        Next
        For Each id As String In {"TopPage", "DetailPage", "SelFolderBtm", "DriverBtm", "ScanBtm", "HelpBtm1", "HelpBtm2"}
            Assert.Contains("id=""" & id & "WebPart1""", page)
        Next
        Assert.Contains("document.all(""WebPart1$Password"").value", page)
        Assert.Contains("Function showDetailWebPart1( )", page)
        Assert.DoesNotContain("_WPQ_", page)
        Assert.DoesNotContain("_LogonUser_", page)
        Assert.Equal("utf-8", New Net.Http.HttpClient().GetAsync(Site & "/").Result.Content.Headers.ContentType.CharSet)
    End Sub

    <Fact> Public Sub FirstVisit_CopiesTheDefaultTemplatesToTheUserOnce()
        Dim defaults As DataRow() = Templates("default")
        ' The constructor's visit already copied the defaults. A second visit must not copy them
        ' again, and a second user gets a separate copy while the first user's templates stay
        ' unchanged.
        Assert.Equal(defaults.Select(Function(row) row("name")), Templates().Select(Function(row) row("name")))
        Assert.Equal({"Standard", "0", "1", "0", "1", "0", "1"}, Detail())
        _browser.Open("/")
        Assert.Equal(defaults.Length, Templates().Length)
        Dim first As String = _user
        LogOn("TESTDOMAIN\second")
        Assert.Equal(defaults.Length, Templates().Length)
        Assert.Equal(defaults.Length, Templates(first).Length)
    End Sub

    <Fact> Public Sub DataFileWithNoTemplateForTheUserAndNoDefault_OrUnreadable_ShowsTheDataLoadError()
        ' With the default template moved to another user, the new user has nothing to copy, so
        ' the part shows the load error instead of its form and nothing is added.
        File.WriteAllText(DataFile, Encoding.UTF8.GetString(_savedData).Replace("<user_ID>default</user_ID>", "<user_ID>OTHER.user</user_ID>"))
        _browser.Open("/")
        Assert.Contains(DataLoadError, _browser.Page)
        Assert.DoesNotContain("name=""WebPart1$FileName""", _browser.Page)
        Assert.Empty(Templates())
        ' A data file that can't be read, on a visit and on a postback of the form shown before it broke.
        File.WriteAllBytes(DataFile, _savedData)
        _browser.Open("/")
        File.WriteAllText(DataFile, "unreadable")
        Assert.Contains(DataLoadError, New Browser().Open("/"))
        Assert.Contains(DataLoadError, _browser.Post("/", "WebPart1$TemplateName", "New", "WebPart1$AddBtm", "追加"))
    End Sub

    <Fact> Public Sub PickingATemplate_ShowsItsSettings()
        AddTemplate("Color", "2", "4", "5")
        ' Setting __EVENTTARGET to the list posts back as the list's change script would.
        _browser.Post("/", "__EVENTTARGET", "WebPart1$selTemp", "WebPart1$selTemp", "Standard")
        Assert.Equal({"Standard", "0", "1", "0", "1", "0", "1"}, Detail())
        _browser.Post("/", "__EVENTTARGET", "WebPart1$selTemp", "WebPart1$selTemp", "Color")
        ' Color was added while Standard's paper size, orientation and supply (1, 0, 1) were on
        ' the page, so it kept those values.
        Assert.Equal({"Color", "2", "4", "5", "1", "0", "1"}, Detail())
    End Sub

    <Fact> Public Sub AddUnderANewName_SavesListsAndSelectsIt_AndEnablesDelete()
        Assert.False(DeleteEnabled())
        AddTemplate("Gray 300", "1", "3", "-1.5")
        Dim saved As DataRow = Template("Gray 300")
        ' The resolution "-1.5" is saved exactly as it was posted.
        Assert.Equal({"1", "3", "-1.5", "1", "0", "1"}, {saved("savetype"), saved("pixeltype"), saved("resolution"), saved("papersize"), saved("orientation"), saved("papersupply")})
        Assert.Equal({"Standard", "Gray 300"}, Listed())
        Assert.Equal("Gray 300", _browser.Value("WebPart1$selTemp"))
        Assert.True(DeleteEnabled())
    End Sub

    <Fact> Public Sub AddUnderAnExistingName_OverwritesThatTemplate()
        AddTemplate("Standard", "2", "4", "7")
        Assert.Equal({"2", "4", "7"}, {Template("Standard")("savetype"), Template("Standard")("pixeltype"), Template("Standard")("resolution")})
        ' The new user's only template was Standard, so overwriting it leaves one row.
        Assert.Single(Templates())
    End Sub

    <Fact> Public Sub AddWithAnEmptyName_AlertsAndSavesNothing()
        Dim before As Byte() = File.ReadAllBytes(DataFile)
        ' A name of a single space counts as empty. The data file must stay byte-for-byte the
        ' same.
        AddTemplate(" ", "2", "4", "7")
        Assert.Contains("alert(""" & InputError & """)", _browser.Page)
        Assert.Equal(before, File.ReadAllBytes(DataFile))
    End Sub

    <Fact> Public Sub Delete_RemovesTheNamedTemplateFromTheFileAndTheList()
        AddTemplate("Old", "0", "0", "0")
        ' The template to delete is the one named in TemplateName, not the one selected in
        ' selTemp.
        _browser.Post("/", "WebPart1$TemplateName", "Old", "WebPart1$DeleteBtm", "削除")
        Assert.Equal({"Standard"}, Templates().Select(Function(row) CStr(row("name"))))
        Assert.Equal({"Standard"}, Listed())
    End Sub

    <Fact> Public Sub Cancel_PutsTheDetailFieldsBackToTheSelectedTemplate()
        _browser.Post("/", "WebPart1$TemplateName", "Changed", "WebPart1$SaveType", "2", "WebPart1$Resolution", "7", "WebPart1$SaveCancelBtm", "キャンセル")
        Assert.Equal({"Standard", "0", "1", "0", "1", "0", "1"}, Detail())
    End Sub

    <Fact> Public Sub PersonalProperties_AreShownOnTheNextVisit()
        AddTemplate("Second", "2", "4", "5")
        AddTemplate("Third", "1", "4", "5")
        ' One postback both selects Second and sets the personal fields. The new Browser has no
        ' cookies, so the values it sees are kept for the logon user, not for the session.
        _browser.Post("/", "__EVENTTARGET", "WebPart1$selTemp", "WebPart1$selTemp", "Second", "WebPart1$Password", "secret", "WebPart1$FileName", "contract.pdf", "WebPart1$Folder", "http://127.0.0.1/docs", "WebPart1$Checkin", "on")
        Dim visit As New Browser
        visit.Open("/")
        Assert.Equal({"contract.pdf", "http://127.0.0.1/docs", "on", "Second"}, {visit.Value("WebPart1$FileName"), visit.Value("WebPart1$Folder"), visit.Value("WebPart1$Checkin"), visit.Value("WebPart1$selTemp")})
    End Sub

    <Fact> Public Sub HelpButton_OpensTheServedHelpPage()
        ' The help path is taken from the part's script, and its backslashes are turned to slashes
        ' before it is fetched.
        Dim helpUrl As String = RegularExpressions.Regex.Match(_browser.Page, "m_strHelpPath = ""(http:[^""]*S2KSPSHELP\.htm)""").Groups(1).Value
        Assert.Contains("ScandAll Web Part", New Net.Http.HttpClient().GetStringAsync(helpUrl.Replace("\", "/")).Result)
    End Sub

End Class
