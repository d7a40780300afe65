' Stand-in for SharePoint, which is not rebuilt: the site's folders and files are real folders and files
' under the SiteFolder setting; check-out, field values and versions are kept in memory for the process.
Imports System.IO

Namespace Microsoft.SharePoint

    Public Class SPSite

        Public ReadOnly Url As String

        Friend Sub New(ByVal url As String)
            Me.Url = url
        End Sub

    End Class

    Public Class SPWeb

        Public ReadOnly Url As String

        Friend Sub New(ByVal url As String)
            Me.Url = url
        End Sub

        ' A URL's path maps to the same path under the site folder.
        Friend Function MapUrl(ByVal url As String) As String
            Dim sitePath As String = Uri.UnescapeDataString(New Uri(New Uri(Me.Url), url).AbsolutePath)
            Return Path.Combine(Settings.SiteFolder, sitePath.TrimStart("/"c))
        End Function

        Public Function GetFile(ByVal url As String) As SPFile
            Return New SPFile(MapUrl(url))
        End Function

        Public Function GetFolder(ByVal url As String) As SPFolder
            Return New SPFolder(MapUrl(url))
        End Function

        Public ReadOnly Property Files() As SPFileCollection
            Get
                Return New SPFileCollection(Me)
            End Get
        End Property

    End Class

    Public Class SPFolder

        Private ReadOnly _path As String

        Friend Sub New(ByVal path As String)
            _path = path
        End Sub

        Public ReadOnly Property Exists() As Boolean
            Get
                Return Directory.Exists(_path)
            End Get
        End Property

    End Class

    Public Class SPFileCollection

        Private ReadOnly _web As SPWeb

        Friend Sub New(ByVal web As SPWeb)
            _web = web
        End Sub

        ' A file added is version 1, not checked out.
        Public Function Add(ByVal url As String, ByVal file As Byte(), ByVal overwrite As Boolean) As SPFile
            Dim filePath As String = _web.MapUrl(url)
            If Not overwrite AndAlso IO.File.Exists(filePath) Then Throw New IOException("The file exists: " & url)
            IO.File.WriteAllBytes(filePath, file)
            SyncLock FileState.All
                FileState.All(filePath) = New FileState
            End SyncLock
            Return New SPFile(filePath)
        End Function

    End Class

    Friend Class FileState

        Public Shared ReadOnly All As New Dictionary(Of String, FileState)

        Public CheckedOutBy As String
        Public Version As Integer = 1
        Public ReadOnly Versions As New List(Of Integer)
        Public Fields As New Dictionary(Of String, Object)

        ' The current version joins the earlier ones.
        Public Sub NewVersion()
            Versions.Add(Version)
            Version += 1
        End Sub

    End Class

    Public Class SPFile

        Public Enum SPCheckOutStatus
            None
            CheckOutInOffice
            CheckOutInWeb
        End Enum

        Private ReadOnly _path As String

        Friend Sub New(ByVal path As String)
            _path = path
        End Sub

        Public ReadOnly Property Exists() As Boolean
            Get
                Return File.Exists(_path)
            End Get
        End Property

        Private Function State() As FileState
            If Not Exists Then Throw New FileNotFoundException("The file does not exist.", _path)
            SyncLock FileState.All
                If Not FileState.All.ContainsKey(_path) Then FileState.All(_path) = New FileState
                Return FileState.All(_path)
            End SyncLock
        End Function

        Public ReadOnly Property CheckOutStatus() As SPCheckOutStatus
            Get
                If State().CheckedOutBy Is Nothing Then Return SPCheckOutStatus.None
                Return SPCheckOutStatus.CheckOutInWeb
            End Get
        End Property

        ' Nothing when the file is not checked out.
        Public ReadOnly Property CheckedOutBy() As SPUser
            Get
                If State().CheckedOutBy Is Nothing Then Return Nothing
                Return New SPUser(State().CheckedOutBy)
            End Get
        End Property

        Public Sub CheckOut()
            State().CheckedOutBy = Settings.LogonUser
        End Sub

        ''' <summary>
        ''' The check-in comment is ignored here, whereas SharePoint records it with the new
        ''' version.
        ''' </summary>
        Public Sub CheckIn(ByVal checkInComment As String)
            State().CheckedOutBy = Nothing
            State().NewVersion()
        End Sub

        Public Sub SaveBinary(ByVal file As Byte())
            IO.File.WriteAllBytes(_path, file)
            State().NewVersion()
        End Sub

        Public ReadOnly Property Item() As SPListItem
            Get
                Return New SPListItem(State())
            End Get
        End Property

        Public ReadOnly Property UIVersion() As Integer
            Get
                Return State().Version
            End Get
        End Property

        Public ReadOnly Property Versions() As SPFileVersionCollection
            Get
                Return New SPFileVersionCollection(State())
            End Get
        End Property

    End Class

    ' The file's earlier version numbers.
    Public Class SPFileVersionCollection

        Private ReadOnly _state As FileState

        Friend Sub New(ByVal state As FileState)
            _state = state
        End Sub

        Public Sub DeleteByID(ByVal id As Integer)
            If Not _state.Versions.Remove(id) Then Throw New ArgumentException("No version " & id & ".")
        End Sub

    End Class

    Public Class SPUser

        Public ReadOnly LoginName As String

        Friend Sub New(ByVal loginName As String)
            Me.LoginName = loginName
        End Sub

    End Class

    Public Class SPField

        Public ReadOnly InternalName As String
        Public ReadOnly Title As String

        Friend Sub New(ByVal name As String)
            InternalName = name
            Title = name
        End Sub

    End Class

    ' Every item has the fields Title, Keywords and Description; values set are kept on Update.
    Public Class SPListItem

        Private ReadOnly _state As FileState
        Private ReadOnly _values As Dictionary(Of String, Object)

        Friend Sub New(ByVal state As FileState)
            _state = state
            _values = New Dictionary(Of String, Object)(state.Fields)
        End Sub

        ''' <summary>
        ''' Every item gives these same three fields here, whatever the file's list, whereas
        ''' SharePoint gives the fields of the item's list, and each field's Title equals its
        ''' internal name.
        ''' </summary>
        Public ReadOnly Property Fields() As SPField()
            Get
                Return New SPField() {New SPField("Title"), New SPField("Keywords"), New SPField("Description")}
            End Get
        End Property

        ''' <summary>
        ''' A field that was never set gives Nothing here, and any name can be set, whereas
        ''' SharePoint throws an ArgumentException for a field the list does not have.
        ''' </summary>
        Default Public Property Item(ByVal fieldName As String) As Object
            Get
                Dim value As Object = Nothing
                _values.TryGetValue(fieldName, value)
                Return value
            End Get
            Set(ByVal value As Object)
                _values(fieldName) = value
            End Set
        End Property

        Public Sub Update()
            _state.Fields = New Dictionary(Of String, Object)(_values)
        End Sub

    End Class

End Namespace
