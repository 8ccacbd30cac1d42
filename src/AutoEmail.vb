Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.ComponentModel
Imports System.IO
Imports System.Web.Mail
Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>
''' Turns a posted form into an email, an XML record and an optional auto-reply. On a valid
''' postback, Initiate fills blank properties from appSettings, collects field and upload IDs from
''' the page, reads each field into the shared _ControlArray grid, merges radio groups and
''' substitutes &lt;#ID#&gt; markers into addresses and subjects. It then builds a padded text body
''' or an HTML template body, mails it with uploads attached, appends a row to the XML file under a
''' shared lock, sends the reply and redirects. The order matters, because each step reads or
''' rewrites the grid left by the one before.
''' </summary>
<LicenseProvider(GetType(Xheo.Licensing.ExtendedLicenseProvider)), _
DefaultProperty("HTMLFormat"), _
Designer(GetType(AutoEmailDesigner)), _
System.Drawing.ToolboxBitmap(GetType(AutoEmailDesigner), "AutoEmail.bmp"), _
ToolboxData("<{0}:AutoEmail runat=server></{0}:AutoEmail>")> _
Public Class AutoEmail
    Inherits System.Web.UI.WebControls.WebControl

#Region "Global variable declarations"

    ''' <summary>
    ''' Becomes True only after Initiate has sorted an ignore list with at least two elements;
    ''' CollectFormControls then binary-searches _FieldIgnoreArray before listing each field.
    ''' </summary>
    Dim blnUseFieldIgnoreArray As Boolean = False
    Dim _CCAddr As String = ""
    Dim _BCCAddr As String = ""
    Dim _HTMLFormat As Boolean = False
    Dim _ARBody As String = ""
    Dim _License As System.ComponentModel.License = Nothing
    Dim _ToAddr As String = ""
    ''' <summary>
    ''' Captured from HttpContext.Current in the constructor and used for the request address, the
    ''' cache and Server.MapPath; it is Nothing when the control is built outside a request.
    ''' </summary>
    Dim _Context As HttpContext
	Dim _IncludeUserIdentity as Boolean = False
    Dim _IgnoreFieldList As String = ""
    ''' <summary>
    ''' SendMail adds a trailing backslash when one is missing and creates a throwaway subfolder per
    ''' upload beneath this directory.
    ''' </summary>
    Dim _TempDir As String = "c:\temp\"
    ''' <summary>
    ''' Size cap per upload in megabytes, compared in bytes after multiplying by 1048576; 0 removes
    ''' the cap.
    ''' </summary>
    Dim _MaxAttachmentSize As Integer = 3
    Dim _AR_FromAddr As String = ""
    Dim _AR_TemplateFile As String = ""
    ''' <summary>
    ''' Grid of collected fields with one row per collected ID: column 0 holds the control ID (later
    ''' its display name), column 1 the value, and column 2 the radio group name, which stays empty
    ''' for anything that is not a radio button. It starts as a 1x1 array so GetUpperBound works
    ''' before BuildControlArray resizes it.
    ''' </summary>
    Dim _ControlArray(,) As String = New String(0, 0) {}
    Dim _AR_Subject As String = ""
    Dim _AR_ToAddr As String = ""
    Dim _FromAddr As String = ""
    Dim _MsgFooter As String = ""
    Dim _HTMLTemplateFile As String = ""
    ''' <summary>
    ''' Comma-terminated group names with one entry per radio button, so a group of three buttons
    ''' appears three times until ProcessRadioGroups sorts the list and skips the repeats.
    ''' </summary>
    Dim _RadioList As String = ""
    Dim _XMLFileName As String = ""
    ''' <summary>
    ''' Display-name map written as id(Label) and searched by GetNiceName; Trim turns its initial
    ''' Nothing into an empty string.
    ''' </summary>
    Dim _NiceNames As String
    ''' <summary>
    ''' Tilde-terminated list of field IDs such as "Name~Email~", built by CollectFormControls and
    ''' split by BuildControlArray.
    ''' </summary>
    Dim _FieldList As String = ""
    Dim _AutoInitiate As Boolean = True
    Dim _AR_HTMLFormat As Boolean = False
    Dim _XMLOnly As Boolean = False
    ''' <summary>
    ''' The constructor sets this to True. While it is set, Initiate shows a script alert on first
    ''' load and caps output at 10 fields, both mail senders replace the subject, and SendMail
    ''' appends a notice to the body.
    ''' </summary>
    Dim _Eval As Boolean = True
    Dim _ReplaceUnderscores As Boolean = True
    Dim _XMLData As String = ""
    Dim _MsgPriority As String = "Normal"
    Dim _MailSubject As String = "Your form data sent by ASP.NET Auto Email"
    Dim _MsgHeader As String = ""
    ''' <summary>
    ''' Tilde-terminated list of HtmlInputFile IDs, which SendMail reads to attach uploads.
    ''' </summary>
    Dim _FileList As String = ""
    Dim _Server As String = ""
    ''' <summary>
    ''' Has no initializer, so it starts as Nothing; Trim(Nothing) gives an empty string, which
    ''' Initiate treats as no redirect.
    ''' </summary>
    Dim _RedirectURL As String
    ''' <summary>
    ''' Initiate sorts this array before use, because Array.BinarySearch in CollectFormControls
    ''' needs ascending order.
    ''' </summary>
    Dim _FieldIgnoreArray() As String
    ''' <summary>
    ''' Shared across all instances, so concurrent requests in the same application domain take
    ''' turns at the read-modify-write of the XML file.
    ''' </summary>
    Shared ReadOnly _XmlFileLock As New Object


#End Region

#Region "Public properties"

	''' <summary>
	''' When True, the text, HTML and XML outputs gain IP Address and Reverse DNS entries taken from
	''' the request.
	''' </summary>
	<BrowsableAttribute(true),DefaultValueAttribute(false),CategoryAttribute("Form Processing")>  _
	Public Property IncludeUserIdentity() As Boolean
		Get
			Return _IncludeUserIdentity
		End Get
		Set(ByVal Value As Boolean)
			_IncludeUserIdentity = Value
		End Set
	End Property


    ''' <summary>
    ''' When True, the PreRender handler calls Initiate; when False, the page has to call Initiate
    ''' itself.
    ''' </summary>
    <BrowsableAttribute(True), DefaultValue(True), CategoryAttribute("Form Processing")> _
    Public Property AutoInitiate() As Boolean
        Get
            Return _AutoInitiate
        End Get
        Set(ByVal Value As Boolean)
            _AutoInitiate = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed to Response.Redirect after sending and writing have finished; a blank value lets the
    ''' page render normally.
    ''' </summary>
    <BrowsableAttribute(True), DefaultValue(""), CategoryAttribute("Form Processing")> _
    Public Property RedirectURL() As String
        Get
            Return _RedirectURL
        End Get
        Set(ByVal Value As String)
            _RedirectURL = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, Initiate skips SendMail. Initiate forces it back to False when XMLFileName is
    ''' blank, so that with no XML file the data is still mailed.
    ''' </summary>
    <BrowsableAttribute(True), DefaultValue(False), CategoryAttribute("Form Processing")> _
    Public Property XMLOnly() As Boolean
        Get
            Return _XMLOnly
        End Get
        Set(ByVal Value As Boolean)
            _XMLOnly = Value
        End Set
    End Property

    ''' <summary>
    ''' Comma-separated control IDs to leave out, such as "Submit, Reset". Initiate lowercases the
    ''' list and removes spaces, so matching ignores letter case.
    ''' </summary>
    <BrowsableAttribute(True), DefaultValue(""), CategoryAttribute("Form Processing")> _
    Public Property IgnoreFieldList() As String
        Get
            Return _IgnoreFieldList
        End Get
        Set(ByVal Value As String)
            _IgnoreFieldList = Value
        End Set
    End Property

    ''' <summary>
    ''' Entries look like fname(First Name); GetNiceName replaces a matching field or group ID with
    ''' the text inside the parentheses.
    ''' </summary>
    <BrowsableAttribute(True), DefaultValue(""), CategoryAttribute("Form Processing")> _
    Public Property NiceNames() As String
        Get
            Return _NiceNames
        End Get
        Set(ByVal Value As String)
            _NiceNames = Value
        End Set
    End Property

	''' <summary>
	''' If blank, LoadConfigSettings tries the appSettings key AE_MailServer and then
	''' SMTPMailServer; SendMail does not send without a server.
	''' </summary>
	<BrowsableAttribute(true),DefaultValueAttribute(""),CategoryAttribute("Email Settings")> _
    Public Property MailServer() As String
        Get
            Return _Server
        End Get
        Set(ByVal Value As String)
            _Server = Value
        End Set
    End Property

	''' <summary>
	''' SendMail uses this as the sender only if it passes the address pattern; Initiate copies
	''' MailToAddr into it when it is blank.
	''' </summary>
	<BrowsableAttribute(true),DefaultValueAttribute(""),CategoryAttribute("Email Settings")> _
    Public Property MailFromAddr() As String
        Get
            Return _FromAddr
        End Get
        Set(ByVal Value As String)
            _FromAddr = Value
        End Set
    End Property

	''' <summary>
	''' Must match SendMail's single-address pattern, or no main message is sent; it may contain
	''' &lt;#ID#&gt; markers.
	''' </summary>
	<BrowsableAttribute(true),DefaultValueAttribute(""),CategoryAttribute("Email Settings")> _
    Public Property MailToAddr() As String
        Get
            Return _ToAddr
        End Get
        Set(ByVal Value As String)
            _ToAddr = Value
        End Set
    End Property

	''' <summary>
	''' Passed to the message without the pattern check, so a list of addresses is accepted here.
	''' </summary>
	<BrowsableAttribute(true),DefaultValueAttribute(""),CategoryAttribute("Email Settings")> _
    Public Property MailCCAddr() As String
        Get
            Return _CCAddr
        End Get
        Set(ByVal Value As String)
            _CCAddr = Value
        End Set
    End Property

	<BrowsableAttribute(true),DefaultValueAttribute(""),CategoryAttribute("Email Settings")> _
    Public Property MailBCCAddr() As String
        Get
            Return _BCCAddr
        End Get
        Set(ByVal Value As String)
            _BCCAddr = Value
        End Set
    End Property

	''' <summary>
	''' Selects the HTML template path in Initiate, which switches it off when HTMLTemplateFile is
	''' blank or missing, so the mail then goes as text.
	''' </summary>
	<BrowsableAttribute(true), DefaultValue(false),CategoryAttribute("Email Settings")> _
    Public Property HTMLFormat() As Boolean
        Get
            Return _HTMLFormat
        End Get
        Set(ByVal Value As Boolean)
            _HTMLFormat = Value
        End Set
    End Property

	''' <summary>
	''' Matched against HIGH, NORMAL and LOW regardless of letter case; any other value sends at
	''' normal priority.
	''' </summary>
	<BrowsableAttribute(true),DefaultValue("Normal"),CategoryAttribute("Email Settings")> _
    Public Property MsgPriority() As String
        Get
            Return _MsgPriority
        End Get
        Set(ByVal Value As String)
            _MsgPriority = Value
        End Set
    End Property

	''' <summary>
	''' Replaced by a fixed trial subject while evaluation mode is on; it may contain markers.
	''' </summary>
	<BrowsableAttribute(true),DefaultValue("Your form data sent by ASP.NET Auto Email"),CategoryAttribute("Email Settings")> _
    Public Property MailSubject() As String
        Get
            Return _MailSubject
        End Get
        Set(ByVal Value As String)
            _MailSubject = Value
        End Set
    End Property

	''' <summary>
	''' Used only for text bodies, where each literal "/n" becomes a line break; MsgFooter is
	''' handled the same way.
	''' </summary>
	<BrowsableAttribute(true),DefaultValue(""),CategoryAttribute("Email Settings")> _
    Public Property MsgHeader() As String
        Get
            Return _MsgHeader
        End Get
        Set(ByVal Value As String)
            _MsgHeader = Value
        End Set
    End Property

	<BrowsableAttribute(true),DefaultValue(""),CategoryAttribute("Email Settings")> _
    Public Property MsgFooter() As String
        Get
            Return _MsgFooter
        End Get
        Set(ByVal Value As String)
            _MsgFooter = Value
        End Set
    End Property

	<BrowsableAttribute(true),DefaultValue("c:\temp\"),CategoryAttribute("Attachments")> _
    Public Property TempDir() As String
        Get
            Return _TempDir
        End Get
        Set(ByVal Value As String)
            _TempDir = Value
        End Set
    End Property

	<BrowsableAttribute(true),DefaultValue(3),CategoryAttribute("Attachments")> _
    Public Property MaxAttachmentSize() As Integer
        Get
            Return _MaxAttachmentSize
        End Get
        Set(ByVal Value As Integer)
            _MaxAttachmentSize = Value
        End Set
    End Property

	''' <summary>
	''' SendAutoResponse falls back to MailToAddr when this is invalid, and to MailToAddr or
	''' AR_ToAddr when it is blank.
	''' </summary>
	<BrowsableAttribute(true), DefaultValue(""),CategoryAttribute("Auto Responder")> _
    Public Property AR_FromAddr() As String
        Get
            Return _AR_FromAddr
        End Get
        Set(ByVal Value As String)
            _AR_FromAddr = Value
        End Set
    End Property

	''' <summary>
	''' May hold a marker such as &lt;#Email#&gt;, so the reply goes to the address the visitor
	''' typed; ReplacePropertyTokens fills it before SendAutoResponse validates it.
	''' </summary>
	<BrowsableAttribute(true), DefaultValue(""),CategoryAttribute("Auto Responder")> _
    Public Property AR_ToAddr() As String
        Get
            Return _AR_ToAddr
        End Get
        Set(ByVal Value As String)
            _AR_ToAddr = Value
        End Set
    End Property

	<BrowsableAttribute(true), DefaultValue(""),CategoryAttribute("Auto Responder")> _
    Public Property AR_Subject() As String
        Get
            Return _AR_Subject
        End Get
        Set(ByVal Value As String)
            _AR_Subject = Value
        End Set
    End Property

	''' <summary>
	''' Resolved with ResolveFilePath in Initiate; without this file no reply body is built and no
	''' reply is sent.
	''' </summary>
	<BrowsableAttribute(true), DefaultValue(""),CategoryAttribute("Auto Responder")> _
    Public Property AR_TemplateFile() As String
        Get
            Return _AR_TemplateFile
        End Get
        Set(ByVal Value As String)
            _AR_TemplateFile = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets the reply's body format and decides whether values in the reply template are
    ''' HTML-encoded.
    ''' </summary>
    <BrowsableAttribute(True), DefaultValue(False), CategoryAttribute("Auto Responder")> _
     Public Property AR_HTMLFormat() As Boolean
        Get
            Return _AR_HTMLFormat
        End Get
        Set(ByVal Value As Boolean)
            _AR_HTMLFormat = Value
        End Set
    End Property

	''' <summary>
	''' When HTMLFormat is set but this file is blank or missing, Initiate falls back to the text
	''' format.
	''' </summary>
	<BrowsableAttribute(true), DefaultValue(""),CategoryAttribute("Email Settings")> _
    Public Property HTMLTemplateFile() As String
        Get
            Return _HTMLTemplateFile
        End Get
        Set(ByVal Value As String)
            _HTMLTemplateFile = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, GetMaxFieldNameLength turns underscores in labels into spaces.
    ''' </summary>
    <BrowsableAttribute(True), DefaultValue(True), CategoryAttribute("Form Processing")> _
    Public Property ReplaceUnderscores() As Boolean
        Get
            Return _ReplaceUnderscores
        End Get
        Set(ByVal Value As Boolean)
            _ReplaceUnderscores = Value
        End Set
    End Property

	''' <summary>
	''' Relative paths are mapped under the application. The file name without its extension names
	''' the DataSet, which becomes the XML root element.
	''' </summary>
	<BrowsableAttribute(true), DefaultValue(""),CategoryAttribute("Form Processing")> _
    Public Property XMLFileName() As String
        Get
            Return _XMLFileName
        End Get
        Set(ByVal Value As String)
            _XMLFileName = Value
        End Set
    End Property

#End Region

#Region "Private functions and subroutines"


    ''' <summary>
    ''' Adds a startup alert describing the control while evaluation mode is on; the fixed key keeps
    ''' the same page from adding it twice.
    ''' </summary>
    Private Sub RegisterEvalScript()
        If _Eval AndAlso Not Page.IsClientScriptBlockRegistered("AE_EvalMsg") Then
            Dim lstrScriptMsg As String = ""
            Dim lstrScript As String = ""

            ' The "\n" sequences are written literally into a JavaScript string, where the browser
            ' turns them into line breaks in the alert.
            lstrScriptMsg &= "ASP.NET Auto Email 2.0 by Example Components\n\n"
            lstrScriptMsg &= "Features Include: \n"
            lstrScriptMsg &= "* Unlimited field detection\n"
            lstrScriptMsg &= "* Send emails in text or HTML format\n"
            lstrScriptMsg &= "* Writes to XML instead of or in addition to email\n"
            lstrScriptMsg &= "* Built-in Auto Responder\n"
            lstrScriptMsg &= "* Simple personalization features\n"
            lstrScriptMsg &= "* Validator recognition (does not send when invalid)\n"
            lstrScriptMsg &= "* Optionally redirects users to a confirmation page\n"
            lstrScriptMsg &= "* No 3rd-party email components required\n"
            lstrScriptMsg &= "* NO PROGRAMMING REQUIRED!\n\n"
            lstrScriptMsg &= "Learn more by visiting http://www.components.example/products/"

            ' The message sits inside a single-quoted JavaScript literal, so any text added to it
            ' must not contain an unescaped apostrophe.
            lstrScript &= "<script language=""javascript""><!--" & vbCrLf
            lstrScript &= "alert('" & lstrScriptMsg & "');" & vbCrLf
            lstrScript &= "//--></script>"

            Page.RegisterStartupScript("AE_EvalMsg", lstrScript)
        End If

    End Sub

    ''' <summary>
    ''' Blanks the ID in every row after intFirstPos that belongs to the given group. The output
    ''' loops skip rows with an empty column 0, so the group then shows only once. Example: group
    ''' Size at rows 1, 3 and 4 with intFirstPos 1 leaves rows 3 and 4 blank.
    ''' </summary>
    Private Sub ClearDuplicateRadios(ByVal strSearchString As String, ByVal intFirstPos As Integer)

        ' When intFirstPos is already the last row, there is nothing after it to clear.
        If intFirstPos >= _ControlArray.GetUpperBound(0) Then
            Exit Sub
        End If
        ' Set duplicated array values to null
        Dim iCount As Integer
        For iCount = intFirstPos + 1 To _ControlArray.GetUpperBound(0)
            If Trim(_ControlArray(iCount, 2)) = Trim(strSearchString) Then
                _ControlArray(iCount, 0) = ""
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills each property that is still blank from an appSettings key, so values set on the page
    ''' take precedence over configuration. A missing key returns Nothing, which later Trim checks
    ''' read as empty. Any error stops the remaining lookups and is ignored.
    ''' </summary>
    Private Sub LoadConfigSettings()
        Try
            If Trim(MailServer) = "" Then
                MailServer = System.Configuration.ConfigurationSettings.AppSettings("AE_MailServer")
            End If

            If Trim(MailServer) = "" Then
                MailServer = System.Configuration.ConfigurationSettings.AppSettings("SMTPMailServer")
            End If

            If Trim(MailToAddr) = "" Then
                MailToAddr = System.Configuration.ConfigurationSettings.AppSettings("AE_MailToAddr")
            End If

            If Trim(MailFromAddr) = "" Then
                MailFromAddr = System.Configuration.ConfigurationSettings.AppSettings("AE_MailFromAddr")
            End If

            If Trim(MailCCAddr) = "" Then
                MailCCAddr = System.Configuration.ConfigurationSettings.AppSettings("AE_MailCCAddr")
            End If

            If Trim(MailBCCAddr) = "" Then
                MailBCCAddr = System.Configuration.ConfigurationSettings.AppSettings("AE_MailBCCAddr")
            End If

            If Trim(MailSubject) = "" Then
                MailSubject = System.Configuration.ConfigurationSettings.AppSettings("AE_MailSubject")
            End If

            If Trim(MsgHeader) = "" Then
                MsgHeader = System.Configuration.ConfigurationSettings.AppSettings("AE_MsgHeader")
            End If

            If Trim(MsgFooter) = "" Then
                MsgFooter = System.Configuration.ConfigurationSettings.AppSettings("AE_MsgFooter")
            End If

            ' MsgPriority defaults to "Normal", so this lookup applies only when the page set it
            ' blank.
            If Trim(MsgPriority) = "" Then
                MsgPriority = System.Configuration.ConfigurationSettings.AppSettings("AE_MsgPriority")
            End If

            If Trim(IgnoreFieldList) = "" Then
                IgnoreFieldList = System.Configuration.ConfigurationSettings.AppSettings("AE_IgnoreFieldList")
            End If

            If Trim(AR_ToAddr) = "" Then
                AR_ToAddr = System.Configuration.ConfigurationSettings.AppSettings("AE_AR_ToAddr")
            End If

            ' The reply's sender, subject and template are looked up only once a reply recipient
            ' is known from the page or from configuration.
            If Trim(AR_ToAddr) <> "" Then
                If Trim(AR_FromAddr) = "" Then
                    AR_FromAddr = System.Configuration.ConfigurationSettings.AppSettings("AE_AR_FromAddr")
                End If
                If Trim(AR_Subject) = "" Then
                    AR_Subject = System.Configuration.ConfigurationSettings.AppSettings("AE_AR_Subject")
                End If
                If Trim(AR_TemplateFile) = "" Then
                    AR_TemplateFile = System.Configuration.ConfigurationSettings.AppSettings("AE_AR_TemplateFile")
                End If
            End If

            ' TempDir defaults to c:\temp\, so this lookup happens only when the page cleared it.
            If Trim(TempDir) = "" Then
                TempDir = System.Configuration.ConfigurationSettings.AppSettings("AE_TempDir")
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Resizes _ControlArray to one row per collected ID and reads each control's current value
    ''' according to its exact type. It returns the row count, which callers pass on as
    ''' intControlCount.
    ''' </summary>
    Private Function BuildControlArray() As Integer

        Dim aryFieldList() As String 'Array to store all field names
        ' Drops the trailing "~", so "Name~Email~" becomes "Name~Email" and splits into two names.
        ' This needs a non-empty _FieldList: for an empty one, Left receives -1 and raises an
        ' error, which Initiate's handler absorbs.
        _FieldList = Left(_FieldList, Len(_FieldList) - 1)
        aryFieldList = _FieldList.Split("~")

        Try
            If aryFieldList.GetUpperBound(0) >= 0 Then
                ' ReDim without Preserve discards any earlier grid, so every row starts as
                ' Nothing.
                ReDim _ControlArray(aryFieldList.GetUpperBound(0), 3)
            End If

            Dim intLoop As Integer
            Dim strControlType As String

            ' Configure arguments for the _ControlArray() array
            Dim chkBox As CheckBox
            Dim chkBoxList As CheckBoxList
            Dim objControl As Control
            Dim DDL As DropDownList
            Dim HTMLChkBox As HtmlInputCheckBox
            Dim HTMLHidden As HtmlInputHidden
            Dim HTMLRadio As HtmlInputRadioButton
            Dim HTMLText As HtmlInputText
            Dim HTMLSelect As HtmlSelect
            Dim HTMLTextArea As HtmlTextArea
            Dim radioButton As RadioButton
            Dim radioButtonList As RadioButtonList
            Dim text As TextBox

            ' Begin loop through all possible input fields
            For intLoop = 0 To aryFieldList.GetUpperBound(0)

                ' A row whose ID is not found, or whose control type matches no branch below,
                ' keeps Nothing in every column. Later loops skip it because Trim(Nothing) is
                ' empty.
                objControl = Me.FindControl(aryFieldList(intLoop))

                If Not objControl Is Nothing Then
                    ' Types are compared by full name, so a class derived from one of these
                    ' controls falls through every branch.
                    strControlType = objControl.GetType().ToString()

                    If strControlType = "System.Web.UI.HtmlControls.HtmlInputHidden" Then
                        HTMLHidden = CType(objControl, HtmlInputHidden)
                        _ControlArray(intLoop, 0) = HTMLHidden.ID.ToString
                        _ControlArray(intLoop, 1) = HTMLHidden.Value.ToString

                    ElseIf strControlType = "System.Web.UI.HtmlControls.HtmlInputText" Then
                        HTMLText = CType(objControl, HtmlInputText)
                        _ControlArray(intLoop, 0) = HTMLText.ID.ToString
                        _ControlArray(intLoop, 1) = HTMLText.Value.ToString

                    ElseIf strControlType = "System.Web.UI.HtmlControls.HtmlTextArea" Then
                        HTMLTextArea = CType(objControl, HtmlTextArea)
                        _ControlArray(intLoop, 0) = HTMLTextArea.ID.ToString
                        _ControlArray(intLoop, 1) = HTMLTextArea.Value.ToString

                    ElseIf strControlType = "System.Web.UI.HtmlControls.HtmlInputCheckBox" Then
                        ' An unchecked box keeps its row with an empty value, so the field still
                        ' appears in the output.
                        HTMLChkBox = CType(objControl, HtmlInputCheckBox)
                        If HTMLChkBox.Checked = True Then
                            _ControlArray(intLoop, 0) = HTMLChkBox.ID.ToString
                            _ControlArray(intLoop, 1) = HTMLChkBox.Value.ToString
                        Else
                            _ControlArray(intLoop, 0) = HTMLChkBox.ID.ToString
                            _ControlArray(intLoop, 1) = ""
                        End If

                    ElseIf strControlType = "System.Web.UI.HtmlControls.HtmlInputRadioButton" Then
                        ' Column 1 is "True" or "False" from Boolean.ToString, and the name goes
                        ' into column 2 and _RadioList so ProcessRadioGroups can merge the group.
                        HTMLRadio = CType(objControl, HtmlInputRadioButton)
                        _ControlArray(intLoop, 0) = HTMLRadio.ID.ToString
                        _ControlArray(intLoop, 1) = HTMLRadio.Checked.ToString
                        _ControlArray(intLoop, 2) = HTMLRadio.Name.ToString
                        _RadioList = _RadioList & HTMLRadio.Name.ToString & ","

                    ElseIf strControlType = "System.Web.UI.HtmlControls.HtmlSelect" Then
                        HTMLSelect = CType(objControl, HtmlSelect)
                        _ControlArray(intLoop, 0) = HTMLSelect.ID.ToString
                        _ControlArray(intLoop, 1) = HTMLSelect.Value.ToString

                    ElseIf strControlType = "System.Web.UI.WebControls.CheckBox" Then
                        ' A standalone CheckBox records "True" or "False" without a group, so it
                        ' prints like an ordinary field.
                        chkBox = CType(objControl, CheckBox)
                        _ControlArray(intLoop, 0) = chkBox.ID.ToString
                        _ControlArray(intLoop, 1) = chkBox.Checked.ToString

                    ElseIf strControlType = "System.Web.UI.WebControls.DropDownList" Then
                        DDL = CType(objControl, DropDownList)
                        _ControlArray(intLoop, 0) = DDL.ID.ToString
                        ' SelectedValue is an empty string when the list has no selection.
                        _ControlArray(intLoop, 1) = DDL.SelectedValue

                    ElseIf strControlType = "System.Web.UI.WebControls.RadioButton" Then
                        radioButton = CType(objControl, RadioButton)
                        _ControlArray(intLoop, 0) = radioButton.ID.ToString
                        _ControlArray(intLoop, 1) = radioButton.Checked.ToString
                        _ControlArray(intLoop, 2) = radioButton.GroupName.ToString
                        _RadioList = _RadioList & radioButton.GroupName.ToString & ","

                    ElseIf strControlType = "System.Web.UI.WebControls.TextBox" Then
                        text = CType(objControl, TextBox)
                        _ControlArray(intLoop, 0) = text.ID.ToString
                        _ControlArray(intLoop, 1) = text.Text.ToString

                    ElseIf strControlType = "System.Web.UI.WebControls.CheckBoxList" Then
                        chkBoxList = CType(objControl, CheckBoxList)
                        _ControlArray(intLoop, 0) = chkBoxList.ID.ToString
                        _ControlArray(intLoop, 1) = GetCheckBoxListValues(chkBoxList)

                    ElseIf strControlType = "System.Web.UI.WebControls.RadioButtonList" Then
                        radioButtonList = CType(objControl, RadioButtonList)
                        _ControlArray(intLoop, 0) = radioButtonList.ID.ToString
                        ' SelectedIndex is -1 when nothing is chosen, and SelectedItem would then
                        ' be Nothing.
                        If radioButtonList.SelectedIndex >= 0 Then
                            _ControlArray(intLoop, 1) = radioButtonList.SelectedItem.Value.ToString
                        Else
                            _ControlArray(intLoop, 1) = "Not selected"
                        End If


                    End If
                End If


            Next

            Erase aryFieldList

        Catch e As Exception

        End Try
        ' Counts rows, not found controls: three IDs with one unmatched still return 3.
        Return _ControlArray.GetUpperBound(0) + 1

    End Function

    ''' <summary>
    ''' Puts each row's trimmed value in place of its &lt;#ID#&gt; markers, in both the literal and
    ''' the HTML-escaped form, ignoring letter case. Callers run it before GetMaxFieldNameLength
    ''' renames rows, so markers use control IDs. A merged radio group's row answers to the checked
    ''' button's ID and yields "True". On error it returns the text replaced so far.
    ''' </summary>
    Private Function ReplaceFieldTokens(ByVal strOrigValue As String, ByVal intControlCount As Integer, ByVal blnTrace As Boolean, Optional ByVal blnHtml As Boolean = False) As String
        Dim iCount As Integer
        Dim strSearchString As String = ""
        Dim strReplaceString As String = ""
        Dim strNewValue As String = strOrigValue

        Try
            For iCount = 0 To intControlCount - 1
                If Len(Trim(_ControlArray(iCount, 0))) > 0 Then
                    ' The ID is joined into the pattern as it stands, so a marker such as
                    ' <#Email#> matches only that ID text, apart from letter case.
                    strSearchString = "(<#" & _ControlArray(iCount, 0) & "#>)"
                    ' Regex.Replace reads "$" as a substitution sign, so each one is doubled to
                    ' stay literal: a value of "$50" is passed as "$$50" and written as "$50".
                    strReplaceString = Trim(_ControlArray(iCount, 1)).Replace("$", "$$")
                    If blnHtml Then
                        ' Encoding after the doubling keeps the result intact, because HtmlEncode
                        ' leaves "$" unchanged.
                        strReplaceString = HttpUtility.HtmlEncode(strReplaceString)
                    End If

                    strNewValue = System.Text.RegularExpressions.Regex.Replace(strNewValue, strSearchString, strReplaceString, RegexOptions.IgnoreCase)

                    ' The escaped form covers templates in which the angle brackets of a marker
                    ' were stored as entities.
                    strSearchString = "(&lt;#" & _ControlArray(iCount, 0) & "#&gt;)"
                    strNewValue = System.Text.RegularExpressions.Regex.Replace(strNewValue, strSearchString, strReplaceString, RegexOptions.IgnoreCase)
                End If
            Next

        Catch ex As Exception

        End Try
        Return strNewValue

    End Function

    ''' <summary>
    ''' Writes one "Label: value" line per remaining row and pads after the colon so values line up
    ''' under the longest label. It can then add the sender's IP address and reverse DNS.
    ''' </summary>
    Private Function BuildTextMessage(ByVal intControlCount As Integer) As String

        Dim intMaxChars As Integer = 0
        Dim strMessage As String = ""
        Dim strFields As String = ""
        Dim iCount As Integer
        Dim strUserHost As String
        Dim strReverseDNS As String


        Try
            ' Besides measuring the labels, this call rewrites columns 0 and 2 into display names,
            ' so the labels printed below are the display names.
            intMaxChars = GetMaxFieldNameLength(intControlCount)

            For iCount = 0 To intControlCount - 1
                If Trim(_ControlArray(iCount, 0)) <> "" Then

                    If Trim(_ControlArray(iCount, 2)) = "" Then
                        ' Padding example: with a longest label of 10, the label "Email" (5
                        ' characters) gives "Email: " plus 5 spaces before the value.
                        strFields = _ControlArray(iCount, 0) & ": " & Spaces(intMaxChars - Len(_ControlArray(iCount, 0))) & _
                            _ControlArray(iCount, 1) & vbCrLf

                        strMessage = strMessage & strFields
                        ' A line longer than 95 characters is followed by a blank line to set it
                        ' apart from the next field.
                        If Len(strFields) > 95 Then
                            strMessage = strMessage & vbCrLf
                        End If

                    Else
                        ' For a merged radio group, "True" prints the group label with the chosen
                        ' button's name. A group with nothing checked keeps "False" on its first
                        ' row and prints Not Selected.
                        If Trim(_ControlArray(iCount, 1)) = "True" Then
                            strFields = _ControlArray(iCount, 2) & ": " & Spaces(intMaxChars - Len(_ControlArray(iCount, 2))) & _
                                _ControlArray(iCount, 0) & vbCrLf

                            strMessage = strMessage & strFields
                            If Len(strFields) > 95 Then
                                strMessage = strMessage & vbCrLf
                            End If

                        Else
                            strFields = _ControlArray(iCount, 2) & ": " & Spaces(intMaxChars - Len(_ControlArray(iCount, 2))) & _
                                "Not Selected" & vbCrLf

                            strMessage = strMessage & strFields
                            If Len(strFields) > 95 Then
                                strMessage = strMessage & vbCrLf
                            End If
                        End If
                    End If
                End If

            Next

            If _IncludeUserIdentity = True Then
                strMessage &= vbCrLf
                strUserHost = _Context.Request.UserHostAddress.ToString
                If Len(strUserHost) > 0 Then
                    ' Labels are measured without the colon, as the field lines are; Spaces
                    ' returns nothing for a negative count, so long labels simply go unpadded.
                    strMessage &= "IP Address: " & Spaces(intMaxChars - Len("IP Address")) & strUserHost & vbCrLf
                    ' A failed lookup returns an empty string, which is shown as Unknown.
                    strReverseDNS = GetReverseDNS(strUserHost)
                    If Len(strReverseDNS) > 0 Then
                        strMessage &= "Reverse DNS: " & Spaces(intMaxChars - Len("Reverse DNS")) & strReverseDNS & vbCrLf
                    Else
                        strMessage &= "Reverse DNS: " & Spaces(intMaxChars - Len("Reverse DNS")) & "Unknown" & vbCrLf
                    End If
                Else
                    strMessage &= "IP Address: " & Spaces(intMaxChars - Len("IP Address")) & "Unknown" & vbCrLf
                    strMessage &= "Reverse DNS: " & Spaces(intMaxChars - Len("Reverse DNS")) & "Unknown" & vbCrLf
                End If

            End If

        Catch ex As Exception

        End Try

        Return strMessage

    End Function

    ''' <summary>
    ''' Returns a template's text and keeps it in the ASP.NET cache under its path, with a file
    ''' dependency so that editing the file evicts the entry. A missing or unreadable file yields an
    ''' empty string.
    ''' </summary>
    Private Function ReadTemplateFile(ByVal strFileName As String) As String

        Dim strFile As String = ""

        Try
            If IsNothing(_Context.Cache.Item(strFileName)) Then
                Dim fs As New FileStream(strFileName, FileMode.Open, FileAccess.Read)
                Dim sr As New StreamReader(fs)
                strFile = sr.ReadToEnd()
                sr.Close()
                fs.Close()

                Dim cacheDep As New System.Web.Caching.CacheDependency(strFileName)
                _Context.Cache.Insert(strFileName, strFile, cacheDep)
            Else
                ' The cached Object is converted to String implicitly.
                strFile = _Context.Cache.Item(strFileName)
            End If

        Catch ex As Exception

        End Try
        Return strFile

    End Function

    ''' <summary>
    ''' Fills the reply template's markers, HTML-encoding values only when the reply is sent as
    ''' HTML. An absent template gives an empty body, and Initiate then sends no reply.
    ''' </summary>
    Private Function BuildAutoResponseBody(ByVal strTemplateFile As String, ByVal intControlCount As Integer) As String

        Dim lstrNewMessage As String = ""

        Try
            lstrNewMessage = ReadTemplateFile(strTemplateFile)
            lstrNewMessage = ReplaceFieldTokens(lstrNewMessage, intControlCount, False, AR_HTMLFormat)

        Catch ex As Exception

        End Try
        Return lstrNewMessage

    End Function


    ''' <summary>
    ''' Fills the main template's markers with HTML-encoded values, then replaces
    ''' &lt;#Message_Body#&gt; or its escaped form with a table of all fields.
    ''' </summary>
    Private Function BuildHtmlMessage(ByVal strTemplateFile As String, ByVal intControlCount As Integer) As String

        Dim strText As String
        Dim lstrNewMessage As String = ""


        Try
            lstrNewMessage = ReadTemplateFile(strTemplateFile)
            ' Runs before BuildHtmlTable, whose first step renames rows to display names, so
            ' markers here still use control IDs.
            lstrNewMessage = ReplaceFieldTokens(lstrNewMessage, intControlCount, False, True)

            ' The table is built even when the template has no Message_Body marker, and its "$"
            ' signs are doubled for the same reason as field values.
            strText = BuildHtmlTable(intControlCount).Replace("$", "$$")
            ' An empty or missing template leaves the body empty.
            If Len(Trim(lstrNewMessage)) > 0 Then
                lstrNewMessage = System.Text.RegularExpressions.Regex.Replace(lstrNewMessage, "(<#Message_Body#>)", strText, RegexOptions.IgnoreCase)
                lstrNewMessage = System.Text.RegularExpressions.Regex.Replace(lstrNewMessage, "(&lt;#Message_Body#&gt;)", strText, RegexOptions.IgnoreCase)
            End If

        Catch ex As Exception

        End Try
        Return lstrNewMessage

    End Function

    ''' <summary>
    ''' Looks up the host name for an IP address and uses the current request's address when given a
    ''' blank one. Any lookup failure returns an empty string, which callers show as Unknown.
    ''' </summary>
    Private Function GetReverseDNS(ByVal strIP As String) As String

        Dim lstrDNS As String = ""

        Try
            If Len(Trim(strIP)) <= 0 Then
                strIP = _Context.Request.UserHostAddress
            End If

            Dim ips As System.Net.IPHostEntry = System.Net.Dns.GetHostByAddress(strIP)
            lstrDNS = ips.HostName.ToString

        Catch ex As Exception

        End Try
        Return lstrDNS

    End Function

    ''' <summary>
    ''' Maps a field or group ID to its label from NiceNames, or returns the trimmed ID when there
    ''' is no entry; blank or Nothing input returns an empty string.
    ''' </summary>
    Private Function GetNiceName(ByVal strName As String) As String

        Dim iNamePos As Integer
        Dim iOpenParenPos As Integer
        Dim iCloseParenPos As Integer
        Dim strTempFieldName As String = Trim(strName)
        Dim strTempFieldNameLC As String
        Dim strTempNiceNames As String = Trim(NiceNames)
        Dim strTempNiceNamesLC As String

        strTempFieldNameLC = Trim(LCase(strName))
        strTempNiceNamesLC = Trim(LCase(NiceNames))

        If Trim(strName) <> "" Then
            ' The lowercase copies make the match ignore letter case. The lookbehind stops "name"
            ' from matching inside "lastname(", and whitespace may sit between the ID and "(".
            Dim objMatch As Match = Regex.Match(strTempNiceNamesLC, "(?<!\w)" & Regex.Escape(strTempFieldNameLC) & "\s*\(")
            If objMatch.Success Then
                ' Converts the zero-based Match.Index to the one-based position that InStr
                ' expects.
                iNamePos = objMatch.Index + 1
            End If

            If iNamePos > 0 Then
                iOpenParenPos = InStr(iNamePos, strTempNiceNamesLC, "(")
                ' Both searches start at the ID, so the label ends at the first ")" after it.
                iCloseParenPos = InStr(iNamePos, strTempNiceNamesLC, ")")

                ' Trace: NiceNames "fname(First Name)" and ID "fname" give open 6 and close 17.
                ' The label length is 10 > 0 and 16 < 17, so Mid takes positions 7 to 16 of the
                ' original-case text, "First Name". Empty parentheses give length 0 and keep the
                ' ID.
                If (((iCloseParenPos - iOpenParenPos) - 1) > 0) And ((iOpenParenPos + (iCloseParenPos - iOpenParenPos)) - 1 < Len(strTempNiceNamesLC)) Then
                    strTempFieldName = Mid(strTempNiceNames, iOpenParenPos + 1, iCloseParenPos - iOpenParenPos - 1)
                End If
            End If
        End If

        Return strTempFieldName

    End Function

    ''' <summary>
    ''' Joins the values of selected items with ", ", so selecting A and C of A, B, C gives "A, C".
    ''' With no selection it returns "No items selected".
    ''' </summary>
    Private Function GetCheckBoxListValues(ByVal objCBL As CheckBoxList) As String

        Dim iCount As Integer
        Dim intCBLItems As Integer = 0
        Dim strListData As String = ""
        Dim strDelimiter As String = ""

        Try
            For iCount = 0 To objCBL.Items.Count - 1
                If objCBL.Items(iCount).Selected = True Then
                    strListData = strListData & strDelimiter & objCBL.Items(iCount).Value
                    strDelimiter = ", "
                    intCBLItems += 1
                End If
            Next

            If intCBLItems = 0 Then
                strListData = "No items selected"
            End If

        Catch ex As Exception

        End Try

        Return strListData

    End Function

    ''' <summary>
    ''' Appends this submission as one row of a "User" table in XMLFileName. It runs after the
    ''' message builders, so column names are the display names they wrote into the grid. When the
    ''' file does not exist, a DataSet named after the file gets one string column per field;
    ''' otherwise the schema comes from the existing file.
    ''' </summary>
    Private Sub WriteXmlFile(ByVal intControlCount As Integer)

        Dim dr As Data.DataRow
        Dim ds As Data.DataSet
        Dim iCount As Integer
        Dim strTableName As String
        Dim dt As Data.DataTable
        Dim lstrDNS As String
        Dim strUserHost As String


        Try
            ' The resolved absolute path is stored back into the property.
            XMLFileName = ResolveFilePath(XMLFileName)

            If Len(Trim(XMLFileName)) > 0 Then
                strTableName = System.IO.Path.GetFileNameWithoutExtension(XMLFileName)

                If Not System.IO.File.Exists(XMLFileName) Then
                    ds = New System.Data.DataSet(strTableName)
                    dt = ds.Tables.Add("User")

                    For iCount = 0 To intControlCount - 1
                        If Trim(_ControlArray(iCount, 0)) <> "" Then
                            If Trim(_ControlArray(iCount, 2)) = "" Then
                                ' Spaces become underscores because column names turn into XML
                                ' element names; radio groups use their group label as the column
                                ' name.
                                dt.Columns.Add(Replace(_ControlArray(iCount, 0), " ", "_"), System.Type.GetType("System.String"))
                            ElseIf Trim(_ControlArray(iCount, 1)) = "True" Then
                                dt.Columns.Add(Replace(_ControlArray(iCount, 2), " ", "_"), System.Type.GetType("System.String"))
                            Else
                                dt.Columns.Add(Replace(_ControlArray(iCount, 2), " ", "_"), System.Type.GetType("System.String"))
                            End If
                        End If
                    Next

                    If _IncludeUserIdentity = True Then
                        dt.Columns.Add("IP_Address", System.Type.GetType("System.String"))
                        dt.Columns.Add("Reverse_DNS", System.Type.GetType("System.String"))
                    End If

                Else
                    ds = New System.Data.DataSet()
                    ' ReadXml infers the tables from the file, so the file must already hold a
                    ' User table whose columns include each current field name. A missing column
                    ' makes the indexer below throw, and the catch drops the row.
                    ds.ReadXml(XMLFileName)
                End If

                dr = ds.Tables("User").NewRow

                For iCount = 0 To intControlCount - 1
                    If Trim(_ControlArray(iCount, 0)) <> "" Then
                        If Trim(_ControlArray(iCount, 2)) = "" Then
                            dr(Replace(_ControlArray(iCount, 0), " ", "_")) = _ControlArray(iCount, 1)
                        ElseIf Trim(_ControlArray(iCount, 1)) = "True" Then
                            dr(Replace(_ControlArray(iCount, 2), " ", "_")) = _ControlArray(iCount, 0)
                        Else
                            dr(Replace(_ControlArray(iCount, 2), " ", "_")) = "Not Selected"
                        End If
                    End If
                Next

                If _IncludeUserIdentity = True Then
                    strUserHost = _Context.Request.UserHostAddress.ToString
                    If Len(strUserHost) > 0 Then
                        dr("IP_Address") = strUserHost
                        lstrDNS = GetReverseDNS(strUserHost)
                        If Len(lstrDNS) > 0 Then
                            dr("Reverse_DNS") = lstrDNS
                        Else
                            dr("Reverse_DNS") = "Unknown"
                        End If
                    Else
                        dr("IP_Address") = "Unknown"
                        dr("Reverse_DNS") = "Unknown"
                    End If
                End If

                ds.Tables("User").Rows.Add(dr)
                ' WriteXml rewrites the whole file, which is why Initiate runs this method under
                ' the shared lock.
                ds.WriteXml(XMLFileName)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Renders the rows as a two-column HTML table with the classes msgtable, fieldname and
    ''' fieldval for the template to style. Values are HTML-encoded; labels and radio button names
    ''' are written as they stand.
    ''' </summary>
    Private Function BuildHtmlTable(ByVal intControlCount As Integer) As String

        Dim intMaxChars As Integer
        Dim strMessage As String = ""
        Dim strTablePct As String = "100%"
        Dim strTableBorder As String = "0"
        Dim strLeftCol As String = "200"
        Dim strRightCol As String = ""
        Dim strLeftValign As String = "top"
        Dim strRightValign As String = "top"

        Dim iCount As Integer
        Dim strUserHost As String
        Dim lstrReverseDNS As String

        Try
            ' The returned width plays no part in the HTML; the call matters because it renames
            ' columns 0 and 2 to display names.
            intMaxChars = GetMaxFieldNameLength(intControlCount)

            strMessage &= "<table class=""msgtable"" width=""" & strTablePct & """ border=""" & strTableBorder & """>" & vbCrLf

            For iCount = 0 To intControlCount - 1
                If Trim(_ControlArray(iCount, 0)) <> "" Then

                    If Trim(_ControlArray(iCount, 2)) = "" Then
                        strMessage &= "<tr>" & vbCrLf
                        strMessage &= "<td width=""" & strLeftCol & """ valign=""" & strLeftValign & """><strong>" & _
                            _ControlArray(iCount, 0) & "</strong></td>" & vbCrLf
                        ' strRightCol is an empty local, so the branch without a width attribute
                        ' is the one taken.
                        If Len(Trim(strRightCol)) > 0 Then
                            strMessage &= "<td class=""fieldname"" width=""" & strRightCol & """ valign=""" & strRightValign & """>" & _
                                HttpUtility.HtmlEncode(_ControlArray(iCount, 1)) & "</td>" & vbCrLf
                        Else
                            strMessage &= "<td class=""fieldval"" valign=""" & strRightValign & """>" & _
                                HttpUtility.HtmlEncode(_ControlArray(iCount, 1)) & "</td>" & vbCrLf
                        End If
                        strMessage &= "</tr>" & vbCrLf

                    ElseIf Trim(_ControlArray(iCount, 1)) = "True" Then

                        strMessage &= "<tr>" & vbCrLf
                        strMessage &= "<td class=""fieldname"" width=""" & strLeftCol & """ valign=""" & strLeftValign & """><strong>" & _
                            _ControlArray(iCount, 2) & "</strong></td>" & vbCrLf
                        If Len(Trim(strRightCol)) > 0 Then
                            strMessage &= "<td class=""fieldval"" width=""" & strRightCol & """ valign=""" & strRightValign & """>" & _
                                _ControlArray(iCount, 0) & "</td>" & vbCrLf
                        Else
                            strMessage &= "<td class=""fieldval"" valign=""" & strRightValign & """>" & _
                                _ControlArray(iCount, 0) & "</td>" & vbCrLf
                        End If
                        strMessage &= "</tr>" & vbCrLf

                    Else

                        strMessage &= "<tr>" & vbCrLf
                        strMessage &= "<td width=""" & strLeftCol & """ valign=""" & strLeftValign & """><strong>" & _
                            _ControlArray(iCount, 2) & "</strong></td>" & vbCrLf
                        If Len(Trim(strRightCol)) > 0 Then
                            strMessage &= "<td class=""fieldname"" width=""" & strRightCol & """ valign=""" & strRightValign & """>" & _
                                "Not selected" & "</td>" & vbCrLf
                        Else
                            strMessage &= "<td class=""fieldval"" valign=""" & strRightValign & """>" & _
                                "Not selected" & "</td>" & vbCrLf
                        End If
                        strMessage &= "</tr>" & vbCrLf

                    End If
                End If

            Next

            ' The identity rows follow the text layout, with Unknown for a blank address or a
            ' failed lookup.
            If _IncludeUserIdentity = True Then
                strMessage &= vbCrLf
                strUserHost = _Context.Request.UserHostAddress.ToString
                If Len(strUserHost) > 0 Then
                    strMessage &= "<tr>" & vbCrLf
                    strMessage &= "<td class=""fieldname"" width=""" & strLeftCol & """ valign=""" & strLeftValign & """><strong>" & _
                        "IP Address" & "</strong></td>" & vbCrLf
                    If Len(Trim(strRightCol)) > 0 Then
                        strMessage &= "<td class=""fieldval"" width=""" & strRightCol & """ valign=""" & strRightValign & """>" & _
                            strUserHost & "</td>" & vbCrLf
                    Else
                        strMessage &= "<td class=""fieldval"" valign=""" & strRightValign & """>" & _
                            strUserHost & "</td>" & vbCrLf
                    End If
                    strMessage &= "</tr>" & vbCrLf

                    lstrReverseDNS = GetReverseDNS(strUserHost)
                    If Len(lstrReverseDNS) > 0 Then
                        strMessage &= "<tr>" & vbCrLf
                        strMessage &= "<td class=""fieldname"" width=""" & strLeftCol & """ valign=""" & strLeftValign & """><strong>" & _
                            "Reverse DNS" & "</strong></td>" & vbCrLf
                        If Len(Trim(strRightCol)) > 0 Then
                            strMessage &= "<td class=""fieldval"" width=""" & strRightCol & """ valign=""" & strRightValign & """>" & _
                                lstrReverseDNS & "</td>" & vbCrLf
                        Else
                            strMessage &= "<td class=""fieldval"" valign=""" & strRightValign & """>" & _
                                lstrReverseDNS & "</td>" & vbCrLf
                        End If
                        strMessage &= "</tr>" & vbCrLf
                    Else
                        strMessage &= "<tr>" & vbCrLf
                        strMessage &= "<td class=""fieldname"" width=""" & strLeftCol & """ valign=""" & strLeftValign & """><strong>" & _
                            "Reverse DNS" & "</strong></td>" & vbCrLf
                        If Len(Trim(strRightCol)) > 0 Then
                            strMessage &= "<td class=""fieldval"" width=""" & strRightCol & """ valign=""" & strRightValign & """>" & _
                                "Unknown" & "</td>" & vbCrLf
                        Else
                            strMessage &= "<td class=""fieldval"" valign=""" & strRightValign & """>" & _
                                "Unknown" & "</td>" & vbCrLf
                        End If
                        strMessage &= "</tr>" & vbCrLf
                    End If
                Else
                    strMessage &= "<tr>" & vbCrLf
                    strMessage &= "<td class=""fieldname"" width=""" & strLeftCol & """ valign=""" & strLeftValign & """><strong>" & _
                        "IP Address" & "</strong></td>" & vbCrLf
                    If Len(Trim(strRightCol)) > 0 Then
                        strMessage &= "<td class=""fieldval"" width=""" & strRightCol & """ valign=""" & strRightValign & """>" & _
                            "Unknown" & "</td>" & vbCrLf
                    Else
                        strMessage &= "<td class=""fieldval"" valign=""" & strRightValign & """>" & _
                            "Unknown" & "</td>" & vbCrLf
                    End If
                    strMessage &= "</tr>" & vbCrLf

                    strMessage &= "<tr>" & vbCrLf
                    strMessage &= "<td class=""fieldname"" width=""" & strLeftCol & """ valign=""" & strLeftValign & """><strong>" & _
                        "Reverse DNS" & "</strong></td>" & vbCrLf
                    If Len(Trim(strRightCol)) > 0 Then
                        strMessage &= "<td class=""fieldval"" width=""" & strRightCol & """ valign=""" & strRightValign & """>" & _
                            "Unknown" & "</td>" & vbCrLf
                    Else
                        strMessage &= "<td class=""fieldval"" valign=""" & strRightValign & """>" & _
                            "Unknown" & "</td>" & vbCrLf
                    End If
                    strMessage &= "</tr>" & vbCrLf
                End If
            End If

            strMessage &= "</table>" & vbCrLf

        Catch ex As Exception

        End Try

        Return strMessage

    End Function

    ''' <summary>
    ''' Runs marker substitution over the address, subject, header, footer and reply properties and
    ''' writes the results back, so AR_ToAddr "&lt;#Email#&gt;" becomes the posted Email value.
    ''' Initiate calls it after radio merging and before any renaming, so markers name control IDs.
    ''' </summary>
    Private Sub ReplacePropertyTokens(ByVal intControlCount As Integer)


        Try
            If Len(Trim(MailToAddr)) > 0 Then
                MailToAddr = ReplaceFieldTokens(MailToAddr.ToString(), intControlCount, True)
            End If

            If Len(Trim(MailFromAddr)) > 0 Then
                MailFromAddr = ReplaceFieldTokens(MailFromAddr.ToString(), intControlCount, False)
            End If

            If Len(Trim(MailCCAddr)) > 0 Then
                MailCCAddr = ReplaceFieldTokens(MailCCAddr.ToString(), intControlCount, False)
            End If

            If Len(Trim(MailBCCAddr)) > 0 Then
                MailBCCAddr = ReplaceFieldTokens(MailBCCAddr.ToString(), intControlCount, False)
            End If

            If Len(Trim(MailSubject)) > 0 Then
                MailSubject = ReplaceFieldTokens(MailSubject.ToString(), intControlCount, False)
            End If

            If Len(Trim(MsgHeader)) > 0 Then
                MsgHeader = ReplaceFieldTokens(MsgHeader.ToString(), intControlCount, False)
            End If

            If Len(Trim(MsgFooter)) > 0 Then
                MsgFooter = ReplaceFieldTokens(MsgFooter.ToString(), intControlCount, False)
            End If

            If Len(Trim(AR_ToAddr)) > 0 Then
                AR_ToAddr = ReplaceFieldTokens(AR_ToAddr.ToString(), intControlCount, False)
            End If

            If Len(Trim(AR_FromAddr)) > 0 Then
                AR_FromAddr = ReplaceFieldTokens(AR_FromAddr.ToString(), intControlCount, False)
            End If

            If Len(Trim(AR_Subject)) > 0 Then
                AR_Subject = ReplaceFieldTokens(AR_Subject.ToString(), intControlCount, False)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Walks the control tree depth-first from objParentControl. It appends the IDs of recognised
    ''' input controls to _FieldList and those of HtmlInputFile controls to _FileList, each followed
    ''' by "~". Field order in the message follows this walk.
    ''' </summary>
    Private Sub CollectFormControls(ByVal objParentControl As Control)

        Dim objCurrentChild As Control
        Dim strHtmlControls As String = "System.Web.UI.HtmlControls.HtmlInputHidden " & _
            "System.Web.UI.HtmlControls.HtmlInputCheckBox " & _
            "System.Web.UI.HtmlControls.HtmlInputRadioButton " & _
            "System.Web.UI.HtmlControls.HtmlInputText " & _
            "System.Web.UI.HtmlControls.HtmlSelect " & _
            "System.Web.UI.HtmlControls.HtmlTextArea"

        Dim strWebControls As String = "System.Web.UI.WebControls.CheckBox " & _
            "System.Web.UI.WebControls.DropDownList " & _
            "System.Web.UI.WebControls.RadioButton " & _
            "System.Web.UI.WebControls.TextBox " & _
            "System.Web.UI.WebControls.CheckBoxList " & _
            "System.Web.UI.WebControls.RadioButtonList"

        Try
            For Each objCurrentChild In objParentControl.Controls
                ' Children are visited before the child itself is tested, so a container's inner
                ' fields are listed ahead of the container.
                If objCurrentChild.HasControls() Then
                    Call CollectFormControls(objCurrentChild)
                End If


                ' InStr tests whether the full type name occurs in the space-separated lists, and
                ' a nonzero position counts as True in the Or.
                If InStr(strHtmlControls, objCurrentChild.GetType().ToString()) Or InStr(strWebControls, objCurrentChild.GetType().ToString()) Then
                    ' Controls directly inside a CheckBoxList are not listed separately, since the
                    ' list is read as a whole.
                    If Not TypeOf objParentControl Is CheckBoxList Then
                        If blnUseFieldIgnoreArray Then
                            ' Compares the lowercased, trimmed ID against the sorted ignore array;
                            ' a negative result means the ID is absent, so it is kept.
                            If Array.BinarySearch(_FieldIgnoreArray, LCase(Trim(objCurrentChild.ID.ToString))) < 0 Then
                                _FieldList &= objCurrentChild.ID.ToString & "~"
                            End If
                        Else
                            _FieldList &= objCurrentChild.ID.ToString & "~"
                        End If
                    End If
                ElseIf Trim(objCurrentChild.GetType().ToString()) = "System.Web.UI.HtmlControls.HtmlInputFile" Then
                    If blnUseFieldIgnoreArray Then
                        If Array.BinarySearch(_FieldIgnoreArray, LCase(Trim(objCurrentChild.ID.ToString))) < 0 Then
                            _FileList &= objCurrentChild.ID.ToString & "~"
                        End If
                    Else
                        _FileList &= objCurrentChild.ID.ToString & "~"
                    End If
                End If
            Next
        Catch e As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sends the main message through System.Web.Mail when MailToAddr is one valid address and a
    ''' server is set. Each upload is saved to a temporary folder, attached, and deleted afterwards.
    ''' Errors are thrown again in a wrapper, so Initiate stops before the XML write, the reply and
    ''' the redirect.
    ''' </summary>
    Private Sub SendMail(ByVal strMsgBody As String, ByVal intControlCount As Integer)
        Dim aryFileList() As String
        Dim strFileName As String
        Dim intAttachCount As Integer = 0
        Dim objAttachment As MailAttachment
        Dim msg As New MailMessage
        Dim objFile As HtmlInputFile
        Dim intStart As Integer
        Dim strAttachNames As String = ""
        ' Anchored with \A and \z, so it accepts exactly one address; two addresses separated by
        ' ";" fail the check, and nothing is sent.
        Dim strPatternMail As String = "\A\w+([-+.]\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*\z"
        Dim strAttachPaths As String = ""
        Dim strDeleteFile As String = ""
        Dim strSaveDir As String
        Dim strBody As String = ""
        Dim intPos As Integer

        Try
            If Len(Trim(MailToAddr)) > 0 Then
                If Regex.IsMatch(MailToAddr, strPatternMail, RegexOptions.IgnoreCase) Then
                    msg.To = MailToAddr

                    If Len(Trim(MailServer)) > 0 Then
                        ' Copy addresses are passed on without the pattern check.
                        If Len(Replace(Trim(MailCCAddr), ",", ";")) > 0 Then
                            msg.Cc = MailCCAddr
                        End If

                        If Len(Replace(Trim(MailBCCAddr), ",", ";")) > 0 Then
                            msg.Bcc = MailBCCAddr
                        End If

                        ' An empty or invalid sender falls back to the recipient address.
                        If Len(Trim(MailFromAddr)) > 0 Then
                            If Regex.IsMatch(MailFromAddr, strPatternMail, RegexOptions.IgnoreCase) Then
                                msg.From = MailFromAddr
                            Else
                                msg.From = MailToAddr
                            End If
                        Else
                            msg.From = MailToAddr
                        End If

                        msg.Subject = MailSubject

                        ' Evaluation mode overrides the configured subject.
                        If _Eval = True Then
                            msg.Subject = "This message was sent using ASP.NET Auto Email (Trial Version)"
                        End If

                        If HTMLFormat Then
                            msg.BodyFormat = MailFormat.Html
                        Else
                            msg.BodyFormat = MailFormat.Text
                        End If

                        Select Case UCase(Trim(MsgPriority))
                            Case "HIGH"
                                msg.Priority = MailPriority.High
                            Case "NORMAL"
                                msg.Priority = MailPriority.Normal
                            Case "LOW"
                                msg.Priority = MailPriority.Low
                            Case Else
                                msg.Priority = MailPriority.Normal
                        End Select

                        ' The header goes in only for text bodies; HTML bodies take their layout
                        ' from the template.
                        If Not HTMLFormat Then
                            strBody = Replace(MsgHeader, "/n", vbCrLf) & vbCrLf & vbCrLf
                        End If

                        strBody &= strMsgBody

                        If Trim(_FileList) <> "" Then
                            ' Strips the trailing "~" before splitting, so "Resume~Photo~" gives
                            ' two IDs.
                            If InStr(_FileList, "~") > 1 Then
                                _FileList = Left(_FileList, Len(_FileList) - 1)
                                aryFileList = _FileList.Split("~")
                            End If

                            If Len(Trim(TempDir)) > 0 And Right(Trim(TempDir), 1) <> "\" Then
                                TempDir = Trim(TempDir) & "\"
                            End If

                            For intPos = 0 To aryFileList.GetUpperBound(0)
                                objFile = CType(Me.FindControl(Trim(aryFileList(intPos))), HtmlInputFile)
                                ' Empty file inputs are skipped.
                                If Not objFile Is Nothing AndAlso Len(objFile.PostedFile.FileName) > 0 Then
                                    If Not IsNumeric(MaxAttachmentSize) Then
                                        MaxAttachmentSize = 3
                                    End If

                                    ' With MaxAttachmentSize 3, uploads of up to 3,145,728 bytes
                                    ' are attached. Larger uploads are left out without notice,
                                    ' and 0 accepts any size.
                                    If objFile.PostedFile.ContentLength <= 1048576 * MaxAttachmentSize Or MaxAttachmentSize = 0 Then
                                        ' Browsers may send a full client path. After the slashes
                                        ' are normalized, GetFileName keeps the last part, so
                                        ' C:\docs\cv.pdf gives cv.pdf.
                                        strFileName = Replace(objFile.PostedFile.FileName, "/", "\")
                                        strFileName = System.IO.Path.GetFileName(strFileName)
                                        ' Skips names made only of dots and spaces.
                                        If Len(strFileName.Trim("."c, " "c)) > 0 Then
                                            ' Each upload gets a new folder named by a 32-digit
                                            ' hex GUID. This keeps same-named files from separate
                                            ' requests apart and lets cleanup remove the folder.
                                            strSaveDir = TempDir & Guid.NewGuid().ToString("N") & "\"
                                            System.IO.Directory.CreateDirectory(strSaveDir)
                                            objFile.PostedFile.SaveAs(strSaveDir & strFileName)
                                            objAttachment = New MailAttachment(strSaveDir & strFileName)
                                            strAttachNames = strAttachNames & strFileName & ", "
                                            msg.Attachments.Add(objAttachment)
                                            ' Paths are kept "|"-terminated for the cleanup in
                                            ' Finally.
                                            strAttachPaths = strAttachPaths & strSaveDir & strFileName & "|"
                                            intAttachCount += 1
                                        End If
                                    End If
                                End If
                            Next

                            If Not HTMLFormat Then
                                ' Left with length minus 2 drops the trailing ", " from the name
                                ' list.
                                If intAttachCount = 1 Then
                                    strBody = strBody & vbCrLf & "There is a file attached -- (" & Left(strAttachNames, Len(strAttachNames) - 2) & ")"
                                ElseIf intAttachCount > 1 Then
                                    strBody = strBody & vbCrLf & "There are " & intAttachCount.ToString & " attachments -- (" & Left(strAttachNames, Len(strAttachNames) - 2) & ")"
                                End If
                            End If
                        End If

                        If Not HTMLFormat Then
                            strBody = strBody & vbCrLf & vbCrLf & Replace(MsgFooter, "/n", vbCrLf) & vbCrLf
                        End If

                        If _Eval = True Then
                            If HTMLFormat Then
                                strBody &= vbCrLf & "<br><br>p.s. This message was brought to you using Example Components' AutoEmail.NET control. <br>" & vbCrLf
                                strBody &= "Learn more about Example Components' products at <a href=""http://www.components.example/products/"">http://www.components.example/products/"
                            Else
                                strBody &= vbCrLf & "p.s. This message was brought to you using Example Components' AutoEmail.NET control. " & vbCrLf
                                strBody &= "Learn more about Example Components' products at http://www.components.example/products/"
                            End If
                        End If

                        msg.Body = strBody

                        If Trim(MailServer) <> "" Then
                            ' SmtpMail.SmtpServer is a shared setting, so it applies to every
                            ' later send in the process.
                            SmtpMail.SmtpServer = MailServer
                        End If
                        SmtpMail.Send(msg)

                    ElseIf Not XMLOnly Then
                        Throw New Exception("MailServer not specified, email not sent...If you do not want to send email, set XMLOnly = True and specify a path with write access for your XML file.")
                    End If
                End If
            End If

        Catch ex As Exception
            ' Err.GetException supplies the original error as the inner exception.
            Throw New Exception("Email Not Sent: ", Err.GetException())
        Finally
            ' Remove the saved attachment files and their folders
            If intAttachCount > 0 Then
                ' Walks the "|"-terminated list. Each pass takes the text up to the next "|",
                ' deletes that file, then deletes its folder, which is empty only once the file is
                ' gone. For example, "T\a1\x.pdf|" yields T\a1\x.pdf and then the folder T\a1\.
                intPos = InStr(strAttachPaths, "|")
                intStart = 1
                Do While intPos > 0
                    strDeleteFile = Mid(strAttachPaths, intStart, intPos - intStart)
                    intStart = intPos + 1
                    intPos = InStr(intStart, strAttachPaths, "|")
                    System.IO.File.Delete(strDeleteFile)
                    System.IO.Directory.Delete(Left(strDeleteFile, InStrRev(strDeleteFile, "\")))
                Loop
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sends the prepared _ARBody to AR_ToAddr when it passes the single-address pattern; any
    ''' failure is ignored, so the redirect still happens.
    ''' </summary>
    Private Sub SendAutoResponse()
        Dim msg As MailMessage
        Dim strPatternMail As String = "\A\w+([-+.]\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*\z"

        Try
            msg = New MailMessage

            If Len(Trim(AR_ToAddr)) > 0 Then
                If Regex.IsMatch(AR_ToAddr, strPatternMail, RegexOptions.IgnoreCase) Then

                    ' Sender choice: an invalid AR_FromAddr is replaced with MailToAddr. A blank
                    ' one takes MailToAddr, or AR_ToAddr itself when MailToAddr is also blank.
                    If Len(Trim(AR_FromAddr)) > 0 Then
                        If Not Regex.IsMatch(AR_FromAddr, strPatternMail, RegexOptions.IgnoreCase) Then
                            AR_FromAddr = MailToAddr
                        End If
                    ElseIf Len(Trim(MailToAddr)) > 0 Then
                        AR_FromAddr = MailToAddr
                    Else
                        AR_FromAddr = AR_ToAddr
                    End If

                    msg.To = AR_ToAddr
                    msg.From = AR_FromAddr

                    If Len(Trim(AR_Subject)) > 0 Then
                        msg.Subject = AR_Subject
                    Else
                        msg.Subject = "We have received your information"
                    End If

                    If _Eval = True Then
                        msg.Subject = "Auto Response sent via ASP.NET Auto Email (Trial Version)"
                    End If

                    If AR_HTMLFormat Then
                        msg.BodyFormat = MailFormat.Html
                    Else
                        msg.BodyFormat = MailFormat.Text
                    End If

                    msg.Body = _ARBody

                    ' Unlike in SendMail, the server is assigned without a check for blank.
                    SmtpMail.SmtpServer = MailServer
                    SmtpMail.Send(msg)


                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    ' Returns the index of the checked entry of a radio group, or -1.
    Private Function FindCheckedRadio(ByVal strSearchString As String, ByVal intCount As Integer) As Integer

        Dim intReturnVal As Integer = -1
        Dim iCount As Integer = 0
        Dim blnFound As Boolean = False


        ' Scans only the first intCount rows and stops at the first row of the group whose value
        ' reads TRUE in any letter case.
        While iCount <= (intCount - 1) And blnFound = False
            If Trim(_ControlArray(iCount, 2)) = Trim(strSearchString) And _
            Trim(UCase(_ControlArray(iCount, 1))) = "TRUE" Then
                intReturnVal = iCount
                blnFound = True
            End If
            iCount += 1
        End While
        Return intReturnVal
    End Function

    ''' <summary>
    ''' Merges each radio group into the row of its first button: the checked button's ID, value and
    ''' group are copied there, and every later row of the group is blanked. A group with nothing
    ''' checked keeps its first row as it is, holding "False", which the builders print as Not
    ''' Selected.
    ''' </summary>
    Private Sub ProcessRadioGroups(ByVal intControlCount As Integer)

        Dim strArray() As String
        Dim intCount As Integer
        Dim intFirstRadio As Integer
        Dim intCheckedRadio As Integer
        Dim strLastRadio As String = ""

        Try
            If Trim(_RadioList) <> "" Then
                ' Remove the last comma from the list of Radio buttons
                _RadioList = Left(_RadioList, Len(_RadioList) - 1)
                ' "Size,Color,Size" splits and sorts to Color, Size, Size; strLastRadio then skips
                ' the repeated Size.
                strArray = _RadioList.Split(",")
                Array.Sort(strArray)

                For intCount = 0 To strArray.GetUpperBound(0)
                    If strLastRadio <> Trim(strArray(intCount)) Then
                        intFirstRadio = FindFirstRadio(strArray(intCount), intControlCount)
                        intCheckedRadio = FindCheckedRadio(strArray(intCount), intControlCount)
                        If intFirstRadio >= 0 Then
                            If intCheckedRadio >= 0 Then
                                ' When the checked button is itself the first row, the copy
                                ' changes nothing. When it comes later, ClearDuplicateRadios
                                ' blanks its original row, leaving one row per group.
                                _ControlArray(intFirstRadio, 0) = _ControlArray(intCheckedRadio, 0)
                                _ControlArray(intFirstRadio, 1) = _ControlArray(intCheckedRadio, 1)
                                _ControlArray(intFirstRadio, 2) = _ControlArray(intCheckedRadio, 2)
                                ClearDuplicateRadios(strArray(intCount), intFirstRadio)
                            Else
                                ClearDuplicateRadios(strArray(intCount), intFirstRadio)
                            End If
                        End If
                    End If
                    strLastRadio = Trim(strArray(intCount))
                Next
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns the lowest row index of the group within the first intCount rows, or -1.
    ''' </summary>
    Private Function FindFirstRadio(ByVal strSearchString As String, ByVal intCount As Integer) As Integer

        Dim intReturnVal As Integer = -1
        Dim iCount As Integer = 0
        Dim blnFound As Boolean = False


        While iCount <= (intCount - 1) And blnFound = False
            If Trim(_ControlArray(iCount, 2)) = Trim(strSearchString) Then
                intReturnVal = iCount
                blnFound = True
            End If
            iCount += 1
        End While
        Return intReturnVal

    End Function

    ''' <summary>
    ''' Rewrites columns 0 and 2 of the first intControlCount rows into display names in place and
    ''' returns the longest label length, which text padding uses. Because it changes the grid, only
    ''' the message builders call it, after all marker substitution.
    ''' </summary>
    Private Function GetMaxFieldNameLength(ByVal intControlCount As Integer) As Integer

        Dim rvMaxChar As Integer
        Dim iCount As Integer

        Try
            rvMaxChar = 0

            For iCount = 0 To intControlCount - 1

                _ControlArray(iCount, 0) = GetNiceName(_ControlArray(iCount, 0))
                _ControlArray(iCount, 2) = GetNiceName(_ControlArray(iCount, 2))

                If ReplaceUnderscores Then
                    ' For example, "first_name" becomes "first name".
                    _ControlArray(iCount, 0) = Replace(_ControlArray(iCount, 0), "_", " ")
                    _ControlArray(iCount, 2) = Replace(_ControlArray(iCount, 2), "_", " ")
                End If

                If Len(_ControlArray(iCount, 0)) > rvMaxChar Then
                    rvMaxChar = Len(_ControlArray(iCount, 0))
                ElseIf Len(_ControlArray(iCount, 2)) > rvMaxChar Then
                    rvMaxChar = Len(_ControlArray(iCount, 2))
                End If
            Next

        Catch ex As Exception

        End Try

        Return rvMaxChar

    End Function

    ''' <summary>
    ''' Normalizes slashes and maps any path without a colon through Server.MapPath to a physical
    ''' path under the application. Paths with a drive colon, such as c:\data\log.xml, are returned
    ''' unchanged, and a blank name gives an empty string.
    ''' </summary>
    Private Function ResolveFilePath(ByVal strFileName As String) As String

        Dim strReturnFile As String = ""

        Try
            strReturnFile = Trim(strFileName)
            strReturnFile = Replace(strReturnFile, "/", "\")
            If Len(Trim(strReturnFile)) > 0 Then
                If InStr(strReturnFile, ":") < 1 Then
                    strReturnFile = _Context.Server.MapPath(strReturnFile)
                End If
            End If

        Catch ex As Exception

        End Try

        Return strReturnFile

    End Function

    ''' <summary>
    ''' Returns that many spaces; a zero or negative count gives an empty string, so over-long
    ''' labels get no padding.
    ''' </summary>
    Private Function Spaces(ByVal intNumOfSpaces As Integer) As String

        Dim iCount As Integer
        Dim strTempString As String = ""


        If intNumOfSpaces > 0 Then
            For iCount = 1 To intNumOfSpaces
                strTempString &= " "
            Next
        End If
        Return strTempString
    End Function

#End Region

#Region "Public functions and subroutines"

    ''' <summary>
    ''' Runs the whole pipeline on a postback whose validators pass; on a first load it only shows
    ''' the evaluation alert. Any exception, including a failed send, ends processing quietly, so
    ''' later steps are skipped.
    ''' </summary>
    Public Sub Initiate()
        Dim intNumCtrls As Integer
        Dim strMsgBody As String

        Try
            ' Without an XML file the data has to go by mail, so XMLOnly is cleared.
            If Len(Trim(XMLFileName)) <= 0 Then
                XMLOnly = False
            End If

            LoadConfigSettings()

            If Trim(MailFromAddr) = "" Then
                MailFromAddr = MailToAddr
            End If

            ' Only process information for auto-email if it is posting back to itself
            If Page.IsPostBack Then
                ' Validate runs before IsValid is read, so an invalid page sends and stores
                ' nothing.
                Page.Validate()

                If Page.IsValid Then
                    If Len(Trim(IgnoreFieldList)) > 0 Then
                        ' The appended comma makes even one name split into two elements: "Submit,
                        ' Reset" becomes "submit,reset," and then {"submit","reset",""}. The
                        ' upper-bound test therefore passes, and sorting puts "" first.
                        IgnoreFieldList = LCase(Replace(Trim(IgnoreFieldList), " ", "")) & ","
                        _FieldIgnoreArray = IgnoreFieldList.Split(",")
                        If _FieldIgnoreArray.GetUpperBound(0) > 0 Then
                            Array.Sort(_FieldIgnoreArray)
                            blnUseFieldIgnoreArray = True
                        End If
                    End If


                    ' Starts from the Page, so fields anywhere in the tree are found.
                    CollectFormControls(Page)


                    intNumCtrls = BuildControlArray()

                    ' Radio merging must come before marker substitution and message building,
                    ' which expect one row per group.
                    ProcessRadioGroups(intNumCtrls)
                    ReplacePropertyTokens(intNumCtrls)

                    ' The cap applies after marker substitution, so only message building, the
                    ' reply body and the XML row are limited to the first 10 rows.
                    If _Eval = True Then
                        If intNumCtrls > 10 Then
                            intNumCtrls = 10
                        End If
                    End If

                    ' A blank path comes back empty, so no reply body is built.
                    AR_TemplateFile = ResolveFilePath(AR_TemplateFile)
                    If Len(Trim(AR_TemplateFile)) > 0 Then
                        _ARBody = BuildAutoResponseBody(AR_TemplateFile, intNumCtrls)
                    End If

                    ' HTML mode needs an existing template; otherwise the text builder is used.
                    If HTMLFormat Then
                        HTMLTemplateFile = ResolveFilePath(HTMLTemplateFile)
                        If HTMLTemplateFile = "" Then
                            HTMLFormat = False
                        ElseIf System.IO.File.Exists(HTMLTemplateFile) = False Then
                            HTMLFormat = False
                        End If
                    End If

                    If HTMLFormat = True Then
                        strMsgBody = BuildHtmlMessage(HTMLTemplateFile, intNumCtrls)
                    Else
                        strMsgBody = BuildTextMessage(intNumCtrls)
                    End If

                    If _Eval = True Then
                        If HTMLFormat Then
                            strMsgBody &= vbCrLf & vbCrLf & "<br><br><i>** NOTE: In evaluation mode, ASP.NET Auto Email only processes 10 fields.</i><br>&nbsp;"
                        Else
                            strMsgBody &= vbCrLf & vbCrLf & "** NOTE: In evaluation mode, ASP.NET Auto Email only processes 10 fields."
                        End If

                    End If

                    ' XMLOnly skips the mail but still writes the file and may send the reply.
                    If XMLOnly = False Then
                        SendMail(strMsgBody, intNumCtrls)
                    End If

                    If Len(Trim(XMLFileName)) > 0 Then
                        ' Makes requests take turns at the file's read-modify-write.
                        SyncLock _XmlFileLock
                            WriteXmlFile(intNumCtrls)
                        End SyncLock
                    End If

                    ' A reply needs both a built body and a recipient.
                    If Len(_ARBody) > 0 And Len(Trim(_AR_ToAddr)) > 0 Then
                        SendAutoResponse()
                    End If

                    If Trim(RedirectURL) <> "" Then
                        ' Response.Redirect ends the current response here.
                        Page.Response.Redirect(RedirectURL)
                    End If

                End If

            Else ' Not a postback
                ' On first load in evaluation mode, the control is made visible and registers the
                ' alert.
                If _Eval Then
                    Me.Visible = True
                    RegisterEvalScript()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Lets the base class release its resources, then frees the license held since construction.
    ''' </summary>
    Public Overloads Overrides Sub Dispose()
        MyBase.Dispose()
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Releases the license only when called from Dispose and sets the field to Nothing, so a
    ''' repeat call does nothing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If _License Is Nothing = False Then
                _License.Dispose()
                _License = Nothing
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Captures the current HttpContext and validates the license; LicenseManager.Validate throws a
    ''' LicenseException when no valid license is granted, so construction then fails.
    ''' </summary>
    Sub New()
        _Context = HttpContext.Current
        _License = LicenseManager.Validate(GetType(AutoEmail), Me)
        Dim objLicense As Xheo.Licensing.ExtendedLicense = CType(_License, Xheo.Licensing.ExtendedLicense)
        ' Evaluation mode is switched on for every instance built here.
        _Eval = True
    End Sub

    ''' <summary>
    ''' Writes placeholder text only when there is no context, as on a design surface; at run time
    ''' the control renders nothing.
    ''' </summary>
    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
        If Me.Context Is Nothing Then
            output.Write("[ASP.NET Auto Email 2.0]")
        End If
    End Sub

    ''' <summary>
    ''' In PreRender, postback event handlers have already run, so they can change properties or
    ''' turn AutoInitiate off before the form is processed.
    ''' </summary>
    Protected Sub AutoEmail_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender

        Try
            If _AutoInitiate Then
                Me.Initiate()
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class

#Region " Code for Designer for AutoEmail.NET control "

''' <summary>
''' Default designer named by the Designer attribute on AutoEmail; it adds no behaviour of its own.
''' </summary>
Public Class AutoEmailDesigner
    Inherits System.Web.UI.Design.ControlDesigner

End Class

#End Region
