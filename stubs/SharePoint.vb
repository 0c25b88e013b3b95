' Stand-in for the document-library server's object model (Microsoft.SharePoint), not the real
' server: sites, webs, folders, files, list items and users, backed by LibraryStore.
Imports System.Globalization
Imports System.IO
Imports System.Web

Namespace Microsoft.SharePoint

    Public Class SPSite
        Implements IDisposable
        Private ReadOnly _url As String

        Public Sub New(ByVal requestUrl As String)
            _url = LibraryStore.SiteUrl(requestUrl)
        End Sub

        Public ReadOnly Property Url() As String
            Get
                Return _url
            End Get
        End Property

        Public ReadOnly Property HostName() As String
            Get
                Return New Uri(_url).Host
            End Get
        End Property

        Public ReadOnly Property Protocol() As String
            Get
                Return New Uri(_url).Scheme & ":"
            End Get
        End Property

        Public ReadOnly Property ServerRelativeUrl() As String
            Get
                ' This stub always gives "/" whatever the site, while SharePoint gives the site
                ' collection's own server-relative URL, such as "/sites/team".
                Return "/"
            End Get
        End Property

        Public ReadOnly Property UserToken() As SPUserToken
            Get
                Return New SPUserToken()
            End Get
        End Property

        Public Function OpenWeb() As SPWeb
            Return New SPWeb(_url)
        End Function

        ' This stand-in holds nothing to release.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SPUserToken
    End Class

    Public Class SPWeb
        Implements IDisposable
        Private ReadOnly _url As String

        Friend Sub New(ByVal siteUrl As String)
            _url = siteUrl
        End Sub

        Public ReadOnly Property Url() As String
            Get
                Return _url
            End Get
        End Property

        Public ReadOnly Property Site() As SPSite
            Get
                Return New SPSite(_url)
            End Get
        End Property

        Public ReadOnly Property Locale() As CultureInfo
            Get
                ' This stub fixes the locale to en-US, while SharePoint returns the locale set in
                ' the web's regional settings.
                Return CultureInfo.GetCultureInfo("en-US")
            End Get
        End Property

        Public ReadOnly Property CurrentUser() As SPUser
            Get
                Return New SPUser(LibraryStore.CurrentLogin())
            End Get
        End Property

        Public ReadOnly Property Files() As SPFileCollection
            Get
                Return New SPFileCollection()
            End Get
        End Property

        Public Function GetFolder(ByVal folderUrl As String) As SPFolder
            Return New SPFolder(LibraryStore.LocalPath(folderUrl))
        End Function

        Public Function GetFile(ByVal fileUrl As String) As SPFile
            Return New SPFile(LibraryStore.LocalPath(fileUrl))
        End Function

        Public Shared Function OriginalBaseUrl(ByVal request As HttpRequest) As String
            Return request.Url.GetLeftPart(UriPartial.Path)
        End Function

        ' This stand-in holds nothing to release.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SPUser
        Private ReadOnly _login As String

        Friend Sub New(ByVal login As String)
            _login = login
        End Sub

        Public ReadOnly Property LoginName() As String
            Get
                Return _login
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                ' This stub gives the login after its last backslash, so "DOMAIN\name" gives
                ' "name", while SharePoint gives the user's display name.
                Return _login.Substring(_login.LastIndexOf("\"c) + 1)
            End Get
        End Property

        Public ReadOnly Property Xml() As String
            Get
                Return "<User LoginName=""" & HttpUtility.HtmlAttributeEncode(_login) & """ />"
            End Get
        End Property
    End Class

    Public Class SPFolder
        Private ReadOnly _path As String

        Friend Sub New(ByVal folderPath As String)
            _path = folderPath
        End Sub

        Public ReadOnly Property Exists() As Boolean
            Get
                Return Directory.Exists(_path)
            End Get
        End Property
    End Class

    Public Class SPFile
        Public Enum SPCheckOutStatus
            None = 0
            LongTerm = 1
            ShortTerm = 2
            CheckedOutOnline = LongTerm
            CheckedOutOffline = ShortTerm
        End Enum

        Private ReadOnly _path As String

        Friend Sub New(ByVal filePath As String)
            _path = filePath
        End Sub

        Public ReadOnly Property Exists() As Boolean
            Get
                Return File.Exists(_path)
            End Get
        End Property

        ' The state of an existing document; a missing one raises the error the server gives.
        Private Function Doc() As DocumentState
            If Not Exists Then Throw New FileNotFoundException("The file does not exist.", _path)
            Return LibraryStore.State(_path)
        End Function

        Public ReadOnly Property CheckOutStatus() As SPCheckOutStatus
            Get
                Return Doc().CheckOutStatus
            End Get
        End Property

        Public ReadOnly Property CheckedOutBy() As SPUser
            Get
                Dim login As String = Doc().CheckedOutBy
                If login Is Nothing Then Return Nothing
                Return New SPUser(login)
            End Get
        End Property

        Public ReadOnly Property UIVersion() As Integer
            Get
                Return Doc().UIVersion
            End Get
        End Property

        Public ReadOnly Property Versions() As SPFileVersionCollection
            Get
                Return New SPFileVersionCollection(Doc())
            End Get
        End Property

        Public ReadOnly Property Item() As SPListItem
            Get
                Return New SPListItem(Doc())
            End Get
        End Property

        Public Sub CheckOut()
            Dim state As DocumentState = Doc()
            If state.CheckOutStatus <> SPCheckOutStatus.None Then Throw New InvalidOperationException("The file is already checked out.")
            state.CheckOutStatus = SPCheckOutStatus.LongTerm
            state.CheckedOutBy = LibraryStore.CurrentLogin()
        End Sub

        ''' <summary>
        ''' This stub ignores the comment, while SharePoint records it with the checked-in version.
        ''' </summary>
        Public Sub CheckIn(ByVal comment As String)
            Dim state As DocumentState = Doc()
            If state.CheckOutStatus = SPCheckOutStatus.None Then Throw New InvalidOperationException("The file is not checked out.")
            state.CheckOutStatus = SPCheckOutStatus.None
            state.CheckedOutBy = Nothing
            state.NewVersion(state.UIVersion + 1)
        End Sub

        ' Makes the current content the next major version.
        Public Sub Publish(ByVal comment As String)
            Dim state As DocumentState = Doc()
            state.NewVersion((state.UIVersion \ 512 + 1) * 512)
        End Sub

        Public Sub SaveBinary(ByVal content() As Byte)
            Dim state As DocumentState = Doc()
            File.WriteAllBytes(_path, content)
            state.NewVersion(state.UIVersion + 1)
        End Sub

        Public Sub SaveBinary(ByVal content As Stream)
            SaveBinary(ReadAll(content))
        End Sub

        Friend Shared Function ReadAll(ByVal content As Stream) As Byte()
            Dim buffer As New MemoryStream()
            content.CopyTo(buffer)
            Return buffer.ToArray()
        End Function
    End Class

    Public Class SPFileCollection
        Public Function Add(ByVal fileUrl As String, ByVal content() As Byte, ByVal overwrite As Boolean) As SPFile
            Dim filePath As String = LibraryStore.LocalPath(fileUrl)
            Dim target As New SPFile(filePath)
            If target.Exists Then
                If Not overwrite Then Throw New IOException("A file with this name already exists.")
                target.SaveBinary(content)
            Else
                File.WriteAllBytes(filePath, content)
                LibraryStore.Forget(filePath)
            End If
            Return target
        End Function

        Public Function Add(ByVal fileUrl As String, ByVal content As Stream, ByVal overwrite As Boolean) As SPFile
            Return Add(fileUrl, SPFile.ReadAll(content), overwrite)
        End Function
    End Class

    Public Class SPFileVersionCollection
        Private ReadOnly _state As DocumentState

        Friend Sub New(ByVal state As DocumentState)
            _state = state
        End Sub

        Public Sub DeleteByID(ByVal versionId As Integer)
            If Not _state.Versions.Remove(versionId) Then Throw New ArgumentException("No such version: " & versionId)
        End Sub
    End Class

    Public Class SPField
        Private ReadOnly _title As String

        Friend Sub New(ByVal title As String)
            _title = title
        End Sub

        Public ReadOnly Property Title() As String
            Get
                Return _title
            End Get
        End Property
    End Class

    ' A document's list item; values set through Item are stored by Update, into the checked-out
    ' document (only its user may) or else as a new version.
    Public Class SPListItem
        Private Shared ReadOnly fieldTitles() As String = {"Name", "Title", "Keywords", "Description"}
        Private ReadOnly _state As DocumentState
        Private ReadOnly _values As Dictionary(Of String, Object)

        Friend Sub New(ByVal state As DocumentState)
            _state = state
            _values = New Dictionary(Of String, Object)(state.Fields)
        End Sub

        Public ReadOnly Property Fields() As List(Of SPField)
            Get
                ' This stub always lists the same four fields, while SharePoint lists every field
                ' of the item's list.
                Return fieldTitles.Select(Function(t) New SPField(t)).ToList()
            End Get
        End Property

        Default Public Property Item(ByVal fieldTitle As String) As Object
            Get
                Dim value As Object = Nothing
                _values.TryGetValue(fieldTitle, value)
                Return value
            End Get
            Set(ByVal value As Object)
                If Array.IndexOf(fieldTitles, fieldTitle) < 0 Then Throw New ArgumentException("No such field: " & fieldTitle)
                _values(fieldTitle) = value
            End Set
        End Property

        Public Sub Update()
            If _state.CheckOutStatus <> SPFile.SPCheckOutStatus.None AndAlso _state.CheckedOutBy <> LibraryStore.CurrentLogin() Then
                Throw New UnauthorizedAccessException("The file is checked out by " & _state.CheckedOutBy & ".")
            End If
            If _state.CheckOutStatus = SPFile.SPCheckOutStatus.None Then _state.NewVersion(_state.UIVersion + 1)
            SyncLock _state
                _state.Fields.Clear()
                For Each pair In _values
                    _state.Fields(pair.Key) = pair.Value
                Next
            End SyncLock
        End Sub
    End Class

End Namespace
