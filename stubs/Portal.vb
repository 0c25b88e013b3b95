' Stand-in for the document-library server's portal and user-profile services (not the real
' server): a portal site per URL, the personal site of a user profile (<site>/personal/<user>/), and
' listings added to a portal area, kept in memory while the process runs.
Namespace Microsoft.SharePoint.Portal.Topology
    Public Class PortalSite
        Public ReadOnly Uri As Uri

        Friend Sub New(ByVal siteUri As Uri)
            Uri = siteUri
        End Sub
    End Class

    Public Class TopologyManager
        Public ReadOnly Property PortalSites(ByVal siteUri As Uri) As PortalSite
            Get
                Return New PortalSite(siteUri)
            End Get
        End Property
    End Class
End Namespace

Namespace Microsoft.SharePoint.Portal
    Public Class PortalContext
        Public ReadOnly Site As Topology.PortalSite

        Friend Sub New(ByVal site As Topology.PortalSite)
            Me.Site = site
        End Sub
    End Class

    Public Class PortalApplication
        Public Shared Function GetContext(ByVal site As Topology.PortalSite) As PortalContext
            Return New PortalContext(site)
        End Function
    End Class
End Namespace

Namespace Microsoft.SharePoint.Portal.UserProfiles
    Public Class UserProfile
        Public ReadOnly PersonalUrl As String

        Friend Sub New(ByVal personalUrl As String)
            Me.PersonalUrl = personalUrl
        End Sub
    End Class

    Public Class UserProfileManager
        Private ReadOnly _context As PortalContext

        Public Sub New(ByVal context As PortalContext)
            _context = context
        End Sub

        Public Function GetUserProfile(ByVal account As String) As UserProfile
            Return New UserProfile(LibraryStore.PersonalUrl(_context.Site.Uri.AbsoluteUri, account))
        End Function
    End Class
End Namespace

Namespace Microsoft.SharePoint.Portal.SiteData
    Public Enum SystemArea
        All
    End Enum

    Public Enum ListingType
        URL
    End Enum

    Public Class AreaListing
        Public ReadOnly Title As String
        Public ReadOnly Url As String
        Private ReadOnly _listings As AreaListingCollection

        Friend Sub New(ByVal listings As AreaListingCollection, ByVal title As String, ByVal url As String)
            _listings = listings
            Me.Title = title
            Me.Url = url
        End Sub

        Public Sub Update()
            SyncLock _listings
                If Not _listings.Contains(Me) Then _listings.Add(Me)
            End SyncLock
        End Sub
    End Class

    Public Class AreaListingCollection
        Inherits List(Of AreaListing)

        ''' <summary>
        ''' The description, type and listing types are dropped in this stub, while the portal's own
        ''' AddListing stores them with the listing.
        ''' </summary>
        Public Function AddListing(ByVal title As String, ByVal description As String, ByVal type As ListingType, ByVal url As String, ByVal listingTypes() As Guid) As AreaListing
            Return New AreaListing(Me, title, url)
        End Function
    End Class

    Public Class Area
        Public ReadOnly Listings As New AreaListingCollection()
    End Class

    Public Class AreaManager
        Private Shared ReadOnly areas As New Dictionary(Of Guid, Area)

        Public Shared Function GetSystemAreaGuid(ByVal context As PortalContext, ByVal systemArea As SystemArea) As Guid
            Return New Guid(CInt(systemArea) + 1, 0, 0, New Byte(7) {})
        End Function

        Public Shared Function GetArea(ByVal context As PortalContext, ByVal areaGuid As Guid) As Area
            SyncLock areas
                If Not areas.ContainsKey(areaGuid) Then areas(areaGuid) = New Area()
                Return areas(areaGuid)
            End SyncLock
        End Function
    End Class
End Namespace

Namespace Microsoft.Office.Server
    Public Class ServerContext
        Friend ReadOnly Site As Microsoft.SharePoint.SPSite

        Private Sub New(ByVal site As Microsoft.SharePoint.SPSite)
            Me.Site = site
        End Sub

        Public Shared Function GetContext(ByVal site As Microsoft.SharePoint.SPSite) As ServerContext
            Return New ServerContext(site)
        End Function
    End Class
End Namespace

Namespace Microsoft.Office.Server.UserProfiles
    Public Class UserProfile
        Public ReadOnly PersonalUrl As Uri

        Friend Sub New(ByVal personalUrl As Uri)
            Me.PersonalUrl = personalUrl
        End Sub
    End Class

    Public Class UserProfileManager
        Private ReadOnly _context As ServerContext

        Public Sub New(ByVal context As ServerContext)
            _context = context
        End Sub

        Public Function GetUserProfile(ByVal account As String) As UserProfile
            Return New UserProfile(New Uri(LibraryStore.PersonalUrl(_context.Site.Url, account)))
        End Function
    End Class
End Namespace
