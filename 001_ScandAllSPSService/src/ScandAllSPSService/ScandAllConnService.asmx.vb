Imports System.Web.Services
Imports System.IO
Imports System.Net
Imports System.Web

Imports Microsoft.SharePoint.Portal
Imports Microsoft.SharePoint.Portal.Topology
Imports Microsoft.SharePoint.Portal.SiteData
Imports Microsoft.SharePoint

Imports Microsoft.SharePoint.Portal.UserProfiles
Imports System.Web.UI
Imports Microsoft.SharePoint.WebControls


Namespace ScandAllSPSService
''' <summary>
''' SOAP web service that lets a client work with SharePoint documents by URL: it answers probes,
''' checks folders and files, checks documents out and in, uploads files in one call or in chunks
''' through a temp file, sets localized title, keyword and description fields, deletes versions and
''' looks up portal user data. Each SharePoint method builds its own HttpContext from the target
''' URL, traps errors with On Error and reports them as return codes.
''' </summary>
<WebService(Namespace:="http://scanner-maker.example/ScandAllPRO/ScandAllConnService")> _
Public Class ScandAllConnService
    Inherits System.Web.Services.WebService

#Region "Member Variables"
    ''' <summary>
    ''' Fixed value returned by webSendFunctionLevel; nothing else in this class reads it.
    ''' </summary>
    Const serverFunctLevel As Integer = 4
    ''' <summary>
    ''' Windows directory from the windir variable, read once per instance and reused by LogOut and
    ''' both temp path helpers.
    ''' </summary>
    Dim winDir As String = ""
    Dim logDir As String = ""
    ''' <summary>
    ''' Empty until a temp helper falls back to the Windows Temp folder; once set, GetTempFileNameX
    ''' and GetTempPathX skip the system temp path and use that folder for the rest of this
    ''' instance.
    ''' </summary>
    Dim tmpDir As String = ""

    ''' <summary>
    ''' Localized display names of the title, keyword and description columns, filled by
    ''' chkResourceSPS from the web's locale; they stay Nothing until it runs, so every method that
    ''' matches fields by them calls it first.
    ''' </summary>
    Dim TITLE As String
    Dim KEYWORDS As String
    Dim DESCRIPTION As String
    ' Names of the temp files that webSendData started and webAddFile2 has not stored yet
    Shared ReadOnly sentTempFiles As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Boolean)
    
#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Appends one line, prefixed with a bracketed yyMMdd-HHmmss.fff timestamp, to
    ''' ScandAllSPSSvr.log in the Windows Temp\ScandAllSPSLog folder. Any failure, such as a missing
    ''' folder, jumps to L0 and is dropped, so a logging failure does not reach the calling web
    ''' method.
    ''' </summary>
    Private Sub LogOut(ByVal outStr As String)
        On Error GoTo L0
        If winDir.Length = 0 Then
            winDir = Environment.GetEnvironmentVariable("windir")
        End If
        logDir = winDir & "\Temp\ScandAllSPSLog"


        Dim logFName As String = logDir & "\ScandAllSPSSvr.log"

        ' AppendText creates the file if absent but not its folder; the writer is closed right
        ' away so each line is flushed before the next call appends.
        Dim fp As StreamWriter = File.AppendText(logFName)
        fp.WriteLine(DateTime.Now.ToString("[yyMMdd-HHmmss.fff] ") & outStr)
        fp.Close()
L0:
    End Sub

    ''' <summary>
    ''' Returns the named string from one resource manager, or Nothing when the lookup fails for any
    ''' reason, including a missing resource set or a Nothing manager, so the caller can move on to
    ''' the next manager.
    ''' </summary>
    Private Function chkRscStr(ByRef rscMng As System.Resources.ResourceManager, ByVal rscName As String) As String
        On Error GoTo L0
        Return rscMng.GetString(rscName)
L0:
        Return Nothing
    End Function
    ''' <summary>
    ''' Tries the managers in array order and returns the first string found, or Nothing when none
    ''' has it. Example: if the culture-specific set lacks "title" but the parent-culture set has
    ''' it, the parent's value is returned.
    ''' </summary>
    Private Function getResourceString(ByRef rscMngAry() As System.Resources.ResourceManager, ByVal rscName As String) As String
        Dim rscMng As System.Resources.ResourceManager
        Dim wkName As String

        For Each rscMng In rscMngAry
            wkName = chkRscStr(rscMng, rscName)
            If wkName IsNot Nothing Then
                Return wkName
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Loads the localized column names for the given culture into TITLE, KEYWORDS and DESCRIPTION,
    ''' searching the most specific resource set first.
    ''' </summary>
    Private Sub chkResourceSPS(ByRef culInfo As System.Globalization.CultureInfo)
        Dim wkName As String
        Dim key As String = culInfo.Name

        ' Four slots, three of them filled; the last stays Nothing, and chkRscStr turns the error
        ' from it into Nothing, so it just ends the search.
        Dim rm(3) As System.Resources.ResourceManager
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()

        Dim baseName As String = asm.GetName.Name & ".ResourceSPS"

        ' Example: for culture ja-JP the lookup order is <assembly>.ResourceSPS_ja-JP, then
        ' <assembly>.ResourceSPS_ja, then the neutral <assembly>.ResourceSPS.
        wkName = baseName & "_" & culInfo.Name
        rm(0) = New System.Resources.ResourceManager(wkName, asm)

        wkName = baseName & "_" & culInfo.Parent.Name
        rm(1) = New System.Resources.ResourceManager(wkName, asm)

        rm(2) = New System.Resources.ResourceManager(baseName, asm)

        ' A name found in no set stays Nothing; no non-empty field title equals it, so that column
        ' is then neither written nor reported.
        TITLE = getResourceString(rm, "title")
        KEYWORDS = getResourceString(rm, "keyword")
        DESCRIPTION = getResourceString(rm, "description")

    End Sub

#End Region

#Region " Web サービス デザイナで生成されたコード "

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "WebMethods"
    ''' <summary>
    ''' Connectivity probe: a successful call returns True, so the client only learns that the
    ''' service answered.
    ''' </summary>
    <WebMethod()> _
    Public Function webSendSignal() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns the constant serverFunctLevel, letting a client read it without any SharePoint
    ''' access.
    ''' </summary>
    <WebMethod()> _
     Public Function webSendFunctionLevel() As Integer
        Return serverFunctLevel
    End Function

    ''' <summary>
    ''' Returns 1 when the folder at the URL exists, 0 when it does not, or the error number when
    ''' any step fails.
    ''' </summary>
    <WebMethod()> _
    Public Function webFolderExist(ByVal strInFolderUrl As String) As Integer

        On Error GoTo L0

        '***************************************************************************************************
        '* Create Current Context
        '***************************************************************************************************
        Dim current_request As New System.Web.HttpRequest("", strInFolderUrl, "")
        ' A request carrying only the target URL and a response with no writer are enough to form
        ' a context; this method never writes to the response.
        Dim current_response As New System.Web.HttpResponse(Nothing)
        Dim current_context As New System.Web.HttpContext(current_request, current_response)

        ' GetContextWeb reads the SPWeb from this hand-built context, so the web is found from
        ' strInFolderUrl instead of from the service's own request.
        Dim web As SPWeb = SPControl.GetContextWeb(current_context)
        Dim sFolder As SPFolder = web.GetFolder(strInFolderUrl)


        Dim rc As Integer = 0
        If Not sFolder Is Nothing Then
            If sFolder.Exists Then rc = 1
        End If


        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        ' Clearing the locals only drops references; the same cleanup is repeated on the error
        ' path so both exits end alike.
        current_response = Nothing
        current_context = Nothing

        Return rc

L0:
        ' Err.Number is returned as is, so the caller gets the raw error code in place of 0 or 1.
        rc = Err.Number


        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return rc
    End Function

    ''' <summary>
    ''' Maps the checkout state to a code: 1 not checked out, 2 checked out offline, 3 checked out
    ''' online, and -1 for a missing file, any other state or any error.
    ''' </summary>
    <WebMethod()> _
    Public Function webFileStatus(ByVal strInFileUrl As String) As Integer

        On Error GoTo L1

        '***************************************************************************************************
        '* Create Current Context
        '***************************************************************************************************
        Dim current_request As New System.Web.HttpRequest("", strInFileUrl, "")
        Dim current_response As New System.Web.HttpResponse(Nothing)
        Dim current_context As New System.Web.HttpContext(current_request, current_response)


        Dim web As SPWeb = SPControl.GetContextWeb(current_context)
        Dim file As SPFile = web.GetFile(strInFileUrl)


        Dim rc As Integer = -1
        If Not file Is Nothing Then
            If file.Exists Then
                Select Case file.CheckOutStatus
                    Case SPFile.SPCheckOutStatus.None
                        rc = 1
                    Case SPFile.SPCheckOutStatus.CheckedOutOffline
                        rc = 2
                    Case SPFile.SPCheckOutStatus.CheckedOutOnline
                        rc = 3
                End Select
            End If
        End If


        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return rc

L1:
        rc = -1

        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return rc
    End Function

    ''' <summary>
    ''' Returns the login name of the user holding the checkout, or "" for a missing file; the start
    ''' and result are logged.
    ''' </summary>
    <WebMethod()> _
     Public Function webGetFileCheckOutBy(ByVal strInFileUrl As String) As String

        On Error GoTo L0
        LogOut("webGetFileCheckOutBy(S): URL=" & strInFileUrl)
        '***************************************************************************************************
        '* Create Current Context
        '***************************************************************************************************
        Dim current_request As New System.Web.HttpRequest("", strInFileUrl, "")
        Dim current_response As New System.Web.HttpResponse(Nothing)
        Dim current_context As New System.Web.HttpContext(current_request, current_response)


        Dim web As SPWeb = SPControl.GetContextWeb(current_context)
        Dim file As SPFile = web.GetFile(strInFileUrl)


        Dim rc As String = ""
        If Not file Is Nothing Then
            If file.Exists Then
                Dim checkOutUser As SPUser = file.CheckedOutBy
                rc = checkOutUser.LoginName
            End If
        End If
        LogOut("webGetFileCheckOutBy(E): rc=" & rc)
        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return rc

' Any failure, including reading LoginName when CheckedOutBy gives no user, ends here with "", so
' an empty result does not tell a missing file from an error.
L0:
        rc = ""

        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return rc
    End Function

    ''' <summary>
    ''' Checks the file in after writing the title, keyword and description fields under their
    ''' localized names; returns 0, -3 for a missing file, or the error number.
    ''' </summary>
    <WebMethod()> _
    Public Function webCheckIn(ByVal strInFileUrl As String, ByVal strCheckInComment As String, ByVal strTitle As String, ByVal strKeywords As String, ByVal strDescription As String) As Integer
        '* return value
        '*   0 : Success
        '*  -3 : FileNotExist

        On Error GoTo L0

        Dim rc As Integer = -1

        '***************************************************************************************************
        '* Create Current Context
        '***************************************************************************************************
        Dim current_request As New System.Web.HttpRequest("", strInFileUrl, "")
        Dim current_response As New System.Web.HttpResponse(Nothing)
        Dim current_context As New System.Web.HttpContext(current_request, current_response)

        Dim web As SPWeb = SPControl.GetContextWeb(current_context)
        Dim file As SPFile = web.GetFile(strInFileUrl)

        ' Must run before the field loop, since TITLE, KEYWORDS and DESCRIPTION are Nothing until
        ' set from this web's locale.
        chkResourceSPS(web.Locale)

        If file.Exists Then

            '* Checkin時に、CheckOut状況を確認し、CheckOut_Status=SPFile.SPCheckOutStatus.None(0)の場合
            '* 再度、CheckOut を実行。
            Dim fStatus As SPFile.SPCheckOutStatus
            fStatus = file.CheckOutStatus
            ' Guarantees a checkout so that the item update and the CheckIn below act on a
            ' checked-out file.
            If fStatus = SPFile.SPCheckOutStatus.None Then
                file.CheckOut()
            End If


            Dim oSPListItem As SPListItem = file.Item()
            Dim oSPField As SPField
            ' Each field is compared with all three names and a match is written through the item
            ' indexer by that same name. Example: if the locale gives TITLE as "Title", the field
            ' titled "Title" receives strTitle.
            For Each oSPField In oSPListItem.Fields
                If oSPField.Title = TITLE Then
                    oSPListItem(TITLE) = strTitle
                End If
                If oSPField.Title = KEYWORDS Then
                    oSPListItem(KEYWORDS) = strKeywords
                End If
                If oSPField.Title = DESCRIPTION Then
                    oSPListItem(DESCRIPTION) = strDescription
                End If
            Next
            ' The item is saved before CheckIn so the new values belong to the version being
            ' checked in.
            oSPListItem.Update()
            file.CheckIn(strCheckInComment)
            rc = 0
        Else
            rc = -3
        End If


        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return rc

L0:
        rc = Err.Number

        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return rc
    End Function

    ''' <summary>
    ''' Checks a file out only when nobody holds it: 0 on success, -2 for any existing checkout
    ''' state, -3 for a missing file, or the error number.
    ''' </summary>
    <WebMethod()> _
    Public Function webCheckOut(ByVal strOutFile As String) As Integer
        '* return value
        '*   0 : Success
        '*  -2 : already checkout
        '*  -3 : FileNotExist

        On Error GoTo L0
        Dim rc As Integer = -1

        '***************************************************************************************************
        '* Create Current Context
        '***************************************************************************************************
        Dim current_request As New System.Web.HttpRequest("", strOutFile, "")
        Dim current_response As New System.Web.HttpResponse(Nothing)
        Dim current_context As New System.Web.HttpContext(current_request, current_response)

        Dim web As SPWeb = SPControl.GetContextWeb(current_context)
        Dim file As SPFile = web.GetFile(strOutFile)

        If file.Exists Then
            If SPFile.SPCheckOutStatus.None = file.CheckOutStatus Then
                file.CheckOut()
                rc = 0
            Else
                rc = -2
            End If
        Else
            rc = -3
        End If

        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return rc

L0:
        rc = Err.Number


        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return rc
    End Function

    ''' <summary>
    ''' Adds a URL listing named strFileName and pointing at strFileUrl to the All area of the
    ''' portal on this machine; returns 0, or the error number after logging the arguments and the
    ''' error.
    ''' </summary>
    <WebMethod()> _
    Public Function Publish(ByVal strFileUrl As String, ByVal strFileName As String) As Integer

        Dim rc As Integer = -1

        On Error GoTo L0

        Dim soapServer As String
        ' The portal is addressed by this host's name over http, whatever host strFileUrl names.
        soapServer = "http://" + Dns.GetHostName()

        ' //Provides the uri to the portal site.
        Dim uriPortal As Uri = New Uri(soapServer)

        '// Creates the topology manager and gets a portal site by using 
        '// the uri.
        Dim topManager As TopologyManager = New TopologyManager()
        ' The portal site found here yields the context that the area lookups and the new listing
        ' all use.
        Dim portalSite As PortalSite = topManager.PortalSites(uriPortal)

        '// Creates a portal context for that portal.
        Dim portalContext As PortalContext = PortalApplication.GetContext(portalSite)


        ' Retrieve 'All' areaguid using site id. 
        Dim areaGuid As Guid = AreaManager.GetSystemAreaGuid(portalContext, SystemArea.All)

        'Retrieve defualt area using areaguid. 
        Dim area As Area = AreaManager.GetArea(portalContext, areaGuid)

        ' Specify corresponding listing type GUIDS in the array. 
        Dim listtypeGuid(20) As System.Guid

        ' Use listingmanager to add url listing in area. 
        Dim listing As AreaListing = area.Listings.AddListing(strFileName, strFileName, ListingType.URL, strFileUrl, listtypeGuid)
        ' Update listing. 
        listing.Update()

        rc = 0
        uriPortal = Nothing
        topManager = Nothing
        Return rc
L0:

        ' Arguments are logged only on failure, so the log shows which file and URL the error
        ' belongs to.
        LogOut("Publish(): URL=" & strFileUrl & ", File=" & strFileName)
        Me.LogOut("           EC=" & Err.Number.ToString() & ", Desc=" & Err.Description)
        rc = Err.Number

        uriPortal = Nothing
        topManager = Nothing

        Return rc

    End Function
    ''' <summary>
    ''' Stores a whole file from one byte array: an existing file is overwritten with SaveBinary,
    ''' otherwise it is added with overwrite enabled. Returns 0, or -1 after logging the error.
    ''' </summary>
    <WebMethod()> _
    Public Function webAddFile(ByVal strFileFullUrl As String, ByVal byteContext() As Byte) As Integer
        ' Runs before error trapping starts, so a failure here reaches the caller as an exception
        ' instead of -1.
        LogOut("webAddFile(S): DataSize=" & byteContext.Length)
        On Error GoTo L0

        '***************************************************************************************************
        '* Create Current Context
        '***************************************************************************************************
        Dim current_request As New System.Web.HttpRequest("", strFileFullUrl, "")
        Dim current_response As New System.Web.HttpResponse(Nothing)
        Dim current_context As New System.Web.HttpContext(current_request, current_response)

        Dim web As SPWeb = SPControl.GetContextWeb(current_context)
        Dim pFile As SPFile = web.GetFile(strFileFullUrl)
        ' Both the Nothing case and the not-existing case add the file; only the log label tells
        ' them apart.
        If Not pFile Is Nothing Then
            If pFile.Exists Then
                LogOut("SaveBinary() start")
                pFile.SaveBinary(byteContext)
            Else
                LogOut("Files.Add(1) start")
                web.Files.Add(strFileFullUrl, byteContext, True)
            End If
        Else
            LogOut("Files.Add(2) start")
            web.Files.Add(strFileFullUrl, byteContext, True)
        End If

        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return 0

L0:
        Me.LogOut("webAddFile: EC=" & Err.Number.ToString() & ", Desc=" & Err.Description)

        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return -1
    End Function
    ''' <summary>
    ''' Writes one chunk of an upload to a temp file. sendMode 0 starts a new file and returns its
    ''' bare name through tmpFileName; any other mode appends to the file named by tmpFileName,
    ''' which an earlier mode-0 call in this application domain must have started. Returns 0 or -1.
    ''' </summary>
    <WebMethod()> _
    Public Function webSendData(ByVal sendMode As Integer, ByRef tmpFileName As String, ByVal byteContext() As Byte) As Integer
        Me.LogOut("webSendData: sendMode=" & sendMode & ", tmpFileName=" & tmpFileName & ", DataSize=" & byteContext.Length)
        On Error GoTo L0
        Dim wkDname As String

        If sendMode = 0 Then
            wkDname = GetTempFileNameX()
            ' Only the file name goes back to the client; later calls rebuild the path with
            ' GetTempPathX, which must resolve the folder GetTempFileNameX used.
            tmpFileName = Path.GetFileName(wkDname)
            ' Registering the name in the shared dictionary lets later chunks and webAddFile2
            ' accept it, even though they run on other instances of this class.
            sentTempFiles(tmpFileName) = True
        Else
            ' Path.GetFileName drops any folder part the client sends, so chunks only land in the
            ' temp folder. Example: "..\x\a.tmp" becomes "a.tmp".
            wkDname = GetTempPathX() & Path.GetFileName(tmpFileName)
            ' A name never registered by mode 0, or already taken away by webAddFile2, is rejected
            ' and the call returns -1.
            If Not sentTempFiles.ContainsKey(Path.GetFileName(tmpFileName)) Then
                Throw New FileNotFoundException("webSendData: " & tmpFileName & " was not started here")
            End If
        End If
        ' FileMode.Append creates the file if needed and writes at its end, so chunks pile up in
        ' call order. Example: 3 bytes in mode 0 then 2 bytes in mode 1 give a 5-byte file.
        Dim wkFstrm As New FileStream(wkDname, FileMode.Append)
        wkFstrm.Write(byteContext, 0, byteContext.Length)
        LogOut("webSendData: TempFile=" & wkDname & ", FileSize=" & wkFstrm.Length)
        wkFstrm.Close()
        Return 0
L0:
        ' Closes the stream if the error came after it was opened, so the temp file is not left
        ' locked for the next chunk.
        If wkFstrm IsNot Nothing Then wkFstrm.Close()
        Me.LogOut("webSendData: EC=" & Err.Number.ToString() & ", Desc=" & Err.Description)
        Return -1
    End Function

    ''' <summary>
    ''' Finishes a chunked upload: reads the whole temp file built by webSendData, stores it at
    ''' strFileFullUrl the same way webAddFile does, then unregisters and deletes the temp file.
    ''' Returns 0 or -1.
    ''' </summary>
    <WebMethod()> _
    Public Function webAddFile2(ByVal strFileFullUrl As String, ByVal tmpFileName As String) As Integer
        LogOut("webAddFile2(S): TempFile=" & tmpFileName)
        On Error GoTo L0
        Dim wkDname As String
        Dim wkFstrm As FileStream

        wkDname = GetTempPathX() & Path.GetFileName(tmpFileName)
        ' The check uses the bare file name, just as webSendData registered it.
        If Not sentTempFiles.ContainsKey(Path.GetFileName(tmpFileName)) Then
            Throw New FileNotFoundException("webAddFile2: " & tmpFileName & " was not sent here")
        End If
        wkFstrm = File.OpenRead(wkDname)
        ' The upper bound is length minus one, so the array holds exactly the file's bytes; an
        ' empty file gives a zero-length array, and a length past Integer range fails in CInt and
        ' returns -1.
        Dim byteContext(CInt(wkFstrm.Length - 1)) As Byte
        wkFstrm.Read(byteContext, 0, CInt(wkFstrm.Length))
        wkFstrm.Close()


        '***************************************************************************************************
        '* Create Current Context
        '***************************************************************************************************
        Dim current_request As New System.Web.HttpRequest("", strFileFullUrl, "")
        Dim current_response As New System.Web.HttpResponse(Nothing)
        Dim current_context As New System.Web.HttpContext(current_request, current_response)

        Dim web As SPWeb = SPControl.GetContextWeb(current_context)
        Dim pFile As SPFile = web.GetFile(strFileFullUrl)
        If Not pFile Is Nothing Then
            If pFile.Exists Then
                LogOut("SaveBinary() start")
                pFile.SaveBinary(byteContext)
            Else
                LogOut("Files.Add(1) start")
                web.Files.Add(strFileFullUrl, byteContext, True)
            End If
        Else
            LogOut("Files.Add(2) start")
            web.Files.Add(strFileFullUrl, byteContext, True)
        End If
        ' TryRemove succeeds for only one caller, so the file is deleted once and the name cannot
        ' be reused after a successful store.
        If sentTempFiles.TryRemove(Path.GetFileName(tmpFileName), Nothing) Then File.Delete(wkDname)

        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return 0
L0:
        Me.LogOut("webAddFile2: EC=" & Err.Number.ToString() & ", Desc=" & Err.Description)
        If wkFstrm IsNot Nothing Then
            wkFstrm.Close()
        End If
        ' A failed store also discards the upload, so the client must resend every chunk starting
        ' with mode 0.
        If sentTempFiles.TryRemove(Path.GetFileName(tmpFileName), Nothing) Then File.Delete(wkDname)

        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return -1
    End Function

    ''' <summary>
    ''' Writes title, keyword and description into a file's list item by their localized field names
    ''' without any checkout or check-in; returns 0, -3 for a missing file, or -2 on any error.
    ''' </summary>
    <WebMethod()> _
    Public Function AddFileProperty(ByVal strFileFullUrl As String, ByVal strTitle As String, ByVal strKeywords As String, ByVal strDescription As String) As Integer
        Dim rc As Integer = 0
        On Error GoTo L0

        rc = -1


        '***************************************************************************************************
        '* Create Current Context
        '***************************************************************************************************
        Dim current_request As New System.Web.HttpRequest("", strFileFullUrl, "")
        Dim current_response As New System.Web.HttpResponse(Nothing)
        Dim current_context As New System.Web.HttpContext(current_request, current_response)

        Dim web As SPWeb = SPControl.GetContextWeb(current_context)
        chkResourceSPS(web.Locale)

        Dim pFile As SPFile = web.GetFile(strFileFullUrl)
        ' The item of a missing file fails; Exists below then gives -3.
        On Error Resume Next
        Dim oSPListItem As SPListItem = pFile.Item()
        On Error GoTo L0
        If pFile.Exists Then
            Dim oSPField As SPField
            For Each oSPField In oSPListItem.Fields
                If oSPField.Title = TITLE Then
                    oSPListItem(TITLE) = strTitle
                End If
                If oSPField.Title = KEYWORDS Then
                    oSPListItem(KEYWORDS) = strKeywords
                End If
                If oSPField.Title = DESCRIPTION Then
                    oSPListItem(DESCRIPTION) = strDescription
                End If
            Next

            ' Update saves the item directly; unlike webCheckIn, this creates no checked-in
            ' version.
            oSPListItem.Update()
        Else
            rc = -3

            '***************************************************************************************************
            '* Dispose Current Context
            '***************************************************************************************************
            current_request = Nothing
            current_response = Nothing
            current_context = Nothing

            Return rc
        End If

        rc = 0

        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return rc
L0:
        ' All errors map to -2, so unlike webCheckIn the error number is not returned.
        rc = -2

        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return rc

    End Function
    ''' <summary>
    ''' Reports which localized columns the file's item has as a bit mask: 1 title, 2 description, 4
    ''' keywords; -1 on any error, with the URL and error logged.
    ''' </summary>
    <WebMethod()> _
       Public Function webGetFieldList(ByVal strInFileUrl As String) As Integer

        On Error GoTo L0

        Dim current_response As System.Web.HttpResponse


        Dim rc As Integer = 0

        '***************************************************************************************************
        '* Create Current Context
        '***************************************************************************************************
        Dim current_request As New System.Web.HttpRequest("", strInFileUrl, "")
        current_response = New System.Web.HttpResponse(Nothing)
        Dim current_context As New System.Web.HttpContext(current_request, current_response)


        Dim web As SPWeb = SPControl.GetContextWeb(current_context)
        chkResourceSPS(web.Locale)
        Dim file As SPFile = web.GetFile(strInFileUrl)
        Dim oSPListItem As SPListItem = file.Item()
        Dim oSPField As SPField
        ' Bits are OR-ed, so a repeat adds nothing. Example: an item with title and keywords
        ' columns but no description gives 1 Or 4 = 5; none of them gives 0.
        For Each oSPField In oSPListItem.Fields
            If oSPField.Title = TITLE Then
                rc = rc Or &H1
            End If
            If oSPField.Title = DESCRIPTION Then
                rc = rc Or &H2
            End If
            If oSPField.Title = KEYWORDS Then
                rc = rc Or &H4
            End If
        Next

        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing
        Return rc

L0:
        LogOut("webGetFieldList(): URL=" & strInFileUrl)
        Me.LogOut("    EC=" & Err.Number.ToString() & ", Desc=" & Err.Description)
        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing
        Return -1
    End Function
    ''' <summary>
    ''' Returns the file's UIVersion number, or -1 on any error.
    ''' </summary>
    <WebMethod()> _
       Public Function webGetVersionID(ByVal strInFileUrl As String) As Integer

        On Error GoTo L0

        Dim current_response As System.Web.HttpResponse


        Dim rc As Integer = 0

        '***************************************************************************************************
        '* Create Current Context
        '***************************************************************************************************
        Dim current_request As New System.Web.HttpRequest("", strInFileUrl, "")
        current_response = New System.Web.HttpResponse(Nothing)
        Dim current_context As New System.Web.HttpContext(current_request, current_response)

        Dim web As SPWeb = SPControl.GetContextWeb(current_context)
        Dim file As SPFile = web.GetFile(strInFileUrl)
        Dim nID As Integer = file.UIVersion

        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing
        Return nID

L0:
        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing
        Return -1
    End Function

    ''' <summary>
    ''' Deletes version IDs from nVerStart up to but not including nVerEnd; returns True when the
    ''' loop finishes and False on the first error.
    ''' </summary>
    <WebMethod()> _
          Public Function webDeleteVersions(ByVal strInFileUrl As String, ByVal nVerStart As Integer, ByVal nVerEnd As Integer) As Boolean

        On Error GoTo L0

        Dim current_response As System.Web.HttpResponse

        Dim i As Integer

        '***************************************************************************************************
        '* Create Current Context
        '***************************************************************************************************
        Dim current_request As New System.Web.HttpRequest("", strInFileUrl, "")
        current_response = New System.Web.HttpResponse(Nothing)
        Dim current_context As New System.Web.HttpContext(current_request, current_response)


        Dim web As SPWeb = SPControl.GetContextWeb(current_context)
        Dim file As SPFile = web.GetFile(strInFileUrl)
        ' Example: 3 and 5 delete IDs 3 and 4; when nVerStart is not below nVerEnd nothing is
        ' deleted and True is still returned.
        For i = nVerStart To nVerEnd - 1
            file.Versions.DeleteByID(i)
        Next

        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return True

' Versions deleted before the failure stay deleted; False does not undo them.
L0:
        '***************************************************************************************************
        '* Dispose Current Context
        '***************************************************************************************************
        current_request = Nothing
        current_response = Nothing
        current_context = Nothing

        Return False
    End Function


    ''' <summary>
    ''' Finds the personal site path of userAccount: from strUrl it keeps only scheme and host,
    ''' opens that portal's user profiles and returns the decoded path of the profile's PersonalUrl,
    ''' or "" on any error.
    ''' </summary>
    <WebMethod()> _
    Public Function webPersonalPath(ByVal strUrl As String, ByVal userAccount As String) As String
        On Error GoTo L0
        LogOut("webPersonalPath(S): strUrl=" & strUrl)

        Dim currentUri As Uri
        Dim str As String

        '// Gets the current URL from the context.
        str = strUrl

        Dim idx As Integer = str.IndexOf("//")
        idx = str.IndexOf("/", idx + 2)
        If idx > 0 Then
            str = str.Substring(0, idx)
        End If
        LogOut("strUrl=" & str)
        '// Creates a Uri for that URL.
        currentUri = New Uri(str)

        '// Creates the topology manager and gets the portal site by using
        '// the uri.
        Dim topManager As TopologyManager = New TopologyManager()

        Dim portalSite As PortalSite = topManager.PortalSites(currentUri)

        '// Creates a portal context for that portal.
        Dim portalContext As PortalContext = PortalApplication.GetContext(portalSite)

        Dim upm As New UserProfileManager(portalContext)
        Dim upp As UserProfile = upm.GetUserProfile(userAccount)

        Dim personalUri As Uri = New Uri(upp.PersonalUrl)
        Dim getPersonalURL As String = System.Web.HttpUtility.UrlDecode(personalUri.AbsolutePath)
        LogOut("webPersonalPath(E): getPersonalURL=" & getPersonalURL)
        Return getPersonalURL

L0:
        ' Only the failure is logged here, not the error number or arguments.
        LogOut("webPersonalPath(): Error!!")
        Return ""
    End Function

    ''' <summary>
    ''' Returns the login name of web.CurrentUser for the web found from strUrl, or "" with the
    ''' error logged.
    ''' </summary>
    <WebMethod()> _
     Public Function webGetLoginUser(ByVal strUrl As String) As String
        On Error GoTo L0
        LogOut("webGetLoginUser(S): URL=" & strUrl)
        '***************************************************************************************************
        '* Create Current Context
        '***************************************************************************************************
        Dim current_request As New System.Web.HttpRequest("", strUrl, "")
        Dim current_response As New System.Web.HttpResponse(Nothing)
        Dim current_context As New System.Web.HttpContext(current_request, current_response)

        Dim web As SPWeb = SPControl.GetContextWeb(current_context)
        Dim rc As String = web.CurrentUser.LoginName

        LogOut("webGetLoginUser(E): User=" & rc)
        Return rc
L0:
        Me.LogOut("webGetLoginUser(): EC=" & Err.Number.ToString() & ", Desc=" & Err.Description)

        Return ""

    End Function


    ''' <summary>
    ''' Returns the full path of a temp file name that does not yet exist. Path.GetTempFileName
    ''' supplies it normally; if that fails, or an earlier fallback set tmpDir, a name is built in
    ''' the Windows Temp folder instead.
    ''' </summary>
    Private Function GetTempFileNameX() As String
        On Error GoTo L0

        If tmpDir.Length = 0 Then
            Dim tmpName As String = Path.GetTempFileName()
            ' The file GetTempFileName creates is deleted at once, so only its unique name is used
            ' and webSendData's Append creates the file fresh.
            File.Delete(tmpName)
            GetTempFileNameX = tmpName
            LogOut("GetTempFileNameX-01: " & GetTempFileNameX)
            Return GetTempFileNameX

        End If
' Reached by an error in the lines above, or by falling through when tmpDir is already set.
L0:
        If tmpDir.Length = 0 Then
            LogOut("GetTempFileNameX-02: " & Path.GetTempPath())
        End If
        If winDir.Length = 0 Then
            winDir = Environment.GetEnvironmentVariable("windir")
        End If
        ' Setting tmpDir here makes later calls on this instance skip the system temp path.
        tmpDir = winDir & "\Temp"
        If Directory.Exists(tmpDir) = False Then
            Throw New ApplicationException("GetTempFileNameX-03: WinTemp is not found")
        End If
        Dim wkName As String
        Dim nameCnt As Integer = 1
        Do
            ' Names follow ScandAllSPS_<yyMMddHHmmssfff>_<n>.tmp and the counter rises while a
            ' name exists; e.g. if _1 and _2 exist, the _3 name is returned. The time is read on
            ' each try, so the stamp can change too.
            wkName = tmpDir & "\ScandAllSPS_" & DateTime.Now.ToString("yyMMddHHmmssfff") & "_" & nameCnt.ToString() & ".tmp"

            If File.Exists(wkName) = False Then
                Exit Do
            End If
            nameCnt += 1
            ' Gives up after 10000 taken names.
            If nameCnt > 10000 Then Throw New ApplicationException("GetTempFileNameX-04: Cannot generate temp file name")
        Loop

        GetTempFileNameX = wkName
        LogOut("GetTempFileNameX-99: " & GetTempFileNameX)
        Return GetTempFileNameX

    End Function
    ''' <summary>
    ''' Returns the folder, ending in a backslash, where temp files are looked for, chosen by the
    ''' same rule as GetTempFileNameX so names rebuilt from it point at the files that method named.
    ''' </summary>
    Private Function GetTempPathX() As String
        On Error GoTo L0

        If tmpDir.Length = 0 Then
            ' A temp file is created and deleted only to test that the system temp folder works; a
            ' failure there switches to the Windows Temp folder.
            Dim tmpName As String = Path.GetTempFileName()
            File.Delete(tmpName)
            GetTempPathX = Path.GetTempPath()
            LogOut("GetTempPathX-01: " & GetTempPathX)
            Return GetTempPathX

        End If
L0:
        If tmpDir.Length = 0 Then
            LogOut("GetTempPathX-02: " & Path.GetTempPath())
        End If
        If winDir.Length = 0 Then
            winDir = Environment.GetEnvironmentVariable("windir")
        End If
        tmpDir = winDir & "\Temp"
        If Directory.Exists(tmpDir) = False Then
            Throw New ApplicationException("GetTempPathX-03: WinTemp is not found")
        End If

        ' The trailing backslash lets callers append a bare file name directly.
        GetTempPathX = tmpDir & "\"

        LogOut("GetTempPathX-99: " & GetTempPathX)
        Return GetTempPathX

    End Function
#End Region


End Class
End Namespace
