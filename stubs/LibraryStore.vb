' Stand-in for the document-library server (not the real server): where documents live and what the
' server keeps about them. Documents are plain files under the folder that the LIBRARY_STANDIN_ROOT
' environment variable names (else <temp>/library-standin); a URL's path is the file's relative path.
' Check-out state, field values and versions are kept in memory while the process runs.
Imports System.IO
Imports System.Web

Friend Class DocumentState
    Public CheckOutStatus As Microsoft.SharePoint.SPFile.SPCheckOutStatus
    Public CheckedOutBy As String
    Public ReadOnly Fields As New Dictionary(Of String, Object)
    ' UI version of the current content: major * 512 + minor. A new document starts at 0.1.
    Public UIVersion As Integer = 1
    Public ReadOnly Versions As New List(Of Integer)

    ' The current content becomes a history version and the next version is the current one.
    Public Sub NewVersion(ByVal nextVersion As Integer)
        Versions.Add(UIVersion)
        UIVersion = nextVersion
    End Sub
End Class

Friend Module LibraryStore
    Private ReadOnly states As New Dictionary(Of String, DocumentState)

    Public Function Root() As String
        Dim folder As String = Environment.GetEnvironmentVariable("LIBRARY_STANDIN_ROOT")
        If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Path.GetTempPath(), "library-standin")
        Return folder
    End Function

    ' Absolute or server-relative URL -> file or folder path under the root.
    Public Function LocalPath(ByVal url As String) As String
        Dim urlPath As String = url
        If url.Contains("://") Then urlPath = New Uri(url).AbsolutePath
        Dim relative As String = HttpUtility.UrlDecode(urlPath).Trim("/"c)
        Return Path.Combine(Root(), relative.Replace("/"c, Path.DirectorySeparatorChar))
    End Function

    Public Function State(ByVal filePath As String) As DocumentState
        SyncLock states
            If Not states.ContainsKey(filePath) Then states(filePath) = New DocumentState()
            Return states(filePath)
        End SyncLock
    End Function

    Public Sub Forget(ByVal filePath As String)
        SyncLock states
            states.Remove(filePath)
        End SyncLock
    End Sub

    ' The request's user, else the user this process runs as.
    Public Function CurrentLogin() As String
        Dim context As HttpContext = HttpContext.Current
        If context IsNot Nothing AndAlso context.User IsNot Nothing AndAlso context.User.Identity.Name <> "" Then
            Return context.User.Identity.Name
        End If
        Return Environment.UserDomainName & "\" & Environment.UserName
    End Function

    ' scheme://host[:port] of a URL.
    Public Function SiteUrl(ByVal url As String) As String
        Return New Uri(url).GetLeftPart(UriPartial.Authority)
    End Function

    ' The personal site of DOMAIN\user is <site>/personal/user/.
    Public Function PersonalUrl(ByVal siteUrl As String, ByVal account As String) As String
        If String.IsNullOrEmpty(account) Then Throw New ArgumentException("No such user profile.")
        Dim name As String = account.Substring(account.LastIndexOf("\"c) + 1)
        Return LibraryStore.SiteUrl(siteUrl) & "/personal/" & Uri.EscapeDataString(name) & "/"
    End Function
End Module
