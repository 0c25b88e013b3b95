' Renders a server-side message box as a web control: a title bar, an icon chosen by message type,
' the message text, and either an OK button or YES and NO buttons, laid out as nested HTML tables.
' CreateChildControls builds the markup and child controls from the current field values.
' OnPreRender then copies the message into the label again and picks which buttons are visible
' from ButtonType, so changes made during event handling still show. Title and MessageType are
' read only while the children are built. Child button clicks are turned into the control's own
' OKButtonPressed, YESButtonPressed or NOButtonPressed events.
Option Strict On
Option Explicit On 
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Namespace ServerSideMessaging
''' <summary>
''' Implementing INamingContainer makes the child IDs (btnOK, lblmsg and so on) unique per instance,
''' so two SSMessage controls on one page do not clash.
''' </summary>
<DefaultProperty("Title"), ToolboxData("<{0}:SSMessage runat=server></{0}:SSMessage>")> _
Public Class SSMessage
    Inherits WebControl
    Implements INamingContainer

#Region "private declaration"
    Dim _strTitle As String = "Server Side Messaging v1.0"
    Dim _strErrorMessage As String = String.Empty
    ''' <summary>
    ''' With the defaults, the control shows the error icon and only the OK button.
    ''' </summary>
    Dim _MessageType As enMessageType = enMessageType.ERR
    Dim _ButtonType As enButtonType = enButtonType.OK
    ''' <summary>
    ''' WithEvents lets the Handles clauses below wire the click handlers; all three buttons always
    ''' exist and are added, and only their visibility changes.
    ''' </summary>
    Dim WithEvents btnOK As New Button
    Dim WithEvents btnYES As New Button
    Dim WithEvents btnNO As New Button
    Dim lbl As New Label
    ''' <summary>
    ''' Scratch buffer reused for the three HTML fragments built in CreateChildControls.
    ''' </summary>
    Dim _str As String = String.Empty
#End Region

#Region "public delaration"

    <Browsable(True), _
    Description("Title of Message"), _
    Category("MessageBoxSetting"), _
    Bindable(True)> _
    Public Property Title() As String
        Get
            Return _strTitle
        End Get
        Set(ByVal Value As String)
            _strTitle = Value
        End Set
    End Property

    <Browsable(True), _
    Description("Put your message text"), _
    Category("MessageBoxSetting"), _
    Bindable(True)> _
    Public Property Message() As String
        Get
            Return _strErrorMessage
        End Get
        Set(ByVal Value As String)
            _strErrorMessage = Value
        End Set
    End Property

    <Browsable(True), _
    Description("Type of Message"), _
    Category("MessageBoxSetting"), _
    Bindable(True)> _
    Public Property MessageType() As enMessageType
        Get
            Return _MessageType
        End Get
        Set(ByVal Value As enMessageType)
            _MessageType = Value
        End Set
    End Property

    <Browsable(True), _
    Description("Type of Message"), _
    Category("MessageBoxSetting"), _
    Bindable(True)> _
    Public Property ButtonType() As enButtonType
        Get
            Return _ButtonType
        End Get
        Set(ByVal Value As enButtonType)
            _ButtonType = Value
        End Set
    End Property

#End Region

#Region "Event(s)"

    <Description("Raised when the OK Button pressed"), Category("Action")> _
    Public Event OKButtonPressed()
    <Description("Raised when the OK Button pressed"), Category("Action")> _
    Public Event YESButtonPressed()
    <Description("Raised when the OK Button pressed"), Category("Action")> _
    Public Event NOButtonPressed()
    ''' <summary>
    ''' Icon path chosen from MessageType in CreateChildControls and written into the img tag.
    ''' </summary>
    Dim txtImage As String = String.Empty

#End Region

#Region " Private eventHandler "
    ''' <summary>
    ''' Forwards the inner button's click as the control's own event, so pages subscribe to
    ''' SSMessage rather than to its child buttons.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        RaiseEvent OKButtonPressed()
    End Sub

    Private Sub btnYES_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnYES.Click
        RaiseEvent YESButtonPressed()
    End Sub

    Private Sub btnNO_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNO.Click
        RaiseEvent NOButtonPressed()
    End Sub

#End Region

#Region " Overriding WebControl "
    ''' <summary>
    ''' The order of Controls.Add calls is the render order: opening literal, label, middle literal,
    ''' buttons, closing literal.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()

        btnOK.ID = "btnOK"
        btnOK.Text = "OK"
        btnOK.CssClass = "login"
        ' With validation off, a reply click still posts back and raises its event even when other
        ' validators on the page fail.
        btnOK.CausesValidation = False

        btnYES.ID = "btnYES"
        btnYES.Text = "YES"
        btnYES.CssClass = "login"
        btnYES.CausesValidation = False

        btnNO.ID = "btnNO"
        btnNO.Text = "NO"
        btnNO.CssClass = "login"
        btnNO.CausesValidation = False

        lbl.ID = "lblmsg"
        ' Set here and again in OnPreRender, which decides what is finally shown.
        lbl.Text = _strErrorMessage
        ' For example, INFO gives images/info.gif; any value outside the enum, such as a cast 5,
        ' falls back to the error icon.
        Select Case _MessageType
            Case enMessageType.ERR
                txtImage = "images/error.gif"
            Case enMessageType.INFO
                txtImage = "images/info.gif"
            Case enMessageType.ATTENTION
                txtImage = "images/warning.gif"
            Case Else
                txtImage = "images/error.gif"
        End Select
        ' The first fragment ends inside an open cell, so the label added next is rendered in the
        ' message column.
        _str = "<TABLE cellSpacing=0 cellPadding=3 width=300 align=center bgColor=#d4d0c8 border=3>" & _
                "	<TR>" & _
                "		<TD>" & _
                "			<TABLE cellSpacing=0 cellPadding=0 width=300 border=0>" & _
                "				<TR>" & _
                "					<TD colSpan=2 bgColor=navy height=20 class=msTitle>" & _strTitle & "</TD>" & _
                "				</TR>" & _
                "				<TR>" & _
                "					<TD width=60>" & _
                "						<TABLE cellSpacing=0 cellPadding=1 width=100% border=0>" & _
                "							<tr>" & _
                "								<td>&nbsp;</td>" & _
                "							</tr>" & _
                "							<TR>" & _
                "								<TD vAlign=center align=middle><IMG src='" & txtImage & "' ></TD>" & _
                "							</TR>" & _
                "						</TABLE>" & _
                "					</TD>" & _
                "					<TD width=220 valign=bottom style='OVERFLOW: auto'>"
        Me.Controls.Add(New LiteralControl(_str))
        Me.Controls.Add(lbl)
        _str = "</TD>" & _
               "				</TR>" & _
               "				<tr>" & _
               "					<td colspan=2>&nbsp;</td>" & _
               "				</tr>" & _
               "				<TR>" & _
               "					<td colSpan=2 align=middle>"
        Me.Controls.Add(New LiteralControl(_str))
        ' YES, OK, NO order: with YESNO only the outer two are visible; with OK only the middle
        ' one; the &nbsp; spacers stay regardless.
        Me.Controls.Add(btnYES)
        Me.Controls.Add(New LiteralControl("&nbsp;"))
        Me.Controls.Add(btnOK)
        Me.Controls.Add(New LiteralControl("&nbsp;"))
        Me.Controls.Add(btnNO)
        _str = "</td>" & _
            "				</TR>" & _
            "				<tr>" & _
            "					<td colspan=2>&nbsp;</td>" & _
            "				</tr>" & _
            "			</TABLE>" & _
            "		</TD>" & _
            "	</TR></TABLE>"
        ' Closes the cell, rows and both tables opened by the first fragment.
        Me.Controls.Add(New LiteralControl(_str))
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        Dim lbl1 As Label = CType(Me.FindControl("lblmsg"), Label)
        ' Reapplies Message, so text set after the children were built, for example in a button
        ' handler, is what renders.
        lbl1.Text = _strErrorMessage
        ' Any ButtonType value other than YESNO behaves like OK.
        Select Case _ButtonType
            Case enButtonType.OK
                btnOK.Visible = True
                btnYES.Visible = False
                btnNO.Visible = False
            Case enButtonType.YESNO
                btnOK.Visible = False
                btnYES.Visible = True
                btnNO.Visible = True
            Case Else
                btnOK.Visible = True
                btnYES.Visible = False
                btnNO.Visible = False
        End Select
    End Sub

#End Region

End Class
End Namespace
