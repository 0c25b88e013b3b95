' Lets each user keep named scanner-setting templates in one XML file shared by all users, and
' emits VBScript that drives a scanning object in the browser. At Init the part works out the user
' tag and file path and loads the data set. A user seen for the first time gets a copy of the rows
' whose user_ID is 'default'. Postback commands add, overwrite or delete rows, rewrite the whole
' file and save the personal properties. RenderWebPart then fills the controls from those
' properties and writes a main panel, a hidden detail panel and the client script.
Imports System
Imports System.Reflection
Imports System.Xml
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.ComponentModel
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.WebControls
Imports Microsoft.SharePoint.WebPartPages
Imports Microsoft.SharePoint.Utilities
Imports System.Data
Imports System.Web
Imports System.Globalization
Imports System.Resources
Imports System.Threading

''' <summary>
''' Personal settings (site, folder, file name, check-in flag, chosen template) are web part
''' properties, while templates live in m_TemplateSet, whose Templates table has one row per user_ID
''' and name. WebPart1_Init fills m_strUserTag, m_strXmlFile and m_TemplateSet, and every later
''' handler reads them, so nothing that queries the data set can run before Init.
''' </summary>
<DefaultProperty("Text"), _
System.Xml.Serialization.XmlRoot(Namespace:="ScandAllWPS"), _
ToolboxData("<{0}:WebPart1 runat=server></{0}:WebPart1>")> _
Public Class WebPart1
    Inherits Microsoft.SharePoint.WebPartPages.WebPart

#Region "defining Default Values"
    ''' <summary>
    ''' Chooses which client connector objects the generated script tries. The first value tries
    ''' both, in order. Each of the other two tries only one. RenderScript turns the choice into two
    ''' true/false words inside the script.
    ''' </summary>
    Public Enum _ProdKind
        ScandAll_PRO_and_PRO_Lite
        ScandAll_PRO_only
        ScandAll_PRO_Lite_only
    End Enum
    Private Const _defaultText As String = ""
    Private Const _defaultBoolean As Boolean = False
    ''' <summary>
    ''' Each Default_ value is a list item value in string form and must equal a value inserted by
    ''' the matching Load handler, because assigning a SelectedValue that no item has throws.
    ''' Default_Resolution is also used directly as the 200 dpi item's value.
    ''' </summary>
    Private Const Default_SaveFormat As String = "2"        'MULTIPAGE TIFF
    Private Const Default_ImageType As String = "0"
    Private Const Default_Resolution As String = "200"
    Private Const Default_PageSize As String = "1"
    Private Const Default_Direction As String = "0"
    Private Const Default_FeedMode As String = "1"
    Private _text As String = _defaultText
#End Region

#Region "Custom Property Declarations"
    ''' <summary>
    ''' Backs Password. Since that property is Storage.None, this holds only what SetProperties read
    ''' from the current post, so the browser field does not come back filled on a later request.
    ''' </summary>
    Private m_strPassword As String = ""

    ''' <summary>
    ''' Name of the user's preferred template, persisted as Template. ShowProperties,
    ''' updateTemplateList and drpTemplate_Load select it in drpTemplate, and fall back to the first
    ''' item when it is empty or not in the list.
    ''' </summary>
    Private m_preTemplateName As String
    Private m_strSite As String = ""
    Private m_strFolder As String = ""
    Private m_strFileName As String = ""
    Private m_bCheckIn As Boolean
    Private m_bSiteBrowse As Boolean
    Private m_bDebugMsg As Boolean
    Private m_prodKind As _ProdKind
#End Region

#Region "String-variables for resource"
    ''' <summary>
    ''' Localized texts filled by chkResourceSPS. Each can be Nothing when no resource set has the
    ''' key. They are written into markup through HtmlEncode, or into the client script between
    ''' quotes as they are.
    ''' </summary>
    Private _loginInfo As String
    Private _userName As String
    Private _password As String
    Private _fileInfo As String
    Private _fileName As String
    Private _folderName As String
    Private _siteName As String
    Private _checkIn As String
    Private _template As String
    Private _detail As String
    Private _scannersetting As String
    Private _driverSelect As String
    Private _scan As String
    Private _help As String
    Private _templateName As String
    Private _saveFormat As String
    Private _imageType As String
    Private _resolution As String
    Private _pagesize As String
    Private _direction As String
    Private _feedmode As String
    Private _info1 As String
    Private _info2 As String
    Private _info3 As String
    Private _add As String
    Private _delete As String
    Private _cancel As String
    Private _back As String
    Private _portrait As String 'direction 0
    Private _landscape As String 'direction 1
    Private _flatbed As String 'flatbed 0
    Private _adf1 As String 'auto scan(adf1) 1
    Private _adf2 As String 'auto scan(adf2) 2
    Private _black As String
    Private _color As String
    Private _gray As String
    Private _Running1 As String
    Private _Running2 As String
    Private _FImage1 As String
    Private _FImage2_1 As String
    Private _FImage2_2 As String
    Private _Connect_ERR As String
    Private _DataLoad_ERR As String
    Private _InputErr As String
    Private _Server_ERR As String
    Private _Attention As String
    Private _WriteMsg As String
    Private _DeleteMsg As String
    ''' <summary>
    ''' Server-relative path of the localized help page, built at the end of chkResourceSPS and
    ''' written into openHelp_WPQ_ in the client script.
    ''' </summary>
    Private _HelpFile As String
#End Region


    ''' <summary>
    ''' These controls are created with the instance and added to Controls in CreateChildControls.
    ''' Their UniqueID values, which depend on their place in the control tree, are spliced into the
    ''' client script so it can find the rendered fields.
    ''' </summary>
    Protected txtUserName As TextBox = New TextBox()                  'for UserName
    Protected txtPassword As TextBox = New TextBox()                  'for Password
    Protected txtFileName As TextBox = New TextBox()                  'for File Name
    Protected txtFolderName As TextBox = New TextBox()                'for Folder Name
    Protected txtSiteName As TextBox = New TextBox()                  'for Site Name
    Protected chkCheckIn As CheckBox = New CheckBox()                 'for Check In
    ''' <summary>
    ''' The WithEvents lists have Load handlers that fill their items. drpTemplate also posts back
    ''' on change and raises SelectedIndexChanged.
    ''' </summary>
    Protected WithEvents drpTemplate As DropDownList = New DropDownList()            'for Template List
    Protected txtTemplateName As TextBox = New TextBox()              'for Template Name
    Protected WithEvents drpSaveFormat As DropDownList = New DropDownList()      'for Save Format
    Protected WithEvents drpImageType As DropDownList = New DropDownList()       'for Pixel / Image Type
    Protected WithEvents drpResolution As DropDownList = New DropDownList()      'for Resolution
    Protected WithEvents drpPageSize As DropDownList = New DropDownList()        'for Paper Size
    Protected WithEvents drpDirection As DropDownList = New DropDownList()       'for Paper Orientaion / Direction
    Protected WithEvents drpFeedMode As DropDownList = New DropDownList()        'for Paper Supply / Feed Mode
    Protected WithEvents btnAdd As Button = New Button()               'for Add Button
    Protected WithEvents btnDelete As Button = New Button()            'for Delete Button
    Protected WithEvents btnCancel As Button = New Button()            'for Cancel Button

    ''' <summary>
    ''' In-memory copy of the whole XML file, with every user's rows. Each add, overwrite, delete or
    ''' first-access copy rewrites the complete file from it.
    ''' </summary>
    Private m_TemplateSet As DataSet
    Private m_strXmlFile As String
    ''' <summary>
    ''' True when the user has exactly one template. setLoadData then disables Delete, the same rule
    ''' that drpTemplate_Load and updateTemplateList apply by counting rows.
    ''' </summary>
    Private m_bOneCount As Boolean
    ''' <summary>
    ''' Authority part of the site URL, with ",1" appended for https. The client script passes it as
    ''' HostName to the document object and as the first argument of ConnectOpen.
    ''' </summary>
    Private m_strHost As String
    ''' <summary>
    ''' Logon name after changeMark turns its first backslash into a dot. It is the user_ID key of
    ''' every template row this part reads or writes, and it feeds the /personal/ site path.
    ''' </summary>
    Private m_strUserTag As String = ""
    Private m_strServerIP As String = ""
    Private m_strURL As String
    Private m_strWorkspace As String
    ''' <summary>
    ''' Set in Init when setLoadData fails. drpTemplate is then never added to the tree, and
    ''' RenderWebPart shows only the load error in the top panel.
    ''' </summary>
    Private m_bDataLoadFailed As Boolean

    'For Log
    Private Sub LogOut(outStr As String)
        ' Static locals of an instance method belong to one WebPart1 object, so this state lasts
        ' only for this instance. 0 means not yet resolved, 1 means LogFile is set, and -1 means
        ' logging is off for the rest of the instance's life.
        Static sFd As Integer = 0 'initial state
        Static LogFile As String

        ' Any failure while logging jumps to L1 and is dropped, so a logging problem never stops
        ' the page.
        On Error GoTo L1

        If sFd < 0 Then 'failed before
            Exit Sub
        End If

        Dim trcDir As String
        Dim fd As StreamWriter
        Dim outWork As String

        If sFd = 0 Then
            ' If the variable is unset, trcDir is Nothing and Directory.Exists returns False,
            ' which turns logging off just as a missing directory does.
            trcDir = System.Environment.GetEnvironmentVariable("ScandAllPRO_SPS_trcdir")
            If Not System.IO.Directory.Exists(trcDir) Then
                sFd = -1 'failure
                Exit Sub
            End If
            ' The file name is fixed, so every instance that finds the directory appends to the
            ' same log.
            LogFile = trcDir & "\ScandAllWPS.log"
            sFd = 1
        End If

        ' The file is opened for append and closed again on each call, so no handle is kept
        ' between calls. Each line starts with the server culture's long date and time.
        fd = File.AppendText(LogFile)
        outWork = DateTime.Now.ToLongDateString() & " " & _
                DateTime.Now.ToLongTimeString() & " "
        fd.WriteLine(outWork & outStr)
        fd.Close()

L1:
    End Sub

#Region "Web Part Property"
    ''' <summary>
    ''' These properties use Storage.Personal, so every user has their own stored copy, all but
    ''' Password, which is not stored. Only ProductKind and DebugMsg are Browsable and shown in
    ''' the tool pane.
    ''' </summary>
    <WebPartStorage(Storage.Personal),
    FriendlyName("Site"),
    Category("Miscellaneous"),
    Browsable(False),
    DefaultValue(""),
    Description("Site Name Property")>
    Public Property SiteName() As String

        Get
            Return m_strSite
        End Get
        Set(ByVal value As String)
            m_strSite = value
        End Set

    End Property
    ''' <summary>
    ''' SiteBrowse is not shown in the tool pane, so it only comes from stored properties. It
    ''' decides whether the "..." buttons call the selectSite_WPQ_2/selectFolder_WPQ_2 handlers,
    ''' which open their own connector, or the ones that use the document object made in
    ''' onload_WPQ_.
    ''' </summary>
    <WebPartStorage(Storage.Personal),
    FriendlyName("SiteBrowse"),
    Category("Miscellaneous"),
    Browsable(False),
    DefaultValue(False),
    Description("SiteBrowse Property")>
    Public Property SiteBrowse() As Boolean

        Get
            Return m_bSiteBrowse
        End Get
        Set(ByVal value As Boolean)
            m_bSiteBrowse = value
        End Set

    End Property

    <WebPartStorage(Storage.Personal),
    FriendlyName("ProductKind"),
    Category("Miscellaneous"),
    Browsable(True),
    DefaultValue(_ProdKind.ScandAll_PRO_and_PRO_Lite),
    Description("Select Product")>
    Public Property ProductKind() As _ProdKind
        Get
            Return m_prodKind
        End Get
        Set(ByVal value As _ProdKind)
            m_prodKind = value
        End Set
    End Property
    ''' <summary>
    ''' RenderScript writes CStr of this value, the literal True or False, into OutMsg's condition.
    ''' Message kind 92 then shows a message box only when DebugMsg is set.
    ''' </summary>
    <WebPartStorage(Storage.Personal),
    FriendlyName("DebugMsg"),
    Category("Miscellaneous"),
    Browsable(True),
    DefaultValue(_defaultBoolean),
    Description("Debug-message Property")>
    Public Property DebugMsg() As Boolean
        Get
            Return m_bDebugMsg
        End Get
        Set(ByVal value As Boolean)
            m_bDebugMsg = value
        End Set

    End Property

    <WebPartStorage(Storage.Personal),
    FriendlyName("Text"),
    Category("Miscellaneous"),
    Browsable(False),
    DefaultValue(_defaultText),
    Description("Text Property")> _
    Public Property [Text]() As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            _text = value
        End Set
    End Property

    <WebPartStorage(Storage.None),
    FriendlyName("Password"),
    Category("Miscellaneous"),
    Browsable(False),
    DefaultValue(""),
    Description("Password Property")>
    Public Property Password() As String

        Get
            Return m_strPassword
        End Get
        Set(ByVal value As String)
            m_strPassword = value
        End Set

    End Property

    ''' <summary>
    ''' Serialized under the XML element name Template. It holds m_preTemplateName, the name
    ''' SetProperties stores from the detail box or the dropdown.
    ''' </summary>
    <System.Xml.Serialization.XmlElement("Template"),
    WebPartStorage(Storage.Personal),
    FriendlyName("Template"),
    Category("Miscellaneous"),
    Browsable(False),
    DefaultValue(""),
    Description("Template Property")>
    Public Property Template() As String

        Get
            Return m_preTemplateName
        End Get
        Set(ByVal value As String)
            m_preTemplateName = value
        End Set

    End Property

    <WebPartStorage(Storage.Personal),
    FriendlyName("Folder"),
    Category("Miscellaneous"),
    Browsable(False),
    DefaultValue(""),
    Description("Folder Name Property")>
    Public Property Folder() As String

        Get
            Return m_strFolder
        End Get
        Set(ByVal value As String)
            m_strFolder = value
        End Set

    End Property

    <WebPartStorage(Storage.Personal),
    FriendlyName("FileName"),
    Category("Miscellaneous"),
    Browsable(False),
    DefaultValue(""),
    Description("File Name Property")>
    Public Property FileName() As String

        Get
            Return m_strFileName
        End Get
        Set(ByVal value As String)
            m_strFileName = value
        End Set

    End Property

    <WebPartStorage(Storage.Personal),
    FriendlyName("CheckIn"),
    Category("Miscellaneous"),
    Browsable(False),
    DefaultValue(_defaultBoolean),
    Description("CheckIn Property")>
    Public Property CheckIn() As Boolean

        Get
            Return m_bCheckIn
        End Get
        Set(ByVal value As Boolean)
            m_bCheckIn = value
        End Set

    End Property
#End Region

    ''' <summary>
    ''' Any exception from GetString, such as a missing embedded resource set or a Nothing manager,
    ''' becomes Nothing. getResourceString reads Nothing as "try the next manager".
    ''' </summary>
    Private Function chkRscStr(ByRef rscMng As ResourceManager, _
                               ByVal rscName As String) As String
        On Error GoTo ErrExit

        Return rscMng.GetString(rscName)

ErrExit:
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the first non-Nothing string in array order, so the most specific resource set wins.
    ''' Nothing is returned when no manager has the key.
    ''' </summary>
    Private Function getResourceString(ByRef rscMngAry() As ResourceManager, _
                                       ByVal rscName As String) As String

        Dim rm As ResourceManager
        Dim rtn As String
        For Each rm In rscMngAry
            rtn = chkRscStr(rm, rscName)
            If rtn IsNot Nothing Then
                Return rtn
            End If
        Next rm

        Return Nothing

    End Function

    Private Sub chkResourceSPS(ByVal culInfo As CultureInfo)
        Dim asm As Assembly
        Dim resBaseName As String
        Dim resName As String
        ' A bound of 3 gives four slots, but only three are filled. The empty fourth slot reaches
        ' chkRscStr as Nothing, and its handler returns Nothing for it.
        Dim rscMngAry(3) As ResourceManager
        Dim cultureName As String

        ' The argument is replaced by the current UI culture, so the value passed by callers
        ' (Nothing here) has no effect.
        culInfo = Thread.CurrentThread.CurrentUICulture

        cultureName = culInfo.Name

        asm = Assembly.GetExecutingAssembly()
        ' Names are the assembly name plus ".ResourceWPS", with "_" and a culture name appended.
        ' For UI culture fr-CA, the managers look for ResourceWPS_fr-CA, then ResourceWPS_fr, then
        ' plain ResourceWPS.
        resBaseName = asm.GetName().Name + ".ResourceWPS"

        resName = resBaseName + "_" + culInfo.Name
        rscMngAry(0) = New ResourceManager(resName, asm)

        resName = resBaseName + "_" + culInfo.Parent.Name
        rscMngAry(1) = New ResourceManager(resName, asm)

        resName = resBaseName
        rscMngAry(2) = New ResourceManager(resName, asm)

        _loginInfo = getResourceString(rscMngAry, "loginInfo")
        _userName = getResourceString(rscMngAry, "userName")
        _password = getResourceString(rscMngAry, "password")
        _fileInfo = getResourceString(rscMngAry, "fileInfo")
        _fileName = getResourceString(rscMngAry, "fileName")
        _folderName = getResourceString(rscMngAry, "folderName")
        _siteName = getResourceString(rscMngAry, "siteName")
        _checkIn = getResourceString(rscMngAry, "checkIn")
        _template = getResourceString(rscMngAry, "template")
        _detail = getResourceString(rscMngAry, "detail")
        _scannersetting = getResourceString(rscMngAry, "scannersetting")
        _driverSelect = getResourceString(rscMngAry, "driverSelect")
        _scan = getResourceString(rscMngAry, "scan")
        _help = getResourceString(rscMngAry, "help")
        _templateName = getResourceString(rscMngAry, "templateName")
        _saveFormat = getResourceString(rscMngAry, "saveFormat")
        _imageType = getResourceString(rscMngAry, "imageType")
        _resolution = getResourceString(rscMngAry, "resolution")
        _pagesize = getResourceString(rscMngAry, "pagesize")
        _direction = getResourceString(rscMngAry, "direction")
        _feedmode = getResourceString(rscMngAry, "feedmode")
        _info1 = getResourceString(rscMngAry, "info1")
        _info2 = getResourceString(rscMngAry, "info2")
        _info3 = getResourceString(rscMngAry, "info3")
        _add = getResourceString(rscMngAry, "add")
        _delete = getResourceString(rscMngAry, "delete")
        _cancel = getResourceString(rscMngAry, "cancel")
        _back = getResourceString(rscMngAry, "back")
        _portrait = getResourceString(rscMngAry, "portrait")
        _landscape = getResourceString(rscMngAry, "landscape")
        _flatbed = getResourceString(rscMngAry, "flatbed")
        _adf1 = getResourceString(rscMngAry, "adf1")
        _adf2 = getResourceString(rscMngAry, "adf2")
        _black = getResourceString(rscMngAry, "black")
        _color = getResourceString(rscMngAry, "color")
        _gray = getResourceString(rscMngAry, "gray")
        _Running1 = getResourceString(rscMngAry, "Running1")
        _Running2 = getResourceString(rscMngAry, "Running2")
        _FImage1 = getResourceString(rscMngAry, "FImage1")
        _FImage2_1 = getResourceString(rscMngAry, "FImage2_1")
        _FImage2_2 = getResourceString(rscMngAry, "FImage2_2")
        _Connect_ERR = getResourceString(rscMngAry, "Connect_ERR")
        _DataLoad_ERR = getResourceString(rscMngAry, "DataLoad_ERR")
        _InputErr = getResourceString(rscMngAry, "InputErr")
        _Server_ERR = getResourceString(rscMngAry, "Server_ERR")
        _Attention = getResourceString(rscMngAry, "Attention")
        _WriteMsg = getResourceString(rscMngAry, "WriteMsg")
        _DeleteMsg = getResourceString(rscMngAry, "DeleteMsg")

        ' The two Chinese help pages are chosen by full culture name. Every other language is
        ' chosen by the parent culture name, with English as the fallback. For example, de-AT
        ' gives de/WPSHELP.htm, and the invariant culture, whose parent name is empty, gives
        ' en/WPSHELP.htm.
        Select Case cultureName
            Case "zh-CN"
                _HelpFile = "zh-CN/WPSHELP.htm"
                GoTo connect
            Case "zh-TW"
                _HelpFile = "zh-TW/WPSHELP.htm"
                GoTo connect
        End Select

        cultureName = culInfo.Parent.Name
        Select Case cultureName
            Case "de"
                _HelpFile = "de/WPSHELP.htm"
            Case "es"
                _HelpFile = "es/WPSHELP.htm"
            Case "fr"
                _HelpFile = "fr/WPSHELP.htm"
            Case "it"
                _HelpFile = "it/WPSHELP.htm"
            Case "ja"
                _HelpFile = "ja/WPSHELP.htm"
            Case "ko"
                _HelpFile = "ko/WPSHELP.htm"
            Case "ru"
                _HelpFile = "ru/WPSHELP.htm"
            Case "pt"
                _HelpFile = "pt/WPSHELP.htm"
            Case Else
                _HelpFile = "en/WPSHELP.htm"
        End Select

connect:
        _HelpFile = ClassResourcePath.Replace(SPControl.GetContextWeb(Context).Url, "") + "/" + _HelpFile

    End Sub


    ''' <summary>
    ''' Adds every control with a fixed ID, so SetProperties, saveItem and addItem can read posted
    ''' values back by UniqueID. Resource strings are loaded first because the check box and button
    ''' captions use them.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()

        LogOut("CreateChildControls() start")

        chkResourceSPS(Nothing)

        txtUserName.ID = "LogonUser"
        txtUserName.Width = Unit.Percentage(100)
        Controls.Add(txtUserName)

        txtPassword.ID = "Password"
        txtPassword.TextMode = TextBoxMode.Password
        txtPassword.Width = Unit.Percentage(100)
        Controls.Add(txtPassword)

        txtFileName.ID = "FileName"
        txtFileName.Width = Unit.Percentage(100)
        Controls.Add(txtFileName)

        txtFolderName.ID = "Folder"
        txtFolderName.Width = Unit.Percentage(85)
        Controls.Add(txtFolderName)

        txtSiteName.ID = "Site"
        txtSiteName.Width = Unit.Percentage(85)
        Controls.Add(txtSiteName)

        chkCheckIn.Text = _checkIn
        chkCheckIn.ID = "Checkin"
        chkCheckIn.Checked = False
        Controls.Add(chkCheckIn)

        drpTemplate.ID = "selTemp"
        drpTemplate.AutoPostBack = True
        LogOut("Controls.Add(drpTemplate) start")
        ' With a failed load, drpTemplate stays outside the tree, so its Load handler, which
        ' queries m_TemplateSet, never runs.
        If Not m_bDataLoadFailed Then
            Controls.Add(drpTemplate)
        End If
        LogOut("Controls.Add(drpTemplate) end")

        txtTemplateName.ID = "TemplateName"
        Controls.Add(txtTemplateName)

        drpSaveFormat.ID = "SaveType"
        Controls.Add(drpSaveFormat)

        drpImageType.ID = "PixelType"
        Controls.Add(drpImageType)
        drpResolution.ID = "Resolution"
        Controls.Add(drpResolution)
        drpPageSize.ID = "PaperSize"
        Controls.Add(drpPageSize)
        drpDirection.ID = "Orientation"
        Controls.Add(drpDirection)
        drpFeedMode.ID = "PaperSupply"
        Controls.Add(drpFeedMode)

        btnAdd.Text = _add
        btnAdd.ID = "AddBtm"
        ' Each button's Command event goes to its own handler below. None of those handlers reads
        ' CommandName or CommandArgument.
        btnAdd.CommandName = "Add"
        btnAdd.CommandArgument = "Add"
        Controls.Add(btnAdd)
        btnDelete.Text = _delete
        btnDelete.ID = "DeleteBtm"
        btnDelete.CommandName = "Delete"
        btnDelete.CommandArgument = "Delete"
        Controls.Add(btnDelete)
        btnCancel.Text = _cancel
        btnCancel.ID = "SaveCancelBtm"
        btnCancel.CommandName = "SaveCancel"
        btnCancel.CommandArgument = "SaveCancel"
        Controls.Add(btnCancel)

    End Sub

    ''' <summary>
    ''' Items are added only while the list is empty, so a list that already holds items keeps them
    ''' and their selection. The values 0 and 1 are passed unchanged as Orientation by
    ''' startScan_WPQ_.
    ''' </summary>
    Private Sub drpDirection_Load(sender As Object, e As EventArgs) Handles drpDirection.Load

        If drpDirection.Items.Count = 0 Then
            drpDirection.Items.Insert(0, New ListItem(_portrait, "0"))
            drpDirection.Items.Insert(1, New ListItem(_landscape, "1"))
            drpDirection.SelectedValue = Default_Direction
        End If

    End Sub

    ''' <summary>
    ''' Feed mode value 2 matters in startScan_WPQ_. For single-page save formats it sets ScanCount
    ''' to 2 instead of 1.
    ''' </summary>
    Private Sub drpFeedMode_Load(sender As Object, e As EventArgs) Handles drpFeedMode.Load

        If drpFeedMode.Items.Count = 0 Then
            drpFeedMode.Items.Insert(0, New ListItem(_flatbed, "0"))
            drpFeedMode.Items.Insert(1, New ListItem(_adf1, "1"))
            drpFeedMode.Items.Insert(2, New ListItem(_adf2, "2"))
            drpFeedMode.SelectedValue = Default_FeedMode
        End If

    End Sub

    ''' <summary>
    ''' Value 0 is the case startScan_WPQ_ checks: for save formats 1 and 2, pixel type 0 gets
    ''' CompressionType 4 and every other pixel type gets 0.
    ''' </summary>
    Private Sub drpImageType_Load(sender As Object, e As EventArgs) Handles drpImageType.Load

        If drpImageType.Items.Count = 0 Then
            drpImageType.Items.Insert(0, New ListItem(_black, "0"))
            drpImageType.Items.Insert(1, New ListItem(_gray, "1"))
            drpImageType.Items.Insert(2, New ListItem(_color, "2"))
            drpImageType.SelectedValue = Default_ImageType
        End If

    End Sub

    ''' <summary>
    ''' Values are the list positions 0 to 9, passed unchanged as PaperSize. Default_PageSize "1"
    ''' selects the second entry.
    ''' </summary>
    Private Sub drpPageSize_Load(sender As Object, e As EventArgs) Handles drpPageSize.Load

        If drpPageSize.Items.Count = 0 Then
            drpPageSize.Items.Insert(0, New ListItem("A3 (297x420mm)", "0"))
            drpPageSize.Items.Insert(1, New ListItem("A4 (210x297mm)", "1"))
            drpPageSize.Items.Insert(2, New ListItem("A5 (148x210mm)", "2"))
            drpPageSize.Items.Insert(3, New ListItem("A6 (105x148mm)", "3"))
            drpPageSize.Items.Insert(4, New ListItem("B4 (250x354mm)", "4"))
            drpPageSize.Items.Insert(5, New ListItem("B5 (182x257mm)", "5"))
            drpPageSize.Items.Insert(6, New ListItem("B6 (125x176mm)", "6"))
            drpPageSize.Items.Insert(7, New ListItem("Letter (8.5x11in)", "7"))
            drpPageSize.Items.Insert(8, New ListItem("Legal (8.5x14in)", "8"))
            drpPageSize.Items.Insert(9, New ListItem("Executive (7.25x10.5in)", "9"))
            drpPageSize.SelectedValue = Default_PageSize
        End If

    End Sub

    ''' <summary>
    ''' Values are the dpi numbers themselves. startScan_WPQ_ converts the chosen one with CDbl, and
    ''' saveItem and addItem store it as a Double.
    ''' </summary>
    Private Sub drpResolution_Load(sender As Object, e As EventArgs) Handles drpResolution.Load

        If drpResolution.Items.Count = 0 Then
            drpResolution.Items.Insert(0, New ListItem("100x100 dpi", "100"))
            drpResolution.Items.Insert(1, New ListItem("150x150 dpi", "150"))
            drpResolution.Items.Insert(2, New ListItem("200x200 dpi", Default_Resolution))
            drpResolution.Items.Insert(3, New ListItem("240x240 dpi", "240"))
            drpResolution.Items.Insert(4, New ListItem("300x300 dpi", "300"))
            drpResolution.Items.Insert(5, New ListItem("400x400 dpi", "400"))
            drpResolution.Items.Insert(6, New ListItem("500x500 dpi", "500"))
            drpResolution.Items.Insert(7, New ListItem("600x600 dpi", "600"))
            drpResolution.SelectedValue = Default_Resolution
        End If

    End Sub

    ''' <summary>
    ''' Values 2 and 4 change scanning in startScan_WPQ_. Both set ScanCount to -1, and 4 is changed
    ''' to FileType 6 just before ScanToSPS.
    ''' </summary>
    Private Sub drpSaveFormat_Load(sender As Object, e As EventArgs) Handles drpSaveFormat.Load

        If drpSaveFormat.Items.Count = 0 Then
            drpSaveFormat.Items.Insert(0, New ListItem("BITMAP", "0"))
            drpSaveFormat.Items.Insert(1, New ListItem("TIFF", "1"))
            drpSaveFormat.Items.Insert(2, New ListItem("MULTIPAGE TIFF", "2"))
            drpSaveFormat.Items.Insert(3, New ListItem("JFIF(JPEG)", "3"))
            drpSaveFormat.Items.Insert(4, New ListItem("Adobe PDF", "4"))
            drpSaveFormat.SelectedValue = Default_SaveFormat
        End If

    End Sub

    ''' <summary>
    ''' The order matters. Strings come first, then EnsureChildControls so every control exists,
    ''' then updateTemplateList(True) and ShowProperties so the controls hold the stored properties
    ''' before any of them renders.
    ''' </summary>
    Protected Overrides Sub RenderWebPart(ByVal output As HtmlTextWriter)

        chkResourceSPS(Nothing)

        'Load UserInfo and TempletInfo
        EnsureChildControls()

        ' With bInit True the list is not rebuilt, only selected. The detail fields are loaded
        ' from the selected template only if txtTemplateName is still empty, so text already put
        ' there by copyTemplate or a command handler stays.
        updateTemplateList(True)

        txtUserName.Text = m_strUserTag
        ShowProperties()


        output.AddAttribute(HtmlTextWriterAttribute.Height, "100%")
        ' TopPage_WPQ_ is the id the script hides and shows with the detail panel. It is also the
        ' element replaced by the connection error text when event registration fails.
        output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("TopPage_WPQ_"))
        output.RenderBeginTag(HtmlTextWriterTag.Div)

        ' On a load failure the top panel shows only the encoded error text. The hidden detail
        ' panel and the script are still written after it.
        If m_bDataLoadFailed Then
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionBody")
            output.AddAttribute(HtmlTextWriterAttribute.Style, "color:red; font:bold;")
            output.RenderBeginTag(HtmlTextWriterTag.Div)
            output.Write(SPEncode.HtmlEncode(_DataLoad_ERR) & Chr(10))
            output.RenderEndTag()

        Else

            ' Render Header -Login Info
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionHead")
            output.RenderBeginTag(HtmlTextWriterTag.Div)
            output.Write(Chr(10))
            output.Write(SPEncode.HtmlEncode(_loginInfo) & Chr(10))
            output.RenderEndTag()

            ' Render Content Elements
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionBody")
            output.RenderBeginTag(HtmlTextWriterTag.Span)

            output.AddAttribute(HtmlTextWriterAttribute.Border, "0")
            output.AddAttribute(HtmlTextWriterAttribute.CellSpacing, "0")
            output.AddAttribute(HtmlTextWriterAttribute.CellPadding, "0")
            output.AddAttribute(HtmlTextWriterAttribute.Style, "width:100%")
            output.RenderBeginTag(HtmlTextWriterTag.Table)
            output.RenderBeginTag(HtmlTextWriterTag.Tr)
            output.AddAttribute(HtmlTextWriterAttribute.Width, "40%")
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            output.Write(SPEncode.HtmlEncode(_userName) & Chr(10))
            output.RenderEndTag()

            ' Render UserName
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            ' This replaces the value set from m_strUserTag before ShowProperties. The field shows
            ' the raw logon token, and onload_WPQ_ reads this field as the document object's
            ' UserID.
            txtUserName.Text = ReplaceTokens("_LogonUser_")
            txtUserName.ReadOnly = True
            txtUserName.BackColor = Color.LightGray
            txtUserName.RenderControl(output)
            output.RenderEndTag()
            output.RenderEndTag()

            output.RenderBeginTag(HtmlTextWriterTag.Tr)

            ' Render PassWord
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            output.Write(SPEncode.HtmlEncode(_password) & Chr(10))
            output.RenderEndTag()
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            ' MaxLength limits what the browser accepts in each field: 36 characters for the
            ' password, 2030 for the site and 124 for the file name.
            txtPassword.MaxLength = 36
            txtPassword.RenderControl(output)
            output.RenderEndTag()
            output.RenderEndTag()

            output.RenderEndTag()
            output.RenderEndTag()

            ' Render Header -Scan Settings
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionHead")
            output.RenderBeginTag(HtmlTextWriterTag.Div)
            output.Write(SPEncode.HtmlEncode(_fileInfo) & Chr(10))
            output.RenderEndTag()

            ' Render Table - 4 Lines
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionBody")
            output.RenderBeginTag(HtmlTextWriterTag.Span)

            output.AddAttribute(HtmlTextWriterAttribute.Border, "0")
            output.AddAttribute(HtmlTextWriterAttribute.CellSpacing, "0")
            output.AddAttribute(HtmlTextWriterAttribute.CellPadding, "0")
            output.AddAttribute(HtmlTextWriterAttribute.Style, "width:100%")
            output.RenderBeginTag(HtmlTextWriterTag.Table)
            output.RenderBeginTag(HtmlTextWriterTag.Tr)

            ' Render Site Name
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            output.Write(SPEncode.HtmlEncode(_siteName) & Chr(10))
            output.RenderEndTag()
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            txtSiteName.MaxLength = 2030
            ' The site comes from the personal property. When it is blank, onload_WPQ_ fills in
            ' the default site path computed in RenderScript.
            txtSiteName.Text = m_strSite
            txtSiteName.RenderControl(output)
            output.Write(SPEncode.HtmlEncode(" "))

            output.AddAttribute(HtmlTextWriterAttribute.Style, "width:10%")
            ' The "...", driver, scan and help buttons start disabled. ResetBt in the script
            ' enables the first three only after onload_WPQ_ has made the document object, SetBt
            ' disables them while an operation runs, and onload_WPQ_ always enables the help
            ' buttons.
            output.AddAttribute(HtmlTextWriterAttribute.Disabled, "")
            output.AddAttribute(HtmlTextWriterAttribute.Type, "button")
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserButton")
            output.AddAttribute(HtmlTextWriterAttribute.Value, "...")
            ' The _2 handlers create and close their own connector on each click. The others call
            ' methods on the document object made when the page loaded.
            If m_bSiteBrowse Then
                output.AddAttribute(HtmlTextWriterAttribute.Onclick, ReplaceTokens("selectSite_WPQ_2()"))
            Else
                output.AddAttribute(HtmlTextWriterAttribute.Onclick, ReplaceTokens("selectSite_WPQ_()"))
            End If
            output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("SelSiteBtm_WPQ_"))
            output.RenderBeginTag(HtmlTextWriterTag.Input)
            output.RenderEndTag()

            ' finish
            output.RenderEndTag()
            output.RenderEndTag()

            ' Render Folder Name
            output.RenderBeginTag(HtmlTextWriterTag.Tr)
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            output.Write(SPEncode.HtmlEncode(_folderName) & Chr(10))
            output.RenderEndTag()
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            ' The folder field is read-only. Its value is set only by the folder handlers in the
            ' script, and cleared by the site handlers.
            txtFolderName.ReadOnly = True
            txtFolderName.BackColor = Color.LightGray
            txtFolderName.RenderControl(output)
            output.Write(SPEncode.HtmlEncode(" "))

            output.AddAttribute(HtmlTextWriterAttribute.Style, "width:10%")
            output.AddAttribute(HtmlTextWriterAttribute.Disabled, "")
            output.AddAttribute(HtmlTextWriterAttribute.Type, "button")
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserButton")
            output.AddAttribute(HtmlTextWriterAttribute.Value, "...")
            If m_bSiteBrowse Then
                output.AddAttribute(HtmlTextWriterAttribute.Onclick, ReplaceTokens("selectFolder_WPQ_2()"))
            Else
                output.AddAttribute(HtmlTextWriterAttribute.Onclick, ReplaceTokens("selectFolder_WPQ_()"))
            End If
            output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("SelFolderBtm_WPQ_"))
            output.RenderBeginTag(HtmlTextWriterTag.Input)
            output.RenderEndTag()

            ' finish
            output.RenderEndTag()
            output.RenderEndTag()

            ' Render FileName
            output.RenderBeginTag(HtmlTextWriterTag.Tr)
            output.AddAttribute(HtmlTextWriterAttribute.Width, "40%")
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            output.Write(SPEncode.HtmlEncode(_fileName) & Chr(10))
            output.RenderEndTag()
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            txtFileName.MaxLength = 124
            txtFileName.RenderControl(output)
            output.RenderEndTag()

            ' finish
            output.RenderEndTag()
            output.RenderEndTag()

            ' Render Check In
            output.RenderBeginTag(HtmlTextWriterTag.Table)
            output.RenderBeginTag(HtmlTextWriterTag.Tr)
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            chkCheckIn.RenderControl(output)
            output.RenderEndTag()

            output.RenderBeginTag(HtmlTextWriterTag.Td)
            output.RenderEndTag()

            ' finish
            output.RenderEndTag()
            output.RenderEndTag()
            output.RenderEndTag()

            ' Render Header -Template
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionHead")
            output.RenderBeginTag(HtmlTextWriterTag.Div)
            output.Write(SPEncode.HtmlEncode(_template) & Chr(10))
            output.RenderEndTag()

            ' Render Table - 1 Line
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionBody")
            output.RenderBeginTag(HtmlTextWriterTag.Span)  ' Begin Content

            output.AddAttribute(HtmlTextWriterAttribute.Border, "0")
            output.AddAttribute(HtmlTextWriterAttribute.CellSpacing, "0")
            output.AddAttribute(HtmlTextWriterAttribute.CellPadding, "0")
            output.RenderBeginTag(HtmlTextWriterTag.Table)
            output.RenderBeginTag(HtmlTextWriterTag.Tr)

            ' Render TemplateList
            output.AddAttribute(HtmlTextWriterAttribute.Width, "100%")
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            drpTemplate.RenderControl(output)
            output.RenderEndTag()

            ' Render Detail Link
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            output.Write("&nbsp;" & Chr(10))
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserTemplateLink")
            ' The link runs showDetail_WPQ_, which hides the TopPage div and shows the DetailPage
            ' div written further down.
            output.AddAttribute(HtmlTextWriterAttribute.Href, ReplaceTokens("vbscript:showDetail_WPQ_()"))
            output.AddAttribute(HtmlTextWriterAttribute.Title, _template)
            output.RenderBeginTag(HtmlTextWriterTag.A)

            ' Render Redcolor starrequired
            output.Write("<font color=" & """" & "red" & """" & ">" & Chr(10))
            output.RenderBeginTag(HtmlTextWriterTag.Nobr)
            output.Write(SPEncode.HtmlEncode(_detail) & Chr(10))
            output.RenderEndTag()
            output.Write("</font>" & Chr(10))


            output.RenderEndTag()
            output.RenderEndTag()

            ' finish
            output.RenderEndTag()
            output.RenderEndTag()

            ' Render MsgOutput
            output.RenderBeginTag(HtmlTextWriterTag.Br)
            output.RenderEndTag()
            ' Empty span that OutMsg kind 1 fills through innerHtml with load and connector
            ' messages.
            output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("MsgOut_WPQ_"))
            output.AddAttribute(HtmlTextWriterAttribute.Style, "color:red; font:bold;")
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionHead")
            output.RenderBeginTag(HtmlTextWriterTag.Span)
            output.Write(SPEncode.HtmlEncode(""))
            output.RenderEndTag()

            ' Render Botton Line
            output.AddAttribute(HtmlTextWriterAttribute.Border, "0")
            output.AddAttribute(HtmlTextWriterAttribute.CellSpacing, "0")
            output.AddAttribute(HtmlTextWriterAttribute.CellPadding, "0")
            output.AddAttribute(HtmlTextWriterAttribute.Style, "PADDING-BOTTOM:6px; width:100%")
            output.RenderBeginTag(HtmlTextWriterTag.Table)  ' New External Table
            output.RenderBeginTag(HtmlTextWriterTag.Tr)

            output.AddAttribute(HtmlTextWriterAttribute.Colspan, "2")
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserDottedline")
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            output.RenderEndTag()
            output.RenderEndTag()
            output.RenderBeginTag(HtmlTextWriterTag.Tr)

            output.AddAttribute(HtmlTextWriterAttribute.Align, "right")
            output.AddAttribute(HtmlTextWriterAttribute.Colspan, "2")
            output.AddAttribute(HtmlTextWriterAttribute.Style, "width:100%")
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserCommandArea")
            output.RenderBeginTag(HtmlTextWriterTag.Td)

            ' All Botton Area Scan Scanning
            output.AddAttribute(HtmlTextWriterAttribute.Type, "button")
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserButton")
            ' These ids get the part's qualifier through ReplaceTokens. The same literal ids
            ' inside the script are replaced when the script is written, so both sides match for
            ' each instance of the part on a page.
            output.AddAttribute(HtmlTextWriterAttribute.Onclick, ReplaceTokens("selectDriver_WPQ_()"))
            output.AddAttribute(HtmlTextWriterAttribute.Disabled, "")
            output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("DriverBtm_WPQ_"))
            output.AddAttribute(HtmlTextWriterAttribute.Value, _driverSelect)
            output.RenderBeginTag(HtmlTextWriterTag.Input)
            output.RenderEndTag()

            output.AddAttribute(HtmlTextWriterAttribute.Type, "button")
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserButton")
            output.AddAttribute(HtmlTextWriterAttribute.Onclick, ReplaceTokens("startScan_WPQ_()"))
            output.AddAttribute(HtmlTextWriterAttribute.Disabled, "")
            output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("ScanBtm_WPQ_"))
            output.AddAttribute(HtmlTextWriterAttribute.Value, _scan)
            output.RenderBeginTag(HtmlTextWriterTag.Input)
            output.RenderEndTag()
            output.AddAttribute(HtmlTextWriterAttribute.Type, "button")
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserButton")
            output.AddAttribute(HtmlTextWriterAttribute.Onclick, ReplaceTokens("openHelp_WPQ_()"))
            output.AddAttribute(HtmlTextWriterAttribute.Disabled, "")
            output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("HelpBtm1_WPQ_"))
            output.AddAttribute(HtmlTextWriterAttribute.Value, _help)
            output.RenderBeginTag(HtmlTextWriterTag.Input)
            output.RenderEndTag()

            ' finish
            output.RenderEndTag()
            output.RenderEndTag()
            output.RenderEndTag()
            output.RenderEndTag()

        End If


        ' Closes TopPage. The detail panel below is written whether or not loading failed, and
        ' starts hidden by display:none.
        output.RenderEndTag()
        '''''''''''''''''Last Detail Property Dialog  Start''''''''''''''
        output.AddAttribute(HtmlTextWriterAttribute.Class, "UserDetailProperty")
        output.AddAttribute(HtmlTextWriterAttribute.Style, "display:none; height:100%")
        output.AddAttribute(HtmlTextWriterAttribute.Height, "100%")
        output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("DetailPage_WPQ_"))
        output.RenderBeginTag(HtmlTextWriterTag.Div)

        'Render Title
        output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionTitle")
        output.AddAttribute(HtmlTextWriterAttribute.Style, "display:inline")
        output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("EditTitle_WPQ_"))
        output.RenderBeginTag(HtmlTextWriterTag.Div)
        output.Write(SPEncode.HtmlEncode(_template) & Chr(10))
        output.RenderEndTag()

        'make as TABLE
        output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionBody")
        output.RenderBeginTag(HtmlTextWriterTag.Span)
        output.AddAttribute(HtmlTextWriterAttribute.Border, "0")
        output.AddAttribute(HtmlTextWriterAttribute.CellSpacing, "0")
        output.AddAttribute(HtmlTextWriterAttribute.CellPadding, "0")
        output.AddAttribute(HtmlTextWriterAttribute.Style, "width:100%")
        output.RenderBeginTag(HtmlTextWriterTag.Table)
        output.RenderBeginTag(HtmlTextWriterTag.Tr)

        'TemplateName
        output.AddAttribute(HtmlTextWriterAttribute.Width, "20%")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        output.Write(SPEncode.HtmlEncode(_templateName) & Chr(10))
        output.RenderEndTag()
        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.RenderBeginTag(HtmlTextWriterTag.Td)

        txtTemplateName.RenderControl(output)
        output.RenderEndTag()
        output.RenderEndTag()

        'SaveFormat
        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        output.Write(SPEncode.HtmlEncode(_saveFormat) & Chr(10))
        output.RenderEndTag()
        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        drpSaveFormat.RenderControl(output)
        output.RenderEndTag()
        output.RenderEndTag()

        'ImageType
        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        output.Write(SPEncode.HtmlEncode(_imageType) & Chr(10))
        output.RenderEndTag()
        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        drpImageType.RenderControl(output)
        output.RenderEndTag()
        output.RenderEndTag()

        'Resolution
        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        output.Write(SPEncode.HtmlEncode(_resolution) & Chr(10))
        output.RenderEndTag()
        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        drpResolution.RenderControl(output)
        output.RenderEndTag()
        output.RenderEndTag()

        'PaperSize
        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        output.Write(SPEncode.HtmlEncode(_pagesize) & Chr(10))
        output.RenderEndTag()
        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        drpPageSize.RenderControl(output)
        output.RenderEndTag()
        output.RenderEndTag()

        'PaperOrientaion
        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        output.Write(SPEncode.HtmlEncode(_direction) & Chr(10))
        output.RenderEndTag()
        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        drpDirection.RenderControl(output)
        output.RenderEndTag()
        output.RenderEndTag()

        'PaperFeedMode
        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        output.Write(SPEncode.HtmlEncode(_feedmode) & Chr(10))
        output.RenderEndTag()
        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        drpFeedMode.RenderControl(output)
        output.RenderEndTag()
        output.RenderEndTag()
        output.RenderEndTag()


        'Render Redcolor starrequired
        output.RenderBeginTag(HtmlTextWriterTag.Br)
        output.RenderEndTag()
        output.AddAttribute(HtmlTextWriterAttribute.Bordercolor, "red")
        output.RenderBeginTag(HtmlTextWriterTag.Font)
        output.Write(SPEncode.HtmlEncode("*") & Chr(10))
        output.RenderEndTag()
        output.Write(SPEncode.HtmlEncode(_info3) & Chr(10))

        output.RenderBeginTag(HtmlTextWriterTag.Br)
        output.RenderEndTag()

        ' Render Botton Line
        output.AddAttribute(HtmlTextWriterAttribute.Border, "0")
        output.AddAttribute(HtmlTextWriterAttribute.CellSpacing, "0")
        output.AddAttribute(HtmlTextWriterAttribute.CellPadding, "0")
        output.AddAttribute(HtmlTextWriterAttribute.Style, "PADDING-BOTTOM:6px; width:100%")
        output.RenderBeginTag(HtmlTextWriterTag.Table)  ' New External Table
        output.RenderBeginTag(HtmlTextWriterTag.Tr)

        output.AddAttribute(HtmlTextWriterAttribute.Colspan, "2")
        output.AddAttribute(HtmlTextWriterAttribute.Class, "UserDottedline")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        output.RenderEndTag()
        output.RenderEndTag()
        output.RenderBeginTag(HtmlTextWriterTag.Tr)

        output.AddAttribute(HtmlTextWriterAttribute.Align, "right")
        output.AddAttribute(HtmlTextWriterAttribute.Colspan, "2")
        output.AddAttribute(HtmlTextWriterAttribute.Style, "width:100%")
        output.AddAttribute(HtmlTextWriterAttribute.Class, "UserCommandArea")
        output.RenderBeginTag(HtmlTextWriterTag.Td)


        ' chkSubmit_WPQ_ returns false for a blank template name, which stops Add or Delete from
        ' posting back. Otherwise it trims the text box first, so the server reads the trimmed
        ' name.
        btnAdd.Attributes.Add("onclick", ReplaceTokens("return chkSubmit_WPQ_();"))
        btnAdd.RenderControl(output)
        btnDelete.Attributes.Add("onclick", ReplaceTokens("return chkSubmit_WPQ_();"))
        btnDelete.RenderControl(output)
        ' Cancel has no client check, so it always posts back. btnCancel_Command then reloads the
        ' dropdown's template.
        btnCancel.RenderControl(output)

        output.AddAttribute(HtmlTextWriterAttribute.Type, "button")
        output.AddAttribute(HtmlTextWriterAttribute.Class, "UserButton")
        output.AddAttribute(HtmlTextWriterAttribute.Onclick, ReplaceTokens("openHelp_WPQ_()"))
        output.AddAttribute(HtmlTextWriterAttribute.Disabled, "")
        output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("HelpBtm2_WPQ_"))
        output.AddAttribute(HtmlTextWriterAttribute.Value, _help)
        output.RenderBeginTag(HtmlTextWriterTag.Input)
        output.RenderEndTag()
        'End of Help
        output.RenderEndTag()

        output.RenderEndTag()
        output.RenderEndTag()
        output.RenderEndTag()

        output.RenderEndTag()

        ''''''''''''''''Last Detail Property Dialog End''''''''''''''''

        RenderScript(output)

    End Sub


    ''' <summary>
    ''' Builds one VBScript block with server values spliced in as literals: host, site path,
    ''' resource texts, control UniqueIDs, product flags and the debug flag. The block then passes
    ''' through ReplaceTokens, so every _WPQ_ in it, spliced values included, becomes this part's
    ''' qualifier.
    ''' </summary>
    Private Sub RenderScript(ByVal output As HtmlTextWriter)

        Dim strscript As String

        'Added for Log
        LogOut("ResolveUrl=" & Me.ResolveUrl(""))
        ' These lines only feed the trace log. Their arguments are still evaluated on each render,
        ' even when logging is off.
        LogOut("ClassResourcePath=" & ClassResourcePath)
        LogOut("ReplaceTokens(_LogonUser_)=" + ReplaceTokens("_LogonUser_"))
        LogOut("ClassResourcePath.Replace=" + ClassResourcePath.Replace(SPControl.GetContextWeb(Context).Url, ""))
        LogOut("SPControl.GetContextWeb(Context).Url=" + SPControl.GetContextWeb(Context).Url)
        LogOut("SPControl.GetContextWeb(Context).Site.ServerRelativeUrl=" + SPControl.GetContextWeb(Context).Site.ServerRelativeUrl)
        LogOut("Context.Request.Url=" + Context.Request.Url.ToString())
        LogOut("Context.Request.Url.Scheme=" + Context.Request.Url.Scheme)
        LogOut("Context.Request.Url.AbsolutePath=" + Context.Request.Url.AbsolutePath)
        LogOut("Context.Request.Url.AbsoluteUri=" + Context.Request.Url.AbsoluteUri)
        LogOut("Context.Request.Url.LocalPath=" + Context.Request.Url.LocalPath)
        LogOut("Context.Request.Url.PathAndQuery=" + Context.Request.Url.PathAndQuery)
        LogOut("Context.Response.RedirectLocation=" + Context.Response.RedirectLocation)
        LogOut("SPWeb.OriginalBaseUrl=" + SPWeb.OriginalBaseUrl(Context.Request))


        '20090514
        Dim strSitePath As String
        ' The default site path is the URL-decoded request path without its last segment.
        ' /sites/team/default.aspx gives /sites/team, and /default.aspx gives an empty string,
        ' which becomes "/".
        strSitePath = Context.Request.Url.AbsolutePath
        strSitePath = HttpUtility.UrlDecode(strSitePath)
        strSitePath = strSitePath.Substring(0, strSitePath.LastIndexOf("/"))

        If strSitePath = "" Then
            strSitePath = "/"
        ElseIf strSitePath = "/MySite" Then
            ' For the /MySite path the default is the user's personal site. With m_strUserTag
            ' CORP.user1, the text after the first dot is kept, giving /personal/user1. A tag with
            ' no dot after position 0 is used whole.
            strSitePath = m_strUserTag

            Dim intGetName As Integer
            intGetName = strSitePath.IndexOf(".")
            If intGetName > 0 Then
                strSitePath = strSitePath.Substring(intGetName + 1)
            End If
            strSitePath = "/personal/" + strSitePath
        End If

        LogOut("SitePath=" + strSitePath)
        Dim strSiteLiteral As String
        ' The escaped path is spliced between quotes in onload_WPQ_, which fills a blank site
        ' field with it, and in checkSite, which uses it for blank and relative site entries.
        strSiteLiteral = toScriptLiteral(strSitePath)
        Dim sTahoe As String
        Dim sTahoeLite As String

        ' These become the bare words true or false in If conditions of onload_WPQ_. The first
        ' enum value sets both, so the first connector is tried and the second is the fallback. A
        ' value outside the three leaves both false, and onload_WPQ_ then reports _FImage2_1.
        sTahoe = "false"
        sTahoeLite = "false"
        Select Case m_prodKind
            Case _ProdKind.ScandAll_PRO_and_PRO_Lite
                sTahoe = "true"
                sTahoeLite = "true"
            Case _ProdKind.ScandAll_PRO_only
                sTahoe = "true"
            Case _ProdKind.ScandAll_PRO_Lite_only
                sTahoeLite = "true"
        End Select

        ' When the script is parsed, it registers onload_WPQ_ and onunload_WPQ_ through WPSC and
        ' replaces TopPage with _Connect_ERR if either registration errs. onload_WPQ_ creates a
        ' connector as the flags allow, reads MainWinHandle and calls checkRunning_WPQ_: 0 or an
        ' error continues, 1 shows _Running1, and any other value shows _FImage1. It then creates
        ' the document object named by whichever connector succeeded, initializes it with that
        ' handle, sets HostName and UserID, and enables the buttons only on success.
        strscript = _
        "<SCRIPT LANGUAGE=VBScript>" + Chr(10) + _
        "Dim m_bIsProcess " + Chr(10) + _
        "Dim m_strHelpPath" + Chr(10) + _
        "Dim m_objConn_WPQ_" + Chr(10) + _
        "Dim m_objFImage_WPQ_" + Chr(10) + _
        "Dim siteBtmSet" + Chr(10) + _
        "siteBtmSetBt = ""false""" + Chr(10) + _
        "WPSC.RegisterForEvent ""urn:schemas-microsoft-com:dhtml"", ""onload"", GetRef(""onload_WPQ_"")" & Chr(10) + _
        "If Err Then" + Chr(10) + _
        "   TopPage_WPQ_.outerHTML = ""<span class=""""UserSectionBody"""">" + _Connect_ERR + "</span>""" & Chr(10) + _
        "   Err.Clear" + Chr(10) + _
        "End If" + Chr(10) + _
        "WPSC.RegisterForEvent ""urn:schemas-microsoft-com:dhtml"", ""onbeforeunload"", GetRef(""onunload_WPQ_"")" & Chr(10) + _
        "If Err Then" & Chr(10) + _
        "   TopPage_WPQ_.outerHTML = ""<span class=""""UserSectionBody"""">" + _Connect_ERR + "</span>""" & Chr(10) + _
        "   Err.Clear" + Chr(10) + _
        "End If" + Chr(10) + _
        "'OutMsg 91, ""Init Finished"", vbOKOnly" + Chr(10) + _
        "" + Chr(10) + _
        "Function showDetail_WPQ_( )" + Chr(10) + _
        "   TopPage_WPQ_.style.display=""none""" + Chr(10) + _
        "   DetailPage_WPQ_.style.display=""inline""" + Chr(10) + _
        "End Function" + Chr(10) + _
        "" + Chr(10) + _
        "Function onload_WPQ_()" + Chr(10) + _
        "   On Error Resume Next" + Chr(10) + _
        "   Dim bResult" + Chr(10) + _
        "   m_bIsProcess = 0" + Chr(10) + _
        "   Set objChk = CreateObject(""VBScript.RegExp"")" + Chr(10) + _
        "   If Err Then" + Chr(10) + _
        "       OutMsg 92, ""CreateObject(VBScript.RegExp) ErrNo="" & cstr(Err.Number) & "" Desc="" & Err.Description, vbExclamation" + Chr(10) + _
        "       Dim strMsg" + Chr(10) + _
        "       strMsg = """ + _Connect_ERR + """" + Chr(10) + _
        "       OutMsg 1, strMsg, vbCritical" + Chr(10) + _
        "       bResult = false" + Chr(10) + _
        "   Else" + Chr(10) + _
        "       bResult = true" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   objChk = Null" + Chr(10) + _
        "   'OutMsg 91, ""CreateObject(VBScript.RegExp) end"", vbOKOnly" + Chr(10) + _
        "   setTimeout ""SetCursorToDefault()"", 10000" + Chr(10) + _
        "   document.body.style.cursor = ""wait""" + Chr(10) + _
        "" + Chr(10) + _
        "   Dim proOcxName" + Chr(10) + _
        "   Dim winHnd" + Chr(10) + _
        "   If true Then" + Chr(10) + _
        "       m_objConn_WPQ_ = Null" + Chr(10) + _
        "       If " + sTahoe + " Then" + Chr(10) + _
        "           Set m_objConn_WPQ_ = CreateObject(""ScandAllSPSConnector.ConnectTahoe"")" + Chr(10) + _
        "           If Err Then" + Chr(10) + _
        "               OutMsg 92, ""ScandAllSPSConnector.ConnectTahoe cannot created: EC="" & cstr(Err.Number) & "" Desc="" & Err.Description, vbExclamation" + Chr(10) + _
        "               m_objConn_WPQ_ = Null" + Chr(10) + _
        "           Else" + Chr(10) + _
        "               OutMsg 92, ""ScandAllSPSConnector.ConnectTahoe created"", vbInformation" + Chr(10) + _
        "               proOcxName = ""ScandAllPro.Document""" + Chr(10) + _
        "           End If" + Chr(10) + _
        "       End If" + Chr(10) + _
        "       If IsNull(m_objConn_WPQ_) And " + sTahoeLite + " Then" + Chr(10) + _
        "           Err.Clear()" + Chr(10) + _
        "           Set m_objConn_WPQ_ = CreateObject(""ScandAllSPSConnector.ConnectTahoeLite"")" + Chr(10) + _
        "           If Err Then" + Chr(10) + _
        "               OutMsg 92, ""ScandAllSPSConnector.ConnectTahoeLite cannot created: EC="" & cstr(Err.Number) & "" Desc="" & Err.Description, vbExclamation" + Chr(10) + _
        "               m_objConn_WPQ_ = Null" + Chr(10) + _
        "           Else" + Chr(10) + _
        "               OutMsg 92, ""ScandAllSPSConnector.ConnectTahoeLite created"", vbInformation" + Chr(10) + _
        "               proOcxName = ""ScandAllProLite.Document""" + Chr(10) + _
        "           End If" + Chr(10) + _
        "       End If" + Chr(10) + _
        "       If IsNull(m_objConn_WPQ_) Then" + Chr(10) + _
        "           strMsg = """ + _FImage2_1 + """" + Chr(10) + _
        "           'strMsg = """ + _FImage1 + """" + Chr(10) + _
        "           OutMsg 1, strMsg, vbCritical" + Chr(10) + _
        "           bResult = false" + Chr(10) + _
        "           'm_objConn_WPQ_ = Null" + Chr(10) + _
        "           winHnd = 0" + Chr(10) + _
        "       Else" + Chr(10) + _
        "           winHnd = m_objConn_WPQ_.MainWinHandle" + Chr(10) + _
        "           bResult = checkRunning_WPQ_(true)" + Chr(10) + _
        "       End If" + Chr(10) + _
        "       OutMsg 92, ""MainWinHandle="" & Hex(winHnd), vbOKOnly" + Chr(10) + _
        "       m_objConn_WPQ_ = Null" + Chr(10) + _
        "   End If" + Chr(10) + _
        "" + Chr(10) + _
        "   If bResult = true Then" & Chr(10) + _
        "       Set m_objFImage_WPQ_ = CreateObject(proOcxName)" + Chr(10) + _
        "       If Err Then" + Chr(10) + _
        "           OutMsg 92, proOcxName & "" cannot created: EC="" & Err.Number & "" Desc="" & Err.Description, vbExclamation" + Chr(10) + _
        "           'If Err.Number = 429 Then" + Chr(10) + _
        "           '    strMsg = """ + _Running1 + """" + Chr(10) + _
        "           '    OutMsg 1, strMsg, vbExclamation" + Chr(10) + _
        "           'End If" + Chr(10) + _
        "           strMsg = """ + _Running1 + """" + Chr(10) + _
        "           OutMsg 1, strMsg, vbCritical" + Chr(10) + _
        "           bResult = false" + Chr(10) + _
        "           m_objFImage_WPQ_ = Null" + Chr(10) + _
        "       Else" + Chr(10) + _
        "           'rc = m_objFImage_WPQ_.Initialize()" + Chr(10) + _
        "           rc = m_objFImage_WPQ_.Initialize(winHnd)" + Chr(10) + _
        "           OutMsg 92, ""ScandAllPro.Document.Initialize(): rc="" & rc, vbOKOnly" + Chr(10) + _
        "           m_objFImage_WPQ_.ShowSourceUI = False" + Chr(10) + _
        "           m_objFImage_WPQ_.ShowErrorMessage = True" + Chr(10) + _
        "" + Chr(10) + _
        "           ResetBt()" + Chr(10) + _
        "" + Chr(10) + _
        "           m_objFImage_WPQ_.HostName = """ + m_strHost + """" + Chr(10) + _
        "           'm_objFImage_WPQ_.Workspace = """ + m_strWorkspace + """" + Chr(10) + _
        "           m_objFImage_WPQ_.UserID = document.all(""" + txtUserName.UniqueID + """).value" + Chr(10) + _
        "           'm_objFImage_WPQ_.SourceCurrentScan = False" + Chr(10) + _
        "       End If" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   document.body.style.cursor = ""default""" + Chr(10) + _
        "" + Chr(10) + _
        "   If bResult = false Then" + Chr(10) + _
        "       SetBt()" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   document.all(""HelpBtm1_WPQ_"").disabled = ""false""" + Chr(10) + _
        "   document.all(""HelpBtm2_WPQ_"").disabled = ""false""" + Chr(10) + _
        "" + Chr(10) + _
        "   If document.all(""" + txtSiteName.UniqueID + """).value = """" Then" + Chr(10) + _
        "       document.all(""" + txtSiteName.UniqueID + """).value = """ + strSiteLiteral + """" + Chr(10) + _
        "       'OutMsg 91, ""Default-Site=" + strSiteLiteral + """ , vbOKOnly" + Chr(10) + _
        "   End If" + Chr(10) + _
        "" + Chr(10) + _
        "   'OutMsg 91, ""onload Finished"", vbOKOnly" + Chr(10) + _
        "" + Chr(10) + _
        "End Function" + Chr(10) + _
        "" + Chr(10) + _
        "Function SetCursorToDefault()" + Chr(10) + _
        "   document.body.style.cursor = ""default""" + Chr(10) + _
        "End Function" + Chr(10) + _
        "" + Chr(10) + _
        "Function onunload_WPQ_()" + Chr(10) + _
        "   On Error Resume Next" + Chr(10) + _
        "   If Not IsEmpty(m_objFImage_WPQ_) Then" + Chr(10) + _
        "       If Not IsNull(m_objFImage_WPQ_) Then" + Chr(10) + _
        "           m_objFImage_WPQ_.CleanMutex()" + Chr(10) + _
        "           m_objFImage_WPQ_ = Null" + Chr(10) + _
        "       End If" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   m_objConn_WPQ_ = Null" + Chr(10) + _
        "   varPart_WPQ_.Save false, NULL" + Chr(10) + _
        "   'OutMsg 91, ""onunload Finished"", vbOKOnly" + Chr(10) + _
        "End Function" + Chr(10) + _
        "" + Chr(10) + _
        "Function checkRunning_WPQ_(errMsgFlg)" + Chr(10) + _
        "" + Chr(10) + _
        "   Dim bResult, nAns, strMsg" + Chr(10) + _
        "   On Error Resume Next" + Chr(10) + _
        "   nAns = m_objConn_WPQ_.ChkRunning()" + Chr(10) + _
        "   If Err Then" + Chr(10) + _
        "       nAns = 0" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   If nAns = 0 Then" + Chr(10) + _
        "       bResult = true" + Chr(10) + _
        "   Else" + Chr(10) + _
        "       If errMsgFlg Then" + Chr(10) + _
        "           If nAns = 1 Then" + Chr(10) + _
        "               strMsg = """ + _Running1 + """" + Chr(10) + _
        "           Else" + Chr(10) + _
        "               'strMsg = """ + _FImage2_1 + """" + Chr(10) + _
        "               strMsg = """ + _FImage1 + """" + Chr(10) + _
        "           End If" + Chr(10) + _
        "           OutMsg 1, strMsg, vbQuestion + vbDefaultButton1 + vbOKOnly" + Chr(10) + _
        "       End If" + Chr(10) + _
        "       bResult = false" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   checkRunning_WPQ_ = bResult" + Chr(10) + _
        "" + Chr(10) + _
        "End Function" + Chr(10) + _
        "" + Chr(10) + _
        "Function openHelp_WPQ_()" + Chr(10) + _
        "   m_strHelpPath = """ + _HelpFile + """" + Chr(10) + _
        "   window.Open m_strHelpPath, ""ScandAllPROHelp""" + Chr(10) + _
        "End Function" + Chr(10) + _
        "" + Chr(10) + _
        "Function chkSubmit_WPQ_()" + Chr(10) + _
        "   If Trim(document.all(""" + txtTemplateName.UniqueID + """).value) = """" Then" + Chr(10) + _
        "       strMsg = """ + _InputErr + """" + Chr(10) + _
        "       'OutMsg 0, strMsg, vbExclamation" + Chr(10) + _
        "       OutMsg 0, strMsg, vbCritical" + Chr(10) + _
        "       chkSubmit_WPQ_ = false" + Chr(10) + _
        "   Else" + Chr(10) + _
        "       document.all(""" + txtTemplateName.UniqueID + """).value = Trim(document.all(""" + txtTemplateName.UniqueID + """).value)" + Chr(10) + _
        "       chkSubmit_WPQ_ = true" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   'OutMsg 91, ""chkSubmit_WPQ_() Finished rc="" & cstr(chkSubmit_WPQ_), vbOKOnly" + Chr(10) + _
        "End Function" + Chr(10) + _
        "" + Chr(10) + _
        "Sub selectDriver_WPQ_()" + Chr(10) + _
        "   SetBt()" + Chr(10) + _
        "   m_objFImage_WPQ_.SelectSource" + Chr(10) + _
        "   setTimeout ""ResetBt()"", 1" + Chr(10) + _
        "End Sub" + Chr(10) + _
        "Function ResetBt()" + Chr(10) + _
        "   document.all(""DriverBtm_WPQ_"").disabled = ""false""" + Chr(10) + _
        "   document.all(""SelFolderBtm_WPQ_"").disabled = ""false""" + Chr(10) + _
        "   document.all(""ScanBtm_WPQ_"").disabled = ""false""" + Chr(10) + _
        "   document.all(""SelSiteBtm_WPQ_"").disabled = siteBtmSetBt" + Chr(10) + _
        "End Function" + Chr(10) + _
        "Function SetBt()" + Chr(10) + _
        "   document.all(""DriverBtm_WPQ_"").disabled = ""true""" + Chr(10) + _
        "   document.all(""SelFolderBtm_WPQ_"").disabled = ""true""" + Chr(10) + _
        "   document.all(""ScanBtm_WPQ_"").disabled = ""true""" + Chr(10) + _
        "   document.all(""SelSiteBtm_WPQ_"").disabled = ""true""" + Chr(10) + _
        "End Function" + Chr(10) + _
        "" + Chr(10) + _
        "Function OutMsg(msgKind, strMsg, msgType)" + Chr(10) + _
        "   Select Case msgKind" + Chr(10) + _
        "   Case 0" + Chr(10) + _
        "       MsgBox strMsg, msgType,""ScandAll PRO""" + Chr(10) + _
        "   Case 1" + Chr(10) + _
        "       document.all(""MsgOut_WPQ_"").innerHtml = strMsg" + Chr(10) + _
        "   Case 91" + Chr(10) + _
        "       MsgBox strMsg, msgType,""#ScandAll PRO#""" + Chr(10) + _
        "   Case 92" + Chr(10) + _
        "       If " + CStr(m_bDebugMsg) + " Then" + Chr(10) + _
        "           MsgBox strMsg, msgType,""#ScandAll PRO#""" + Chr(10) + _
        "       End If" + Chr(10) + _
        "   Case Else" + Chr(10) + _
        "       MsgBox strMsg, msgType,""ScandAll PRO""" + Chr(10) + _
        "   End Select" + Chr(10) + _
        "End Function" + Chr(10) + _
        "" + Chr(10) + _
        "Function checkSite()" + Chr(10) + _
        "   Dim siteWork" + Chr(10) + _
        "   siteWork = Trim(document.all(""" + txtSiteName.UniqueID + """).value)" + Chr(10) + _
        "   If siteWork = """" Then" + Chr(10) + _
        "       siteWork = """ + strSiteLiteral + """" + Chr(10) + _
        "   ElseIf Left(siteWork, 1) <> ""/"" Then" + Chr(10) + _
        "       siteWork = """ + strSiteLiteral + "/"" & siteWork" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   m_objFImage_WPQ_.Workspace = siteWork" + Chr(10) + _
        "   document.all(""" + txtSiteName.UniqueID + """).value = m_objFImage_WPQ_.Workspace" + Chr(10) + _
        "   'OutMsg 91, ""Correct-Site="" & siteWork, vbOKOnly" + Chr(10) + _
        "End Function" + Chr(10) + _
        "" + Chr(10) + _
        "Sub  selectFolder_WPQ_()" + Chr(10) + _
        "   Dim nAns, strMsg" + Chr(10) + _
        "   SetBt()" + Chr(10) + _
        "   m_objFImage_WPQ_.Password = document.all(""" + txtPassword.UniqueID + """).value" + Chr(10) + _
        "   'm_objFImage_WPQ_.Workspace = document.all(""" + txtSiteName.UniqueID + """).value" + Chr(10) + _
        "   checkSite()" + Chr(10) + _
        "   'OutMsg 91, cstr(""SiteName:"" & m_objFImage_WPQ_.Workspace), vbOKOnly" + Chr(10) + _
        "   nAns = m_objFImage_WPQ_.SelectDocumentsFolder" + Chr(10) + _
        "   If nAns = 0 Then" + Chr(10) + _
        "       document.all(""" + txtSiteName.UniqueID + """).value = m_objFImage_WPQ_.Workspace" + Chr(10) + _
        "       document.all(""" + txtFolderName.UniqueID + """).value = m_objFImage_WPQ_.DocumentsFolder" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   setTimeout ""ResetBt()"", 1" + Chr(10) + _
        "End Sub " + Chr(10) + _
        "" + Chr(10) + _
        "'@Add(S) FUTURE" + Chr(10) + _
        "Sub  selectFolder_WPQ_2()" + Chr(10) + _
        "   On Error Resume Next" + Chr(10) + _
        "   Dim bResult, strMsg" + Chr(10) + _
        "   Dim spsCom" + Chr(10) + _
        "   SetBt()" + Chr(10) + _
        "   Set spsCom = CreateObject(""ScandAllSPSConnector.ConnectTahoe"")" + Chr(10) + _
        "   If Err Then" + Chr(10) + _
        "       strMsg = """ + _FImage2_1 + """" + Chr(10) + _
        "       'strMsg = """ + _FImage1 + """" + Chr(10) + _
        "       OutMsg 0, strMsg, vbCritical" + Chr(10) + _
        "       bResult = false" + Chr(10) + _
        "       spsCom = Null" + Chr(10) + _
        "   Else" + Chr(10) + _
        "       bResult = spsCom.ConnectOpen(""" + m_strHost + """, document.all(""" + txtUserName.UniqueID + """).value, """", document.all(""" + txtPassword.UniqueID + """).value)" + Chr(10) + _
        "       If Not bResult Then" + Chr(10) + _
        "           OutMsg 92, ""spsCom.ConnectOpen() failed"", vbExclamation" + Chr(10) + _
        "           OutMsg 0, ""Server cannot be accessed."", vbCritical" + Chr(10) + _
        "       End If" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   If bResult Then" + Chr(10) + _
        "       bResult = spsCom.SetWorkspace(document.all(""" + txtSiteName.UniqueID + """).value)" + Chr(10) + _
        "       If Not bResult Then" + Chr(10) + _
        "           OutMsg 92, ""spsCom.SetWorkspace() failed"", vbExclamation" + Chr(10) + _
        "           OutMsg 0, ""Site is incorect."", vbCritical" + Chr(10) + _
        "       End If" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   If bResult Then" + Chr(10) + _
        "       bResult = spsCom.FolderDialogB()" + Chr(10) + _
        "       If Not bResult Then" + Chr(10) + _
        "           rc = spsCom.GetLastError()" + Chr(10) + _
        "           OutMsg 92, ""spsCom.FolderDialogB() failed: EC="" & rc, vbExclamation" + Chr(10) + _
        "           If rc <> 0 Then" + Chr(10) + _
        "               OutMsg 0, ""Site cannot be accessed."", vbCritical" + Chr(10) + _
        "           End If" + Chr(10) + _
        "       End If" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   If bResult Then" + Chr(10) + _
        "       document.all(""" + txtSiteName.UniqueID + """).value = spsCom.SelectWorkspace" + Chr(10) + _
        "       document.all(""" + txtFolderName.UniqueID + """).value = spsCom.SelectFolder" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   If IsObject(spsCom) Then" + Chr(10) + _
        "       spsCom.ConnectClose()" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   spsCom = Null" + Chr(10) + _
        "   setTimeout ""ResetBt()"", 1" + Chr(10) + _
        "End Sub " + Chr(10) + _
        "'@Add(E) FUTURE" + Chr(10) + _
        "" + Chr(10) + _
        "Sub  selectSite_WPQ_()" + Chr(10) + _
        "   On Error Resume Next" + Chr(10) + _
        "   Dim nAns, strMsg" + Chr(10) + _
        "   SetBt()" + Chr(10) + _
        "   m_objFImage_WPQ_.Password = document.all(""" + txtPassword.UniqueID + """).value" + Chr(10) + _
        "   nAns = m_objFImage_WPQ_.SelectSite" + Chr(10) + _
        "   If Err Then" + Chr(10) + _
        "       strMsg = """ + _FImage2_1 + """" + Chr(10) + _
        "       'strMsg = """ + _FImage1 + """" + Chr(10) + _
        "       'OutMsg 0, strMsg, vbCritical" + Chr(10) + _
        "       siteBtmSetBt = ""true""" + Chr(10) + _
        "       document.all(""SelSiteBtm_WPQ_"").disabled = siteBtmSetBt" + Chr(10) + _
        "   ElseIf nAns = 0 Then" + Chr(10) + _
        "       document.all(""" + txtSiteName.UniqueID + """).value = m_objFImage_WPQ_.Workspace" + Chr(10) + _
        "       document.all(""" + txtFolderName.UniqueID + """).value = """"" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   setTimeout ""ResetBt()"", 1" + Chr(10) + _
        "End Sub " + Chr(10) + _
        "'@Add(S) FUTURE" + Chr(10) + _
        "Sub  selectSite_WPQ_2()" + Chr(10) + _
        "   On Error Resume Next" + Chr(10) + _
        "   Dim bResult, strMsg" + Chr(10) + _
        "   Dim spsCom" + Chr(10) + _
        "   SetBt()" + Chr(10) + _
        "   Set spsCom = CreateObject(""ScandAllSPSConnector.ConnectTahoe"")" + Chr(10) + _
        "   If Err Then" + Chr(10) + _
        "       strMsg = """ + _FImage2_1 + """" + Chr(10) + _
        "       'strMsg = """ + _FImage1 + """" + Chr(10) + _
        "       OutMsg 0, strMsg, vbCritical" + Chr(10) + _
        "       bResult = false" + Chr(10) + _
        "       spsCom = Null" + Chr(10) + _
        "   Else" + Chr(10) + _
        "       bResult = spsCom.ConnectOpen(""" + m_strHost + """, document.all(""" + txtUserName.UniqueID + """).value, """", document.all(""" + txtPassword.UniqueID + """).value)" + Chr(10) + _
        "       If Not bResult Then" + Chr(10) + _
        "           OutMsg 92, ""spsCom.ConnectOpen() failed"", vbExclamation" + Chr(10) + _
        "           OutMsg 0, ""Server cannot be accessed."", vbCritical" + Chr(10) + _
        "       End If" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   If bResult Then" + Chr(10) + _
        "       bResult = spsCom.SiteDialog()" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   If bResult Then" + Chr(10) + _
        "       document.all(""" + txtSiteName.UniqueID + """).value = spsCom.SelectWorkspace" + Chr(10) + _
        "       document.all(""" + txtFolderName.UniqueID + """).value = """"" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   If IsObject(spsCom) Then" + Chr(10) + _
        "       spsCom.ConnectClose()" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   spsCom = Null" + Chr(10) + _
        "   setTimeout ""ResetBt()"", 1" + Chr(10) + _
        "End Sub " + Chr(10) + _
        "'@Add(E) FUTURE" + Chr(10) + _
        "" + Chr(10) + _
        "Sub startScan_WPQ_" + Chr(10) + _
        "   If Trim(document.all(""" + txtPassword.UniqueID + """).value) = """" Or _" + Chr(10) + _
        "      Trim(document.all(""" + txtFolderName.UniqueID + """).value) = """" Or _" + Chr(10) + _
        "      Trim(document.all(""" + txtFileName.UniqueID + """).value) = """" Then" + Chr(10) + _
        "       strMsg = """ + _InputErr + """" + Chr(10) + _
        "       'OutMsg 0, strMsg, vbExclamation" + Chr(10) + _
        "       OutMsg 0, strMsg, vbCritical" + Chr(10) + _
        "       Exit Sub" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   SetBt()" + Chr(10) + _
        "   document.body.style.cursor = ""wait""" + Chr(10) + _
        "   m_objFImage_WPQ_.Password = document.all(""" + txtPassword.UniqueID + """).value" + Chr(10) + _
        "   checkSite()" + Chr(10) + _
        "   m_objFImage_WPQ_.DocumentsFolder = document.all(""" + txtFolderName.UniqueID + """).value" + Chr(10) + _
        "   m_objFImage_WPQ_.FileType = document.all(""" + drpSaveFormat.UniqueID + """).value" + Chr(10) + _
        "   'OutMsg 91, cstr(""FileType:"" & m_objFImage_WPQ_.FileType), vbExclamation" + Chr(10) + _
        "   If m_objFImage_WPQ_.FileType = 2 Or m_objFImage_WPQ_.FileType = 4 Then" + Chr(10) + _
        "       m_objFImage_WPQ_.ScanCount = -1" + Chr(10) + _
        "   Else" + Chr(10) + _
        "       If document.all(""" + drpFeedMode.UniqueID + """).value = 2 Then" + Chr(10) + _
        "           m_objFImage_WPQ_.ScanCount = 2" + Chr(10) + _
        "       Else" + Chr(10) + _
        "           m_objFImage_WPQ_.ScanCount = 1" + Chr(10) + _
        "       End If" + Chr(10) + _
        "   End If" + Chr(10) + _
        "   document.all(""" + txtFileName.UniqueID + """).value = LTrim(document.all(""" + txtFileName.UniqueID + """).value)" + Chr(10) + _
        "   m_objFImage_WPQ_.FileName = document.all(""" + txtFileName.UniqueID + """).value" + Chr(10) + _
        "   'OutMsg 91, cstr(""FileName:"" & m_objFImage_WPQ_.FileName), vbExclamation" + Chr(10) + _
        "   m_objFImage_WPQ_.PaperSize = document.all(""" + drpPageSize.UniqueID + """).value" + Chr(10) + _
        "   'OutMsg 91, cstr(""PaperSize:"" & m_objFImage_WPQ_.PaperSize), vbExclamation" + Chr(10) + _
        "   m_objFImage_WPQ_.PaperSupply = document.all(""" + drpFeedMode.UniqueID + """).value" + Chr(10) + _
        "   'OutMsg 91, cstr(""PaperSupply:"" & m_objFImage_WPQ_.PaperSupply), vbExclamation" + Chr(10) + _
        "   Dim Reso" + Chr(10) + _
        "   Reso = CDbl(document.all(""" + drpResolution.UniqueID + """).value)" + Chr(10) + _
        "   m_objFImage_WPQ_.Resolution = Reso" + Chr(10) + _
        "   'OutMsg 91, cstr(""Resolution:"" & m_objFImage_WPQ_.Resolution), vbExclamation" + Chr(10) + _
        "   m_objFImage_WPQ_.Orientation = document.all(""" + drpDirection.UniqueID + """).value" + Chr(10) + _
        "   'OutMsg 91, cstr(""Orientation:"" & m_objFImage_WPQ_.Orientation), vbExclamation" + Chr(10) + _
        "   m_objFImage_WPQ_.PixelType = document.all(""" + drpImageType.UniqueID + """).value" + Chr(10) + _
        "   'OutMsg 91, cstr(""PixelType:"" & m_objFImage_WPQ_.PixelType), vbExclamation" + Chr(10) + _
        "   " + Chr(10) + _
        "   If m_objFImage_WPQ_.FileType = 1 Or m_objFImage_WPQ_.FileType = 2 Then" + Chr(10) + _
        vbTab + "    If m_objFImage_WPQ_.PixelType = 0 Then" + Chr(10) + _
        "           m_objFImage_WPQ_.CompressionType = 4" + Chr(10) + _
        "       Else" + Chr(10) + _
        "           m_objFImage_WPQ_.CompressionType = 0" + Chr(10) + _
        "       End If" + Chr(10) + _
        "   Else" + Chr(10) + _
        "       m_objFImage_WPQ_.CompressionType = 0" + Chr(10) + _
        "   End If" + Chr(10) + _
        "" + Chr(10) + _
        "   m_objFimage_WPQ_.DocumentTitle = """"" + Chr(10) + _
        "   m_objFimage_WPQ_.Description = """"" + Chr(10) + _
        "   m_objFimage_WPQ_.KeyWords = """"" + Chr(10) + _
        "   m_objFimage_WPQ_.CheckinComment = """"" + Chr(10) + _
        "" + Chr(10) + _
        "   If document.all(""" + chkCheckIn.UniqueID + """).checked Then" + Chr(10) + _
        "       m_objFImage_WPQ_.Checkin = True" + Chr(10) + _
        "   Else" + Chr(10) + _
        vbTab + vbTab + "m_objFImage_WPQ_.Checkin = False" + Chr(10) + _
        "   End If" + Chr(10) + _
        "" + Chr(10) + _
        "   If m_objFImage_WPQ_.FileType = 4 then" + Chr(10) + _
        "       m_objFImage_WPQ_.FileType = 6" + Chr(10) + _
        "   End if" + Chr(10) + _
        "" + Chr(10) + _
        "   m_objFImage_WPQ_.ScanToSPS()" + vbTab + Chr(10) + _
        "" + Chr(10) + _
        "   setTimeout ""ResetBt()"", 1" + Chr(10) + _
        "   document.body.style.cursor = ""default""" + Chr(10) + _
        "End Sub" + Chr(10) + _
        "" + Chr(10) + _
        "Function BackPage_WPQ_()" + Chr(10) + _
        "   TopPage_WPQ_.style.display=""inline""" + Chr(10) + _
        "   DetailPage_WPQ_.style.display=""none""" + Chr(10) + _
        "End Function" + Chr(10) + _
        "" + Chr(10) + _
        "<" & "/SCRIPT>" & Chr(10)

        ' In the written script, OutMsg kind 0 shows a message box, kind 1 writes into MsgOut, 91
        ' always shows one and 92 only with DebugMsg. startScan_WPQ_ requires password, folder and
        ' file name. It sets ScanCount to -1 for formats 2 and 4, otherwise to 2 for feed mode 2
        ' and to 1 for other feed modes. checkSite turns a blank site into the default path, and a
        ' relative one into default path plus "/" plus the entry, e.g. "sub" under /sites/team
        ' gives /sites/team/sub.
        output.Write(ReplaceTokens(strscript))

    End Sub


    private function changeMark(preUserName As String) As String

        Dim posBackslash As Integer

        posBackslash = InStr(preUserName, "\")
        If posBackslash > 0 Then
            return Left(preUserName, posBackslash - 1) + "." + Right(preUserName, Len(preUserName) - posBackslash)
        else
            return preUserName
        end if
    end function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted DataTable.Select literal: a'b
    ''' becomes a''b. Nothing is returned as Nothing.
    ''' </summary>
    Private Function escapeFilter(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' The result is meant to sit between double quotes in generated VBScript, and Nothing gives an
    ''' empty string. Quotes are doubled, so a"b becomes a""b.
    ''' </summary>
    Private Function toScriptLiteral(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Dim sb As New System.Text.StringBuilder()
        Dim c As Char
        For Each c In value
            If c = """"c Then
                sb.Append("""""")
            ElseIf AscW(c) < 32 OrElse c = "<"c OrElse c = ">"c Then
                ' Characters below 32 and angle brackets close the literal, append ChrW with the
                ' character code, and reopen it. A newline becomes " & ChrW(10) & " and < becomes
                ' " & ChrW(60) & ".
                sb.Append(""" & ChrW(" & AscW(c).ToString() & ") & """)
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Counts the current user's rows. None means first access and returns True. Otherwise
    ''' m_bOneCount records whether exactly one row exists, and the result is set to False through
    ''' the function name before Exit Function.
    ''' </summary>
    private function isFirstAccess() As Boolean

        Dim resultRows() As DataRow

        resultRows = m_TemplateSet.Tables("Templates").Select("user_ID = '" + escapeFilter(m_strUserTag) + "'")

        If resultRows.Length = 0 Then
            return true
        Else
            isFirstAccess = false
            If resultRows.Length = 1 Then
                m_bOneCount = True
            Else
                m_bOneCount = False
            End If
            Exit Function
        End If

    end function


    ''' <summary>
    ''' Gives a new user a copy of every row whose user_ID is the literal "default", with only
    ''' user_ID changed, and saves the whole data set. It returns False without adding rows when
    ''' there are no default rows, and also when writing fails. Errors before the resume-next line
    ''' are not caught here and reach setLoadData's handler.
    ''' </summary>
    Private Function copyTemplate() As Boolean

        Dim resultRows() As DataRow
        Dim newRowCopybased As DataRow
        Dim i As Integer

        resultRows = m_TemplateSet.Tables("Templates").Select("user_ID = 'default'")
        If resultRows.Length > 0 Then
            copyTemplate = true
            If resultRows.Length = 1 Then
                m_bOneCount = True
            Else
                m_bOneCount = False
            End If
        Else
            copyTemplate = false
            Exit Function
        End If

        ' copy templates from defaults
        For i = 0 To resultRows.Length - 1
            ' Only the seven listed columns are copied. Any other column in the table keeps the
            ' default value that NewRow gives it.
            newRowCopybased = m_TemplateSet.Tables("Templates").NewRow()
            newRowCopybased("user_ID") = m_strUserTag
            newRowCopybased("name") = resultRows(i)("name")
            newRowCopybased("savetype") = resultRows(i)("savetype")
            newRowCopybased("pixeltype") = resultRows(i)("pixeltype")
            newRowCopybased("resolution") = resultRows(i)("resolution")
            newRowCopybased("papersize") = resultRows(i)("papersize")
            newRowCopybased("orientation") = resultRows(i)("orientation")
            newRowCopybased("papersupply") = resultRows(i)("papersupply")

            m_TemplateSet.Tables("Templates").Rows.Add(newRowCopybased)
        Next i

        ' The first default template's name fills the detail name box. updateTemplateList(True) at
        ' render then leaves the detail fields as they are, because the box is no longer empty.
        txtTemplateName.Text = resultRows(0)("name")
        ' From here errors are recorded instead of raised. Err.Number is checked once after
        ' WriteXml, so a failed save is reported through AlertMsg and turns the result to False.
        On Error Resume Next
        Err.Clear()

        ' Accept changes in memory
        m_TemplateSet.Tables("Templates").AcceptChanges()

        ' Write updated dataset back to XML file
        m_TemplateSet.WriteXml(m_strXmlFile, XmlWriteMode.WriteSchema)

        If Err.Number <> 0 Then
            Err.Clear()
            AlertMsg(_Server_ERR)
            copyTemplate = false
        End If
    End Function

    ''' <summary>
    ''' m_strWorkspace takes the Site property as it stands during Init.
    ''' </summary>
    private sub setWorkspaceName()
        m_strWorkspace = m_strSite
        exit sub
    end sub

    ''' <summary>
    ''' Called once, from Init. Any error after the handler line, including errors raised inside
    ''' isFirstAccess or copyTemplate outside their own handlers, jumps to ErrExit and returns
    ''' False, which marks the load as failed.
    ''' </summary>
    private function setLoadData() As Boolean

        m_TemplateSet = New DataSet()

        On Error GoTo ErrExit

        ' create new dataset
        LogOut("m_TemplateSet.ReadXml() start: m_strXmlFile=" & m_strXmlFile)
        ' ReadSchema applies the inline schema that every WriteXml here writes with WriteSchema,
        ' so columns keep the types recorded in the file. A missing or unreadable file jumps to
        ' ErrExit.
        m_TemplateSet.ReadXml(m_strXmlFile, XmlReadMode.ReadSchema)
        LogOut("m_TemplateSet.ReadXml() end")

        ' Only a user with no rows gets the default copy, and a failed copy fails the whole load.
        If isFirstAccess() Then
            If Not copyTemplate() Then
                Return False
            End If
        End If

        ' Delete is disabled when the user has a single template. Both buttons are disabled when
        ' Permissions is None. drpTemplate_Load and updateTemplateList apply the same two rules
        ' again later in the request.
        If m_bOneCount Then
            btnDelete.Enabled = False
        End If

        LogOut("Permissions=" & Permissions & " None=" & Microsoft.SharePoint.WebPartPages.Permissions.None)
        If Permissions = Microsoft.SharePoint.WebPartPages.Permissions.None Then
            btnAdd.Enabled = False
            btnDelete.Enabled = False
        End If

        LogOut("Context.Request.Url.AbsoluteUri: " & Context.Request.Url.AbsoluteUri)
        LogOut("Context.Request.Url.Host: " & Context.Request.Url.Host)
        LogOut("SPControl.GetContextSite(Context).HostName: " + SPControl.GetContextSite(Context).HostName)
        m_strHost = SPControl.GetContextSite(Context).HostName
        m_strHost = SPControl.GetContextSite(Context).Url.Split("/"c)(2)
        Dim strProtocol As String
        strProtocol = SPControl.GetContextSite(Context).Protocol
        ' The protocol is compared with its trailing colon. For https the host becomes, for
        ' example, srv,1, and the client objects receive that combined string.
        If strProtocol = "https:" Then m_strHost = m_strHost + ",1"

        m_strURL = SPControl.GetContextSite(Context).Url
        LogOut("Host name: " + m_strHost + "    URL : " + m_strURL)

        setWorkspaceName()
        Return True

ErrExit:
        LogOut("setLoadData(): Error Occured in setLoadData!" & Err.Description)
        Return False

    End Function

    ''' <summary>
    ''' Loads a template into the detail controls, looked up by the current user and the given name,
    ''' using only the first matching row. An empty name or no match clears the name box and resets
    ''' every list to its Default_ value. Stored values are assigned as SelectedValue, so each must
    ''' equal an item value set by the Load handlers.
    ''' </summary>
    Private Sub setExsitProperty(ByVal selectTemplate As String)

        Dim resultRows() As DataRow
        Dim selectedRow As DataRow

        If selectTemplate = "" Then
            txtTemplateName.Text = ""
            drpSaveFormat.SelectedValue = Default_SaveFormat
            drpImageType.SelectedValue = Default_ImageType
            drpResolution.SelectedValue = Default_Resolution
            drpPageSize.SelectedValue = Default_PageSize
            drpDirection.SelectedValue = Default_Direction
            drpFeedMode.SelectedValue = Default_FeedMode
        Else
            ' select requested template from dataset
            resultRows = m_TemplateSet.Tables("Templates").Select("user_ID = '" + escapeFilter(m_strUserTag) + "' AND name = '" + escapeFilter(selectTemplate) + "'")

            ' The XML columns are assigned to SelectedValue through implicit string conversion.
            ' For example, a stored resolution of 300 selects the "300x300 dpi" item.
            If resultRows.Length > 0 Then
                selectedRow = resultRows(0)
                txtTemplateName.Text = selectedRow("name")
                drpSaveFormat.SelectedValue = selectedRow("savetype")
                drpImageType.SelectedValue = selectedRow("pixeltype")
                drpResolution.SelectedValue = selectedRow("resolution")
                drpPageSize.SelectedValue = selectedRow("papersize")
                drpDirection.SelectedValue = selectedRow("orientation")
                drpFeedMode.SelectedValue = selectedRow("papersupply")
            Else
                txtTemplateName.Text = ""
                drpSaveFormat.SelectedValue = Default_SaveFormat
                drpImageType.SelectedValue = Default_ImageType
                drpResolution.SelectedValue = Default_Resolution
                drpPageSize.SelectedValue = Default_PageSize
                drpDirection.SelectedValue = Default_Direction
                drpFeedMode.SelectedValue = Default_FeedMode
            End If
        End If


    End Sub

    ''' <summary>
    ''' Copies the posted values of this part's fields into the personal-property fields and asks
    ''' SharePoint to persist them. Values come from Request.Form by UniqueID, so they are exactly
    ''' what the browser posted for this part.
    ''' </summary>
    Private Sub SetProperties(ByVal bDelete As Boolean, ByVal bInDetailFrm As Boolean)

        LogOut("SetProperties(S)")

        m_strPassword = Page.Request.Form(txtPassword.UniqueID)
        m_strFileName = Page.Request.Form(txtFileName.UniqueID)
        m_strFolder = Page.Request.Form(txtFolderName.UniqueID)
        m_strSite = Page.Request.Form(txtSiteName.UniqueID)
        LogOut("m_strPassword=" & IIf(m_strPassword = "", "", "********"))
        LogOut("m_strFileName=" & m_strFileName)
        LogOut("m_strFolder=" & m_strFolder)
        LogOut("m_strSite=" & m_strSite)

        Dim checkBoxString As String
        checkBoxString = Page.Request.Form(chkCheckIn.UniqueID)

        ' A checked box posts "on". An unchecked one posts nothing, so Form returns Nothing and
        ' CheckIn becomes False.
        If checkBoxString <> "on" Then
            m_bCheckIn = False
        Else
            m_bCheckIn = True
        End If
        LogOut("m_bCheckIn=" & m_bCheckIn)

        ' bDelete takes priority over bInDetailFrm: after a delete the stored template name is
        ' always cleared.
        If bDelete Then
            m_preTemplateName = ""
        Else
            If bInDetailFrm Then
                m_preTemplateName = Page.Request.Form(txtTemplateName.UniqueID)
            Else
                m_preTemplateName = Page.Request.Form(drpTemplate.UniqueID)
                ' Assigning a SelectedValue that no item has throws. The resume-next handler
                ' catches it, and the first item is selected instead.
                On Error Resume Next
                drpTemplate.SelectedValue = m_preTemplateName
                If Err.Number <> 0 Then
                    drpTemplate.SelectedIndex = 0
                End If
            End If
        End If


        LogOut("m_preTemplateName=" & m_preTemplateName)
        LogOut("Permissions=" & Permissions)
        ' Errors from setting SaveProperties are only logged, so the request goes on without the
        ' properties being persisted.
        On Error Resume Next
        Me.SaveProperties = True
        If Err.Number <> 0 Then
            LogOut("SaveProperties: ErrNo=" & Err.Number & " Desc=" & Err.Description)
        End If
        LogOut("SetProperties(E)")

    End Sub

    ''' <summary>
    ''' Does the reverse of SetProperties, putting the property fields back into the controls before
    ''' rendering. The Password property is not stored, so m_strPassword holds only what the current
    ''' post supplied.
    ''' </summary>
    Private Sub ShowProperties()


        LogOut("ShowProperties() start")
        ' A password-mode TextBox does not render its Text, so this assignment does not refill the
        ' browser field.
        txtPassword.Text = m_strPassword
        txtFileName.Text = m_strFileName
        txtFolderName.Text = m_strFolder
        txtSiteName.Text = m_strSite
        LogOut("m_strPassword=" & IIf(m_strPassword = "", "", "********"))
        LogOut("m_strFileName=" & m_strFileName)
        LogOut("m_strFolder=" & m_strFolder)
        LogOut("m_strSite=" & m_strSite)

        chkCheckIn.Checked = m_bCheckIn
        LogOut("m_bCheckIn=" & m_bCheckIn)

        If m_preTemplateName = "" Then
            drpTemplate.SelectedIndex = 0
        Else
            ' select requested template
            On Error Resume Next
            drpTemplate.SelectedValue = m_preTemplateName
            If Err.Number <> 0 Then
                drpTemplate.SelectedIndex = 0
            End If
        End If
        LogOut("m_preTemplateName=" & m_preTemplateName)


    End Sub


    ''' <summary>
    ''' With bInit False, as after an add or delete, it rebuilds drpTemplate from the user's rows,
    ''' reapplies the Delete and Add rules, selects m_preTemplateName or the first item, and always
    ''' reloads the detail fields. With bInit True it keeps the items that drpTemplate_Load built.
    ''' </summary>
    private sub updateTemplateList(bInit As Boolean)
        Dim resultRows() as DataRow
        Dim i As Integer

        if not bInit then
            resultRows = m_TemplateSet.tables("Templates").Select("user_ID = '" & escapeFilter(m_strUserTag) & "'")
            if resultRows.Length > 1 then
                btnDelete.Enabled = True
            else
                btnDelete.Enabled = False
            end if

            LogOut("Permissions=" & Permissions & " None=" & Microsoft.SharePoint.WebPartPages.Permissions.None)
            If Permissions = Microsoft.SharePoint.WebPartPages.Permissions.None Then
                btnAdd.Enabled = False
                btnDelete.Enabled = False
            End If

            drpTemplate.Items.Clear()

            For i = 0 To resultRows.Length - 1
                Dim rowCurrent As DataRow
                rowCurrent = resultRows(i)
                ' Display text and value are both the template name, so selecting by
                ' m_preTemplateName matches by name.
                drpTemplate.Items.Insert( i,  new ListItem(rowCurrent("name"), rowCurrent("name")) )
            Next i
        End If

        ' The resume-next handler stays active to the end of the method. It covers the
        ' SelectedValue assignment and also errors raised inside setExsitProperty, after which
        ' execution continues with the next statement.
        On Error Resume Next
        If m_preTemplateName = "" Then
            drpTemplate.SelectedIndex = 0
        Else
            drpTemplate.SelectedValue = m_preTemplateName
            If Err.Number <> 0 Then
                drpTemplate.SelectedIndex = 0
            End If
        End If
        If bInit Then
            If txtTemplateName.Text = "" Then
                setExsitProperty(drpTemplate.SelectedValue)
            End If
        Else
            setExsitProperty(drpTemplate.SelectedValue)
        End If

    End Sub


    ''' <summary>
    ''' Runs before the command handlers and rendering, and prepares what they all share: the user
    ''' tag, the XML path, the data set and the load-failure flag.
    ''' </summary>
    Private Sub WebPart1_Init(sender As Object, e As EventArgs) Handles MyBase.Init

        LogOut("WebPart1_Init() start")

        ' Buffering is turned off, and the response is marked as expired one second ago and not
        ' cacheable, so the browser requests a fresh copy on each visit.
        Page.Response.Buffer = false
        Page.Response.ExpiresAbsolute = DateAdd(DateInterval.Second, -1, Now)
        Page.Response.Expires = 0
        Page.Response.CacheControl = "no-cache"

        ' The XML path is the part's resource folder, made server-relative by removing the web URL
        ' and then mapped to disk. Every user of the part therefore reads and writes one settings
        ' file.
        m_strUserTag = changeMark(ReplaceTokens("_LogonUser_"))
        ' ClassRecoucePath: Current directory from root of IIS system
        m_strXmlFile = Page.Server.MapPath(ClassResourcePath.Replace(SPControl.GetContextWeb(Context).Url, "") + "/ScandAllWPS_Setting.xml")
        m_strServerIP = Page.Request.ServerVariables("LOCAL_ADDR")

        LogOut("m_strUserTag=" + m_strUserTag + ", m_strXmlFile=" + m_strXmlFile)

        ' The result sets m_bDataLoadFailed, which CreateChildControls and RenderWebPart read.
        If setLoadData() Then
            LogOut("setLoadData Succeeded!")
            m_bDataLoadFailed = False
        Else
            m_bDataLoadFailed = True
            LogOut("setLoadData Failed!!!")
        End If

        LogOut("WebPart1_Init() end")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Stores the dropdown choice as the personal Template property, then loads that template into
    ''' the detail controls.
    ''' </summary>
    Private Sub drpTemplate_SelectedIndexChanged(sender As Object, e As EventArgs) Handles drpTemplate.SelectedIndexChanged

        SetProperties(False, False)
        setExsitProperty(m_preTemplateName)

    End Sub

    ''' <summary>
    ''' Returns True when the name is free for this user and False when a row with that user and
    ''' name exists. DataTable.Select compares without case unless the table's CaseSensitive is set.
    ''' </summary>
    Private Function checkTemplateName(ByVal TemplateName As String) As Boolean

        Dim resultRows() As DataRow

        ' select requested template from dataset
        resultRows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & escapeFilter(m_strUserTag) & "' AND name = '" & escapeFilter(TemplateName) & "'")
        If resultRows.Length > 0 Then
            checkTemplateName = False
        Else
            checkTemplateName = True
        End If

    End Function

    ''' <summary>
    ''' Overwrites the first row that matches the user and the text box name with the posted values,
    ''' then rewrites the file. When no row matches, nothing is edited, and the unchanged data set
    ''' is still written and True returned.
    ''' </summary>
    Private Function saveItem() As Boolean

        LogOut("saveItem() start")
        Dim strTemplateName As String
        Dim intSaveFormat As Integer
        Dim strImageType As String
        Dim dblResolution As Double
        Dim strPageSize As String
        Dim strOrientation As String
        Dim strFeedMode As String

        Dim resultRows() As DataRow
        Dim selectedRow As DataRow

        strTemplateName = Page.Request.Form(txtTemplateName.UniqueID)
        ' These conversions run before the error handler is set, so a missing or non-numeric
        ' posted value raises to the caller rather than reaching ErrExit.
        intSaveFormat = CInt(Page.Request.Form(drpSaveFormat.UniqueID))
        strImageType = Page.Request.Form(drpImageType.UniqueID)
        dblResolution = CDbl(Page.Request.Form(drpResolution.UniqueID))
        strPageSize = Page.Request.Form(drpPageSize.UniqueID)
        strOrientation = Page.Request.Form(drpDirection.UniqueID)
        strFeedMode = Page.Request.Form(drpFeedMode.UniqueID)

        On Error GoTo ErrExit

        ' select requested template from dataset
        resultRows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & escapeFilter(m_strUserTag) & "' AND name = '" & escapeFilter(txtTemplateName.Text) & "'")
        If resultRows.Length > 0 Then
            selectedRow = resultRows(0)
            selectedRow.BeginEdit()
            selectedRow("user_ID") = m_strUserTag
            selectedRow("name") = strTemplateName
            selectedRow("savetype") = intSaveFormat
            selectedRow("pixeltype") = strImageType
            selectedRow("resolution") = dblResolution
            selectedRow("papersize") = strPageSize
            selectedRow("orientation") = strOrientation
            selectedRow("papersupply") = strFeedMode
            LogOut("user_ID:" & m_strUserTag & _
                    "; name: " & strTemplateName & _
                    "; savetype: " & intSaveFormat & _
                    "; pixeltype: " & strImageType & _
                    "; resolution: " & dblResolution & _
                    "; papersize: " & strPageSize & _
                    "; orientation: " & strOrientation & _
                    "; papersupply: " & strFeedMode)

            ' EndEdit commits the proposed values. WriteXml then writes the current row values; no
            ' AcceptChanges is called here.
            selectedRow.EndEdit()
        End If

        ' Write updated dataset back to XML file
        m_TemplateSet.WriteXml(m_strXmlFile, XmlWriteMode.WriteSchema)
        Return True

ErrExit:
        LogOut("saveItem() error: " & Err.Description)
        Err.Clear()
        AlertMsg(_Server_ERR)
        m_TemplateSet = New DataSet()
        ' The data set is re-read from the file to drop in-memory edits. If that read also fails,
        ' m_TemplateSet stays an empty DataSet with no Templates table.
        On Error Resume Next
        m_TemplateSet.ReadXml(m_strXmlFile, XmlReadMode.ReadSchema)
        Return False

    End Function

    ''' <summary>
    ''' Appends one row for the user with the posted values, accepts it and rewrites the file.
    ''' addTemplate calls it only for names that checkTemplateName reports as free, so it does no
    ''' duplicate check of its own. Its failure path matches saveItem.
    ''' </summary>
    Private Function addItem() As Boolean

        LogOut("addItem() start")
        Dim strTemplateName As String
        Dim intSaveFormat As Integer
        Dim strImageType As String
        Dim dblResolution As Double
        Dim strPageSize As String
        Dim strOrientation As String
        Dim strFeedMode As String

        ' create new row, to be added to dataset
        Dim newRow As DataRow
        strTemplateName = Page.Request.Form(txtTemplateName.UniqueID)
        intSaveFormat = CInt(Page.Request.Form(drpSaveFormat.UniqueID))
        strImageType = Page.Request.Form(drpImageType.UniqueID)
        dblResolution = CDbl(Page.Request.Form(drpResolution.UniqueID))
        strPageSize = Page.Request.Form(drpPageSize.UniqueID)
        strOrientation = Page.Request.Form(drpDirection.UniqueID)
        strFeedMode = Page.Request.Form(drpFeedMode.UniqueID)

        On Error GoTo ErrExit

        newRow = m_TemplateSet.Tables("Templates").NewRow()
        newRow("user_ID") = m_strUserTag
        newRow("name") = strTemplateName
        newRow("savetype") = intSaveFormat
        newRow("pixeltype") = strImageType
        newRow("resolution") = dblResolution
        newRow("papersize") = strPageSize
        newRow("orientation") = strOrientation
        newRow("papersupply") = strFeedMode

        LogOut("user_ID:" & m_strUserTag & _
                "; name: " & strTemplateName & _
                "; savetype: " & intSaveFormat & _
                "; pixeltype: " & strImageType & _
                "; resolution: " & dblResolution & _
                "; papersize: " & strPageSize & _
                "; orientation: " & strOrientation & _
                "; papersupply: " & strFeedMode)
        ' add new row to dataset
        m_TemplateSet.Tables("Templates").Rows.Add(newRow)

        ' Accept changes in memory
        m_TemplateSet.Tables("Templates").AcceptChanges()

        ' Write updated dataset back to XML file
        m_TemplateSet.WriteXml(m_strXmlFile, XmlWriteMode.WriteSchema)

        Return True
ErrExit:
        LogOut("addItem() error: " & Err.Description)
        Err.Clear()
        AlertMsg(_Server_ERR)
        m_TemplateSet = New DataSet()
        On Error Resume Next
        m_TemplateSet.ReadXml(m_strXmlFile, XmlReadMode.ReadSchema)
        Return False

    End Function


    ''' <summary>
    ''' Chooses between overwrite and add. The posted name is overwritten in place when it equals
    ''' the stored Template property or already exists for the user; otherwise it is added. For
    ''' example, with stored name A and rows A and B, posting B overwrites B and posting C adds C.
    ''' </summary>
    Private Sub addTemplate()

        LogOut("addTemplate(S)")
        Dim strTempName As String
        Dim overwriteMode As Boolean

        strTempName = Page.Request.Form(txtTemplateName.UniqueID)

        ' _Attention is alerted before any check, so it appears on every Add postback. A blank
        ' name then alerts _InputErr and stops.
        AlertMsg(_Attention)

        If Trim(strTempName) = "" Then
            AlertMsg(_InputErr)
            Exit Sub
        End If

        LogOut("strTempName=" + strTempName + " m_preTemplateName=" + m_preTemplateName)

        overwriteMode = False
        If m_preTemplateName = strTempName Then
            overwriteMode = True
        ElseIf checkTemplateName(strTempName) = False Then
            overwriteMode = True
        End If

        LogOut("overwriteMode=" & overwriteMode)

        If overwriteMode Then
            ' update existing template
            If saveItem() = False Then Exit Sub
        Else
            ' add new template to existing list
            If addItem() = False Then Exit Sub
        End If
        ' On success the new name becomes the preferred template, so the rebuilt list selects it
        ' and reloads its values.
        m_preTemplateName = strTempName

        ' update the template list
        LogOut("updateTemplateList() start")
        updateTemplateList(False)
        LogOut("updateTemplateList() end")

    End Sub


    ''' <summary>
    ''' SetProperties(False, True) runs even when addTemplate stopped early. It stores the posted
    ''' file fields, and the text box name as Template.
    ''' </summary>
    Private Sub btnAdd_Command(sender As Object, e As CommandEventArgs) Handles btnAdd.Command

        addTemplate()
        LogOut("SetProperties() start")
        SetProperties(False, True)
        LogOut("SetProperties() end")

    End Sub

    ''' <summary>
    ''' Replaces the first "%" in str1 with str2, so "Delete %?" and "T1" give "Delete T1?". str1
    ''' must contain a "%", because InStr returning 0 would give Left a length of -1.
    ''' </summary>
    private function replaceString(str1 As String, str2 As String) As String
        Dim posPercent As Integer

        posPercent = InStr(str1, "%")
        return Left(str1, posPercent - 1) + str2 + Right(str1, Len(str1) - posPercent)
    end function

    ''' <summary>
    ''' Removes the first row that matches user and name, then rewrites the file. No match alerts
    ''' _Server_ERR and returns False. A write failure also alerts and returns False, with the row
    ''' already gone from memory.
    ''' </summary>
    Private Function deleteItem(ByVal strTempName As String) As Boolean

        LogOut("deleteItem() start")
        LogOut("m_TemplateSet.Tables(): user_ID=" & m_strUserTag & _
                " name=" & strTempName)

        ' select requested template from dataset
        Dim resultRows() As DataRow
        Dim selectedRow As DataRow

        resultRows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & escapeFilter(m_strUserTag) & "' AND name = '" & escapeFilter(strTempName) & "'")

        If resultRows.Length > 0 Then
            LogOut("m_TemplateSet.Tables(): ResultRows.Length=" & resultRows.Length)
            selectedRow = resultRows(0)

            ' Rows.Remove takes the row out of the table at once, so no AcceptChanges is needed
            ' before writing.
            m_TemplateSet.Tables("Templates").Rows.Remove(selectedRow)
            LogOut("Row deleted!")

            ' Write updated dataset back to XML file
            On Error Resume Next
            m_TemplateSet.WriteXml(m_strXmlFile, XmlWriteMode.WriteSchema)
            If Err.Number <> 0 Then
                LogOut("m_TemplateSet.WriteXml() Err.Number=" & Err.Number)
                Err.Clear()
                AlertMsg(_Server_ERR)
                Return False
            End If

            ' Turns off the resume-next handler again, so later errors in this method raise
            ' normally.
            On Error GoTo 0
            Return True
        Else
            AlertMsg(_Server_ERR)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Deletes the template named in the detail text box. On success the preferred name is cleared,
    ''' so updateTemplateList(False) selects the first remaining template and loads it.
    ''' </summary>
    Private Sub deleteTemplate()
        Dim strTempName As String
        Dim strDelMsg As String

        LogOut("deleteTemplate(S) start")

        strTempName = Page.Request.Form(txtTemplateName.UniqueID)
        AlertMsg(_Attention)
        LogOut("replaceString() strTempName=" + strTempName)
        strDelMsg = replaceString(_DeleteMsg, strTempName)

        LogOut("deleteItem() strTempName=" + strTempName)

        ' delete requested template from dataset
        If deleteItem(strTempName) Then
            m_preTemplateName = ""
            updateTemplateList(False)
        End If
    End Sub

    ''' <summary>
    ''' Deletes only when the text box name exists for the user, then clears the stored Template
    ''' property through SetProperties(True, True). Otherwise nothing is deleted: the properties are
    ''' saved from the dropdown and the detail controls are reloaded from the dropdown's template,
    ''' as Cancel does.
    ''' </summary>
    Private Sub btnDelete_Command(sender As Object, e As CommandEventArgs) Handles btnDelete.Command

        LogOut("btnDelete_Command(S) start")
        LogOut("m_TemplateSet.Tables(): user_ID=" + m_strUserTag + _
                    " name=" + Page.Request.Form(txtTemplateName.UniqueID))

        'delete currently displayed template
        Dim resultRows() As DataRow
        Dim selectedRow As DataRow

        ' The check uses the posted text box name, the same name deleteTemplate later passes to
        ' deleteItem.
        resultRows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & escapeFilter(m_strUserTag) & "' AND name = '" & escapeFilter(Page.Request.Form(txtTemplateName.UniqueID)) & "'")
        If resultRows.Length > 0 Then
            LogOut("deleteTemplate() start")
            deleteTemplate()
            LogOut("deleteTemplate() end")
            SetProperties(True, True)
        Else
            ' This branch runs when the name typed in the detail panel has no row. The dropdown's
            ' current choice then decides what the detail controls show.
            SetProperties(False, False)
            resultRows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & escapeFilter(m_strUserTag) & "' AND name = '" & escapeFilter(Page.Request.Form(drpTemplate.UniqueID)) & "'")
            If resultRows.Length > 0 Then
                LogOut("m_TemplateSet.Tables(): ResultRows.Length=" + CStr(resultRows.Length))
                selectedRow = resultRows(0)
                txtTemplateName.Text = selectedRow("name")
                drpSaveFormat.SelectedValue = selectedRow("savetype")
                drpImageType.SelectedValue = selectedRow("pixeltype")
                drpResolution.SelectedValue = selectedRow("resolution")
                drpPageSize.SelectedValue = selectedRow("papersize")
                drpDirection.SelectedValue = selectedRow("orientation")
                drpFeedMode.SelectedValue = selectedRow("papersupply")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a JavaScript alert straight into the response during event handling, so the script
    ''' block comes before the rendered page. strMsg goes between double quotes exactly as given.
    ''' </summary>
    private sub AlertMsg(strMsg as String)

        HttpContext.Current.Response.Write("<SCRIPT LANGUAGE=" & """" & "JavaScript" & """" & ">" & Chr(13) & Chr(10))
        HttpContext.Current.Response.Write("alert(""" + strMsg + """)" & Chr(13) & Chr(10))
        HttpContext.Current.Response.Write("</SCRIPT>")

    end sub

    ''' <summary>
    ''' Discards edits in the detail panel. It saves the properties from the dropdown choice, then
    ''' reloads every detail control from that template's row. If the dropdown name has no row, the
    ''' controls keep their posted values.
    ''' </summary>
    Private Sub btnCancel_Command(sender As Object, e As CommandEventArgs) Handles btnCancel.Command


        SetProperties(False, False)
        Dim resultRows() As DataRow
        Dim selectedRow As DataRow

        resultRows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & escapeFilter(m_strUserTag) & "' AND name = '" & escapeFilter(Page.Request.Form(drpTemplate.UniqueID)) & "'")
        If resultRows.Length > 0 Then
            selectedRow = resultRows(0)
            txtTemplateName.Text = selectedRow("name")
            drpSaveFormat.SelectedValue = selectedRow("savetype")
            drpImageType.SelectedValue = selectedRow("pixeltype")
            drpResolution.SelectedValue = selectedRow("resolution")
            drpPageSize.SelectedValue = selectedRow("papersize")
            drpDirection.SelectedValue = selectedRow("orientation")
            drpFeedMode.SelectedValue = selectedRow("papersupply")
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the list from the data set on every load, so it matches the file as read in Init.
    ''' It also reapplies the permission rule. Command handlers that change the data set rebuild the
    ''' list themselves through updateTemplateList(False).
    ''' </summary>
    Private Sub drpTemplate_Load(sender As Object, e As EventArgs) Handles drpTemplate.Load
        LogOut("drpTemplate_Load(S)")
        Dim resultRows() As DataRow
        Dim i As Integer
        Dim rowCurrent As DataRow
        resultRows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & escapeFilter(m_strUserTag) & "'")
        LogOut("m_TemplateSet.Tables().Select() end: user_ID=" & m_strUserTag)

        ' Delete is enabled only when the user has two or more templates.
        If resultRows.Length > 1 Then
            btnDelete.Enabled = True
        Else
            btnDelete.Enabled = False
        End If

        LogOut("Permissions=" & Permissions & " None=" & Microsoft.SharePoint.WebPartPages.Permissions.None)
        If Permissions = Microsoft.SharePoint.WebPartPages.Permissions.None Then
            btnAdd.Enabled = False
            btnDelete.Enabled = False
        End If

        drpTemplate.Items.Clear()

        For i = 0 To resultRows.Length - 1
            rowCurrent = resultRows(i)
            drpTemplate.Items.Insert(i, New ListItem(rowCurrent("name"), rowCurrent("name")))
            LogOut("rowCurrent(""name"")=" & rowCurrent("name"))
        Next i
        LogOut("m_preTemplateName=" & m_preTemplateName)
        ' An empty preferred name, or one that the resume-next handler catches as missing from the
        ' list, leaves the first item selected.
        If m_preTemplateName = "" Then
            drpTemplate.SelectedIndex = 0
        Else
            ' select requested template
            On Error Resume Next
            drpTemplate.SelectedValue = m_preTemplateName
            If Err.Number <> 0 Then
                drpTemplate.SelectedIndex = 0
            End If
        End If

    End Sub

End Class
