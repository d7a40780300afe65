' Stand-in for SharePoint, which is not rebuilt: the web part base that hosts WebPart1, with only the
' members the parts call.
Imports System.Reflection
Imports System.Web.UI

Namespace Microsoft.SharePoint.WebPartPages

    Public Enum Storage
        None
        Personal
    End Enum

    <AttributeUsage(AttributeTargets.Property)> _
    Public Class WebPartStorageAttribute
        Inherits Attribute

        Public ReadOnly Kind As Storage

        Public Sub New(ByVal kind As Storage)
            Me.Kind = kind
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Property)> _
    Public Class FriendlyNameAttribute
        Inherits Attribute

        Public ReadOnly Name As String

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    ' A naming container, so that the children a part creates raise their events on postback.
    Public MustInherit Class WebPart
        Inherits Control
        Implements INamingContainer

        ' Personal property values by logon user and part, kept for the life of the process.
        Private Shared ReadOnly s_personal As New Dictionary(Of String, Dictionary(Of String, Object))

        Private _saveProperties As Boolean

        ' Set True in a request to keep the part's personal properties for the logon user.
        Public Property SaveProperties() As Boolean
            Get
                Return _saveProperties
            End Get
            Set(ByVal value As Boolean)
                _saveProperties = value
            End Set
        End Property

        Protected Overridable Sub RenderWebPart(ByVal output As HtmlTextWriter)
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            RenderWebPart(writer)
        End Sub

        ' _WPQ_ becomes a token unique to the part on its page, _LogonUser_ the logon user (DOMAIN\name).
        Public Function ReplaceTokens(ByVal text As String) As String
            Return text.Replace("_WPQ_", ClientID).Replace("_LogonUser_", Settings.LogonUser)
        End Function

        Private ReadOnly Property PersonalKey() As String
            Get
                Return Settings.LogonUser & "|" & UniqueID
            End Get
        End Property

        Private Function PersonalProperties() As List(Of PropertyInfo)
            Dim found As New List(Of PropertyInfo)
            For Each p As PropertyInfo In Me.GetType().GetProperties()
                Dim storage As WebPartStorageAttribute = CType(Attribute.GetCustomAttribute(p, GetType(WebPartStorageAttribute)), WebPartStorageAttribute)
                If storage IsNot Nothing AndAlso storage.Kind = WebPartPages.Storage.Personal Then found.Add(p)
            Next
            Return found
        End Function

        ' The kept values are set back before the Init event is raised.
        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            Dim values As Dictionary(Of String, Object) = Nothing
            SyncLock s_personal
                s_personal.TryGetValue(PersonalKey, values)
            End SyncLock
            If values IsNot Nothing Then
                For Each p As PropertyInfo In PersonalProperties()
                    p.SetValue(Me, values(p.Name), Nothing)
                Next
            End If
            MyBase.OnInit(e)
        End Sub

        Protected Overrides Sub OnUnload(ByVal e As EventArgs)
            If _saveProperties Then
                Dim values As New Dictionary(Of String, Object)
                For Each p As PropertyInfo In PersonalProperties()
                    values(p.Name) = p.GetValue(Me, Nothing)
                Next
                SyncLock s_personal
                    s_personal(PersonalKey) = values
                End SyncLock
            End If
            MyBase.OnUnload(e)
        End Sub
    End Class

End Namespace
