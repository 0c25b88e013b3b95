Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Web.Services
Imports Microsoft.SharePoint
Imports System.Resources
Imports System.ComponentModel
Imports System.Net

Imports System.Web
Imports Microsoft.Office.Server
Imports Microsoft.Office.Server.UserProfiles

Namespace ScandAllConnService
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<WebService(Namespace:="http://teldanex.pelvitia.com/ScandAllPRO/ScandAllConnService")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
Public Class ScandAllConnService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' The level that webSendFunctionLevel reports to callers; changing it changes nothing else in
    ''' this class.
    ''' </summary>
    Const serverFunctLevel = 4
    ''' <summary>
    ''' Filled from the windir environment variable the first time LogOut or a temp helper needs it,
    ''' then reused.
    ''' </summary>
    Dim winDir As String = ""
    Dim logDir As String = ""
    ''' <summary>
    ''' Stays empty until a temp helper falls back to windir\Temp; once set, GetTempFileNameX and
    ''' GetTempPathX both skip the system temp folder and go straight to windir\Temp.
    ''' </summary>
    Dim tmpDir As String = ""
    ''' <summary>
    ''' TITLE, KEYWORDS and DESCRIPTION hold the localized display names of three list fields for
    ''' the current web's locale; they are compared with SPField.Title and are empty until
    ''' chkResourceSPS runs.
    ''' </summary>
    Dim TITLE As String
    Dim KEYWORDS As String
    Dim DESCRIPTION As String
    ' Names of the temp files that webSendData started and webAddFile2 has not stored yet
    Shared ReadOnly sentTempFiles As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Boolean)

    ''' <summary>
    ''' Appends one timestamped line such as "[yyMMdd-HHmmss.fff] text"; any failure, for example a
    ''' missing log subfolder (AppendText does not create folders), jumps to L0 and is dropped so
    ''' logging never fails a web method.
    ''' </summary>
    Private Sub LogOut(ByVal outStr As String)
        'log file output
        On Error GoTo L0
        If winDir.Length = 0 Then winDir = _
             System.Environment.GetEnvironmentVariable("windir")   ' Get WINDIR path

        ' Rebuilt on every call from the cached winDir.
        logDir = winDir & "\Temp\ScandAllSPSLog"
        Dim logFileName As String = logDir & "\ScandAllSPSSvr.log"

        ' Write the string
        Dim sw = File.AppendText(logFileName)
        sw.WriteLine(Date.Now.ToString("[yyMMdd-HHmmss.fff] ") & outStr)
        sw.Close()
        Exit Sub

L0:
    End Sub

    ''' <summary>
    ''' Returns Nothing instead of throwing when the lookup fails, so callers can move on to another
    ''' resource manager.
    ''' </summary>
    Private Function chkRscStr(ByRef rscMng As ResourceManager, ByVal rscName As String) As String
        On Error GoTo L0
        Return rscMng.GetString(rscName)

L0:
        Return Nothing
    End Function

    ''' <summary>
    ''' Tries each manager in array order and returns the first string found; Nothing when no
    ''' manager has the name or the array is empty.
    ''' </summary>
    Private Function getResourceString(ByRef rscMngAry() As ResourceManager, ByVal rscName As String) As String
        Dim tmpStr As String

        For Each rscTmp In rscMngAry
            tmpStr = chkRscStr(rscTmp, rscName)
            If (tmpStr IsNot Nothing) Then
                Return tmpStr
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Picks the resource set matching the web's culture and loads the three localized field names
    ''' that webCheckIn, AddFileProperty and webGetFieldList compare against.
    ''' </summary>
    Private Sub chkResourceSPS(ByRef culInfo As Globalization.CultureInfo)
        Dim rscMng As ResourceManager

        ' The two Chinese variants are told apart by their full culture name, since each needs its
        ' own resource set.
        Select Case culInfo.Name
            Case "zh-CN"
                rscMng = My.Resources.ResourceSPS_zh_CN.ResourceManager
            Case "zh-TW"
                rscMng = My.Resources.ResourceSPS_zh_TW.ResourceManager
            Case Else
                ' Other cultures are matched by their parent neutral culture, so fr-CA, whose
                ' parent is "fr", gets the French set; any unlisted language uses the default set.
                Select Case culInfo.Parent.Name
                    Case "de"
                        rscMng = My.Resources.ResourceSPS_de.ResourceManager
                    Case "es"
                        rscMng = My.Resources.ResourceSPS_es.ResourceManager
                    Case "fr"
                        rscMng = My.Resources.ResourceSPS_fr.ResourceManager
                    Case "it"
                        rscMng = My.Resources.ResourceSPS_it.ResourceManager
                    Case "ja"
                        rscMng = My.Resources.ResourceSPS_ja.ResourceManager
                    Case "ko"
                        rscMng = My.Resources.ResourceSPS_ko.ResourceManager
                    Case "ru"
                        rscMng = My.Resources.ResourceSPS_ru.ResourceManager
                    Case "pt"
                        rscMng = My.Resources.ResourceSPS_pt.ResourceManager
                    Case Else
                        rscMng = My.Resources.ResourceSPS.ResourceManager
                End Select
        End Select

        ' A key absent from the chosen set leaves the field name Nothing, so that field is simply
        ' never matched in the loops that use it.
        TITLE = rscMng.GetString("title")
        KEYWORDS = rscMng.GetString("keyword")
        DESCRIPTION = rscMng.GetString("description")

    End Sub

    ''' <summary>
    ''' Liveness probe: it always returns True and only logs the runtime version.
    ''' </summary>
    <WebMethod()> _
    Public Function webSendSignal() As Boolean
        Dim RC As Boolean = True
        Dim ASMVER As String = RuntimeEnvironment.GetSystemVersion()
        LogOut("webSendSignal-01: Level=1, .NET=" & ASMVER & ", RC=" & RC.ToString)
        Return RC
    End Function

    <WebMethod()> _
    Public Function webSendFunctionLevel() As Integer
        Dim RC As Integer = serverFunctLevel
        LogOut("webSendFunctionLevel-01: RC=" & RC.ToString)
        Return RC
    End Function

    ' Check folder existance
    <WebMethod()> _
    Public Function webFolderExist( _
            ByVal strInFolderUrl As String _
            ) As Integer
        ' Returns 1 when the folder exists and 0 when it does not; any other value is the error
        ' number from L0, so callers must test for exactly 1 or 0.
        LogOut("webFolderExist-01: URL=" & strInFolderUrl)
        On Error GoTo L0
        ' ReparseURL falls back to the input URL on any failure, so the steps below still try the
        ' original address.
        strInFolderUrl = ReparseURL(strInFolderUrl)
        LogOut("webFolderExist-02: URL=" & strInFolderUrl)

        Dim sitex As SPSite = New SPSite(strInFolderUrl)
        LogOut("webFolderExist-03: sitex=" & sitex.ToString)
        Dim targetWeb As SPWeb = sitex.OpenWeb()
        LogOut("webFolderExist-04: spSite=" & targetWeb.ToString)
        Dim spFolderTarget As SPFolder = targetWeb.GetFolder(strInFolderUrl)
        LogOut("webFolderExist-05: spFolderTarget=" & spFolderTarget.ToString)

        Dim RC As Integer = 0
        If spFolderTarget IsNot Nothing Then
            If spFolderTarget.Exists Then
                LogOut("webFolderExist-06")
                RC = 1
            End If
        End If

        targetWeb.Dispose()
        sitex.Dispose()
        LogOut("webFolderExist-07: RC=" & RC.ToString)
        Return RC

' Either object can still be Nothing here when the failure happened before it was assigned, hence
' the checks before Dispose.
L0:
        If targetWeb IsNot Nothing Then targetWeb.Dispose()
        If sitex IsNot Nothing Then sitex.Dispose()
        LogOut("webFolderExist-99: EC=" & Err.Number.ToString & ", Desc=" & Err.Description)
        Return Err.Number

    End Function

    ' Check file check-out status
    <WebMethod()> _
    Public Function webFileStatus( _
            ByVal strInFileUrl As String _
            ) As Integer
        ' Returns 1 when not checked out, 2 for a short-term and 3 for a long-term checkout, and
        ' -1 when the file is missing, has another status, or any call fails.
        LogOut("webFileStatus-01: URL=" & strInFileUrl)
        On Error GoTo L1
        strInFileUrl = ReparseURL(strInFileUrl)
        LogOut("webFileStatus-02: strInFileUrl=" & strInFileUrl)

        Dim sitex As SPSite = New SPSite(strInFileUrl)
        LogOut("webFileStatus-03: sitex=" & sitex.ToString)
        Dim targetWeb As SPWeb = sitex.OpenWeb()
        LogOut("webFileStatus-04: spSite=" & targetWeb.ToString)
        Dim spFileTarget As SPFile = targetWeb.GetFile(strInFileUrl)
        LogOut("webFileStatus-05: spFileTarget=" & spFileTarget.ToString)

        Dim RC As Integer = -1
        If spFileTarget IsNot Nothing Then
            If spFileTarget.Exists Then
                ' A status other than these three leaves RC at -1.
                Select Case spFileTarget.CheckOutStatus
                    Case SPFile.SPCheckOutStatus.None
                        RC = 1
                    Case SPFile.SPCheckOutStatus.ShortTerm
                        RC = 2
                    Case SPFile.SPCheckOutStatus.LongTerm
                        RC = 3
                End Select
            End If
        End If

        targetWeb.Dispose()
        sitex.Dispose()
        LogOut("webFileStatus-06: RC=" & RC.ToString)

        Return RC

L1:
        If targetWeb IsNot Nothing Then targetWeb.Dispose()
        If sitex IsNot Nothing Then sitex.Dispose()
        LogOut("webFileStatus-99: EC=" & Err.Number.ToString & ", Desc=" & Err.Description)
        Return -1

    End Function

    ' Check File Check-Out user id
    <WebMethod()> _
    Public Function webGetFileCheckOutBy( _
            ByVal strInFileUrl As String _
            ) As String
        ' Returns the login name of the user holding the checkout, or an empty string when the
        ' file is missing or any call fails.
        LogOut("webGetFileCheckOutBy-1: URL=" & strInFileUrl)
        On Error GoTo L0
        strInFileUrl = ReparseURL(strInFileUrl)

        Dim sitex As SPSite = New SPSite(strInFileUrl)
        Dim targetWeb As SPWeb = sitex.OpenWeb()
        Dim spFileTarget As SPFile = targetWeb.GetFile(strInFileUrl)

        Dim CheckedOutBy As String = ""

        ' This diagnostic line reads CurrentUser, so a failure there also ends in L0 and an empty
        ' result.
        LogOut("webGetFileCheckOutBy-2: context.User.Identity.Name=" & Context.User.Identity.Name _
            & ", sitex.UserToken=" & sitex.UserToken.ToString _
            & ", spSite.CurrentUser.LoginName=" & targetWeb.CurrentUser.LoginName _
            & ", spSite.CurrentUser.Name=" & targetWeb.CurrentUser.Name _
            & ", spSite.CurrentUser=" & targetWeb.CurrentUser.ToString _
            & ", spSite.CurrentUser=.Xml" & targetWeb.CurrentUser.Xml)

        If spFileTarget IsNot Nothing Then
            If spFileTarget.Exists Then
                ' For a file that is not checked out no user comes back, and reading LoginName
                ' then raises, which leads to the empty string from L0.
                Dim userObj As SPUser = spFileTarget.CheckedOutBy
                CheckedOutBy = userObj.LoginName
            End If
        End If

        targetWeb.Dispose()
        sitex.Dispose()
        LogOut("webGetFileCheckOutBy-3: RC=" & CheckedOutBy.ToString)

        Return CheckedOutBy

L0:
        If targetWeb IsNot Nothing Then targetWeb.Dispose()
        If sitex IsNot Nothing Then sitex.Dispose()
        LogOut("webGetFileCheckOutBy-4: EC=" & Err.Number.ToString & ", Desc=" & Err.Description)
        Return ""

    End Function

    ' CheckIn file on SharePoint Server
    <WebMethod()> _
    Public Function webCheckIn( _
            ByVal strInFileUrl As String, _
              ByVal strCheckInComment As String, _
              ByVal strTitle As String, _
              ByVal strKeywords As String, _
              ByVal strDescription As String _
            ) As Integer

        ' Returns 0 after check-in, -3 when the file does not exist, or the error number from L0.
        LogOut("webCheckIn-01: URL=" & strInFileUrl & ", COMMENT=" & strCheckInComment _
                                   & ", TITLE=" & strTitle _
                                   & ", KEYWORD=" & strKeywords _
                                   & ", DESCRIPTION=" & strDescription)
        On Error GoTo L0
        Dim RC As Integer = -1
        strInFileUrl = ReparseURL(strInFileUrl)
        LogOut("webCheckIn-02: strInFileUrl=" & strInFileUrl)

        Dim sitex As SPSite = New SPSite(strInFileUrl)
        LogOut("webCheckIn-03: sitex=" & sitex.ToString)
        Dim targetWeb As SPWeb = sitex.OpenWeb()
        LogOut("webCheckIn-04: spSite=" & targetWeb.ToString)
        Dim spCheckinFile As SPFile = targetWeb.GetFile(strInFileUrl)
        LogOut("webCheckIn-05: spCheckinFile=" & spCheckinFile.ToString)

        ' Has to run before the field loop, because the Select Case below compares against TITLE,
        ' KEYWORDS and DESCRIPTION set here.
        chkResourceSPS(targetWeb.Locale)
        LogOut("webCheckIn-06: " & targetWeb.Locale.Name & ", TITLE=" & TITLE)

        If spCheckinFile.Exists Then
            Dim tmpStatus As SPFile.SPCheckOutStatus = spCheckinFile.CheckOutStatus
            ' CheckIn needs a checked-out file, so a file with no checkout is checked out first; a
            ' file that already has a checkout is used as it is.
            If tmpStatus = SPFile.SPCheckOutStatus.None Then
                spCheckinFile.CheckOut()
            End If

            Dim item As SPListItem = spCheckinFile.Item
            ' Only fields whose title equals one of the three localized names get a value; every
            ' other field keeps its current content.
            For Each fld As SPField In item.Fields
                Select Case fld.Title
                    Case TITLE
                        item.Item(fld.Title) = strTitle
                    Case KEYWORDS
                        item.Item(fld.Title) = strKeywords
                    Case DESCRIPTION
                        item.Item(fld.Title) = strDescription
                End Select
            Next
            ' Saved before CheckIn so the new values become part of the checked-in version.
            item.Update()

            spCheckinFile.CheckIn(strCheckInComment)
            RC = 0
        Else
            RC = -3
        End If

        targetWeb.Dispose()
        sitex.Dispose()
        LogOut("webCheckIn-07: RC=" & RC.ToString)
        Return RC

L0:
        If targetWeb IsNot Nothing Then targetWeb.Dispose()
        If sitex IsNot Nothing Then sitex.Dispose()
        LogOut("webCheckIn-99: EC=" & Err.Number.ToString & ", Desc=" & Err.Description)
        Return Err.Number

    End Function

    ' CheckOut file on SharePoint Server
    <WebMethod()> _
    Public Function webCheckOut( _
            ByVal strOutFile As String _
            ) As Integer

        ' Returns 0 after checking out, -2 when the file already has a checkout, -3 when it does
        ' not exist, or the error number from L0.
        LogOut("webCheckOut-01: URL=" & strOutFile)
        On Error GoTo L0
        Dim RC As Integer = -1
        strOutFile = ReparseURL(strOutFile)
        LogOut("webCheckOut-02: strOutFile=" & strOutFile)

        Dim sitex As SPSite = New SPSite(strOutFile)
        LogOut("webCheckOut-03: sitex=" & sitex.ToString)
        Dim targetWeb As SPWeb = sitex.OpenWeb()
        LogOut("webCheckOut-04: spSite=" & targetWeb.ToString)
        Dim targetFile As SPFile = targetWeb.GetFile(strOutFile)
        LogOut("webCheckOut-05: file=" & targetFile.ToString)

        If targetFile.Exists Then
            If SPFile.SPCheckOutStatus.None = targetFile.CheckOutStatus Then
                targetFile.CheckOut()
                RC = 0
            Else
                ' These early returns dispose both objects themselves and skip the final log line.
                targetWeb.Dispose()
                sitex.Dispose()
                Return (-2)
            End If
        Else
            targetWeb.Dispose()
            sitex.Dispose()
            Return (-3)
        End If

        targetWeb.Dispose()
        sitex.Dispose()
        LogOut("webCheckOut-06: RC=" & RC.ToString)
        Return RC

L0:
        If targetWeb IsNot Nothing Then targetWeb.Dispose()
        If sitex IsNot Nothing Then sitex.Dispose()
        LogOut("webCheckOut-99: EC=" & Err.Number.ToString & ", Desc=" & Err.Description)
        Return Err.Number

    End Function

    ' Publish file on SharePoint Server
    <WebMethod()> _
    Public Function Publish( _
            ByVal strFileUrl As String, _
              ByVal strFileName As String _
            ) As Integer

        ' Returns 0 when the file is published or already at a major version, otherwise the error
        ' number from L0.
        LogOut("Publish-1: URL=" & strFileUrl & ", FileName=" & strFileName)
        Dim RC As Integer = -1
        ' Passes the raw URL; webGetVersionID does its own ReparseURL and returns -1 on failure,
        ' which fails the test below so publishing is still attempted.
        Dim fileVersion As Integer = webGetVersionID(strFileUrl)
        LogOut("Publish-2: URL=" & strFileUrl & ", VID=" & fileVersion.ToString)

        ' UIVersion counts 512 per major version, so 1.0 is 512 and 1.1 is 513; a positive
        ' multiple of 512 is already a major version and nothing is published.
        If fileVersion > 0 AndAlso fileVersion Mod 512 = 0 Then
            RC = 0
            LogOut("Publish-3: RC=" & RC.ToString)
            Return RC
        End If

        On Error GoTo L0
        strFileUrl = ReparseURL(strFileUrl)
        Dim sitex As SPSite = New SPSite(strFileUrl)
        Dim targetWeb As SPWeb = sitex.OpenWeb()
        Dim targetFile As SPFile
        targetFile = targetWeb.GetFile(strFileUrl)
        ' Publishes with an empty comment.
        targetFile.Publish("")
        RC = 0

        targetWeb.Dispose()
        sitex.Dispose()
        LogOut("Publish-4: RC=" & RC.ToString)
        Return RC

L0:
        If targetWeb IsNot Nothing Then targetWeb.Dispose()
        If sitex IsNot Nothing Then sitex.Dispose()
        RC = Err.Number
        LogOut("Publish-5: URL=" & strFileUrl & ", File=" & strFileName _
                & ", EC=" & Err.Number.ToString & ", Desc=" & Err.Description _
                & ", RC=" & RC.ToString)
        Return RC

    End Function

    ' Add file to SharePoint Server
    <WebMethod()> _
    Public Function webAddFile( _
            ByVal strFileFullUrl As String, _
              ByVal byteContext() As Byte _
            ) As Integer

        ' Stores the whole content from a single request: 0 on success, -2 for error number 5, and
        ' -1 for any other failure.
        LogOut("webAddFile-01: DataSize=" & _
            byteContext.Length.ToString & ", URL=" & _
            strFileFullUrl)
        On Error GoTo L0
        strFileFullUrl = ReparseURL(strFileFullUrl)

        LogOut("webAddFile-02: strFileFullUrl=" & strFileFullUrl)
        Dim sitex As SPSite = New SPSite(strFileFullUrl)
        LogOut("webAddFile-03: sitex=" & sitex.ToString)
        Dim targetWeb As SPWeb = sitex.OpenWeb()
        LogOut("webAddFile-04: spSite=" & targetWeb.ToString)
        Dim spFileTarget As SPFile = targetWeb.GetFile(strFileFullUrl)
        LogOut("webAddFile-05: spFileTarget=" & spFileTarget.ToString)
        ' An existing file is overwritten in place with SaveBinary; otherwise Files.Add creates it
        ' with overwrite set to True.
        If spFileTarget IsNot Nothing Then
            If spFileTarget.Exists Then
                LogOut("webAddFile-06: SaveBinary() start")
                spFileTarget.SaveBinary(byteContext)
            Else
                LogOut("webAddFile-07: Files.Add(1) start")
                targetWeb.Files.Add(strFileFullUrl, byteContext, True)
            End If
        Else
            LogOut("webAddFile-08: Files.Add(2) start")
            targetWeb.Files.Add(strFileFullUrl, byteContext, True)
        End If

        Dim RC As Integer = 0
        targetWeb.Dispose()
        sitex.Dispose()
        LogOut("webAddFile-09: RC=" & RC.ToString)
        Return RC

L0:
        If targetWeb IsNot Nothing Then targetWeb.Dispose()
        If sitex IsNot Nothing Then sitex.Dispose()
        If (Err.Number = 5) Then
            ' Access Denied
            RC = -2
        Else
            RC = -1
        End If
        LogOut("webAddFile-99: EC=" & Err.Number.ToString & _
                          ", Desc=" & Err.Description & _
                          ", RC=" & RC.ToString)
        Return RC

    End Function

    ' Add file component temporary data
    <WebMethod()> _
    Public Function webSendData( _
            ByVal sendMode As Integer, _
              ByRef tmpFileName As String, _
              ByVal byteContext() As Byte _
            ) As Integer

        ' Returns 0 when the chunk was written and -1 on any failure, including a name that was
        ' never started here.
        LogOut("webSendData-01: sendMode=" & sendMode.ToString & ", tmpFileName=" & tmpFileName & ", DataSize=" & byteContext.Length.ToString)

        On Error GoTo L0

        Dim filePath As String

        ' Mode 0 starts an upload: it picks a new temp file, returns only its bare name to the
        ' caller through the ByRef parameter, and registers that name.
        If sendMode = 0 Then
            filePath = GetTempFileNameX()
            LogOut("webSendData-015: filePath=" & filePath)
            tmpFileName = System.IO.Path.GetFileName(filePath)
            sentTempFiles(tmpFileName) = True
            LogOut("webSendData-016: tmpFileName=" & tmpFileName)
        Else
            ' Any other mode appends to an earlier file; GetFileName strips directory parts, so
            ' only a file directly in the temp folder can be reached, and only if a mode 0 call
            ' registered its name.
            filePath = GetTempPathX() & System.IO.Path.GetFileName(tmpFileName)
            If Not sentTempFiles.ContainsKey(System.IO.Path.GetFileName(tmpFileName)) Then
                Throw New FileNotFoundException("webSendData-018: " & tmpFileName & " was not started here")
            End If
            LogOut("webSendData-017: filePath=" & filePath)
        End If

        On Error GoTo L0
        LogOut("webSendData-02: filePath=" & filePath & ", tmpFileName=" & tmpFileName)
        ' Append creates a missing file and always writes at the end, so chunks land in call
        ' order: three calls of 1000 bytes each log FileSize 3000.
        Dim fs As System.IO.FileStream = New System.IO.FileStream(filePath, System.IO.FileMode.Append)
        fs.Write(byteContext, 0, byteContext.Length)
        LogOut("webSendData-03: filePath=" & filePath & ", FileSize=" & fs.Length.ToString)
        fs.Close()
        Return 0

' The temp file and its registry entry are kept, so the upload can still continue or be finished
' by webAddFile2.
L0:
        If fs IsNot Nothing Then fs.Close()
        LogOut("webSendData-99: EC=" & Err.Number.ToString & ", Desc=" & Err.Description)
        Return -1

    End Function

    ''' <summary>
    ''' Copies a temp file built by webSendData into SharePoint, overwriting an existing file, then
    ''' removes the temp file and its registry entry; returns 0, -2 for error number 5, or -1.
    ''' </summary>
    <WebMethod()> _
    Public Function webAddFile2( _
            ByVal strFileFullUrl As String, _
              ByVal tmpFileName As String _
            ) As Integer

        LogOut("webAddFile2-01: TempFile=" & tmpFileName & ", URL=" & strFileFullUrl)
        On Error GoTo L0

        LogOut("webAddFile2-02")
        Dim filePath As String = GetTempPathX() & System.IO.Path.GetFileName(tmpFileName)
        LogOut("webAddFile2-03: filePath=" & filePath)
        ' Refuses names not registered by webSendData, so arbitrary files in the temp folder
        ' cannot be uploaded.
        If Not sentTempFiles.ContainsKey(System.IO.Path.GetFileName(tmpFileName)) Then
            Throw New FileNotFoundException("webAddFile2-031: " & tmpFileName & " was not sent here")
        End If
        ' The open stream is handed directly to SaveBinary or Files.Add below.
        Dim fs As FileStream = File.OpenRead(filePath)
        LogOut("webAddFile2-04")
        LogOut("webAddFile2-05")
        strFileFullUrl = ReparseURL(strFileFullUrl)
        LogOut("webAddFile2-06: strFileFullUrl=" & strFileFullUrl)
        Dim sitex As SPSite = New SPSite(strFileFullUrl)
        LogOut("webAddFile2-07")
        Dim targetWeb As SPWeb = sitex.OpenWeb()
        LogOut("webAddFile2-08")
        Dim spFileTarget As SPFile = targetWeb.GetFile(strFileFullUrl)
        LogOut("webAddFile2-09")
        If spFileTarget IsNot Nothing Then
            LogOut("webAddFile2-10")
            If spFileTarget.Exists Then
                LogOut("webAddFile2-11: SaveBinary() start")
                spFileTarget.SaveBinary(fs)
            Else
                LogOut("webAddFile2-12: Files.Add(1) start")
                targetWeb.Files.Add(strFileFullUrl, fs, True)
            End If
        Else
            LogOut("webAddFile2-13: Files.Add(2) start")
            targetWeb.Files.Add(strFileFullUrl, fs, True)
        End If

        LogOut("webAddFile2-14")

        ' Closed before the delete, since the open stream would block deleting the file.
        fs.Close()
        LogOut("webAddFile2-15")

        ' Only the call that actually removes the registry entry deletes the file, so two calls
        ' finishing the same name delete it once.
        If sentTempFiles.TryRemove(System.IO.Path.GetFileName(tmpFileName), Nothing) Then File.Delete(filePath)

        Dim RC As Integer = 0

        targetWeb.Dispose()
        sitex.Dispose()
        LogOut("webAddFile2-16: RC=" & RC.ToString)

        Return RC

L0:
        If targetWeb IsNot Nothing Then targetWeb.Dispose()
        If sitex IsNot Nothing Then sitex.Dispose()
        ' Err is captured before LogOut runs its own On Error handler and is restored afterwards,
        ' so the error-number test below sees the original failure.
        Dim [eNum] As Integer = Err.Number
        Dim eStr As String = Err.Description
        LogOut("webAddFile2-96: EC=" & [eNum].ToString & ", Desc=" & eStr)
        Err.Number = [eNum]
        Err.Description = eStr
        If (Err.Number = 5) Then
            ' Access Denied
            RC = -2
        Else
            RC = -1
        End If

        LogOut("webAddFile2-97: RC=" & RC.ToString)

        If fs IsNot Nothing Then fs.Close()
        LogOut("webAddFile2-98: filePath=" & filePath)
        ' A failed store also drops the entry and the file, so the client has to restart the
        ' upload with mode 0.
        If sentTempFiles.TryRemove(System.IO.Path.GetFileName(tmpFileName), Nothing) Then File.Delete(filePath)

        LogOut("webAddFile2-99: RC=" & RC.ToString)

        Return RC

    End Function

    ' Update file property to SharePoint Server
    <WebMethod()> _
    Public Function AddFileProperty( _
            ByVal strFileFullUrl As String, _
             ByVal strTitle As String, _
             ByVal strKeywords As String, _
             ByVal strDescription As String _
            ) As Integer

        ' Returns 0 after the fields are updated, -3 when the file does not exist, and -2 on any
        ' other failure.
        LogOut("AddFileProperty-01: URL=" & strFileFullUrl _
                & ", TITLE=" & strTitle _
                & ", KEYWORD=" & strKeywords _
                & ", DESC=" & strDescription)
        On Error GoTo L0
        Dim RC As Integer = -1

        strFileFullUrl = ReparseURL(strFileFullUrl)

        Dim sitex As SPSite = New SPSite(strFileFullUrl)
        Dim targetWeb As SPWeb = sitex.OpenWeb()
        ' Must run before the field loop so the localized names are current.
        chkResourceSPS(targetWeb.Locale)
        Dim spFileTarget As SPFile = targetWeb.GetFile(strFileFullUrl)
        ' The item of a missing file fails; Exists below then gives -3.
        On Error Resume Next
        Dim item As SPListItem = spFileTarget.Item
        On Error GoTo L0

        ' Existence is tested only after reading Item, which is why a missing file's failing Item
        ' is tolerated above.
        If spFileTarget.Exists Then
            LogOut("AddFileProperty-02:")
            For Each fld As SPField In item.Fields
                Select Case fld.Title
                    Case TITLE
                        item.Item(fld.Title) = strTitle
                    Case KEYWORDS
                        item.Item(fld.Title) = strKeywords
                    Case DESCRIPTION
                        item.Item(fld.Title) = strDescription
                End Select
            Next
            item.Update()
        Else
            LogOut("AddFileProperty-03:")
            RC = -3
            targetWeb.Dispose()
            sitex.Dispose()
            Return RC
        End If

        RC = 0
        targetWeb.Dispose()
        sitex.Dispose()
        LogOut("AddFileProperty-04:")
        Return RC

L0:
        If targetWeb IsNot Nothing Then targetWeb.Dispose()
        If sitex IsNot Nothing Then sitex.Dispose()
        LogOut("AddFileProperty-99: EC=" & Err.Number.ToString _
                & ", Desc=" & Err.Description)
        RC = -2
        Return RC
    End Function

    <WebMethod()> _
    Public Function webGetFieldList( _
            ByVal strInFileUrl As String _
            ) As Integer

        ' Returns a bit mask of which localized fields the file's list item has: 1 for title, 2
        ' for description, 4 for keywords, so title plus keywords gives 5.
        LogOut("webGetFieldList-01: URL=" & strInFileUrl)
        On Error GoTo L0
        Dim RC As Integer = 0
        strInFileUrl = ReparseURL(strInFileUrl)

        Dim sitex As SPSite = New SPSite(strInFileUrl)
        Dim targetWeb As SPWeb = sitex.OpenWeb()
        chkResourceSPS(targetWeb.Locale)
        Dim spFileTarget As SPFile = targetWeb.GetFile(strInFileUrl)
        ' A missing file has no item, so this fails and the method returns -1.
        Dim item As SPListItem = spFileTarget.Item

        For Each fld As SPField In item.Fields
            LogOut("webGetFieldList-02: " & targetWeb.Locale.Name & ", spfldTmp.Title=" & fld.Title)
            Select Case fld.Title
                Case TITLE
                    RC = RC Or 1
                Case DESCRIPTION
                    RC = RC Or 2
                Case KEYWORDS
                    RC = RC Or 4
            End Select
        Next

        targetWeb.Dispose()
        sitex.Dispose()
        LogOut("webGetFieldList-03: RC=" & RC.ToString)
        Return RC

L0:
        If targetWeb IsNot Nothing Then targetWeb.Dispose()
        If sitex IsNot Nothing Then sitex.Dispose()
        LogOut("webGetFieldList-99: EC=" & Err.Number.ToString & ", Desc=" & Err.Description)
        ' -1 has every bit set, so callers must test for a negative value before reading the bits.
        Return (-1)

    End Function

    ' Get version ID
    <WebMethod()> _
    Public Function webGetVersionID( _
            ByVal strInFileUrl As String _
            ) As Integer
        ' Returns the file's UIVersion as encoded in Publish, or -1 when any call fails.
        LogOut("webGetVersionID-01: URL=" & strInFileUrl)
        On Error GoTo L0
        Dim RC As Integer = 0
        strInFileUrl = ReparseURL(strInFileUrl)

        Dim sitex As SPSite = New SPSite(strInFileUrl)
        Dim targetWeb As SPWeb = sitex.OpenWeb()
        Dim spFileTarget As SPFile = targetWeb.GetFile(strInFileUrl)

        RC = spFileTarget.UIVersion
        targetWeb.Dispose()
        sitex.Dispose()
        LogOut("webGetVersionID-02: RC=" & RC.ToString)
        Return RC

L0:
        If targetWeb IsNot Nothing Then targetWeb.Dispose()
        If sitex IsNot Nothing Then sitex.Dispose()
        LogOut("webGetVersionID-99: EC=" & Err.Number.ToString & ", Desc=" & Err.Description)
        Return (-1)

    End Function

    ' delete versions between start to end -1
    <WebMethod()> _
    Public Function webDeleteVersions( _
            ByVal strInFileUrl As String, _
            ByVal nVerStart As Integer, _
            ByVal nVerEnd As Integer _
            ) As Boolean

        ' Deletes the versions whose IDs run from nVerStart up to but not including nVerEnd; True
        ' on success, False on any failure.
        LogOut("webDeleteVersions-01: URL=" & strInFileUrl _
                & ", VerStart=" & nVerStart.ToString _
                & ", VerEnd=" & nVerEnd.ToString)
        On Error GoTo L0
        strInFileUrl = ReparseURL(strInFileUrl)

        Dim sitex As SPSite = New SPSite(strInFileUrl)
        Dim targetWeb As SPWeb = sitex.OpenWeb()
        Dim spFileTarget As SPFile = targetWeb.GetFile(strInFileUrl)
        ' Start 512 and end 515 delete IDs 512, 513 and 514; when start is not below end the loop
        ' does nothing and the result is True.
        For i As Integer = nVerStart To nVerEnd - 1
            ' Versions removed before a failing ID stay removed even though the method then
            ' returns False.
            spFileTarget.Versions.DeleteByID(i)
        Next
        webDeleteVersions = True
        targetWeb.Dispose()
        sitex.Dispose()
        LogOut("webDeleteVersions-02: RC=" & webDeleteVersions.ToString)
        Return webDeleteVersions

L0:
        If targetWeb IsNot Nothing Then targetWeb.Dispose()
        If sitex IsNot Nothing Then sitex.Dispose()
        webDeleteVersions = False
        LogOut("webDeleteVersions-03: EC=" & Err.Number.ToString & ", Desc=" & Err.Description & ", RC=" & webDeleteVersions.ToString)

        Return webDeleteVersions

    End Function

    ''' <summary>
    ''' Swaps the URL's host for the first label of its DNS host name, keeping the result only when
    ''' an SPSite opens under it; any failure returns the URL unchanged.
    ''' </summary>
    Private Function ReparseURL(ByVal SrcURL As String) As String
        Dim DestURL As String
        LogOut("ReparseURL-01: URL=" & SrcURL)
        On Error GoTo L0
        Dim posSt As Integer
        Dim posEnd1 As Integer
        Dim posEnd2 As Integer
        Dim strShortName As String
        Dim entry As IPHostEntry

        posSt = InStr(SrcURL, "//")
        posEnd1 = InStr(posSt + 2, SrcURL, "/")
        posEnd2 = InStr(posSt + 2, SrcURL, ":")
        ' The host ends at whichever comes first, a port colon or the path slash; with neither, it
        ' runs to the end of the string.
        If posEnd1 > 0 And posEnd2 > 0 Then
            posEnd1 = IIf(posEnd1 > posEnd2, posEnd2, posEnd1)
        Else
            If posEnd2 > 0 Then
                posEnd1 = posEnd2
            End If
        End If
        Dim strOrgName As String
        If posEnd1 > 0 Then
            strOrgName = Mid(SrcURL, posSt + 2, posEnd1 - posSt - 2)
        Else
            strOrgName = Mid(SrcURL, posSt + 2)
        End If
        ' Resolves the name to its full DNS host name, so even an address or alias yields a host
        ' name to shorten.
        entry = System.Net.Dns.GetHostEntry(strOrgName)
        strShortName = entry.HostName
        LogOut("ReparseURL-02: strShortName=" & strShortName)
        ' Keeps only the text before the first dot, e.g. a.b.c becomes a.
        posSt = InStr(strShortName, ".")
        If posSt > 0 Then
            strShortName = Left(strShortName, posSt - 1)
        End If
        ' Count 1 replaces only the first occurrence, so a host name that also appears in the path
        ' is left there.
        DestURL = Replace(SrcURL, strOrgName, strShortName, 1, 1)

        ' Opening a site checks that the short form really addresses a site; if it throws, L0
        ' keeps the source URL.
        Dim sitex As SPSite = New SPSite(DestURL)
        sitex.Dispose()
        LogOut("ReparseURL-03: ReparseURL(short)=" & DestURL)
        Return DestURL

L0:
        DestURL = SrcURL
        LogOut("ReparseURL-99: ReparseURL(src)=" & DestURL)
        Return DestURL
    End Function

    ''' <summary>
    ''' Returns the URL-decoded path of the user's personal site, or an empty string on any failure.
    ''' </summary>
    <WebMethod()> _
    Public Function webPersonalPath(ByVal strUrl As String, ByVal userAccount As String) As String
        Dim userSPSContext As ServerContext
        Dim profileManager As UserProfileManager
        Dim profile As UserProfile
        Dim sspSite As SPSite
        Dim strpersonal As String
        Dim posEnd As Integer

        On Error GoTo L0
        LogOut("webPersonalPath-01: strUrl=" & strUrl & ", LoginName=" & userAccount)
        posEnd = strUrl.IndexOf("//")
        posEnd = strUrl.IndexOf("/", posEnd + 2)
        If posEnd > 0 Then
            strUrl = strUrl.Substring(0, posEnd)
        End If
        LogOut("webPersonalPath-02: strUrl=" & strUrl)

        ' Initialize variables.
        sspSite = New Microsoft.SharePoint.SPSite(strUrl)
        userSPSContext = ServerContext.GetContext(sspSite)
        profileManager = New UserProfileManager(userSPSContext)
        profile = profileManager.GetUserProfile(userAccount)
        ' UrlDecode turns escapes such as %20 back into characters before the path is returned.
        strpersonal = System.Web.HttpUtility.UrlDecode(profile.PersonalUrl.AbsolutePath)

        sspSite.Dispose()
        LogOut("webPersonalPath-03: getPersonalURL=" & strpersonal)
        Return strpersonal

L0:
        If sspSite IsNot Nothing Then sspSite.Dispose()
        LogOut("webPersonalPath-99: EC=" & Err.Number.ToString & ", Desc=" & Err.Description)
        Return ""
    End Function

    ''' <summary>
    ''' Returns the current user's login name for the site, or an empty string on failure.
    ''' </summary>
    <WebMethod()> _
    Public Function webGetLoginUser( _
            ByVal strUrl As String _
            ) As String
        Dim strUser As String
        On Error GoTo L0
        LogOut("webGetLoginUser-01: URL=" & strUrl)
        strUrl = ReparseURL(strUrl)

        ' Initialize variables.
        Dim sitex As SPSite = New SPSite(strUrl)
        Dim targetWeb As SPWeb = sitex.OpenWeb()
        strUser = targetWeb.CurrentUser.LoginName
        targetWeb.Dispose()
        sitex.Dispose()
        LogOut("webGetLoginUser-02: User=" & strUser)
        Return strUser

L0:
        If targetWeb IsNot Nothing Then targetWeb.Dispose()
        If sitex IsNot Nothing Then sitex.Dispose()
        LogOut("webGetLoginUser-99: EC=" & Err.Number.ToString & ", Desc=" & Err.Description)
        Return ""

    End Function

    ''' <summary>
    ''' Returns the full path of a new temp file, from the system temp folder when that works and
    ''' otherwise from windir\Temp.
    ''' </summary>
    Private Function GetTempFileNameX() As String
        On Error GoTo L0
        Dim strPath As String

        If tmpDir.Length = 0 Then
            ' GetTempFileName creates an empty file and returns its path; if it throws, control
            ' jumps to the fallback at L0.
            strPath = System.IO.Path.GetTempFileName()         ' Get TMP path
            LogOut("GetTempFileNameX-01: " & strPath)
            Return strPath
        End If

' Reached either through an error above or directly when tmpDir was set by an earlier fallback.
L0:
        If tmpDir.Length = 0 Then
            LogOut("GetTempFileNameX-02: " & System.IO.Path.GetTempPath())
        End If

        If winDir.Length = 0 Then winDir = _
             System.Environment.GetEnvironmentVariable("windir")   ' Get WINDIR path

        ' Setting tmpDir here makes later calls on this instance skip the system temp folder.
        tmpDir = winDir & "\Temp"
        If System.IO.Directory.Exists(tmpDir) = False Then
            Throw New ApplicationException("GetTempFileNameX-03: WinTemp is not found")
        End If

        ' The name uses a millisecond timestamp plus a counter: if the _1 name exists, _2 is
        ' tried, and so on up to 10000 before giving up.
        Dim idxTmp As Integer = 1
        Do
            ' This branch only picks a free name without creating the file; webSendData's Append
            ' mode creates it on the first write.
            strPath = tmpDir & "\ScandAllSPS_" & Date.Now.ToString("yyMMddHHmmssfff") & "_" & idxTmp.ToString & ".tmp"
            If Not File.Exists(strPath) Then
                Exit Do
            End If
            idxTmp = idxTmp + 1
            If idxTmp > 10000 Then
                Throw New ApplicationException("GetTempFileNameX-04: Cannot generate temp file name")
            End If
        Loop

        LogOut("GetTempFileNameX-99: " & strPath)

        Return strPath

    End Function

    ''' <summary>
    ''' Returns the temp folder path, ending in a backslash, in which webSendData and webAddFile2
    ''' look up bare temp file names.
    ''' </summary>
    Private Function GetTempPathX() As String
        On Error GoTo L0
        Dim strPath As String

        If tmpDir.Length = 0 Then
            Dim tmpFile As String
            ' Creating and deleting a temp file proves the system temp folder works before its
            ' path is returned; if either step throws, the fallback is used.
            tmpFile = System.IO.Path.GetTempFileName()         ' Get TMP path
            System.IO.File.Delete(tmpFile)                     ' Delete TMP file
            strPath = System.IO.Path.GetTempPath()
            LogOut("GetTempPathX-01: " & strPath)
            Return strPath
        End If

L0:
        If tmpDir.Length = 0 Then
            LogOut("GetTempPathX-02: " & System.IO.Path.GetTempPath())
        End If

        If winDir.Length = 0 Then winDir = _
             System.Environment.GetEnvironmentVariable("windir")   ' Get WINDIR path

        tmpDir = winDir & "\Temp"
        If System.IO.Directory.Exists(tmpDir) = False Then
            Throw New ApplicationException("GetTempPathX-03: WinTemp is not found")
        End If

        ' The trailing backslash lets callers append a bare file name directly.
        strPath = tmpDir & "\"
        LogOut("GetTempPathX-99: " & strPath)
        Return strPath

    End Function

End Class
End Namespace
