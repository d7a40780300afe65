' A web control that draws a boxed message dialog with a title bar, an icon chosen by message
' type, the message text, and either an OK button or YES/NO buttons. Button clicks come back as
' the control's own events. CreateChildControls builds the layout once, from raw HTML fragments
' placed between a label and the three buttons. OnPreRender then refreshes the label text and
' shows only the buttons that ButtonType asks for. Title and icon are fixed when the children are
' built, but Message and ButtonType are applied again just before rendering.
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace ServerSideMessaging
<System.ComponentModel.DefaultProperty("Title"), System.Web.UI.ToolboxData("<{0}:SSMessage runat=server></{0}:SSMessage>")> _
Public Class SSMessage
    Inherits System.Web.UI.WebControls.WebControl
    Implements INamingContainer

#Region "Variables"
    ''' <summary>
    ''' Read only inside CreateChildControls, so the value must be set before child controls are
    ''' created to appear in the header.
    ''' </summary>
    Dim _strTitle As String = "Server Side Messaging v1.0"
    Dim _strMessage As String = String.Empty
    ''' <summary>
    ''' With these defaults the control shows the error icon and only the OK button.
    ''' </summary>
    Dim _MessageType As enMessageType = enMessageType.ERR
    Dim _ButtonType As enButtonType = enButtonType.OK
#End Region

#Region "Events"
    <Category("Action"), Description("Raised when the OK Button pressed")> _
    Public Event OKButtonPressed()
    <Category("Action"), Description("Raised when the OK Button pressed")> _
    Public Event YESButtonPressed()
    <Category("Action"), Description("Raised when the OK Button pressed")> _
    Public Event NOButtonPressed()
#End Region

#Region "Components"
    ''' <summary>
    ''' All three buttons always exist and are always in the control tree, so their click handlers
    ''' can fire on postback; only their visibility changes.
    ''' </summary>
    Private WithEvents btnOK As New System.Web.UI.WebControls.Button
    Private WithEvents btnYES As New System.Web.UI.WebControls.Button
    Private WithEvents btnNO As New System.Web.UI.WebControls.Button
#End Region

#Region "Properties"

    <Category("MessageBoxSetting"), Description("Title of Message"), Browsable(True), Bindable(True)> Public Property Title() As String
        Get
            Return _strTitle
        End Get
        Set(Value As String)
            _strTitle = Value
        End Set
    End Property

    <Category("MessageBoxSetting"), Description("Put your message text"), Browsable(True), Bindable(True)> Public Property Message() As String
        Get
            Return _strMessage
        End Get
        Set(Value As String)
            _strMessage = Value
        End Set
    End Property

    <Category("MessageBoxSetting"), Description("Type of Message"), Browsable(True), Bindable(True)> Public Property MessageType() As enMessageType
        Get
            Return _MessageType
        End Get
        Set(Value As enMessageType)
            _MessageType = Value
        End Set
    End Property

    <Category("MessageBoxSetting"), Description("Type of Message"), Browsable(True), Bindable(True)> Public Property ButtonType() As enButtonType
        Get
            Return _ButtonType
        End Get
        Set(Value As enButtonType)
            _ButtonType = Value
        End Set
    End Property
#End Region

#Region "Function Control"
    ''' <summary>
    ''' The click reaches this handler only if CreateChildControls has recreated the button under
    ''' the same ID inside this naming container on postback.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        RaiseEvent OKButtonPressed()
    End Sub

    Private Sub btnYES_Click(sender As Object, e As EventArgs) Handles btnYES.Click
        RaiseEvent YESButtonPressed()
    End Sub


    Private Sub btnNO_Click(sender As Object, e As EventArgs) Handles btnNO.Click
        RaiseEvent NOButtonPressed()
    End Sub
#End Region
    ''' <summary>
    ''' Holds the message text; its ID "lblmsg" is what OnPreRender looks up.
    ''' </summary>
    Dim lbl As New System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Scratch buffer reused for each HTML fragment before it is wrapped in a LiteralControl.
    ''' </summary>
    Dim _str As String = String.Empty
    Dim txtImage As String = String.Empty

    ''' <summary>
    ''' Children must be added in exactly this order, because each literal opens or closes table
    ''' tags that the next literal completes.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        btnOK.ID = "btnOK"
        btnOK.Text = "OK"
        btnOK.CssClass = "login"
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
        lbl.Text = _strMessage

        ' For example, INFO picks images/info.gif; any value other than the three listed falls
        ' back to the error image. The path is relative to the page that renders the control.
        Select Case (_MessageType)
            Case (enMessageType.ERR)
                txtImage = "images/error.gif"
            Case (enMessageType.INFO)
                txtImage = "images/info.gif"
            Case (enMessageType.ATTENTION)
                txtImage = "images/warning.gif"
            Case Else
                txtImage = "images/error.gif"
        End Select

        ' The title is copied into the markup here, so changing Title after this point does not
        ' change the header.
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
                  "							<TR>"
        _str = _str & "								<TD vAlign=center align=middle><IMG src='" & txtImage & "' ></TD>"
        _str = _str & "							</TR>" & _
                  "						</TABLE>" & _
                  "					</TD>" & _
                  "					<TD width=220 valign=bottom style='OVERFLOW: auto'>"
        ' Placing the label between these two literals puts the message inside the 220-wide cell
        ' to the right of the icon.
        Controls.Add(New LiteralControl(_str))
        Controls.Add(lbl)
        _str = "</TD>" & _
                  "				</TR>" & _
                  "				<tr>" & _
                  "					<td colspan=2>&nbsp;</td>" & _
                  "				</tr>" & _
                  "				<TR>" & _
                  "					<td colSpan=2 align=middle>"
        Controls.Add(New LiteralControl(_str))
        ' The spacer literals between buttons stay in the output even when their neighbouring
        ' buttons are hidden.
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
        Controls.Add(New LiteralControl(_str))
    End Sub

    ''' <summary>
    ''' This runs after postback events have been handled, so a Message or ButtonType set in a click
    ''' handler still affects this render.
    ''' </summary>
    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)
        Dim msg As Label = CType(Me.FindControl("lblmsg"), Label)
        msg.Text = _strMessage

        ' For example, YESNO shows YES and NO and hides OK; any other value behaves like OK.
        Select Case (_ButtonType)
            Case (enButtonType.OK)
                btnOK.Visible = True
                btnYES.Visible = False
                btnNO.Visible = False
            Case (enButtonType.YESNO)
                btnOK.Visible = False
                btnYES.Visible = True
                btnNO.Visible = True
            Case Else
                btnOK.Visible = True
                btnYES.Visible = False
                btnNO.Visible = False
        End Select
    End Sub

End Class

''' <summary>
''' ERR comes first, so it has the value 0, which is also the field default.
''' </summary>
Public Enum enMessageType
    ERR
    INFO
    ATTENTION
End Enum

Public Enum enButtonType
    OK
    YESNO
End Enum
End Namespace
