Imports System
Imports System.Xml.Serialization
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.WebPartPages
Imports Microsoft.SharePoint.WebControls
Imports System.Web
Imports System.Data
''' <summary>
''' Renders a SharePoint personal web part that runs a client-side scanner COM object from VBScript
''' and keeps per-user scan templates in one shared XML file on the server. On Init the whole
''' template file is read into a DataSet, and a user with no rows gets copies of the rows whose
''' user_ID is 'default'. A failed load sets m_bDataLoadFailed, which the template handlers and the
''' renderer check. Postbacks from the template list and the Add, Delete and Cancel buttons edit the
''' DataSet, rewrite the file and call SetProperties, so the selected template, folder, file name
''' and check-in flag are kept as personal properties. RenderWebPart then writes a main form, a
''' hidden template detail form and the client script, which checks the scanner on page load and
''' copies the form values onto the scanner object when a scan starts.
''' </summary>
<XmlRoot(Namespace:="ScandAll_WP2003"), System.ComponentModel.DefaultProperty("Text"), _
 ToolboxData("<{0}:WebPart1 runat=server></{0}:WebPart1>")> _
Public Class WebPart1 : Inherits WebPart

#Region "Declaration"

    Private Const _defaultText As String = ""
    Private Const _defaultBoolean As Boolean = False

    ''' <summary>
    ''' Backing field of the Text property, initialised from _defaultText.
    ''' </summary>
    Private _text      As String = _defaultText


    ''' <summary>
    ''' Holds the scan password for the current request. SetProperties fills it from the posted form
    ''' and ShowProperties copies it back into txtPassword; the Password property uses Storage.None,
    ''' so the framework does not persist it.
    ''' </summary>
    Private m_strPassword As String
    ''' <summary>
    ''' Name of the selected template, persisted per user through the Template property. An empty
    ''' value makes the list fall back to its first entry and the detail form to built-in defaults.
    ''' </summary>
    Private m_preTemplateName As String
    ''' <summary>
    ''' m_strFolder, m_strFileName and m_bCheckIn back the Folder, FileName and CheckIn personal
    ''' properties. Their values go from the form through SetProperties into SaveProperties, and
    ''' ShowProperties copies them back into the controls.
    ''' </summary>
    Private m_strFolder As String
    Private m_strFileName As String
    Private m_bCheckIn As Boolean


    ''' <summary>
    ''' Label, caption and message texts for the rendered HTML. Labels pass through
    ''' SPEncode.HtmlEncode when written, while messages given to AlertMsg go into the alert script
    ''' unchanged.
    ''' </summary>
    Private Const _loginInfo As String = "ログイン情報"
    Private Const _userName As String = "ユーザー名"
    Private Const _password As String = "パスワード"

    Private Const _fileInfo As String = "ファイル格納情報"
    Private Const _fileName As String = "ファイル名"
    Private Const _folderName As String = "フォルダ名"
    Private Const _checkIn As String = "保存時にチェックインを行う"
    Private Const _template As String = "テンプレート"

    Private Const _detail As String = "詳細..."
    Private Const _scannersetting As String = "スキャナの設定値を有効"
    Private Const _driverSelect As String = "ドライバ選択"
    Private Const _scan As String = "読取"
    Private Const _help As String = "ヘルプ"

    Private Const _templateName As String = "名称"
    Private Const _saveFormat As String = "保存形式"
    Private Const _imageType As String = "画像タイプ"
    Private Const _resolution As String = "解像度"
    Private Const _pagesize As String = "用紙サイズ"
    Private Const _direction As String = "用紙方向"
    Private Const _feedmode As String = "給紙方法"

    ''' <summary>
    ''' _info1 to _info3 are the notes rendered under the detail form, each after a red asterisk.
    ''' </summary>
    Private Const _info1 As String = "装置が対応していない場合、標準値になります。*印がついているものが、標準値になります。"
    Private Const _info2 As String = "TIFF、MULTIPAGE TIFFで、グレースケールまたはカラー読取を行うと非圧縮形式になります。 ""白黒""を選択した場合は、CCITT G4/MMR方式での圧縮になります。"
    Private Const _info3 As String = "同名のテンプレートに対して、""追加""を行うとテンプレートは更新されます。"

    Private Const _add As String = "追加"
    Private Const _delete As String = "削除"
    Private Const _cancel As String = "キャンセル"
    Private Const _back As String = "戻る"

    ''' <summary>
    ''' Items whose text ends in an asterisk are the standard values referred to by _info1.
    ''' </summary>
    Private Const _portrait As String = "縦 *"
    Private Const _landscape As String = "横"

    Private Const _black As String = "白黒 *"
    Private Const _color As String = "カラー"
    Private Const _gray As String = "グレースケール"

    ''' <summary>
    ''' The texts of _Running1, _FImage1, _FImage2_1, _FImage2_2 and _Connect_ERR are also written
    ''' as literals inside the script in RenderScript, so changing a constant here does not change
    ''' what the browser shows.
    ''' </summary>
    Private Const _Running1 As String = "Webパーツは、ScandAll21のプロセスが起動しているため動作できません。IEを再起動して、再度接続してください。"
    Private Const _Running2 As String = "ScandAll21を起動しますか。"

    Private Const _FImage1 As String = "本Webパーツを使用するにはFujitsu ScandAll21 V4.3またはそれ以降をインストールして下さい。"
    Private Const _FImage2_1 As String = "Active Xコントロールが有効になっていないかFujitsu ScandAll21 V4.3以降がインストールされていません。"
    Private Const _FImage2_2 As String = "Internet Explorer内のActiveX コントロールのスクリプトの実行を有効にしてください。"

    Private Const _Connect_ERR As String = "現在のInternet Explorerの設定では本Webパーツを使用できません。ActiveXコントロールとプラグインの実行の設定を""""有効""""に変更してください。変更に際しては、セキュリティのレベルを変更する必要があるため、システム管理者に確認ください。"
    ''' <summary>
    ''' _DataLoad_ERR replaces the whole main panel when setLoadData failed. addTemplate alerts
    ''' _InputErr when the template name is blank.
    ''' </summary>
    Private Const _DataLoad_ERR As String = "テンプレート情報が不正です。コーディネータに連絡して下さい。"
    Private Const _InputErr As String = "未入力の項目があります。全ての項目に値を入力して下さい。"

    ''' <summary>
    ''' _Server_ERR is alerted when a write of the XML file fails, and by deleteItem when the named
    ''' template is not found.
    ''' </summary>
    Private Const _Server_ERR As String = "「スキャナの設定値を有効」を選択した場合、テンプレートは保存できません。「スキャナの設定値を有効」がオフの場合は、サーバーとの接続を確認してください。"
    ''' <summary>
    ''' _Attention is alerted at the start of every add and delete. Each write saves the whole
    ''' DataSet read at Init, so changes made at the same time by another coordinator can be
    ''' overwritten.
    ''' </summary>
    Private Const _Attention As String = "同時にコーディネータ権限でアクセスしているユーザがいる場合には、更新されたテンプレート情報が、失われる可能性があります。また、[Webパーツの追加]の[参照]画面を表示した状態で、テンプレートの追加を行うとアプリケーションエラーが発生する場合があります。この場合、[Webパーツの追加] の[参照]画面を閉じて再度実行してください。"

    ''' <summary>
    ''' _DeleteMsg carries a % placeholder that replaceString fills with the template name.
    ''' </summary>
    Private Const _WriteMsg As String = "同名のテンプレートが既に存在します。上書きしますか？"
    Private Const _DeleteMsg As String = "選択したテンプレート ""%"" を削除しますか？"

    ''' <summary>
    ''' Child controls are created with the instance and configured in CreateChildControls. Their
    ''' UniqueIDs are both the keys for reading Request.Form on postback and the names the client
    ''' script looks up with document.all.
    ''' </summary>
    Protected txtUserName As New TextBox
    Protected txtPassword As New TextBox
    Protected txtFileName As New TextBox
    Protected txtFolderName As New TextBox
    Protected chkCheckIn As New CheckBox
    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach Load, SelectedIndexChanged and Command
    ''' handlers to these controls.
    ''' </summary>
    Protected WithEvents drpTemplate As New DropDownList
    ''' <summary>
    ''' txtTemplateName is the name box in the detail form; add and delete act on its posted value,
    ''' not on the list selection.
    ''' </summary>
    Protected txtTemplateName As New TextBox
    ''' <summary>
    ''' The names of these two lists are crossed against their contents. drpSaveFormat holds the
    ''' colour modes and feeds the savetype column and the scanner's PixelType. drpImageType holds
    ''' the file formats and feeds the pixeltype column and FileType.
    ''' </summary>
    Protected WithEvents drpSaveFormat As New DropDownList
    Protected WithEvents drpImageType As New DropDownList
    Protected WithEvents drpResolution As New DropDownList
    Protected WithEvents drpPageSize As New DropDownList
    Protected WithEvents drpDirection As New DropDownList
    Protected WithEvents drpFeedMode As New DropDownList
    Protected WithEvents btnAdd As New Button
    Protected WithEvents btnDelete As New Button
    Protected WithEvents btnCancel As New Button

    ''' <summary>
    ''' Holds the whole template file with every user's rows, in table Templates with columns
    ''' user_ID, name, savetype, pixeltype, resolution, papersize, orientation and papersupply.
    ''' setLoadData rebuilds it from disk on each request.
    ''' </summary>
    Private m_TemplateSet As DataSet
    ''' <summary>
    ''' Physical path of the shared template file, mapped in WebPart1_Init.
    ''' </summary>
    Private m_strXmlFile As String
    ''' <summary>
    ''' True when the current user has exactly one template. isFirstAccess or copyTemplate sets it,
    ''' and setLoadData uses it to disable the Delete button so the user keeps at least one
    ''' template.
    ''' </summary>
    Private m_bOneCount As Boolean
    ''' <summary>
    ''' Server machine name, written into the client script as the scanner object's HostName.
    ''' </summary>
    Private m_strHost As String
    Private m_strUserTag As String = ""
    ''' <summary>
    ''' Server address from LOCAL_ADDR, used to build the help page URL in the client script.
    ''' </summary>
    Private m_strServerIP As String = ""
    Private m_strURL As String
    ''' <summary>
    ''' The part of m_strUserTag after its first dot, sent to the scanner object as Workspace.
    ''' </summary>
    Private m_strWorkspace As String
    ''' <summary>
    ''' Set by WebPart1_Init from the result of setLoadData. When it is True the template handlers
    ''' do nothing and RenderWebPart shows _DataLoad_ERR in place of the main form.
    ''' </summary>
    Private m_bDataLoadFailed As Boolean
#End Region

    ' ScandAll2001 Properties(Text,Password,Template,Folder,FileName,CheckIn)

#Region "Web Part Properties"

#Region "Text Property"
    ''' <summary>
    ''' Personal storage means each user keeps their own value of this property in the part's
    ''' per-user customisation.
    ''' </summary>
    <System.ComponentModel.Category("Miscellaneous"), _
        System.ComponentModel.BrowsableAttribute(True), _
        System.ComponentModel.DefaultValue(""), _
        System.ComponentModel.DescriptionAttribute("Text Property"), _
        WebPartStorage(Storage.Personal), _
        FriendlyName("Text")> _
        Public Property Text() As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            _text = value
        End Set
    End Property
#End Region

#Region "Password Property"
    ''' <summary>
    ''' Storage.None keeps the password out of the stored web part properties, and Browsable False
    ''' keeps it off the tool pane; it lives only in m_strPassword for the request.
    ''' </summary>
    <System.ComponentModel.DescriptionAttribute("Password Property"), _
        System.ComponentModel.DefaultValue(""), _
        System.ComponentModel.Category("Miscellaneous"), _
        System.ComponentModel.BrowsableAttribute(False), _
        FriendlyName("Password"), _
        WebPartStorage(Storage.None)> _
        Public Property Password() As String
        Get
            Return m_strPassword
        End Get
        Set(ByVal value As String)
            m_strPassword = value
        End Set
    End Property
#End Region

#Region "Template Name Property"
    ''' <summary>
    ''' The selected template name, serialised as element Template and stored per user.
    ''' SetProperties writes it, and ShowProperties, updateTemplateList and drpTemplate_Load select
    ''' it in the list.
    ''' </summary>
    <System.Xml.Serialization.XmlElement("Template"), _
        FriendlyName("Template"), _
        WebPartStorage(Storage.Personal), _
        System.ComponentModel.DefaultValue(""), _
        System.ComponentModel.BrowsableAttribute(False), _
        System.ComponentModel.DescriptionAttribute("Template Property"), _
        System.ComponentModel.Category("Miscellaneous")> _
        Public Property Template() As String
        Get
            Return m_preTemplateName
        End Get
        Set(ByVal value As String)
            m_preTemplateName = value
        End Set
    End Property
#End Region

#Region "Folder Name Property"
    ''' <summary>
    ''' Target folder path, stored per user. The client folder picker writes the chosen folder into
    ''' txtFolderName, and SetProperties then saves it.
    ''' </summary>
    <WebPartStorage(Storage.Personal), _
        FriendlyName("Folder"), _
        System.ComponentModel.BrowsableAttribute(False), _
        System.ComponentModel.Category("Miscellaneous"), _
        System.ComponentModel.DefaultValue(""), _
        System.ComponentModel.DescriptionAttribute("Folder Name Property")> _
        Public Property Folder() As String
        Get
            Return m_strFolder
        End Get
        Set(ByVal value As String)
            m_strFolder = value
        End Set
    End Property
#End Region

#Region "File Name Property"
    ''' <summary>
    ''' Output file name for scans, stored per user and handed to the scanner object's FileName in
    ''' startScan_WPQ_.
    ''' </summary>
    <System.ComponentModel.Category("Miscellaneous"), _
                System.ComponentModel.BrowsableAttribute(False), _
                FriendlyName("FileName"), _
                WebPartStorage(Storage.Personal), _
                System.ComponentModel.Description("File Name Property"), _
                System.ComponentModel.DefaultValue("")> _
    Public Property FileName() As String
        Get
            Return m_strFileName
        End Get
        Set(ByVal value As String)
            m_strFileName = value
        End Set
    End Property
#End Region

#Region "CheckIn Property"
    ''' <summary>
    ''' Whether scans are checked in after saving. The checkbox posts 'on' when ticked, and
    ''' SetProperties turns that into this value.
    ''' </summary>
    <System.ComponentModel.Description("CheckIn Property"), _
                FriendlyName("CheckIn"), _
                WebPartStorage(Storage.Personal), _
                System.ComponentModel.Category("Miscellaneous"), _
                System.ComponentModel.BrowsableAttribute(False), _
                System.ComponentModel.DefaultValue(False)> _
    Public Property CheckIn() As Boolean
        Get
            Return m_bCheckIn
        End Get
        Set(ByVal value As Boolean)
            m_bCheckIn = value
        End Set
    End Property
#End Region

#End Region

    ''' <summary>
    ''' Sets a fixed ID on each child control before adding it. Those IDs fix the UniqueIDs that are
    ''' embedded in the client script and read back from Request.Form, so changing one here changes
    ''' both sides. Adding a control to Controls makes it take part in the page's events, which
    ''' fires the Load handlers that fill the lists.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        txtUserName.ID = "LogonUser"
        txtUserName.Width = Unit.Percentage(100)
        Me.Controls.Add(txtUserName)

        txtPassword.ID = "Password"
        ' In password mode the browser masks the typed characters, and ASP.NET does not render the
        ' Text of a password box back into the page.
        txtPassword.TextMode = TextBoxMode.Password
        txtPassword.Width = Unit.Percentage(100)
        Me.Controls.Add(txtPassword)

        txtFileName.ID = "FileName"
        txtFileName.Width = Unit.Percentage(100)
        Me.Controls.Add(txtFileName)

        txtFolderName.ID = "Folder"
        txtFolderName.Width = Unit.Percentage(85)
        Me.Controls.Add(txtFolderName)

        chkCheckIn.Text = _checkIn
        chkCheckIn.ID = "Checkin"
        chkCheckIn.Checked = False
        Me.Controls.Add(chkCheckIn)

        drpTemplate.ID = "selTemp"
        ' AutoPostBack submits the form as soon as another template is picked, which raises
        ' drpTemplate_SelectedIndexChanged on the server.
        drpTemplate.AutoPostBack = True
        Me.Controls.Add(drpTemplate)

        txtTemplateName.ID = "TemplateName"
        Me.Controls.Add(txtTemplateName)

        drpSaveFormat.ID = "SaveType"
        Me.Controls.Add(drpSaveFormat)

        drpImageType.ID = "PixelType"
        Me.Controls.Add(drpImageType)

        drpResolution.ID = "Resolution"
        Me.Controls.Add(drpResolution)

        drpPageSize.ID = "PaperSize"
        Me.Controls.Add(drpPageSize)

        drpDirection.ID = "Orientation"
        Me.Controls.Add(drpDirection)

        drpFeedMode.ID = "PaperSupply"
        Me.Controls.Add(drpFeedMode)

        btnAdd.Text = _add
        btnAdd.ID = "AddBtm"
        ' These buttons post back and raise Command events, handled by btnAdd_Command,
        ' btnDelete_Command and btnCancel_Command; those handlers do not inspect the command names
        ' or arguments.
        btnAdd.CommandName = "Add"
        btnAdd.CommandArgument = "Add"
        Me.Controls.Add(btnAdd)

        btnDelete.Text = _delete
        btnDelete.ID = "DeleteBtm"
        btnDelete.CommandName = "Delete"
        btnDelete.CommandArgument = "Delete"
        Me.Controls.Add(btnDelete)

        btnCancel.Text = _cancel
        btnCancel.ID = "SaveCancelBtm"
        btnCancel.CommandName = "SaveCancel"
        btnCancel.CommandArgument = "SaveCancel"
        Me.Controls.Add(btnCancel)

    End Sub

    ''' <summary>
    ''' Each option list is filled only when it is empty, so on a postback the restored items are
    ''' kept and not doubled. The values are the codes stored in the template file and handed to the
    ''' scanner object by the client script.
    ''' </summary>
    Private Sub drpDirection_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles drpDirection.Load
        If drpDirection.Items.Count = 0 Then
            drpDirection.Items.Insert(0, New ListItem(_portrait, "0"))
            drpDirection.Items.Insert(1, New ListItem(_landscape, "1"))
        End If
    End Sub

    ''' <summary>
    ''' The client script reads value 2, ADF(Duplex), as a request for two pages per scan when the
    ''' file type holds a single page.
    ''' </summary>
    Private Sub drpFeedMode_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles drpFeedMode.Load
        If drpFeedMode.Items.Count = 0 Then
            drpFeedMode.Items.Insert(0, New ListItem("Flatbed", "0"))
            drpFeedMode.Items.Insert(1, New ListItem("ADF", "1"))
            drpFeedMode.Items.Insert(2, New ListItem("ADF(Duplex)", "2"))
        End If
    End Sub

    ''' <summary>
    ''' The values are the scanner FileType codes. Codes 2 and 4 make startScan_WPQ_ request an
    ''' unlimited page count, codes 1 and 2 allow black-and-white compression, and code 4 is
    ''' switched to 6 just before the scan starts.
    ''' </summary>
    Private Sub drpImageType_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles drpImageType.Load
        If drpImageType.Items.Count = 0 Then
            drpImageType.Items.Insert(0, New ListItem("BITMAP", "0"))
            drpImageType.Items.Insert(1, New ListItem("TIFF", "1"))
            drpImageType.Items.Insert(2, New ListItem("MULTIPAGE TIFF", "2"))
            drpImageType.Items.Insert(3, New ListItem("JFIF(JPEG)", "3"))
            drpImageType.Items.Insert(4, New ListItem("Adobe PDF", "4"))
        End If
    End Sub

    ''' <summary>
    ''' The A4 item, value 1, is the default chosen by setExsitProperty.
    ''' </summary>
    Private Sub drpPageSize_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles drpPageSize.Load
        If drpPageSize.Items.Count = 0 Then
            drpPageSize.Items.Insert(0, New ListItem("A3 (297x420mm)", "0"))
            drpPageSize.Items.Insert(1, New ListItem("A4 (210x297mm) *", "1"))
            drpPageSize.Items.Insert(2, New ListItem("A5 (148x210mm)", "2"))
            drpPageSize.Items.Insert(3, New ListItem("A6 (105x148mm)", "3"))
            drpPageSize.Items.Insert(4, New ListItem("B4 (250x354mm)", "4"))
            drpPageSize.Items.Insert(5, New ListItem("B5 (182x257mm)", "5"))
            drpPageSize.Items.Insert(6, New ListItem("B6 (125x176mm)", "6"))
            drpPageSize.Items.Insert(7, New ListItem("Letter (8.5x11in)", "7"))
            drpPageSize.Items.Insert(8, New ListItem("Legal (8.5x14in)", "8"))
            drpPageSize.Items.Insert(9, New ListItem("Executive (7.25x10.5in)", "9"))
        End If
    End Sub

    ''' <summary>
    ''' Negative values mark resolutions that are sent as a custom value. startScan_WPQ_ sets
    ''' Resolution 99, with CustomResolution 100 for -1 or 150 for -1.5. Every other value is passed
    ''' straight through as Resolution, e.g. 2 for the 300 dpi item.
    ''' </summary>
    Private Sub drpResolution_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles drpResolution.Load
        If drpResolution.Items.Count = 0 Then
            drpResolution.Items.Insert(0, New ListItem("100x100 dpi", "-1"))
            drpResolution.Items.Insert(1, New ListItem("150x150 dpi", "-1.5"))
            drpResolution.Items.Insert(2, New ListItem("200x200 dpi *", "0"))
            drpResolution.Items.Insert(3, New ListItem("240x240 dpi", "1"))
            drpResolution.Items.Insert(4, New ListItem("300x300 dpi", "2"))
            drpResolution.Items.Insert(5, New ListItem("400x400 dpi", "3"))
            drpResolution.Items.Insert(6, New ListItem("500x500 dpi", "4"))
            drpResolution.Items.Insert(7, New ListItem("600x600 dpi", "5"))
            drpResolution.Items.Insert(8, New ListItem("700x700 dpi", "6"))
            drpResolution.Items.Insert(9, New ListItem("800x800 dpi", "7"))
        End If
    End Sub

    ''' <summary>
    ''' Value 2, colour, is the default chosen by setExsitProperty. Value 0 is the only mode for
    ''' which TIFF and multipage TIFF output get compressed.
    ''' </summary>
    Private Sub drpSaveFormat_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles drpSaveFormat.Load
        If drpSaveFormat.Items.Count = 0 Then
            drpSaveFormat.Items.Insert(0, New ListItem(_black, "0"))
            drpSaveFormat.Items.Insert(1, New ListItem(_gray, "1"))
            drpSaveFormat.Items.Insert(2, New ListItem(_color, "2"))
        End If
    End Sub

    ''' <summary>
    ''' Builds the whole visible part. It reselects the stored template, refreshes the detail fields
    ''' and copies the stored properties into the controls. It then writes the main panel or the
    ''' load error, the hidden detail panel and finally the client script. Script-driven buttons are
    ''' written disabled, and onload_WPQ_ enables them in the browser once the scanner object is
    ''' ready.
    ''' </summary>
    Protected Overrides Sub RenderWebPart(ByVal output As HtmlTextWriter)

        ' EnsureChildControls runs CreateChildControls if it has not run yet, so the controls used
        ' below are configured.
        Me.EnsureChildControls()

        ' bInit True keeps the list built by drpTemplate_Load and reloads the detail fields only
        ' when txtTemplateName is empty, so values an event handler has just set survive.
        updateTemplateList(True)

        ' In the main panel this value is replaced further down by the logon name without the
        ' backslash conversion; the client script reads whatever the box holds as UserID and
        ' Author.
        txtUserName.Text = m_strUserTag

        ' ShowProperties copies the stored properties into the controls before they are rendered.
        ShowProperties()

        output.AddAttribute(HtmlTextWriterAttribute.Height, "100%")
        ' ReplaceTokens turns _WPQ_ into this part's unique suffix. Ids such as TopPage_WPQ_
        ' therefore stay distinct when several instances share a page, and they match the names
        ' the script uses.
        output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("TopPage_WPQ_"))
        output.RenderBeginTag(HtmlTextWriterTag.Div)

        ' Without template data a single message replaces the main form, but the detail panel and
        ' the script below are still written.
        If m_bDataLoadFailed Then
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionBody")
            output.RenderBeginTag(HtmlTextWriterTag.Div)
            output.Write(SPEncode.HtmlEncode(_DataLoad_ERR) & vbLf)
            output.RenderEndTag() 'Div
        Else
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionHead")
            output.RenderBeginTag(HtmlTextWriterTag.Div)
            output.Write(ControlChars.Lf)
            output.Write(SPEncode.HtmlEncode(_loginInfo) & vbLf)
            output.RenderEndTag() 'Div

            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionBody")
            output.RenderBeginTag(HtmlTextWriterTag.Span)

            output.AddAttribute(HtmlTextWriterAttribute.Border, "0")
            output.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0")
            output.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0")
            output.AddAttribute(HtmlTextWriterAttribute.Style, "width:100%")
            output.RenderBeginTag(HtmlTextWriterTag.Table)

            output.RenderBeginTag(HtmlTextWriterTag.Tr)
            output.AddAttribute(HtmlTextWriterAttribute.Width, "40%")
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            output.Write(SPEncode.HtmlEncode(_userName) & vbLf)
            output.RenderEndTag() 'Td

            output.RenderBeginTag(HtmlTextWriterTag.Td)
            ' ReadOnly because the user name comes from the logon and must not be edited.
            txtUserName.Text = ReplaceTokens("_LogonUser_")
            txtUserName.ReadOnly = True
            txtUserName.RenderControl(output)
            output.RenderEndTag() 'Td
            output.RenderEndTag() 'Tr

            output.RenderBeginTag(HtmlTextWriterTag.Tr)
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            output.Write(SPEncode.HtmlEncode(_password) & vbLf)
            output.RenderEndTag() 'Td

            output.RenderBeginTag(HtmlTextWriterTag.Td)
            txtPassword.RenderControl(output)
            output.RenderEndTag() 'Td
            output.RenderEndTag() 'Tr

            output.RenderEndTag() 'Table
            output.RenderEndTag() 'Span

            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionHead")
            output.RenderBeginTag(HtmlTextWriterTag.Div)
            output.Write(SPEncode.HtmlEncode(_fileInfo) & vbLf)
            output.RenderEndTag()

            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionBody")
            output.RenderBeginTag(HtmlTextWriterTag.Span)

            output.AddAttribute(HtmlTextWriterAttribute.Border, "0")
            output.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0")
            output.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0")
            output.AddAttribute(HtmlTextWriterAttribute.Style, "width:100%")
            output.RenderBeginTag(HtmlTextWriterTag.Table)

            output.RenderBeginTag(HtmlTextWriterTag.Tr)
            output.AddAttribute(HtmlTextWriterAttribute.Width, "40%")
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            output.Write(SPEncode.HtmlEncode(_fileName) & vbLf)
            output.RenderEndTag() 'Td

            output.RenderBeginTag(HtmlTextWriterTag.Td)
            txtFileName.RenderControl(output)
            output.RenderEndTag() 'Td
            output.RenderEndTag() 'Tr

            output.RenderBeginTag(HtmlTextWriterTag.Tr)
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            output.Write(SPEncode.HtmlEncode(_folderName) & vbLf)
            output.RenderEndTag() 'Td

            output.RenderBeginTag(HtmlTextWriterTag.Td)
            txtFolderName.RenderControl(output)
            output.Write(SPEncode.HtmlEncode(" "))

            output.AddAttribute(HtmlTextWriterAttribute.Style, "width:10%")
            ' Rendered disabled; onload_WPQ_ enables it only after the scanner checks pass.
            output.AddAttribute(HtmlTextWriterAttribute.Disabled, "")
            output.AddAttribute(HtmlTextWriterAttribute.Type, "button")
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserButton")
            output.AddAttribute(HtmlTextWriterAttribute.Value, "...")
            output.AddAttribute(HtmlTextWriterAttribute.Onclick, ReplaceTokens("selectFolder_WPQ_()"))
            output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("SelFolderBtm_WPQ_"))

            output.RenderBeginTag(HtmlTextWriterTag.Input)
            output.RenderEndTag() 'Input

            output.RenderEndTag() 'Td
            output.RenderEndTag() 'Tr
            output.RenderEndTag() 'Table

            output.RenderBeginTag(HtmlTextWriterTag.Table)
            output.RenderBeginTag(HtmlTextWriterTag.Tr)
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            chkCheckIn.RenderControl(output)
            output.RenderEndTag() 'Td

            output.RenderBeginTag(HtmlTextWriterTag.Td)
            output.RenderEndTag() 'Td
            output.RenderEndTag() 'Tr
            output.RenderEndTag() 'Table

            output.RenderEndTag() 'Span

            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionHead")
            output.RenderBeginTag(HtmlTextWriterTag.Div)
            output.Write(SPEncode.HtmlEncode(_template) & vbLf)
            output.RenderEndTag()

            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionBody")
            output.RenderBeginTag(HtmlTextWriterTag.Span)

            output.AddAttribute(HtmlTextWriterAttribute.Border, "0")
            output.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0")
            output.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0")
            output.RenderBeginTag(HtmlTextWriterTag.Table)

            output.RenderBeginTag(HtmlTextWriterTag.Tr)
            output.AddAttribute(HtmlTextWriterAttribute.Width, "100%")
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            drpTemplate.RenderControl(output)
            output.RenderEndTag() 'Td

            output.RenderBeginTag(HtmlTextWriterTag.Td)

            output.Write("&nbsp;" & vbLf)

            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserTemplateLink")
            ' The vbscript: link calls showDetail_WPQ_, which hides the main panel and shows the
            ' detail panel without a postback.
            output.AddAttribute(HtmlTextWriterAttribute.Href, ReplaceTokens("vbscript:showDetail_WPQ_()"))
            output.AddAttribute(HtmlTextWriterAttribute.Title, _template)
            output.RenderBeginTag(HtmlTextWriterTag.A)
            output.Write("<font color=""red"">" & vbLf)

            output.RenderBeginTag(HtmlTextWriterTag.Nobr)
            output.Write(SPEncode.HtmlEncode(_detail) & vbLf)
            output.RenderEndTag() 'Nobr
            output.Write("</font>" & vbLf)
            output.RenderEndTag() ' A

            output.RenderEndTag() ' Td
            output.RenderEndTag() 'Tr
            output.RenderEndTag() ' Table

            output.RenderBeginTag(HtmlTextWriterTag.Br)
            output.RenderEndTag()

            output.AddAttribute(HtmlTextWriterAttribute.Border, "0")
            output.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0")
            output.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0")
            output.AddAttribute(HtmlTextWriterAttribute.Style, "PADDING-BOTTOM:6px; width:100%")
            output.RenderBeginTag(HtmlTextWriterTag.Table)


            output.RenderBeginTag(HtmlTextWriterTag.Tr)
            output.AddAttribute(HtmlTextWriterAttribute.Colspan, "2")
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserDottedline")
            output.RenderBeginTag(HtmlTextWriterTag.Td)
            output.RenderEndTag() 'Td
            output.RenderEndTag() 'Tr


            output.RenderBeginTag(HtmlTextWriterTag.Tr)
            output.AddAttribute(HtmlTextWriterAttribute.Align, "right")
            output.AddAttribute(HtmlTextWriterAttribute.Colspan, "2")
            output.AddAttribute(HtmlTextWriterAttribute.Style, "width:100%")
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserCommandArea")

            output.RenderBeginTag(HtmlTextWriterTag.Td)

            output.AddAttribute(HtmlTextWriterAttribute.Type, "button")
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserButton")
            ' The driver, scan and help buttons are plain HTML inputs with client handlers rather
            ' than server controls, so clicking them never posts back.
            output.AddAttribute(HtmlTextWriterAttribute.Onclick, ReplaceTokens("selectDriver_WPQ_()"))
            output.AddAttribute(HtmlTextWriterAttribute.Disabled, "")
            output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("DriverBtm_WPQ_"))
            output.AddAttribute(HtmlTextWriterAttribute.Value, _driverSelect)
            output.RenderBeginTag(HtmlTextWriterTag.Input)
            output.RenderEndTag() 'Input

            output.AddAttribute(HtmlTextWriterAttribute.Type, "button")
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserButton")
            output.AddAttribute(HtmlTextWriterAttribute.Onclick, ReplaceTokens("startScan_WPQ_()"))
            output.AddAttribute(HtmlTextWriterAttribute.Disabled, "")
            output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("ScanBtm_WPQ_"))
            output.AddAttribute(HtmlTextWriterAttribute.Value, _scan)
            output.RenderBeginTag(HtmlTextWriterTag.Input)
            output.RenderEndTag() 'Input

            output.AddAttribute(HtmlTextWriterAttribute.Type, "button")
            output.AddAttribute(HtmlTextWriterAttribute.Class, "UserButton")
            output.AddAttribute(HtmlTextWriterAttribute.Onclick, ReplaceTokens("openHelp_WPQ_()"))
            output.AddAttribute(HtmlTextWriterAttribute.Disabled, "")
            output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("HelpBtm1_WPQ_"))
            output.AddAttribute(HtmlTextWriterAttribute.Value, _help)
            output.RenderBeginTag(HtmlTextWriterTag.Input)
            output.RenderEndTag() 'Input

            output.RenderEndTag() 'Td
            output.RenderEndTag() 'Tr

            output.RenderEndTag() 'Table

            output.RenderEndTag() 'Span

        End If

        ' Closes TopPage_WPQ_, the div that showDetail_WPQ_ hides and BackPage_WPQ_ shows again.
        output.RenderEndTag() 'Div ###Page###

        ' The detail panel starts hidden; the client functions switch it against the main panel
        ' through style.display.
        output.AddAttribute(HtmlTextWriterAttribute.Class, "UserDetailProperty")
        output.AddAttribute(HtmlTextWriterAttribute.Style, "display:none; height:100%")
        output.AddAttribute(HtmlTextWriterAttribute.Height, "100%")
        output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("DetailPage_WPQ_"))
        output.RenderBeginTag(HtmlTextWriterTag.Div)

        output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionTitle")
        output.AddAttribute(HtmlTextWriterAttribute.Style, "display:inline")
        output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("EditTitle_WPQ_"))
        output.RenderBeginTag(HtmlTextWriterTag.Div)
        output.Write(SPEncode.HtmlEncode(_template) & vbLf)
        output.RenderEndTag()

        output.AddAttribute(HtmlTextWriterAttribute.Class, "UserSectionBody")
        output.RenderBeginTag(HtmlTextWriterTag.Span)

        output.AddAttribute(HtmlTextWriterAttribute.Border, "0")
        output.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0")
        output.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0")
        output.AddAttribute(HtmlTextWriterAttribute.Style, "width:100%")
        output.RenderBeginTag(HtmlTextWriterTag.Table)

        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.AddAttribute(HtmlTextWriterAttribute.Width, "20%")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        output.Write(SPEncode.HtmlEncode(_templateName) & vbLf)
        output.RenderEndTag() 'Td
        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        txtTemplateName.RenderControl(output)
        output.RenderEndTag() 'Td
        output.RenderEndTag() 'Tr

        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        output.Write(SPEncode.HtmlEncode(_saveFormat) & vbLf)
        output.RenderEndTag() ' Td
        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        ' The save-format row shows drpImageType and the image-type row shows drpSaveFormat.
        ' Because the two control names are crossed, each row still matches its label.
        drpImageType.RenderControl(output)
        output.RenderEndTag() 'Td
        output.RenderEndTag() 'Tr

        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        output.Write(SPEncode.HtmlEncode(_imageType) & vbLf)
        output.RenderEndTag() ' Td
        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        drpSaveFormat.RenderControl(output)
        output.RenderEndTag() 'Td
        output.RenderEndTag() 'Tr

        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        output.Write(SPEncode.HtmlEncode(_resolution) & vbLf)
        output.RenderEndTag() 'Td
        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        drpResolution.RenderControl(output)
        output.RenderEndTag() 'Td
        output.RenderEndTag() 'Tr

        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        output.Write(SPEncode.HtmlEncode(_pagesize) & vbLf)
        output.RenderEndTag() 'Td
        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        drpPageSize.RenderControl(output)
        output.RenderEndTag() 'Td
        output.RenderEndTag() 'Tr

        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        output.Write(SPEncode.HtmlEncode(_direction) & vbLf)
        output.RenderEndTag() 'Td
        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        drpDirection.RenderControl(output)
        output.RenderEndTag() 'Td
        output.RenderEndTag() 'Tr

        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        output.Write(SPEncode.HtmlEncode(_feedmode) & vbLf)
        output.RenderEndTag() 'Td
        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        drpFeedMode.RenderControl(output)
        output.RenderEndTag() 'Td
        output.RenderEndTag() 'Tr

        output.RenderEndTag() 'Table

        output.RenderBeginTag(HtmlTextWriterTag.Br)
        output.RenderEndTag()

        output.AddAttribute("color", "red")
        output.RenderBeginTag(HtmlTextWriterTag.Font)
        output.Write(SPEncode.HtmlEncode("*") & vbLf)
        output.RenderEndTag() 'Font
        output.Write(SPEncode.HtmlEncode(_info1) & vbLf)
        output.RenderBeginTag(HtmlTextWriterTag.Br)
        output.RenderEndTag()

        output.AddAttribute("color", "red")
        output.RenderBeginTag(HtmlTextWriterTag.Font)
        output.Write(SPEncode.HtmlEncode("*") & vbLf)
        output.RenderEndTag() 'Font
        output.Write(SPEncode.HtmlEncode(_info2) & vbLf)
        output.RenderBeginTag(HtmlTextWriterTag.Br)
        output.RenderEndTag()

        output.AddAttribute("color", "red")
        output.RenderBeginTag(HtmlTextWriterTag.Font)
        output.Write(SPEncode.HtmlEncode("*") & vbLf)
        output.RenderEndTag() 'Font
        output.Write(SPEncode.HtmlEncode(_info3) & vbLf)
        output.RenderBeginTag(HtmlTextWriterTag.Br)
        output.RenderEndTag()

        output.AddAttribute(HtmlTextWriterAttribute.Border, "0")
        output.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0")
        output.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0")
        output.AddAttribute(HtmlTextWriterAttribute.Style, "PADDING-BOTTOM:6px; width:100%")
        output.RenderBeginTag(HtmlTextWriterTag.Table)

        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.AddAttribute(HtmlTextWriterAttribute.Colspan, "2")
        output.AddAttribute(HtmlTextWriterAttribute.Class, "UserDottedline")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        output.RenderEndTag() 'Td
        output.RenderEndTag() 'Tr

        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.AddAttribute(HtmlTextWriterAttribute.Align, "right")
        output.AddAttribute(HtmlTextWriterAttribute.Colspan, "2")
        output.AddAttribute(HtmlTextWriterAttribute.Style, "width:100%")
        output.AddAttribute(HtmlTextWriterAttribute.Class, "UserCommandArea")
        output.RenderBeginTag(HtmlTextWriterTag.Td)

        ' Add, Delete and Cancel are server buttons, so, unlike the help input beside them, they
        ' submit the form.
        btnAdd.RenderControl(output)

        btnDelete.RenderControl(output)

        btnCancel.RenderControl(output)

        output.AddAttribute(HtmlTextWriterAttribute.Type, "button")
        output.AddAttribute(HtmlTextWriterAttribute.Class, "UserButton")
        output.AddAttribute(HtmlTextWriterAttribute.Onclick, ReplaceTokens("openHelp_WPQ_()"))
        output.AddAttribute(HtmlTextWriterAttribute.Disabled, "")
        output.AddAttribute(HtmlTextWriterAttribute.Id, ReplaceTokens("HelpBtm2_WPQ_"))
        output.AddAttribute(HtmlTextWriterAttribute.Value, _help)
        output.RenderBeginTag(HtmlTextWriterTag.Input)
        output.RenderEndTag() 'Input


        output.RenderEndTag() 'Td
        output.RenderEndTag() 'Tr


        output.RenderEndTag() 'Table

        output.RenderEndTag() 'Span
        output.RenderEndTag() 'Div

        ' The script comes after the markup, so its top-level error branch can already reach
        ' TopPage_WPQ_.
        RenderScript(output)
    End Sub

    ''' <summary>
    ''' Emits one VBScript block. When parsed, it registers onload_WPQ_ and onunload_WPQ_ with WPSC
    ''' and replaces the main panel with a settings message if registration reports an error.
    ''' onload_WPQ_ creates WScript.Shell, and testFImage_WPQ_ requires an installation registry
    ''' value while checkRunning_WPQ_ refuses when a Running value equals 1. On success it creates
    ''' and initialises the scanner object and enables the buttons; on failure it disables them.
    ''' Both help buttons are enabled in every case. onunload_WPQ_ calls CleanMutex, releases the
    ''' object and calls varPart_WPQ_.Save.
    ''' </summary>
    Private Sub RenderScript(ByVal output As HtmlTextWriter)
        ' startScan_WPQ_ copies the form into the scanner object and calls ScanToSPS. ScanCount is
        ' -1 for FileType 2 or 4, otherwise 2 when the feed value is 2 and 1 in other cases, e.g.
        ' TIFF with ADF(Duplex) gives 2. CompressionType is 4 only for FileType 1 or 2 with
        ' PixelType 0, else 0. FileType 4 becomes 6 after these checks. The driver, folder and
        ' scan subs disable the three buttons and schedule ResetBt 1 ms after their object call
        ' returns.
        Dim strScript As String
        strScript = "" & _
            "<SCRIPT LANGUAGE=VBScript>" & vbLf & _
            "Dim m_bIsProcess " & vbLf & _
            "Dim m_strHelpPath" & vbLf & _
            "Dim m_objShell_WPQ_" & vbLf & _
            "Dim m_objFImage_WPQ_" & vbLf & _
            "WPSC.RegisterForEvent ""urn:schemas-microsoft-com:dhtml"", ""onload"", GetRef(""onload_WPQ_"")" & vbLf & _
            "If Err Then" & vbLf & _
            "   TopPage_WPQ_.outerHTML = ""<span class=""""UserSectionBody"""">現在のInternet Explorerの設定では本Webパーツを使用できません。ActiveXコントロールとプラグインの実行の設定を""""有効""""に変更してください。変更に際しては、セキュリティのレベルを変更する必要があるため、システム管理者に確認ください。</span>""" & vbLf & _
            "   Err.Clear" & vbLf & _
            "End If" & vbLf & _
            "WPSC.RegisterForEvent ""urn:schemas-microsoft-com:dhtml"", ""onbeforeunload"", GetRef(""onunload_WPQ_"")" & vbLf & _
            "If Err Then" & vbLf & _
            "   TopPage_WPQ_.outerHTML = ""<span class=""""UserSectionBody"""">現在のInternet Explorerの設定では本Webパーツを使用できません。ActiveXコントロールとプラグインの実行の設定を""""有効""""に変更してください。変更に際しては、セキュリティのレベルを変更する必要があるため、システム管理者に確認ください。</span>""" & vbLf & _
            "   Err.Clear" & vbLf & _
            "End If" & vbLf & _
            "'MsgBox ""Init Finished"", vbCritical, ""ScandAll21""" & vbLf & vbLf & _
            "Function showDetail_WPQ_( )" & vbLf & _
            "   TopPage_WPQ_.style.display=""none""" & vbLf & _
            "   DetailPage_WPQ_.style.display=""inline""" & vbLf & _
            "End Function" & vbLf & vbLf & _
            "Function onload_WPQ_()" & vbLf & _
            "   Dim bResult" & vbLf & _
            "   m_bIsProcess = 0" & vbLf & _
            "   Set m_objShell_WPQ_ = CreateObject(""WScript.Shell"")" & vbLf & _
            "   If IsObject(m_objShell_WPQ_) Then" & vbLf & _
            "       bResult = testFImage_WPQ_()" & vbLf & _
            "   Else" & vbLf & _
            "       Dim strMsg" & vbLf & _
            "       strMsg = ""Active Xコントロールが有効になっていないかFujitsu ScandAll21 V4.3以降がインストールされていません。"" & VbCrLf & ""Internet Explorer内のActiveX コントロールのスクリプトの実行を有効にしてください。""" & vbLf & _
            "       MsgBox strMsg, vbCritical,""ScandAll21""" & vbLf & _
            "       bResult = false" & vbLf & _
            "   End If" & vbLf & _
            "   setTimeout ""SetCursorToDefault()"", 10000" & vbLf & _
            "   document.body.style.cursor = ""wait""" & vbLf & vbLf & _
            "   If bResult = true Then" & vbLf & _
            "       If Not IsObject(m_objFImage_WPQ_) Then" & vbLf & _
            "            Set m_objFImage_WPQ_ = CreateObject(""FImage.Document"")" & vbLf & _
            "       End If" & vbLf & _
            "       If IsObject(m_objFImage_WPQ_) Then" & vbLf & _
            "           m_objFImage_WPQ_.Initialize()" & vbLf & _
            "           m_objFImage_WPQ_.ShowSourceUI = False" & vbLf & _
            "           m_objFImage_WPQ_.ShowErrorMessage = True" & vbLf & vbLf & _
            "           document.all(""SelFolderBtm_WPQ_"").disabled = ""false""" & vbLf & _
            "           document.all(""ScanBtm_WPQ_"").disabled = ""false""" & vbLf & _
            "           document.all(""DriverBtm_WPQ_"").disabled = ""false""" & vbLf & vbLf & _
            "           m_objFImage_WPQ_.HostName = """ & m_strHost & """" & vbLf & _
            "           m_objFImage_WPQ_.Workspace = """ & m_strWorkspace & """" & vbLf & _
            "           m_objFImage_WPQ_.UserID = document.all(""" & txtUserName.UniqueID & """).value" & vbLf & _
            "           m_objFImage_WPQ_.SourceCurrentScan = False" & vbLf & _
            "       Else" & vbLf & _
            "           If IsObject(m_objShell_WPQ_) Then" & vbLf & _
            "               strMsg = ""Active Xコントロールが有効になっていないかFujitsu ScandAll21 V4.3以降がインストールされていません。"" & VbCrLf & ""Internet Explorer内のActiveX コントロールのスクリプトの実行を有効にしてください。""" & vbLf & _
            "               MsgBox strMsg, vbCritical,""ScandAll21""" & vbLf & _
            "           End If" & vbLf & _
            "           bResult = false" & vbLf & _
            "       End If" & vbLf & _
            "   End If" & vbLf & _
            "   document.body.style.cursor = ""default""" & vbLf & _
            "" & vbLf & _
            "   If bResult = false Then" & vbLf & _
            "       document.all(""SelFolderBtm_WPQ_"").disabled = ""true""" & vbLf & _
            "       document.all(""ScanBtm_WPQ_"").disabled = ""true""" & vbLf & _
            "       document.all(""DriverBtm_WPQ_"").disabled = ""true""" & vbLf & _
            "   End If" & vbLf & _
            "   document.all(""HelpBtm1_WPQ_"").disabled = ""false""" & vbLf & _
            "   document.all(""HelpBtm2_WPQ_"").disabled = ""false""" & vbLf & _
            "   'MsgBox ""onload Finished"", vbCritical, ""ScandAll21""" & vbLf & _
            "" & vbLf & _
            "End Function" & vbLf & _
            "" & vbLf & _
            "Function SetCursorToDefault()" & vbLf & _
            "   document.body.style.cursor = ""default""" & vbLf & _
            "End Function" & vbLf & _
            "" & vbLf & _
            "Function onunload_WPQ_()" & vbLf & _
            "   If Not IsEmpty(m_objFImage_WPQ_) Then" & vbLf & _
            "       If Not m_objFImage_WPQ_ Is Nothing Then" & vbLf & _
            "           m_objFImage_WPQ_.CleanMutex()" & vbLf & _
            "           Set m_objFImage_WPQ_ = Nothing" & vbLf & _
            "       End If" & vbLf & _
            "   End If" & vbLf & _
            "   Set m_objShell_WPQ_ = Nothing" & vbLf & _
            "   varPart_WPQ_.Save false, NULL" & vbLf & _
            "   'MsgBox ""onunload Finished"", vbCritical, ""ScandAll21""" & vbLf & _
            "End Function" & vbLf & _
            "" & vbLf & _
            "Function checkRunning_WPQ_()" & vbLf & _
            "" & vbLf & _
            "   Dim bResult, nAns, strMsg" & vbLf & _
            "   On Error Resume Next" & vbLf & _
            "   nAns = m_objShell_WPQ_.RegRead(""HKEY_CURRENT_USER\SOFTWARE\Fujitsu\ScandAll 21\Running"")" & vbLf & _
            "   If Err Then" & vbLf & _
            "       bResult = true" & vbLf & _
            "       Err.Clear" & vbLf & _
            "   Else" & vbLf & _
            "       If nAns = 1 Then" & vbLf & _
            "           'strMsg = ""Webパーツは、ScandAll21のプロセスが起動しているため動作できません。IEを再起動して、再度接続してください。"" & VbCrLf & ""ScandAll21を起動しますか。""" & vbLf & _
            "           strMsg = ""Webパーツは、ScandAll21のプロセスが起動しているため動作できません。IEを再起動して、再度接続してください。""" & vbLf & _
            "           'If MsgBox( strMsg, vbQuestion + vbDefaultButton2 + vbYesNo, ""ScandAll21"") = vbYes Then" & vbLf & _
            "           '    bResult = true" & vbLf & _
            "           'Else" & vbLf & _
            "           '    bResult = false" & vbLf & _
            "           'End If" & vbLf & _
            "           MsgBox strMsg, vbQuestion + vbDefaultButton1 + vbOKOnly, ""ScandAll21"" " & vbLf & _
            "           bResult = false" & vbLf & _
            "       Else" & vbLf & _
            "           bResult = true" & vbLf & _
            "       End If" & vbLf & _
            "   End If" & vbLf & _
            "   checkRunning_WPQ_ = bResult" & vbLf & _
            "" & vbLf & _
            "End Function" & vbLf & _
            "" & vbLf & _
            "Function openHelp_WPQ_()" & vbLf & _
            "   'Dim currentLocale " & vbLf & _
            "   'm_strHelpPath = ""http:\\" & m_strServerIP & "\wpresources\ScandAll\""" & vbLf & _
            "   'currentLocale = GetLocale " & vbLf & _
            "   'MsgBox currentLocale " & vbLf & _
            "   'Select Case currentLocale " & vbLf & _
            "   '     Case 2052  " & vbLf & _
            "   '         m_strHelpPath = m_strHelpPath + ""ch\""" & vbLf & _
            "   '     Case 1041  " & vbLf & _
            "   '         m_strHelpPath = m_strHelpPath + ""jp\""" & vbLf & _
            "   '     Case Else  " & vbLf & _
            "   '         m_strHelpPath = m_strHelpPath + ""en\""" & vbLf & _
            "   'End Select  " & vbLf & _
            "   'm_strHelpPath = m_strHelpPath + ""S2KSPSHELP.htm """ & vbLf & _
            "   m_strHelpPath = ""http:\\" & m_strServerIP & "\wpresources\ScandAll\S2KSPSHELP.htm""" & vbLf & _
            "   'MsgBox m_strHelpPath " & vbLf & _
            "   'If m_strHelpPath = """" Then" & vbLf & _
            "   '    Dim strMsg" & vbLf & _
            "   '    strMsg = ""Active Xコントロールが有効になっていないかFujitsu ScandAll21 V4.3以降がインストールされていません。"" & VbCrLf & ""Internet Explorer内のActiveX コントロールのスクリプトの実行を有効にしてください。""" & vbLf & _
            "   '    MsgBox strMsg, vbCritical,""ScandAll21""" & vbLf & _
            "   'Else" & vbLf & _
            "   window.Open m_strHelpPath, ""ScandAll21Help""" & vbLf & _
            "   'End If" & vbLf & _
            "End Function" & vbLf & _
            "" & vbLf & _
            "Function GetHelpPath_WPQ_()" & vbLf & _
            "   On Error Resume Next" & vbLf & _
            "   m_strHelpPath = m_objShell_WPQ_.RegRead(""HKEY_LOCAL_MACHINE\SOFTWARE\Fujitsu\ScandAll 21\WebPartsHelp"")" & vbLf & _
            "End Function" & vbLf & _
            "" & vbLf & _
            "Function testFImage_WPQ_()" & vbLf & _
            "   Dim bResult, strMsg" & vbLf & _
            "   On Error Resume Next" & vbLf & _
            "" & vbLf & _
            "   m_objShell_WPQ_.RegRead ""HKEY_LOCAL_MACHINE\SOFTWARE\Fujitsu\ScandAll 21\Installation Directory""" & vbLf & _
            "   If Err Then" & vbLf & _
            "       strMsg = ""本Webパーツを使用するにはFujitsu ScandAll21 V4.3またはそれ以降をインストールして下さい。""" & vbLf & _
            "       MsgBox strMsg, vbExclamation, ""ScandAll21""" & vbLf & _
            "       bResult = false" & vbLf & _
            "       Err.Clear" & vbLf & _
            "   Else" & vbLf & _
            "       'GetHelpPath_WPQ_()" & vbLf & _
            "       bResult = checkRunning_WPQ_()" & vbLf & _
            "   End If" & vbLf & _
            "   testFImage_WPQ_ = bResult" & vbLf & _
            "" & vbLf & _
            "End Function" & vbLf & vbLf & _
            "Sub selectDriver_WPQ_()" & vbLf & _
            "   document.all(""DriverBtm_WPQ_"").disabled = ""true"" " & vbLf & _
            "   document.all(""SelFolderBtm_WPQ_"").disabled = ""true"" " & vbLf & _
            "   document.all(""ScanBtm_WPQ_"").disabled = ""true"" " & vbLf & _
            "   m_objFImage_WPQ_.SelectSource" & vbLf & _
            "   setTimeout ""ResetBt()"", 1" & vbLf & _
            "End Sub" & vbLf & _
            "Function ResetBt()" & vbLf & _
            "        document.all(""DriverBtm_WPQ_"").disabled = ""false""" & vbLf & _
            "        document.all(""SelFolderBtm_WPQ_"").disabled = ""false""" & vbLf & _
            "        document.all(""ScanBtm_WPQ_"").disabled = ""false""" & vbLf & _
            "End Function" & vbLf & _
            "" & vbLf & _
            "Sub  selectFolder_WPQ_()" & vbLf & _
            "   Dim nAns, strMsg" & vbLf & _
            "   document.all(""DriverBtm_WPQ_"").disabled = ""true"" " & vbLf & _
            "   document.all(""SelFolderBtm_WPQ_"").disabled = ""true"" " & vbLf & _
            "   document.all(""ScanBtm_WPQ_"").disabled = ""true"" " & vbLf & _
            "   m_objFImage_WPQ_.Password = document.all(""" & txtPassword.UniqueID & """).value" & vbLf & _
            "   nAns = m_objFImage_WPQ_.SelectDocumentsFolder" & vbLf & _
            "   If nAns = 0 Then" & vbLf & _
            "       document.all(""" & txtFolderName.UniqueID & """).value = m_objFImage_WPQ_.DocumentsFolder" & vbLf & _
            "   End If" & vbLf & _
            "   setTimeout ""ResetBt()"", 1" & vbLf & _
            "End Sub " & vbLf & _
            "" & vbLf & _
            "Sub startScan_WPQ_" & vbLf & _
            "   document.all(""DriverBtm_WPQ_"").disabled = ""true"" " & vbLf & _
            "   document.all(""SelFolderBtm_WPQ_"").disabled = ""true"" " & vbLf & _
            "   document.all(""ScanBtm_WPQ_"").disabled = ""true"" " & vbLf & _
            "   m_objFImage_WPQ_.Password = document.all(""" & txtPassword.UniqueID & """).value" & vbLf & _
            "   m_objFImage_WPQ_.DocumentsFolder = document.all(""" & txtFolderName.UniqueID & """).value" & vbLf & _
            "   m_objFImage_WPQ_.FileType = document.all(""" & drpImageType.UniqueID & """).value" & vbLf & _
            "   'MsgBox cstr(""FileType:"" & m_objFImage_WPQ_.FileType), vbExclamation, ""ScandAll21""" & vbLf & _
            "   If m_objFImage_WPQ_.FileType = 2 Or m_objFImage_WPQ_.FileType = 4 Then" & vbLf & _
            "       m_objFImage_WPQ_.ScanCount = -1" & vbLf & _
            "   Else" & vbLf & _
            "       If document.all(""" & drpFeedMode.UniqueID & """).value = 2 Then" & vbLf & _
            "           m_objFImage_WPQ_.ScanCount = 2" & vbLf & _
            "       Else" & vbLf & _
            "           m_objFImage_WPQ_.ScanCount = 1" & vbLf & _
            "       End If" & vbLf & _
            "   End If" & vbLf & _
            "   m_objFImage_WPQ_.FileName =document.all(""" & txtFileName.UniqueID & """).value" & vbLf & _
            "   'MsgBox cstr(""FileName:"" & m_objFImage_WPQ_.FileName), vbExclamation, ""ScandAll21""" & vbLf & _
            "   m_objFImage_WPQ_.PaperSize = document.all(""" & drpPageSize.UniqueID & """).value" & vbLf & _
            "   'MsgBox cstr(""PaperSize:"" & m_objFImage_WPQ_.PaperSize), vbExclamation, ""ScandAll21""" & vbLf & _
            "   m_objFImage_WPQ_.PaperSupply = document.all(""" & drpFeedMode.UniqueID & """).value" & vbLf & _
            "   'MsgBox cstr(""PaperSupply:"" & m_objFImage_WPQ_.PaperSupply), vbExclamation, ""ScandAll21""" & vbLf & _
            "   Dim Reso" & vbLf & _
            "   Reso = CDbl(document.all(""" & drpResolution.UniqueID & """).value)" & vbLf & _
            "   If Reso < 0 Then" & vbLf & _
            "       m_objFImage_WPQ_.Resolution = 99" & vbLf & _
            "       If Reso = ""-1"" Then" & vbLf & _
            "           m_objFImage_WPQ_.CustomResolution = 100" & vbLf & _
            "       ElseIf Reso = ""-1.5"" Then" & vbLf & _
            "           m_objFImage_WPQ_.CustomResolution = 150" & vbLf & _
            "       End If" & vbLf & _
            "       'MsgBox cstr(""Resolution:"" & m_objFImage_WPQ_.CustomResolution), vbExclamation, ""ScandAll21""" & vbLf & _
            "   Else" & vbLf & _
            "       m_objFImage_WPQ_.Resolution = Reso" & vbLf & _
            "       'MsgBox cstr(""Resolution:"" & m_objFImage_WPQ_.Resolution), vbExclamation, ""ScandAll21""" & vbLf & _
            "   End If" & vbLf & _
            "   m_objFImage_WPQ_.Orientation = document.all(""" & drpDirection.UniqueID & """).value" & vbLf & _
            "   'MsgBox cstr(""Orientation:"" & m_objFImage_WPQ_.Orientation), vbExclamation, ""ScandAll21""" & vbLf & _
            "   m_objFImage_WPQ_.PixelType = document.all(""" & drpSaveFormat.UniqueID & """).value" & vbLf & _
            "   'MsgBox cstr(""PixelType:"" & m_objFImage_WPQ_.PixelType), vbExclamation, ""ScandAll21""" & vbLf & _
            "   " & vbLf & _
            "   If m_objFImage_WPQ_.FileType = 1 Or m_objFImage_WPQ_.FileType = 2 Then" & vbLf & _
            vbTab & "    If m_objFImage_WPQ_.PixelType = 0 Then" & vbLf & _
            "           m_objFImage_WPQ_.CompressionType = 4" & vbLf & _
            "       Else" & vbLf & _
            "           m_objFImage_WPQ_.CompressionType = 0" & vbLf & _
            "       End If" & vbLf & _
            "   Else" & vbLf & _
            "       m_objFImage_WPQ_.CompressionType = 0" & vbLf & _
            "   End If" & vbLf & _
            "" & vbLf & _
            "   m_objFImage_WPQ_.Author = document.all(""" & txtUserName.UniqueID & """).value" & vbLf & _
            "   m_objFimage_WPQ_.DocumentTitle = """"" & vbLf & _
            "   m_objFimage_WPQ_.Description = """"" & vbLf & _
            "   m_objFimage_WPQ_.KeyWords = """"" & vbLf & _
            "   m_objFimage_WPQ_.CheckinComment = """"" & vbLf & _
            "" & vbLf & _
            "   If document.all(""" & chkCheckIn.UniqueID & """).checked Then" & vbLf & _
            "       m_objFImage_WPQ_.Checkin = True" & vbLf & _
            "   Else" & vbLf & _
            vbTab & vbTab & "m_objFImage_WPQ_.Checkin = False" & vbLf & _
            "   End If" & vbLf & _
            "" & vbLf & _
            vbTab & "m_objFImage_WPQ_.SourceCurrentScan = False" & vbLf & _
            "   'MsgBox cstr(""SourceCurrentScan:"" & m_objFImage_WPQ_.SourceCurrentScan), vbExclamation, ""ScandAll21""" & vbLf & _
            "   If m_objFImage_WPQ_.FileType = 4 then" & vbLf & _
            "       m_objFImage_WPQ_.FileType = 6" & vbLf & _
            "   End if" & vbLf & _
            "" & vbLf & _
            "   m_objFImage_WPQ_.ScanToSPS()" & vbTab & vbLf & _
            "" & vbLf & _
            "   setTimeout ""ResetBt()"", 1" & vbLf & _
            "End Sub" & vbLf & _
            "" & vbLf & _
            "Function BackPage_WPQ_()" & vbLf & _
            "   TopPage_WPQ_.style.display=""inline""" & vbLf & _
            "   DetailPage_WPQ_.style.display=""none""" & vbLf & _
            "End Function" & vbLf & _
            "" & vbLf & _
            "</SCRIPT>" & vbLf

        ' Host name, workspace, server address and control UniqueIDs are joined into the script as
        ' literals before ReplaceTokens runs. ReplaceTokens also rewrites _WPQ_ inside string
        ' literals such as document.all("ScanBtm_WPQ_"), so they match the rendered ids. Names
        ' without the token, such as ResetBt, SetCursorToDefault, m_bIsProcess and m_strHelpPath,
        ' are shared by the whole page.
        output.Write(ReplaceTokens(strScript))

    End Sub

    Private Function changeMark(ByVal preUserName As Object) As String

        Dim nPos As Integer
        Dim strUserName As String

        nPos = InStr(preUserName, "\")
        If nPos > 0 Then
            strUserName = Left(preUserName, nPos - 1) & "." & Right(preUserName, Len(preUserName) - nPos)
        Else
            strUserName = preUserName
        End If

        Return strUserName

    End Function

    ''' <summary>
    ''' Returns True when the table has no row for this user, meaning copyTemplate must seed the
    ''' user's templates. Otherwise it records in m_bOneCount whether the user has exactly one
    ''' template and returns False.
    ''' </summary>
    Private Function isFirstAccess() As Boolean

        Dim rows() As DataRow

        'search has been connected or not
        rows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & m_strUserTag & "'")

        If rows.Length = 0 Then
            'First Use
            Return True
        Else
            If rows.Length >= 1 Then

                If rows.Length = 1 Then
                    m_bOneCount = True
                Else
                    m_bOneCount = False
                End If

                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Seeds the current user by copying each row whose user_ID is 'default', with user_ID replaced
    ''' by this user's tag, then saves the file. It returns False with nothing changed when there
    ''' are no default rows. It sets m_bOneCount from the number of default rows, which equals the
    ''' user's count after the copy.
    ''' </summary>
    Private Function copyTemplate() As Boolean

        Dim rows() As DataRow
        Dim row As DataRow
        Dim i As Integer

        rows = m_TemplateSet.Tables("Templates").Select("user_ID = 'default'")

        If rows.Length > 0 Then
            ' Assigning to the function name sets the return value, so reaching the end after a
            ' successful write returns True.
            copyTemplate = True

            If rows.Length = 1 Then
                m_bOneCount = True
            Else
                m_bOneCount = False
            End If

        Else
            copyTemplate = False
            Exit Function
        End If

        ' Copies the template columns one by one, e.g. two default rows give this user two new
        ' rows with the same names and settings.
        For i = 0 To rows.Length - 1

            row = m_TemplateSet.Tables("Templates").NewRow

            row("user_ID") = m_strUserTag
            row("name") = rows(i).Item("name")
            row("savetype") = rows(i).Item("savetype")
            row("pixeltype") = rows(i).Item("pixeltype")
            row("resolution") = rows(i).Item("resolution")
            row("papersize") = rows(i).Item("papersize")
            row("orientation") = rows(i).Item("orientation")
            row("papersupply") = rows(i).Item("papersupply")

            m_TemplateSet.Tables("Templates").Rows.Add(row)

        Next i

        ' From here on errors are collected in Err instead of thrown, so a failed save is reported
        ' by the check below rather than by setLoadData's handler.
        On Error Resume Next
        Err.Clear()

        ' AcceptChanges marks the copied rows as unchanged before saving. WriteXml with
        ' WriteSchema stores the schema with the data, which ReadXml with ReadSchema reads back on
        ' the next request.
        m_TemplateSet.Tables("Templates").AcceptChanges()

        m_TemplateSet.WriteXml(m_strXmlFile, XmlWriteMode.WriteSchema)

        If (Err.Number <> 0) Then
            Err.Clear()
            ' On failure the copied rows exist only in memory for this request, so the next
            ' request finds no rows for the user and seeds them again.
            AlertMsg(_Server_ERR)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Takes the text after the first dot of m_strUserTag, so corp.user1 gives user1. With no dot,
    ''' InStr returns 0 and the whole tag is kept.
    ''' </summary>
    Private Sub setWorkspaceName()
        ''''''ログインしているユーザーのWorkspace名を決定''''''
        Dim nPos As Integer = 0

        nPos = InStr(1, m_strUserTag, ".", vbTextCompare)

        m_strWorkspace = Right(m_strUserTag, Len(m_strUserTag) - nPos)
    End Sub

    ''' <summary>
    ''' Reads the template file into a fresh DataSet and seeds the user on first access. It disables
    ''' Delete when only one template exists, then records the host, the site URL and the workspace.
    ''' Any error not handled inside a called method jumps to ErrorHandler and returns False, which
    ''' WebPart1_Init turns into m_bDataLoadFailed.
    ''' </summary>
    Private Function setLoadData() As Boolean

        m_TemplateSet = New DataSet

        On Error GoTo ErrorHandler

        m_TemplateSet.ReadXml(m_strXmlFile, XmlReadMode.ReadSchema)

        If isFirstAccess() Then
            If Not copyTemplate() Then
                Return False
            Else
                If m_bOneCount Then
                    btnDelete.Enabled = False
                End If

            End If
        Else
            If m_bOneCount Then
                btnDelete.Enabled = False
            End If
        End If

        m_strHost = Page.Server.MachineName()

        ' SPControl.GetContextSite gives the SharePoint site of the current request, and its URL
        ' is kept in m_strURL.
        m_strURL = SPControl.GetContextSite(Context).Url

        setWorkspaceName()

        Return True

ErrorHandler:
        Return False
    End Function

    ''' <summary>
    ''' Fills the detail form from this user's template of the given name. A blank or unknown name
    ''' gives built-in defaults: colour mode 2, file type 0, resolution code 0 (200 dpi), paper 1
    ''' (A4), orientation 0 and feed 1 (ADF). SelectedValue receives the values as strings, so each
    ''' must match an item value in the lists filled by the Load handlers.
    ''' </summary>
    Private Sub setExsitProperty(ByVal selectTemplate As String)

        Dim row As DataRow
        Dim rows() As DataRow

        If selectTemplate = "" Then
            txtTemplateName.Text = ""
            drpSaveFormat.SelectedValue = 2
            drpImageType.SelectedValue = 0

            ''''20030304 ADD
            drpResolution.SelectedValue = 0

            drpPageSize.SelectedValue = 1
            drpDirection.SelectedValue = 0
            drpFeedMode.SelectedValue = 1
        Else

            ' Single quotes in the name are doubled so that the name can sit inside the
            ' DataTable.Select filter; the first match is used.
            rows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & m_strUserTag & "' AND name = '" & Replace(selectTemplate, "'", "''") & "'")

            If rows.Length > 0 Then

                row = rows(0)

                txtTemplateName.Text = row.Item("name")
                drpSaveFormat.SelectedValue = row.Item("savetype")
                drpImageType.SelectedValue = row.Item("pixeltype")

                ''''20030304 ADD
                drpResolution.SelectedValue = row.Item("resolution")

                drpPageSize.SelectedValue = row.Item("papersize")
                drpDirection.SelectedValue = row.Item("orientation")
                drpFeedMode.SelectedValue = row.Item("papersupply")

            Else

                txtTemplateName.Text = ""
                drpSaveFormat.SelectedValue = 2
                drpImageType.SelectedValue = 0

                ''''20030304 ADD
                drpResolution.SelectedValue = 0

                drpPageSize.SelectedValue = 1
                drpDirection.SelectedValue = 0
                drpFeedMode.SelectedValue = 1

            End If

        End If

    End Sub

    ''' <summary>
    ''' Copies the posted values straight from Request.Form into the backing fields and sets
    ''' SaveProperties, so the framework stores the personal properties at the end of the request.
    ''' bDelete clears the template name; otherwise bInDetailFrm chooses the name typed in the
    ''' detail form over the list selection.
    ''' </summary>
    Private Sub SetProperties(ByVal bDelete As Boolean, ByVal bInDetailFrm As Boolean)

        m_strPassword = Page.Request.Form(txtPassword.UniqueID)
        m_strFileName = Page.Request.Form(txtFileName.UniqueID)
        m_strFolder = Page.Request.Form(txtFolderName.UniqueID)

        ''''''''20020304

        Dim strCheckIn As String

        strCheckIn = Page.Request.Form(chkCheckIn.UniqueID)
        ' A checked box posts 'on' and an unchecked one posts nothing, so anything other than
        ' 'on', including Nothing, counts as unchecked.
        If strCheckIn <> "on" Then
            m_bCheckIn = False
        Else
            m_bCheckIn = True
        End If


        If bDelete Then
            m_preTemplateName = ""

        Else
            If bInDetailFrm Then
                m_preTemplateName = Page.Request.Form(txtTemplateName.UniqueID)
            Else
                m_preTemplateName = Page.Request.Form(drpTemplate.UniqueID)

                ' Errors from setting SelectedValue are ignored when the posted name is not in the
                ' list, which leaves the current selection as it is.
                On Error Resume Next
                drpTemplate.SelectedValue = m_preTemplateName
            End If
        End If

        Me.SaveProperties = True

    End Sub

    ''' <summary>
    ''' Copies the stored property values into the controls before rendering. An empty template name
    ''' selects the first list entry, while a name not in the list leaves the selection as it is
    ''' because errors are ignored.
    ''' </summary>
    Private Sub ShowProperties()

        txtPassword.Text = m_strPassword
        txtFileName.Text = m_strFileName
        txtFolderName.Text = m_strFolder

        ''''''20030304
        chkCheckIn.Checked = m_bCheckIn

        If m_preTemplateName = "" Then

            drpTemplate.SelectedIndex = 0

        Else
            On Error Resume Next
            drpTemplate.SelectedValue = m_preTemplateName
        End If

    End Sub

    ''' <summary>
    ''' With bInit False it rebuilds the template list from the DataSet, enabling Delete only when
    ''' there is more than one template. It then selects m_preTemplateName, or the first entry when
    ''' the name is blank. With bInit False the detail form is always reloaded from the selection;
    ''' with bInit True only when txtTemplateName is empty.
    ''' </summary>
    Private Sub updateTemplateList(ByVal bInit As Boolean)

        Dim i As Integer

        If Not bInit Then
            Dim rows() As DataRow
            rows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & m_strUserTag & "'")

            If rows.Length > 1 Then
                btnDelete.Enabled = True
            Else
                btnDelete.Enabled = False
            End If

            drpTemplate.Items.Clear()

            For i = 0 To rows.Length - 1
                Dim row As DataRow
                row = rows(i)
                drpTemplate.Items.Insert(i, New ListItem(row.Item("name"), row.Item("name")))
            Next

        End If
        
        ' From here on errors are skipped, covering a selection name that is not in the list or an
        ' empty list.
        On Error Resume Next
        If m_preTemplateName = "" Then

            drpTemplate.SelectedIndex = 0

        Else
            drpTemplate.SelectedValue = m_preTemplateName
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
    ''' Runs before the other handlers, so the later code can rely on m_strUserTag, m_strXmlFile,
    ''' m_strServerIP, m_TemplateSet and m_bDataLoadFailed.
    ''' </summary>
    Private Sub WebPart1_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init

        ' Turns off buffering so output is sent as it is written, and expires the response at once
        ' with no-cache, so each view is rebuilt from the current template file.
        Page.Response.Buffer = False
        Page.Response.ExpiresAbsolute = DateAdd(DateInterval.Second, -1, Now())
        Page.Response.Expires = 0
        Page.Response.CacheControl = "no-cache"

        ''''''ログインしているユーザーのK&V tag''''''
        m_strUserTag = changeMark(ReplaceTokens("_LogonUser_"))

        ' The file sits under the server's wpresources path and is shared by every user of the
        ' part; user_ID, from the tag computed just above, separates their rows.
        m_strXmlFile = Page.Server.MapPath("/wpresources/ScandAll/ScandAll2001.XML")

        m_strServerIP = Page.Request.ServerVariables("LOCAL_ADDR")

        If setLoadData() Then
            m_bDataLoadFailed = False
        Else
            m_bDataLoadFailed = True
        End If

    End Sub

    ''' <summary>
    ''' Runs when the list selection changes: it saves the selection and the other form values as
    ''' properties, then loads the chosen template into the detail form.
    ''' </summary>
    Private Sub drpTemplate_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles drpTemplate.SelectedIndexChanged

        If m_bDataLoadFailed Then Exit Sub
        SetProperties(False, False)

        setExsitProperty(m_preTemplateName)

    End Sub

    ''' <summary>
    ''' Returns True when this user has no template of that name, i.e. the name is free to be added.
    ''' </summary>
    Private Function checkTemplateName(ByVal TemplateName As String) As Boolean

        Dim rows() As DataRow

        'search has been connected or not
        rows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & m_strUserTag & "' AND name = '" & Replace(TemplateName, "'", "''") & "'")

        If rows.Length > 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Overwrites the user's existing template with the values posted from the detail form and
    ''' writes the file. Values are converted on assignment, e.g. '-1.5' to the Double -1.5 and '2'
    ''' to the Integer 2. These conversions run before the error handler is set, so a non-numeric
    ''' post throws to the caller.
    ''' </summary>
    Private Function saveItem() As Boolean

        Dim strTemplateName As String
        Dim nSaveType As Integer
        Dim strImageType As String
        Dim dblResolution As Double
        Dim strPageSize As String
        Dim strDirection As String
        Dim strFeedMode As String

        Dim rows() As DataRow
        Dim row As DataRow

        strTemplateName = Page.Request.Form(txtTemplateName.UniqueID)
        nSaveType = Page.Request.Form(drpSaveFormat.UniqueID)

        strImageType = Page.Request.Form(drpImageType.UniqueID)
        dblResolution = Page.Request.Form(drpResolution.UniqueID)

        strPageSize = Page.Request.Form(drpPageSize.UniqueID)
        strDirection = Page.Request.Form(drpDirection.UniqueID)

        strFeedMode = Page.Request.Form(drpFeedMode.UniqueID)

        ' The lookup uses the control's Text, which holds the posted name once postback data is
        ' loaded, and edits the first match. When nothing matches no row changes, but the file is
        ' still rewritten.
        On Error GoTo ErrorHandler

        'search has been connected or not
        rows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & m_strUserTag & "' AND name = '" & Replace(txtTemplateName.Text, "'", "''") & "'")

        If rows.Length > 0 Then

            row = rows(0)

            row.BeginEdit()

            row("user_ID") = m_strUserTag
            row("name") = strTemplateName
            row("savetype") = nSaveType

            row("pixeltype") = strImageType
            row("resolution") = dblResolution

            row("papersize") = strPageSize
            row("orientation") = strDirection

            row("papersupply") = strFeedMode

            row.EndEdit()

        End If

        m_TemplateSet.WriteXml(m_strXmlFile, XmlWriteMode.WriteSchema)

        Return True

' On a failure after the handler is set, the user is alerted and the DataSet is reread from disk
' to drop partial edits; a failure of that reread is ignored.
ErrorHandler:
        Err.Clear()

        AlertMsg(_Server_ERR)

        m_TemplateSet = New DataSet

        On Error Resume Next

        m_TemplateSet.ReadXml(m_strXmlFile, XmlReadMode.ReadSchema)

        Return False

    End Function

    ''' <summary>
    ''' Appends a new row for this user from the posted detail form and writes the file. Duplicates
    ''' are not checked here; addTemplate does that through checkTemplateName. Conversions and
    ''' errors behave as in saveItem.
    ''' </summary>
    Private Function addItem() As Boolean

        Dim strTemplateName As String
        Dim nSaveType As Integer
        Dim strImageType As String
        Dim dblResolution As Double
        Dim strPageSize As String
        Dim strDirection As String
        Dim strFeedMode As String

        Dim row As DataRow

        strTemplateName = Page.Request.Form(txtTemplateName.UniqueID)
        nSaveType = Page.Request.Form(drpSaveFormat.UniqueID)

        strImageType = Page.Request.Form(drpImageType.UniqueID)
        dblResolution = Page.Request.Form(drpResolution.UniqueID)

        strPageSize = Page.Request.Form(drpPageSize.UniqueID)
        strDirection = Page.Request.Form(drpDirection.UniqueID)

        strFeedMode = Page.Request.Form(drpFeedMode.UniqueID)

        On Error GoTo ErrorHandler

        row = m_TemplateSet.Tables("Templates").NewRow

        row("user_ID") = m_strUserTag
        row("name") = strTemplateName
        row("savetype") = nSaveType

        row("pixeltype") = strImageType
        row("resolution") = dblResolution

        row("papersize") = strPageSize
        row("orientation") = strDirection

        row("papersupply") = strFeedMode

        m_TemplateSet.Tables("Templates").Rows.Add(row)

        ' AcceptChanges marks the new row as unchanged before the whole DataSet is written.
        m_TemplateSet.Tables("Templates").AcceptChanges()

        m_TemplateSet.WriteXml(m_strXmlFile, XmlWriteMode.WriteSchema)

        Return True

ErrorHandler:
        Err.Clear()

        AlertMsg(_Server_ERR)

        m_TemplateSet = New DataSet

        On Error Resume Next

        m_TemplateSet.ReadXml(m_strXmlFile, XmlReadMode.ReadSchema)

        Return False

    End Function

    ''' <summary>
    ''' Adds or updates a template from the detail form and refuses blank or whitespace-only names.
    ''' A name equal to the current selection, or one already present, updates that template through
    ''' saveItem; any other name is appended through addItem. On success the name becomes the
    ''' selection, and the list and detail form are rebuilt.
    ''' </summary>
    Private Sub addTemplate()

        Dim strAddTemplateName As String
        Dim bSaveExist As Boolean

        strAddTemplateName = Page.Request.Form(txtTemplateName.UniqueID)

        ' The warning is shown on every add, before the name is validated.
        AlertMsg(_Attention)

        If Trim(strAddTemplateName) = "" Then
            AlertMsg(_InputErr)
            Exit Sub
        End If

        bSaveExist = False

        ' E.g. with 'A4 mono' selected and 'A4 mono' typed, the template is updated; typing
        ' 'Letter' when no such template exists adds a row.
        If m_preTemplateName = strAddTemplateName Then
            bSaveExist = True
        Else
            If Not checkTemplateName(strAddTemplateName) Then
                bSaveExist = True
            End If
        End If

        If bSaveExist Then
            If Not saveItem() Then
                Exit Sub
            End If
        Else
            If Not addItem() Then
                Exit Sub
            End If
        End If

        m_preTemplateName = strAddTemplateName

        updateTemplateList(False)

    End Sub

    ''' <summary>
    ''' addTemplate runs first, then SetProperties saves the typed name as the selected template,
    ''' even when the add was refused.
    ''' </summary>
    Private Sub btnAdd_Command(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs) Handles btnAdd.Command
        If m_bDataLoadFailed Then Exit Sub
        addTemplate()
        SetProperties(False, True)
    End Sub

    ''' <summary>
    ''' Inserts strValue at the first % of strMsg, so replaceString("delete %?", "X") gives "delete
    ''' X?". The message must contain a %, because with none InStr returns 0 and Left would be asked
    ''' for -1 characters.
    ''' </summary>
    Private Function replaceString(ByVal strMsg As Object, ByVal strValue As Object) As String

        Dim nPos As Integer

        nPos = InStr(strMsg, "%")

        Return Left(strMsg, nPos - 1) + strValue + Right(strMsg, Len(strMsg) - nPos)

    End Function

    ''' <summary>
    ''' Removes this user's first template with the given name and writes the file. A missing name
    ''' or a failed write alerts _Server_ERR and returns False; after a failed write the row is
    ''' already gone from the in-memory table.
    ''' </summary>
    Private Function deleteItem(ByVal strTempName As String) As Boolean

        Dim rows() As DataRow

        'search has been connected or not
        rows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & m_strUserTag & "' AND name = '" & Replace(strTempName, "'", "''") & "'")

        If rows.Length > 0 Then
            m_TemplateSet.Tables("Templates").Rows.Remove(rows(0))
            On Error Resume Next
            m_TemplateSet.WriteXml(m_strXmlFile, XmlWriteMode.WriteSchema)

            If (Err.Number <> 0) Then
                Err.Clear()
                AlertMsg(_Server_ERR)
                Return False
            End If
            ' On Error GoTo 0 restores normal error raising before returning.
            On Error GoTo 0
            Return True
        Else
            AlertMsg(_Server_ERR)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Deletes the template named in the detail form, then clears the selection and rebuilds the
    ''' list, which selects and loads the first remaining template.
    ''' </summary>
    Private Sub deleteTemplate()

        Dim strMsg As String

        Dim strDelTemplateName As String

        strDelTemplateName = Page.Request.Form(txtTemplateName.UniqueID)

        AlertMsg(_Attention)

        strMsg = replaceString(_DeleteMsg, strDelTemplateName)

        If deleteItem(strDelTemplateName) Then
            m_preTemplateName = ""
            updateTemplateList(False)
        End If

    End Sub

    ''' <summary>
    ''' If the name typed in the detail form exists for this user, that template is deleted and the
    ''' stored selection cleared. Otherwise nothing is deleted and, as with Cancel, the detail form
    ''' is reset to the template chosen in the list.
    ''' </summary>
    Private Sub btnDelete_Command(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs) Handles btnDelete.Command

        Dim rows() As DataRow
        Dim row As DataRow

        If m_bDataLoadFailed Then Exit Sub
        rows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & m_strUserTag & "' AND name = '" & Replace(Page.Request.Form(txtTemplateName.UniqueID), "'", "''") & "'")

        If rows.Length > 0 Then

            deleteTemplate()
            SetProperties(True, True)

        Else

            SetProperties(False, False)

            rows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & m_strUserTag & "' AND name = '" & Replace(Page.Request.Form(drpTemplate.UniqueID), "'", "''") & "'")

            If rows.Length > 0 Then

                row = rows(0)

                txtTemplateName.Text = row.Item("name")
                drpSaveFormat.SelectedValue = row.Item("savetype")
                drpImageType.SelectedValue = row.Item("pixeltype")

                ''''20030304 ADD
                drpResolution.SelectedValue = row.Item("resolution")

                drpPageSize.SelectedValue = row.Item("papersize")
                drpDirection.SelectedValue = row.Item("orientation")
                drpFeedMode.SelectedValue = row.Item("papersupply")

            End If

        End If

    End Sub

    ''' <summary>
    ''' Writes a JavaScript alert straight into the response, outside the control tree, so it comes
    ''' before the part's rendered HTML. The message is placed unchanged inside a double-quoted
    ''' literal, so it must not contain a double quote or a line break.
    ''' </summary>
    Private Sub AlertMsg(ByVal strMsg As String)
        'Render Alert Message
        HttpContext.Current.Response.Write("<SCRIPT LANGUAGE=""JavaScript"">" & ControlChars.CrLf)
        HttpContext.Current.Response.Write("alert(" & """" & strMsg & """" & ")" & ControlChars.CrLf)
        HttpContext.Current.Response.Write("</SCRIPT>")
    End Sub

    ''' <summary>
    ''' Discards the edits in the detail form. It saves the form values as properties and reloads
    ''' the fields from the template selected in the list; if that template is not found, the fields
    ''' keep their posted values.
    ''' </summary>
    Private Sub btnCancel_Command(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs) Handles btnCancel.Command

        Dim rows() As DataRow
        Dim row As DataRow

        If m_bDataLoadFailed Then Exit Sub
        ' SetProperties here takes the template name from the list, not from the detail form.
        SetProperties(False, False)

        rows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & m_strUserTag & "' AND name = '" & Replace(Page.Request.Form(drpTemplate.UniqueID), "'", "''") & "'")

        If rows.Length > 0 Then

            row = rows(0)

            txtTemplateName.Text = row.Item("name")
            drpSaveFormat.SelectedValue = row.Item("savetype")
            drpImageType.SelectedValue = row.Item("pixeltype")

            ''''20030304 ADD
            drpResolution.SelectedValue = row.Item("resolution")

            drpPageSize.SelectedValue = row.Item("papersize")
            drpDirection.SelectedValue = row.Item("orientation")
            drpFeedMode.SelectedValue = row.Item("papersupply")

        End If

    End Sub

    ''''''''''20030304''''''''''''
    Private Sub drpTemplate_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles drpTemplate.Load
        ' Rebuilds the template list from this user's rows each time the control loads, and
        ' enables Delete only when there is more than one template. It then selects the stored
        ' template name, or the first entry when the name is blank. It does nothing when the data
        ' failed to load.
        Dim i As Integer

        Dim rows() As DataRow
        If m_bDataLoadFailed Then Exit Sub
        rows = m_TemplateSet.Tables("Templates").Select("user_ID = '" & m_strUserTag & "'")

        If rows.Length > 1 Then
            btnDelete.Enabled = True
        Else
            btnDelete.Enabled = False
        End If

        ' Clearing before refilling makes the list mirror the file as read at Init rather than the
        ' items posted back.
        drpTemplate.Items.Clear()

        For i = 0 To rows.Length - 1
            Dim row As DataRow
            row = rows(i)
            drpTemplate.Items.Insert(i, New ListItem(row.Item("name"), row.Item("name")))
        Next

        ' A stored name that is no longer in the list is ignored through On Error Resume Next,
        ' which keeps the first entry selected.
        If m_preTemplateName = "" Then

            drpTemplate.SelectedIndex = 0

        Else
            On Error Resume Next
            drpTemplate.SelectedValue = m_preTemplateName
        End If

    End Sub
End Class
