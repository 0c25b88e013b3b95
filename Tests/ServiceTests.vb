Imports System.IO
Imports System.Security.Principal
Imports System.Web
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Portal
Imports Microsoft.SharePoint.Portal.SiteData
Imports Microsoft.SharePoint.Portal.Topology
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Both versions of the document web service, called as ASP.NET calls them: on a request of the
' library's site by a signed-in user, against the stand-in library under a temporary folder.
Public Class ServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Every document URL is built on this host. LibraryStore maps only the URL's path to a file,
    ''' so the host does not affect where files live.
    ''' </summary>
    Private Const Site As String = "http://127.0.0.1"
    ''' <summary>
    ''' This is the user the request context carries. Check-out and login calls are expected to
    ''' report exactly this name.
    ''' </summary>
    Private Const Login As String = "CORP\scanuser"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets an empty library folder of its
    ''' own.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "service-tests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' "Shared Documents" is the library. Its URL form "Shared%20Documents" is URL-decoded back
        ' to this folder name.
        Directory.CreateDirectory(Path.Combine(root, "Shared Documents"))
        ' LibraryStore.Root reads this variable on every call. Because environment variables are
        ' process-wide, test parallelization is disabled for the assembly.
        Environment.SetEnvironmentVariable("LIBRARY_STANDIN_ROOT", root)
        ' The request names the service's .asmx on the site, as ASP.NET would for a web-service
        ' call. The response writes to a StringWriter that is never read.
        Dim context As New HttpContext(New HttpRequest("", Site & "/ScandAllConnService.asmx", ""), New HttpResponse(New StringWriter()))
        context.User = New GenericPrincipal(New GenericIdentity(Login), New String() {})
        ' LibraryStore.CurrentLogin takes the user from HttpContext.Current. Without a context it
        ' would fall back to the process account.
        HttpContext.Current = context
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        HttpContext.Current = Nothing
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' The result is typed Object, so every svc call in the tests is resolved by name at run time,
    ''' and the same test body runs against either class.
    ''' </summary>
    Private Shared Function Service(ByVal version As String) As Object
        If version = "older" Then Return New ScandAllSPSService.ScandAllConnService()
        Return New ScandAllConnService.ScandAllConnService()
    End Function

    ' A new document in the library, with its URL.
    Private Function Document(ByVal name As String, ByVal content As String) As String
        ' The file is written straight into the library folder, so the service sees it as an
        ' existing document that was never checked out.
        File.WriteAllText(Path.Combine(root, "Shared Documents", name), content)
        Return Site & "/Shared%20Documents/" & name
    End Function

    Private Function Content(ByVal name As String) As String
        Return File.ReadAllText(Path.Combine(root, "Shared Documents", name))
    End Function

    Private Shared Function Item(ByVal url As String) As SPListItem
        ' The fields are read back through the SharePoint object model: site, then web, then file,
        ' then item. This checks what the service stored rather than its return code.
        Return New SPSite(url).OpenWeb().GetFile(url).Item
    End Function

    ''' <summary>
    ''' No file of this name is ever written, so every call on it takes the "document not found"
    ''' path.
    ''' </summary>
    Private Const Missing As String = Site & "/Shared%20Documents/missing.pdf"

    <Theory, InlineData("older"), InlineData("newer")>
    Public Sub SignalAndFunctionLevel(ByVal version As String)
        Dim svc = Service(version)
        Assert.True(svc.webSendSignal())
        ' Both versions must report function level 4.
        Assert.Equal(4, svc.webSendFunctionLevel())
    End Sub

    <Theory, InlineData("older"), InlineData("newer")>
    Public Sub FolderExistsOnlyForLibraryFolders(ByVal version As String)
        Dim svc = Service(version)
        Assert.Equal(1, svc.webFolderExist(Site & "/Shared%20Documents"))
        ' Existence follows the folder on disk. "Other Documents" was never created, so the result
        ' is 0.
        Assert.Equal(0, svc.webFolderExist(Site & "/Other%20Documents"))
    End Sub

    <Theory, InlineData("older"), InlineData("newer")>
    Public Sub FileStatusFollowsCheckOut(ByVal version As String)
        Dim svc = Service(version)
        Dim url As String = Document("status.pdf", "pdf")
        Assert.Equal(1, svc.webFileStatus(url))
        svc.webCheckOut(url)
        ' The expected statuses are 1 before check-out, 3 after it, and -1 for a document that
        ' does not exist.
        Assert.Equal(3, svc.webFileStatus(url))
        Assert.Equal(-1, svc.webFileStatus(Missing))
    End Sub

    <Theory, InlineData("older"), InlineData("newer")>
    Public Sub CheckOutMarksTheUserOnce(ByVal version As String)
        Dim svc = Service(version)
        Dim url As String = Document("out.pdf", "pdf")
        Assert.Equal(0, svc.webCheckOut(url))
        Assert.Equal(Login, svc.webGetFileCheckOutBy(url))
        ' A second check-out of the same document returns -2, and a missing document returns -3.
        ' The first call returns 0 and records the request's user.
        Assert.Equal(-2, svc.webCheckOut(url))
        Assert.Equal(-3, svc.webCheckOut(Missing))
    End Sub

    <Theory, InlineData("older"), InlineData("newer")>
    Public Sub CheckInSetsLocalizedFields(ByVal version As String)
        Dim svc = Service(version)
        Dim url As String = Document("in.pdf", "pdf")
        Assert.Equal(0, svc.webCheckIn(url, "scanned", "Invoice", "bills", "March"))
        Assert.Equal(1, svc.webFileStatus(url))
        ' The check-in stores new content. The version therefore moves from 1 (0.1, with major *
        ' 512 + minor) to 2 (0.2), and the status returns to 1.
        Assert.Equal(2, svc.webGetVersionID(url))
        Dim fields As SPListItem = Item(url)
        Assert.Equal("Invoice", fields("Title"))
        Assert.Equal("bills", fields("Keywords"))
        Assert.Equal("March", fields("Description"))
        ' As with check-out, a missing document gives -3.
        Assert.Equal(-3, svc.webCheckIn(Missing, "", "", "", ""))
    End Sub

    <Theory, InlineData("older"), InlineData("newer")>
    Public Sub AddFileCreatesThenOverwrites(ByVal version As String)
        Dim svc = Service(version)
        Dim url As String = Site & "/Shared%20Documents/added.txt"
        Assert.Equal(0, svc.webAddFile(url, Text.Encoding.ASCII.GetBytes("first")))
        Assert.Equal(0, svc.webAddFile(url, Text.Encoding.ASCII.GetBytes("second")))
        Assert.Equal("second", Content("added.txt"))
        ' The second write overwrites the first rather than failing, and it adds a version: 1
        ' becomes 2.
        Assert.Equal(2, svc.webGetVersionID(url))
    End Sub

    <Theory, InlineData("older"), InlineData("newer")>
    Public Sub ChunkedUploadStoresTheWholeDocument(ByVal version As String)
        Dim svc = Service(version)
        ' The temp files present before the upload are noted, so the last check can show that the
        ' upload left none of its own behind.
        Dim tempFiles() As String = Directory.GetFiles(Path.GetTempPath(), "tmp*.tmp")
        Dim tempName As String = ""
        ' tempName is passed ByRef. The call with index 0 creates the temp file and returns its
        ' name, and later indexes append to that file.
        Assert.Equal(0, svc.webSendData(0, tempName, Text.Encoding.ASCII.GetBytes("part1-")))
        Assert.NotEqual("", tempName)
        Assert.Equal(0, svc.webSendData(1, tempName, Text.Encoding.ASCII.GetBytes("part2")))
        ' webAddFile2 stores the appended parts as one document and removes the temp file.
        Assert.Equal(0, svc.webAddFile2(Site & "/Shared%20Documents/chunked.txt", tempName))
        Assert.Equal("part1-part2", Content("chunked.txt"))
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), tempName)))
        Assert.Empty(Directory.GetFiles(Path.GetTempPath(), "tmp*.tmp").Except(tempFiles))
        ' A temp file that webSendData did not start is neither appended to nor stored.
        Dim other As String = Path.Combine(Path.GetTempPath(), "other-" & Guid.NewGuid().ToString("N") & ".tmp")
        File.WriteAllText(other, "not uploaded")
        tempName = Path.GetFileName(other)
        Try
            ' A temp file that webSendData did not start is refused with -1, both for appending
            ' and for storing.
            Assert.Equal(-1, svc.webSendData(1, tempName, Text.Encoding.ASCII.GetBytes("more")))
            Assert.Equal(-1, svc.webAddFile2(Site & "/Shared%20Documents/other.txt", tempName))
            Assert.Equal("not uploaded", File.ReadAllText(other))
            Assert.False(File.Exists(Path.Combine(root, "Shared Documents", "other.txt")))
        Finally
            File.Delete(other)
        End Try
    End Sub

    <Theory, InlineData("older"), InlineData("newer")>
    Public Sub AddFilePropertySetsFields(ByVal version As String)
        Dim svc = Service(version)
        Dim url As String = Document("props.pdf", "pdf")
        ' The arguments are the document, then Title, Keywords and Description. The reads below
        ' confirm the first and last.
        Assert.Equal(0, svc.AddFileProperty(url, "Receipt", "tax", "April"))
        Assert.Equal("Receipt", Item(url)("Title"))
        Assert.Equal("April", Item(url)("Description"))
        Assert.Equal(-3, svc.AddFileProperty(Missing, "", "", ""))
        ' Checked out by another user, the fields can't be set.
        svc.webCheckOut(url)
        ' The document stays checked out to Login. Switching the request's user makes the service
        ' see a check-out by someone else.
        HttpContext.Current.User = New GenericPrincipal(New GenericIdentity("CORP\other"), New String() {})
        Assert.Equal(-2, svc.AddFileProperty(url, "Bill", "tax", "May"))
        ' The refused call left the earlier Title in place.
        Assert.Equal("Receipt", Item(url)("Title"))
    End Sub

    <Theory, InlineData("older"), InlineData("newer")>
    Public Sub FieldListMasksTitleDescriptionKeywords(ByVal version As String)
        Dim svc = Service(version)
        ' A fresh document is expected to give 7, and a missing one -1.
        Assert.Equal(7, svc.webGetFieldList(Document("fields.pdf", "pdf")))
        Assert.Equal(-1, svc.webGetFieldList(Missing))
    End Sub

    <Theory, InlineData("older"), InlineData("newer")>
    Public Sub DeleteVersionsRemovesTheRange(ByVal version As String)
        Dim svc = Service(version)
        Dim url As String = Site & "/Shared%20Documents/versions.txt"
        For Each body In {"v1", "v2", "v3"}
            svc.webAddFile(url, Text.Encoding.ASCII.GetBytes(body))
        Next
        ' Each of the three writes adds a version, so the current version ID is 3.
        Assert.Equal(3, svc.webGetVersionID(url))
        Assert.True(svc.webDeleteVersions(url, 1, 3))
        ' Once versions 1 to 3 have been deleted, the same range cannot be deleted again, so the
        ' call returns False. The current version stays at 3.
        Assert.False(svc.webDeleteVersions(url, 2, 3))
        Assert.Equal(3, svc.webGetVersionID(url))
    End Sub

    <Fact>
    Public Sub OlderPublishListsTheFileInThePortalsAllArea()
        Dim url As String = Document("report.pdf", "pdf")
        Assert.Equal(0, Service("older").Publish(url, "report.pdf"))
        ' The portal is looked up by this machine's host name. The "All" system area of that
        ' portal must list the file under the given title and the document's URL.
        Dim portal As PortalContext = PortalApplication.GetContext(New TopologyManager().PortalSites(New Uri("http://" & Net.Dns.GetHostName())))
        Dim area As Area = AreaManager.GetArea(portal, AreaManager.GetSystemAreaGuid(portal, SystemArea.All))
        Assert.Contains(area.Listings, Function(l) l.Title = "report.pdf" AndAlso l.Url = url)
    End Sub

    <Fact>
    Public Sub NewerPublishMakesTheNextMajorVersion()
        Dim svc = Service("newer")
        Dim url As String = Document("draft.pdf", "pdf")
        Assert.Equal(1, svc.webGetVersionID(url))
        Assert.Equal(0, svc.Publish(url, "draft.pdf"))
        ' Publishing turns 0.1 into 1.0, which is 1 * 512 + 0 = 512. A second Publish keeps 512
        ' because the document is already at a major version.
        Assert.Equal(512, svc.webGetVersionID(url))
        Assert.Equal(0, svc.Publish(url, "draft.pdf"))
        Assert.Equal(512, svc.webGetVersionID(url))
    End Sub

    <Theory, InlineData("older"), InlineData("newer")>
    Public Sub PersonalPathAndLoginUser(ByVal version As String)
        Dim svc = Service(version)
        ' The account's part after the last backslash is "user 1", and the expected path keeps its
        ' space unescaped.
        Assert.Equal("/personal/user 1/", svc.webPersonalPath(Site & "/Shared%20Documents/a.pdf", "CORP\user 1"))
        Assert.Equal(Login, svc.webGetLoginUser(Site & "/"))
    End Sub

    <Fact>
    Public Sub NewerKeepsTheUrlWhenTheHostDoesNotResolve()
        ' The document's folder is found from the URL's path alone. An unresolvable host still
        ' yields 1 from the newer service.
        Assert.Equal(1, Service("newer").webFolderExist("http://no-such-host.invalid/Shared%20Documents"))
    End Sub

    <Theory, InlineData("older"), InlineData("newer")>
    Public Sub CallsAreLoggedUnderWindir(ByVal version As String)
        ' The log file is expected at %windir%\Temp\ScandAllSPSLog\ScandAllSPSSvr.log, and the
        ' folder must already exist.
        Dim logDir As String = Path.Combine(root, "Temp", "ScandAllSPSLog")
        Directory.CreateDirectory(logDir)
        Environment.SetEnvironmentVariable("windir", root)
        Try
            Service(version).webGetFileCheckOutBy(Missing)
        Finally
            ' windir is cleared even if the call throws, so later tests don't log into this test's
            ' root, which Dispose deletes.
            Environment.SetEnvironmentVariable("windir", Nothing)
        End Try
        Assert.Contains("webGetFileCheckOutBy", File.ReadAllText(Path.Combine(logDir, "ScandAllSPSSvr.log")))
    End Sub
End Class
