Imports System.Web.Services

''' <summary>
''' The namespace set here qualifies every web method's SOAP messages, so clients built against this
''' service must use the same value.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://localhost/ConnectWebService/ConnectService.asmx")> _
Public Class Service1
    Inherits System.Web.Services.WebService

#Region " Web 服务设计器生成的代码 "

    '该调用是 Web 服务设计器所必需的。
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        '该调用是 Web 服务设计器所必需的。
        InitializeComponent()

        '在此处添加任何初始化代码
    End Sub

    'Web 服务设计器所必需的
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        'CODEGEN: Web 服务设计器所必需的
    End Sub

    ''' <summary>
    ''' Releases the designer container only during explicit disposal; when called from finalization
    ''' it goes straight to the base class.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        '不要删除以下过程。它是 Web 服务设计器所必需的
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region
    '声明一些字符常量
    Const DESCRIPTION As String = "Description"
    ''' <summary>
    ''' These three internal column names choose which list item fields webCheckIn and
    ''' AddFileProperty write and which bits webGetFieldList reports.
    ''' </summary>
    Const KEYWORDS As String = "Keywords"
    Const TITLE As String = "Title"

    ''' <summary>
    ''' Returns True on every call and touches no SharePoint object, so a caller can use it only to
    ''' learn that the service answers.
    ''' </summary>
    <WebMethod()> Public Function webSendSignal() As Boolean
        Dim bSignal As Boolean
        bSignal = True
        Return bSignal
    End Function

    ''' <summary>
    ''' Returns 1 when the folder exists, 0 when GetFolder gives nothing or a folder that does not
    ''' exist, and the VB error number when any step raises.
    ''' </summary>
    <WebMethod()> Public Function webFolderExist(ByVal strInFolderUrl As String) As Integer
        On Error GoTo ErrorHandler
        Dim pContext As System.Web.HttpContext
        ' A request object is built from the given URL so that GetContextWeb resolves the
        ' SharePoint web holding that URL; the later methods repeat this same setup.
        Dim pRequest As New System.Web.HttpRequest("", strInFolderUrl, "")
        Dim pResponse As New System.Web.HttpResponse(Nothing)
        pContext = New System.Web.HttpContext(pRequest, pResponse)

        Dim spFolder As Microsoft.SharePoint.SPFolder
        Dim spWeb As Microsoft.SharePoint.SPWeb
        spWeb = Microsoft.SharePoint.WebControls.SPControl.GetContextWeb(pContext)
        spFolder = spWeb.GetFolder(strInFolderUrl)
        If Not spFolder Is Nothing Then

            If spFolder.Exists Then
                Return 1
            End If
        End If
        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return 0
ErrorHandler:
        Dim nError As Integer
        nError = Err.Number
        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        ' Err.Number is returned directly, so a caller must treat any value other than 0 and 1 as
        ' an error code.
        Return nError
    End Function


    ''' <summary>
    ''' Encodes the file state as 1 when not checked out, 2 when checked out in Office and 3 when
    ''' checked out on the web, keeping -1 for a missing file, any other status and any error alike.
    ''' </summary>
    <WebMethod()> _
    Public Function webFileStatus(ByVal strInFileUrl As String) As Integer
        On Error GoTo ErrorHandler

        Dim pContext As System.Web.HttpContext
        Dim pRequest As New System.Web.HttpRequest("", strInFileUrl, "")
        Dim pResponse As New System.Web.HttpResponse(Nothing)
        pContext = New System.Web.HttpContext(pRequest, pResponse)

        Dim spFile As Microsoft.SharePoint.SPFile
        Dim spWeb As Microsoft.SharePoint.SPWeb
        spWeb = Microsoft.SharePoint.WebControls.SPControl.GetContextWeb(pContext)
        spFile = spWeb.GetFile(strInFileUrl)
        Dim lFileStatus As Integer
        lFileStatus = -1

        If Not spFile Is Nothing Then
            If spFile.Exists Then
                Select Case spFile.CheckOutStatus
                    'the file is not CheckOut
                    Case Microsoft.SharePoint.SPFile.SPCheckOutStatus.None
                        lFileStatus = 1
                    Case Microsoft.SharePoint.SPFile.SPCheckOutStatus.CheckOutInOffice
                        lFileStatus = 2
                    Case Microsoft.SharePoint.SPFile.SPCheckOutStatus.CheckOutInWeb
                        lFileStatus = 3
                End Select
            End If
        End If
        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return lFileStatus
ErrorHandler:
        Dim nError As Integer
        nError = -1
        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return nError

    End Function

    ''' <summary>
    ''' Gives the login name of the user holding the checkout, or an empty string when the file is
    ''' missing or any step raises.
    ''' </summary>
    <WebMethod()> Public Function webGetFileCheckOutBy(ByVal strInFileUrl As String) As String
        On Error GoTo ErrorHandler
        Dim pContext As System.Web.HttpContext
        Dim pRequest As New System.Web.HttpRequest("", strInFileUrl, "")
        Dim pResponse As New System.Web.HttpResponse(Nothing)
        pContext = New System.Web.HttpContext(pRequest, pResponse)

        Dim spFile As Microsoft.SharePoint.SPFile
        Dim spWeb As Microsoft.SharePoint.SPWeb
        spWeb = Microsoft.SharePoint.WebControls.SPControl.GetContextWeb(pContext)
        spFile = spWeb.GetFile(strInFileUrl)
        If Not spFile Is Nothing Then
            If spFile.Exists Then
                Dim spUser As Microsoft.SharePoint.SPUser
                spUser = spFile.CheckedOutBy
                ' When no user is assigned, reading LoginName raises, and the handler turns that
                ' into the same empty string.
                Dim strFileUserID As String = spUser.LoginName
                Return strFileUserID
            End If
        End If

        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return ""
ErrorHandler:

        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return ""
    End Function

    ''' <summary>
    ''' Returns 0 after check-in and property update, -3 when the file does not exist, or the raised
    ''' error number.
    ''' </summary>
    <WebMethod()> Public Function webCheckIn(ByVal strInFileUrl As String, ByVal strCheckInComment As String, ByVal strTitle As String, ByVal strKeywords As String, ByVal strDescription As String) As Integer

        On Error GoTo ErrorHandler

        Dim pContext As System.Web.HttpContext
        Dim spFile As Microsoft.SharePoint.SPFile
        Dim spWeb As Microsoft.SharePoint.SPWeb
        Dim nError As Integer = -1
        Dim pRequest As New System.Web.HttpRequest("", strInFileUrl, "")
        Dim pResponse As New System.Web.HttpResponse(Nothing)
        pContext = New System.Web.HttpContext(pRequest, pResponse)

        spWeb = Microsoft.SharePoint.WebControls.SPControl.GetContextWeb(pContext)
        spFile = spWeb.GetFile(strInFileUrl)
        Dim spCheckoutstatus As Microsoft.SharePoint.SPFile.SPCheckOutStatus

        ' spFile is used without a Nothing check, so a null result falls to the handler and comes
        ' back as an error number.
        If spFile.Exists Then

            spCheckoutstatus = spFile.CheckOutStatus

            'first,check out
            If spCheckoutstatus = Microsoft.SharePoint.SPFile.SPCheckOutStatus.None Then
                ' A file that is not checked out is checked out first, so CheckIn always has a
                ' checkout to end.
                spFile.CheckOut()
                spFile.CheckIn(strCheckInComment)
                nError = 0
            Else
                spFile.CheckIn(strCheckInComment)
                nError = 0
            End If

            Dim field As Microsoft.SharePoint.SPField
            Dim fieldItem As Microsoft.SharePoint.SPListItem
            ' The properties are written after check-in through the list item, so this update is
            ' not part of the checked-in version's comment.
            fieldItem = spFile.Item
            For Each field In fieldItem.Fields
                If field.InternalName = TITLE Then
                    ' Fields are matched on InternalName but written through the item indexer by
                    ' display Title, so a renamed column is still found.
                    fieldItem(field.Title) = strTitle
                End If

                If field.InternalName = KEYWORDS Then
                    fieldItem(field.Title) = strKeywords
                End If
                If field.InternalName = DESCRIPTION Then
                    fieldItem(field.Title) = strDescription
                End If
            Next

            ' One Update call saves all three property changes together.
            fieldItem.Update()
        Else
            nError = -3
        End If

        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return nError
ErrorHandler:

        Dim nError1 As Integer
        nError1 = Err.Number
        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return nError1
    End Function

    ''' <summary>
    ''' Returns 0 when it checks the file out, -2 when the file is already checked out by anyone, -3
    ''' when the file does not exist, or the raised error number.
    ''' </summary>
    <WebMethod()> Public Function webCheckOut(ByVal strOutFile As String) As Integer
        On Error GoTo ErrorHandler
        Dim pContext As System.Web.HttpContext
        Dim spFile As Microsoft.SharePoint.SPFile
        Dim nError As Integer = -1
        Dim pRequest As New System.Web.HttpRequest("", strOutFile, "")
        Dim pResponse As New System.Web.HttpResponse(Nothing)
        pContext = New System.Web.HttpContext(pRequest, pResponse)
        Dim spWeb As Microsoft.SharePoint.SPWeb
        spWeb = Microsoft.SharePoint.WebControls.SPControl.GetContextWeb(pContext)
        spFile = spWeb.GetFile(strOutFile)

        If spFile.Exists Then
            If Microsoft.SharePoint.SPFile.SPCheckOutStatus.None = spFile.CheckOutStatus Then
                'file is not checkout
                spFile.CheckOut()
                nError = 0
            Else
                ' The early returns at -2 and -3 skip the reference clearing below.
                Return -2
            End If
        Else
            Return -3
        End If
        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return nError
ErrorHandler:
        Dim nError1 As Integer
        nError1 = Err.Number
        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return nError1
    End Function
    ''' <summary>
    ''' Adds a document listing to the portal's Document system area and returns 0, or the raised
    ''' error number on any failure.
    ''' </summary>
    <WebMethod()> Public Function Publish(ByVal strFileUrl As String, ByVal strFileName As String) As Integer
        Dim nError As Integer = -1

        On Error GoTo ErrorHandler
        Dim pPath As System.Uri = New Uri("http://" + System.Net.Dns.GetHostName())
        Dim tm As Microsoft.SharePoint.Portal.Topology.TopologyManager = New Microsoft.SharePoint.Portal.Topology.TopologyManager
        Dim PortalSite As Microsoft.SharePoint.Portal.Topology.PortalSite = tm.PortalSites.Item(pPath)
        Dim pPortalSite As Microsoft.SharePoint.Portal.PortalContext
        pPortalSite = Microsoft.SharePoint.Portal.PortalApplication.GetContext(PortalSite)
        Dim pIdFile As System.Guid

        ' The Document system area GUID is resolved per portal context, and GetArea then loads
        ' that area's listings.
        pIdFile = Microsoft.SharePoint.Portal.SiteData.AreaManager.GetSystemAreaGuid(pPortalSite, Microsoft.SharePoint.Portal.SiteData.SystemArea.Document)
        Dim pArea As Microsoft.SharePoint.Portal.SiteData.Area
        pArea = Microsoft.SharePoint.Portal.SiteData.AreaManager.GetArea(pPortalSite, pIdFile)
        Dim pDoc(20) As System.Guid
        Dim pListing As Microsoft.SharePoint.Portal.SiteData.AreaListing
        Dim plist As Microsoft.SharePoint.Portal.SiteData.AreaListingCollection
        plist = pArea.Listings
        ' strFileName is passed as both of the first two AddListing arguments, and strFileUrl is
        ' the document link the listing points to.
        pListing = plist.AddListing(strFileName, strFileName, Microsoft.SharePoint.Portal.SiteData.ListingType.Document, strFileUrl, pDoc)
        pListing.Update()

        nError = 0
        pPath = Nothing
        tm = Nothing
        Return nError '0
ErrorHandler:
        nError = Err.Number
        pPath = Nothing
        tm = Nothing
        Return nError
    End Function
    ''' <summary>
    ''' Overwrites an existing file's content with SaveBinary, otherwise creates it with overwrite
    ''' enabled; returns 0 on success and -1 on any error.
    ''' </summary>
    <WebMethod()> Public Function webAddFile(ByVal strFileFullUrl As String, ByVal byteContext As Byte()) As Integer
        On Error GoTo ErrorHandler
        Dim pContext As System.Web.HttpContext
        Dim pFile As Microsoft.SharePoint.SPFile
        Dim pRequest As New System.Web.HttpRequest("", strFileFullUrl, "")
        Dim pResponse As New System.Web.HttpResponse(Nothing)
        pContext = New System.Web.HttpContext(pRequest, pResponse)

        Dim spWeb As Microsoft.SharePoint.SPWeb
        spWeb = Microsoft.SharePoint.WebControls.SPControl.GetContextWeb(pContext)
        pFile = spWeb.GetFile(strFileFullUrl)
        If Not pFile Is Nothing Then

            If pFile.Exists Then
                pFile.SaveBinary(byteContext)
            Else
                ' Passing True lets Files.Add replace a file that appears between the existence
                ' check and this call.
                spWeb.Files.Add(strFileFullUrl, byteContext, True)
            End If
        Else
            spWeb.Files.Add(strFileFullUrl, byteContext, True)
        End If

        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return 0

ErrorHandler:
        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return -1
    End Function
    ''' <summary>
    ''' Sets the Title, Keywords and Description columns on the file's list item; returns 0 on
    ''' success, -3 when the file does not exist, and -2 on any error.
    ''' </summary>
    <WebMethod()> Public Function AddFileProperty(ByVal strFileFullUrl As String, ByVal strTitle As String, ByVal strKeywords As String, ByVal strDescription As String) As Integer
        On Error GoTo ErrorHandler

        Dim lRet As Integer = -1

        Dim pContext As System.Web.HttpContext
        Dim pFile As Microsoft.SharePoint.SPFile
        Dim pRequest As New System.Web.HttpRequest("", strFileFullUrl, "")
        Dim pResponse As New System.Web.HttpResponse(Nothing)
        pContext = New System.Web.HttpContext(pRequest, pResponse)
        ' Resume Next lets a failed lookup or item read continue to the Exists test, so a missing
        ' file reports -3 instead of reaching the handler.
        On Error Resume Next
        Dim spWeb As Microsoft.SharePoint.SPWeb
        spWeb = Microsoft.SharePoint.WebControls.SPControl.GetContextWeb(pContext)
        pFile = spWeb.GetFile(strFileFullUrl)
        Dim fieldItem As Microsoft.SharePoint.SPListItem
        fieldItem = pFile.Item
        ' From here on errors jump to the handler again; if pFile itself is Nothing, reading
        ' Exists raises and the result is -2.
        On Error GoTo ErrorHandler

        If pFile.Exists Then
            Dim field As Microsoft.SharePoint.SPField
            For Each field In fieldItem.Fields
                If field.InternalName = TITLE Then
                    fieldItem(field.Title) = strTitle
                End If

                If field.InternalName = KEYWORDS Then
                    fieldItem(field.Title) = strKeywords
                End If
                If field.InternalName = DESCRIPTION Then
                    fieldItem(field.Title) = strDescription
                End If
            Next

            fieldItem.Update()
        Else
            lRet = -3
            pRequest = Nothing
            pResponse = Nothing
            pContext = Nothing
            Return lRet
        End If
        lRet = 0
        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return lRet
ErrorHandler:
        lRet = -2
        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return lRet
    End Function

    ''' <summary>
    ''' Builds a bit mask of the columns present: Title 1, Description 2, Keywords 4, so an item
    ''' with Title and Keywords yields 5.
    ''' </summary>
    <WebMethod()> Public Function webGetFieldList(ByVal strInFileUrl As String) As Integer
        On Error GoTo ErrorHandler
        Dim pContext As System.Web.HttpContext
        Dim nRetValue As Integer = 0
        Dim pRequest As New System.Web.HttpRequest("", strInFileUrl, "")
        Dim pResponse As New System.Web.HttpResponse(Nothing)
        pContext = New System.Web.HttpContext(pRequest, pResponse)
        Dim spFile As Microsoft.SharePoint.SPFile
        Dim spWeb As Microsoft.SharePoint.SPWeb
        spWeb = Microsoft.SharePoint.WebControls.SPControl.GetContextWeb(pContext)
        spFile = spWeb.GetFile(strInFileUrl)
        Dim field As Microsoft.SharePoint.SPField
        Dim fieldItem As Microsoft.SharePoint.SPListItem
        fieldItem = spFile.Item

        For Each field In fieldItem.Fields
            If field.InternalName = TITLE Then
                nRetValue = nRetValue Or 1
            End If
            If field.InternalName = DESCRIPTION Then
                nRetValue = nRetValue Or 2
            End If
            If field.InternalName = KEYWORDS Then
                nRetValue = nRetValue Or 4
            End If
        Next

        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return nRetValue
' An error also returns 0, so a caller cannot tell a failed lookup from an item without any of the
' three columns.
ErrorHandler:
        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return 0
    End Function

    ''' <summary>
    ''' Returns the file's UIVersion, or -1 when the lookup or the property read raises.
    ''' </summary>
    <WebMethod()> Public Function webGetVersionID(ByVal strInFileUrl As String) As Integer

        On Error GoTo ErrorHandler
        Dim pContext As System.Web.HttpContext
        Dim nRetValue As Integer = 0

        Dim pRequest As New System.Web.HttpRequest("", strInFileUrl, "")
        Dim pResponse As New System.Web.HttpResponse(Nothing)
        pContext = New System.Web.HttpContext(pRequest, pResponse)

        Dim spFile As Microsoft.SharePoint.SPFile
        Dim spWeb As Microsoft.SharePoint.SPWeb
        spWeb = Microsoft.SharePoint.WebControls.SPControl.GetContextWeb(pContext)
        spFile = spWeb.GetFile(strInFileUrl)
        Dim lVerID As Integer
        lVerID = spFile.UIVersion

        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return lVerID
ErrorHandler:
        lVerID = -1
        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return lVerID
    End Function

    ''' <summary>
    ''' Deletes version IDs from nVerStart up to nVerEnd minus one, so 3 and 6 delete 3, 4 and 5;
    ''' when nVerEnd is not above nVerStart nothing is deleted and True is still returned.
    ''' </summary>
    <WebMethod()> Public Function webDeleteVersions(ByVal strInFileUrl As String, ByVal nVerStart As Integer, ByVal nVerEnd As Integer) As Boolean
        On Error GoTo ErrorHandler
        Dim pContext As System.Web.HttpContext
        Dim pRequest As New System.Web.HttpRequest("", strInFileUrl, "")
        Dim pResponse As New System.Web.HttpResponse(Nothing)
        pContext = New System.Web.HttpContext(pRequest, pResponse)

        Dim spFile As Microsoft.SharePoint.SPFile
        Dim spWeb As Microsoft.SharePoint.SPWeb
        Dim i As Integer
        spWeb = Microsoft.SharePoint.WebControls.SPControl.GetContextWeb(pContext)
        spFile = spWeb.GetFile(strInFileUrl)
        ' Any DeleteByID failure stops the loop, leaves earlier deletions in place and returns
        ' False.
        For i = nVerStart To nVerEnd - 1
            spFile.Versions.DeleteByID(i)
        Next
        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return True
ErrorHandler:
        pRequest = Nothing
        pResponse = Nothing
        pContext = Nothing
        Return False

    End Function
End Class
