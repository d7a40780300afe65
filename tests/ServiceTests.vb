Imports System.IO
Imports System.Text
Imports System.Web
Imports ConnectWebService
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Portal
Imports Microsoft.SharePoint.Portal.SiteData
Imports Microsoft.SharePoint.Portal.Topology
Imports Xunit

' The connect web service's web methods, called over SOAP on the served service as the scanning client
' calls them. Where the result lives only in the SharePoint stand-in's memory (field values, portal
' listings), Service1 is called in this process and the result is read here.
Public Class ServiceTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own random eight-character
    ''' folder and its files never meet another test's.
    ''' </summary>
    Private ReadOnly _folder As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly _folderUrl As String = Site & "/" & _folder

    Public Sub New()
        ' The folder is made under Root/site, where the tests expect the served site to map
        ' Site/_folder, so that webFolderExist answers 1 for it.
        Directory.CreateDirectory(Path.Combine(Root, "site", _folder))
    End Sub

    ' Stores a file of the given text through webAddFile and gives its URL.
    Private Function AddFile(ByVal name As String, ByVal text As String) As String
        Dim url As String = _folderUrl & "/" & name
        ' The SOAP parameter is a byte array, so the content goes as base64. The helper asserts
        ' the answer "0" itself, so a failed store stops the calling test at once.
        Assert.Equal("0", Soap("webAddFile", "strFileFullUrl", url, "byteContext", Convert.ToBase64String(Encoding.UTF8.GetBytes(text))))
        Return url
    End Function

    ' The file's list item, as this process's stand-in holds it.
    Private Shared Function ItemOf(ByVal url As String) As SPListItem
        Dim context As New HttpContext(New HttpRequest("", url, ""), New HttpResponse(Nothing))
        Return WebControls.SPControl.GetContextWeb(context).GetFile(url).Item
    End Function

    <Fact> Public Sub SendSignal_AnswersTrue()
        ' Boolean results come back as the XML text "true" or "false".
        Assert.Equal("true", Soap("webSendSignal"))
    End Sub

    <Fact> Public Sub FolderExist_OneForAFolderOfTheSite_ZeroForNone()
        Assert.Equal("1", Soap("webFolderExist", "strInFolderUrl", _folderUrl))
        Assert.Equal("0", Soap("webFolderExist", "strInFolderUrl", _folderUrl & "/missing"))
    End Sub

    <Fact> Public Sub AddFile_CreatesTheFile_ThenOverwritesIt()
        Dim filePath As String = Path.Combine(Root, "site", _folder, "scan.tif")
        AddFile("scan.tif", "first")
        Assert.Equal("first", File.ReadAllText(filePath))
        AddFile("scan.tif", "second")
        Assert.Equal("second", File.ReadAllText(filePath))
    End Sub

    <Fact> Public Sub FileStatus_OneUntilCheckedOutFromTheWeb_ThenThree()
        Dim url As String = AddFile("scan.tif", "scan")
        Assert.Equal("1", Soap("webFileStatus", "strInFileUrl", url))
        Soap("webCheckOut", "strOutFile", url)
        Assert.Equal("3", Soap("webFileStatus", "strInFileUrl", url))
    End Sub

    <Fact> Public Sub CheckOut_Zero_ThenMinusTwoWhileCheckedOut()
        Dim url As String = AddFile("scan.tif", "scan")
        Assert.Equal("0", Soap("webCheckOut", "strOutFile", url))
        ' The second check-out finds the file already checked out and answers -2 instead of 0.
        Assert.Equal("-2", Soap("webCheckOut", "strOutFile", url))
    End Sub

    <Fact> Public Sub GetFileCheckOutBy_TheHoldersLogin_EmptyForNone()
        Dim url As String = AddFile("scan.tif", "scan")
        Assert.Equal("", Soap("webGetFileCheckOutBy", "strInFileUrl", url))
        Soap("webCheckOut", "strOutFile", url)
        Assert.Equal("SCANDOMAIN\scanuser", Soap("webGetFileCheckOutBy", "strInFileUrl", url))
    End Sub

    <Fact> Public Sub CheckIn_ChecksInWhetherOrNotCheckedOut_AndSetsTheFields()
        ' Service1 is called in this process because the field values live only in the memory of
        ' the process that set them. The first check-in is made on a file that is not checked out
        ' and still answers 0.
        Dim service As New Service1
        Dim url As String = AddFile("scan.tif", "scan")
        Assert.Equal(0, service.webCheckIn(url, "scanned", "Contract", "paper", "Signed copy"))
        Assert.Equal(New Object() {"Contract", "paper", "Signed copy"}, {ItemOf(url)("Title"), ItemOf(url)("Keywords"), ItemOf(url)("Description")})
        service.webCheckOut(url)
        Assert.Equal(0, service.webCheckIn(url, "rescanned", "Contract 2", "paper 2", "Second copy"))
        ' After the check-in the file is no longer checked out, so the status is back to 1.
        Assert.Equal(1, service.webFileStatus(url))
        Assert.Equal("Contract 2", ItemOf(url)("Title"))
    End Sub

    <Fact> Public Sub AddFileProperty_SetsTitleKeywordsDescription()
        Dim url As String = AddFile("scan.tif", "scan")
        Assert.Equal(0, New Service1().AddFileProperty(url, "Invoice", "billing", "March"))
        Assert.Equal(New Object() {"Invoice", "billing", "March"}, {ItemOf(url)("Title"), ItemOf(url)("Keywords"), ItemOf(url)("Description")})
    End Sub

    <Fact> Public Sub GetFieldList_TitleDescriptionAndKeywords()
        Assert.Equal("7", Soap("webGetFieldList", "strInFileUrl", AddFile("scan.tif", "scan")))
    End Sub

    <Fact> Public Sub GetVersionID_GoesUpWithEachSaveAndCheckIn()
        Dim url As String = AddFile("scan.tif", "one")
        Assert.Equal("1", Soap("webGetVersionID", "strInFileUrl", url))
        AddFile("scan.tif", "two")
        Assert.Equal("2", Soap("webGetVersionID", "strInFileUrl", url))
        Soap("webCheckIn", "strInFileUrl", url, "strCheckInComment", "", "strTitle", "", "strKeywords", "", "strDescription", "")
        Assert.Equal("3", Soap("webGetVersionID", "strInFileUrl", url))
    End Sub

    <Fact> Public Sub DeleteVersions_DeletesStartToEndLessOne()
        ' After three stores the current version is 3 and the earlier ones are [1, 2]. Deleting
        ' from 1 up to 3 removes 1 and 2 and answers true. Asking again from 2 finds version 2
        ' gone, so DeleteByID throws and the answer is false.
        Dim url As String = AddFile("scan.tif", "one")
        AddFile("scan.tif", "two")
        AddFile("scan.tif", "three")
        Assert.Equal("true", Soap("webDeleteVersions", "strInFileUrl", url, "nVerStart", 1, "nVerEnd", 3))
        Assert.Equal("false", Soap("webDeleteVersions", "strInFileUrl", url, "nVerStart", 2, "nVerEnd", 3))
    End Sub

    <Fact> Public Sub Publish_ListsTheFileInThePortalsDocumentsArea()
        Dim url As String = AddFile("report.pdf", "report")
        Assert.Equal(0, New Service1().Publish(url, "Monthly report"))
        Dim context As PortalContext = PortalApplication.GetContext(New TopologyManager().PortalSites(New Uri(Site)))
        Dim area As Area = AreaManager.GetArea(context, AreaManager.GetSystemAreaGuid(context, SystemArea.Document))
        Assert.Contains(area.Listings.Cast(Of AreaListing)(), Function(listing) listing.Title = "Monthly report" AndAlso listing.URL = url)
    End Sub

    <Fact> Public Sub ErrorPaths_NoFile_AlreadyCheckedOut_NoSuchVersion()
        Dim missing As String = _folderUrl & "/missing.tif"
        ' The missing file gives a different code per method: -1 for status and version ID, -3 for
        ' check-out, check-in and properties, an empty holder, and 0 fields.
        Assert.Equal("-1", Soap("webFileStatus", "strInFileUrl", missing))
        Assert.Equal("-3", Soap("webCheckOut", "strOutFile", missing))
        Assert.Equal("", Soap("webGetFileCheckOutBy", "strInFileUrl", missing))
        Assert.Equal("0", Soap("webGetFieldList", "strInFileUrl", missing))
        Assert.Equal("-3", Soap("webCheckIn", "strInFileUrl", missing, "strCheckInComment", "", "strTitle", "", "strKeywords", "", "strDescription", ""))
        Assert.Equal("-3", Soap("AddFileProperty", "strFileFullUrl", missing, "strTitle", "", "strKeywords", "", "strDescription", ""))
        Assert.Equal("-1", Soap("webGetVersionID", "strInFileUrl", missing))
        ' The parent folder "no" does not exist, so writing the file fails and the answer is -1.
        ' The empty byteContext decodes to an empty array.
        Assert.Equal("-1", Soap("webAddFile", "strFileFullUrl", _folderUrl & "/no/folder.tif", "byteContext", ""))
        Dim url As String = AddFile("scan.tif", "scan")
        ' A file stored once has no earlier versions, so deleting version 1 fails and the answer
        ' is false.
        Assert.Equal("false", Soap("webDeleteVersions", "strInFileUrl", url, "nVerStart", 1, "nVerEnd", 2))
    End Sub

End Class
