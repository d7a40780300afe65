' Stand-in for SharePoint Portal Server, which is not rebuilt: one portal, whose Documents area keeps
' in memory each listing that was updated.
Imports System.Collections

Namespace Microsoft.SharePoint.Portal

    Public Class PortalContext
    End Class

    Public Class PortalApplication

        Public Shared Function GetContext(ByVal site As Topology.PortalSite) As PortalContext
            Return New PortalContext
        End Function

    End Class

End Namespace

Namespace Microsoft.SharePoint.Portal.Topology

    Public Class PortalSite
    End Class

    Public Class PortalSiteCollection

        Private Shared ReadOnly s_portal As New PortalSite

        ''' <summary>
        ''' Any URL gives the one portal in this stub, while SharePoint looks up the portal site at
        ''' that URL.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal url As Uri) As PortalSite
            Get
                Return s_portal
            End Get
        End Property

    End Class

    Public Class TopologyManager

        Public ReadOnly Property PortalSites() As PortalSiteCollection
            Get
                Return New PortalSiteCollection
            End Get
        End Property

    End Class

End Namespace

Namespace Microsoft.SharePoint.Portal.SiteData

    Public Enum SystemArea
        Document
    End Enum

    Public Enum ListingType
        Document
    End Enum

    Public Class AreaManager

        Private Shared ReadOnly s_documents As New Area

        Public Shared Function GetSystemAreaGuid(ByVal context As PortalContext, ByVal area As SystemArea) As Guid
            Return s_documents.ID
        End Function

        Public Shared Function GetArea(ByVal context As PortalContext, ByVal id As Guid) As Area
            If id <> s_documents.ID Then Throw New ArgumentException("No area " & id.ToString() & ".")
            Return s_documents
        End Function

    End Class

    Public Class Area

        Public ReadOnly ID As Guid = Guid.NewGuid()
        Public ReadOnly Listings As New AreaListingCollection

    End Class

    ' Enumerates the listings that were updated.
    Public Class AreaListingCollection
        Implements IEnumerable

        Friend ReadOnly Kept As New List(Of AreaListing)

        ''' <summary>
        ''' Only the title and URL are kept here, and the description, type and audiences are
        ''' ignored, whereas the portal stores them on the listing; the listing is kept only once
        ''' Update is called.
        ''' </summary>
        Public Function AddListing(ByVal title As String, ByVal description As String, ByVal type As ListingType, ByVal url As String, ByVal audiences As Guid()) As AreaListing
            Return New AreaListing(Me, title, url)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            SyncLock Kept
                Return Kept.ToArray().GetEnumerator()
            End SyncLock
        End Function

    End Class

    Public Class AreaListing

        Private ReadOnly _owner As AreaListingCollection
        Public ReadOnly Title As String
        Public ReadOnly URL As String

        Friend Sub New(ByVal owner As AreaListingCollection, ByVal title As String, ByVal url As String)
            _owner = owner
            Me.Title = title
            Me.URL = url
        End Sub

        Public Sub Update()
            SyncLock _owner.Kept
                If Not _owner.Kept.Contains(Me) Then _owner.Kept.Add(Me)
            End SyncLock
        End Sub

    End Class

End Namespace
