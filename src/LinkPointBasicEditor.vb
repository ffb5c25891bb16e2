' Builds a settings form for a payment plugin inside an ASP.NET composite control: labelled text
' boxes for store name, referrer URL, test URL and live URL, plus a test/live mode drop-down. The
' host first passes in a configuration provider through Configure, then calls Populate to load the
' saved settings for ComponentID into the child controls. Clicking Save writes each field back
' through the same provider and raises SettingsSaved; Cancel only raises SettingsCanceled. Render
' lays the children out by hand as a two-column table, and EnsureChildControls guards every access
' so the child fields exist before they are read or written.
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports TorriTra.BVC

<ToolboxData("<{0}:LinkPointBasicEditor runat=server></{0}:LinkPointBasicEditor>"), DefaultProperty("UsernameLabel")> _
Public Class LinkPointBasicEditor
    Inherits TorriTra.WebControls.CompositeControl
    Implements TorriTra.BVC.Interfaces.ITorriTraPluginEditor

#Region " Private members "
    ''' <summary>
    ''' The WithEvents input controls are created in CreateChildControls and stay Nothing until
    ''' then, which is why every property and handler calls EnsureChildControls first.
    ''' </summary>
    Private WithEvents _Username As TextBox
    Private WithEvents _Referrer As TextBox
    Private WithEvents _Mode As DropDownList
    Public Event SettingsSaved As Interfaces.ITorriTraPluginEditor.SettingsSavedEventHandler Implements Interfaces.ITorriTraPluginEditor.SettingsSaved
    Private WithEvents _TestURL As TextBox
    Private WithEvents _LiveURL As TextBox
    Private WithEvents _OriginField As DropDownList
    Private WithEvents _SaveButton As Button
    Private WithEvents _CancelButton As Button
    Public Event SettingsCanceled As Interfaces.ITorriTraPluginEditor.SettingsCanceledEventHandler Implements Interfaces.ITorriTraPluginEditor.SettingsCanceled
    Private _UsernameLabel As Label
    Private _ReferrerLabel As Label
    Private _ModeLabel As Label
    Private _TestURLLabel As Label
    Private _LiveURLLabel As Label
    Private _OriginLabel As Label
    ''' <summary>
    ''' Set only by Configure; while it is Nothing, Populate loads nothing and the Save button
    ''' persists nothing.
    ''' </summary>
    Private _ConfigurationProvider As Interfaces.IConfigurationProvider
#End Region

    ''' <summary>
    ''' Keys all loads and saves in the configuration provider; the value lives in ViewState so it
    ''' survives postbacks, and it reads as an empty string when never set.
    ''' </summary>
    Public Property ComponentID() As String Implements Interfaces.ITorriTraPluginEditor.ComponentID
        Get
            If ViewState("ComponentID") IsNot Nothing Then
                Return CType(ViewState("ComponentID"), String)
            End If
            Return ""
        End Get
        Set(ByVal Value As String)
            ViewState("ComponentID") = Value
        End Set
    End Property

#Region " Public Properties - form labels, buttons, callback props "
    <Description("Label to display next to the username input field"), _
     Category("Appearance"), _
     Bindable(True), _
     DefaultValue("Username")> _
    Public Property UsernameLabel() As String
        Get
            ' Forces the child labels to be built so this getter works even before the control has
            ' gone through its normal creation step; the same pattern repeats in every property
            ' below.
            EnsureChildControls()
            Return _UsernameLabel.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            _UsernameLabel.Text = Value
        End Set
    End Property

    <Description("Label to display next to the password input field"), _
     Category("Appearance"), _
     Bindable(True), _
     DefaultValue("Password")> _
    Public Property PasswordLabel() As String
        Get
            EnsureChildControls()
            ' Despite the property name, this reads and writes the label shown beside the referrer
            ' box.
            Return _ReferrerLabel.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            _ReferrerLabel.Text = Value
        End Set
    End Property

    <Description("Label to display next to the mode input field"), _
    Category("Appearance"), _
    Bindable(True), _
    DefaultValue("Mode")> _
    Public Property ModeLabel() As String
        Get
            EnsureChildControls()
            Return _ModeLabel.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            _ModeLabel.Text = Value
        End Set
    End Property

    <Description("Text to display on the save button"), _
     Category("Appearance"), _
     Bindable(True), _
     DefaultValue("Save Settings")> _
     Public Property SaveButtonText() As String
        Get
            EnsureChildControls()
            Return _SaveButton.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            _SaveButton.Text = Value
        End Set
    End Property

    <Description("Text to display on the cancel button"), _
     Category("Appearance"), _
     Bindable(True), _
     DefaultValue("Cancel")> _
    Public Property CancelButtonText() As String
        Get
            EnsureChildControls()
            Return _CancelButton.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            _CancelButton.Text = Value
        End Set
    End Property
#End Region

#Region " New Test URL Property "
    ' Label for the test URL
    <Description("Label for the test URL"), _
     Category("Appearance"), _
     Bindable(True), _
     DefaultValue("Test URL")> _
    Public Property TestURLLabel() As String
        Get
            EnsureChildControls()
            Return _TestURLLabel.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            _TestURLLabel.Text = Value
        End Set
    End Property

    ' Test URL
    <Description("Test URL"), _
     Category("Appearance"), _
     Bindable(True), _
     DefaultValue("http://")> _
    Public Property TestURL() As String
        Get
            EnsureChildControls()
            Return _TestURL.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            _TestURL.Text = Value
        End Set
    End Property

    ' Label for the live URL
    <Description("Label for the live URL"), _
     Category("Appearance"), _
     Bindable(True), _
     DefaultValue("Live URL")> _
    Public Property LiveURLLabel() As String
        Get
            EnsureChildControls()
            Return _LiveURLLabel.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            _LiveURLLabel.Text = Value
        End Set
    End Property

    ' Live URL
    <Description("Live URL"), _
     Category("Appearance"), _
     Bindable(True), _
     DefaultValue("http://")> _
    Public Property LiveURL() As String
        Get
            EnsureChildControls()
            Return _LiveURL.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            _LiveURL.Text = Value
        End Set
    End Property
#End Region

#Region " Implementation of ITorriTraPluginEditor "
    ''' <summary>
    ''' Stores the provider for later calls; a Nothing provider is rejected with False and leaves
    ''' any previously stored provider unchanged.
    ''' </summary>
    Public Function Configure(ByVal context As Interfaces.IConfigurationProvider) As Boolean Implements Interfaces.ITorriTraPluginEditor.Configure
        If context Is Nothing Then Return False
        _ConfigurationProvider = context
        Return True
    End Function

    ''' <summary>
    ''' Loads each known key only when it is present and non-null, so missing keys keep whatever the
    ''' control already shows; any exception during loading is swallowed and reported as False.
    ''' </summary>
    Public Function Populate() As Boolean Implements Interfaces.ITorriTraPluginEditor.Populate
        Try
            EnsureChildControls()
            ' Without a prior successful Configure this block is skipped and the method still
            ' returns True with only the control's built-in defaults shown.
            If _ConfigurationProvider IsNot Nothing Then
                Dim curSettings As Hashtable = _ConfigurationProvider.GetAllSettings(Me.ComponentID)
                If curSettings IsNot Nothing Then
                    If curSettings.Contains("Username") Then
                        If curSettings.Item("Username") IsNot Nothing Then
                            _Username.Text = CType(curSettings.Item("Username"), String)
                        End If
                    End If
                    If curSettings.Contains("Referrer") Then
                        If curSettings.Item("Referrer") IsNot Nothing Then
                            _Referrer.Text = CType(curSettings.Item("Referrer"), String)
                        End If
                    End If

                    ' set default for referrer
                    If _Referrer.Text.Trim.Length < 1 Then
                        _Referrer.Text = "http://10.0.0.1/LinkPoint.htm"
                    End If

                    If curSettings.Contains("Mode") Then
                        If curSettings.Item("Mode") IsNot Nothing Then
                            ' Clears first so at most one item ends up selected; when the stored
                            ' value matches neither "0" nor "1", nothing is selected and the
                            ' drop-down falls back to showing its first item, Test Mode.
                            _Mode.ClearSelection()
                            For i As Integer = 0 To _Mode.Items.Count - 1
                                ' The stored value is compared with each item's Value, so a stored
                                ' "1" selects Live Mode and a stored "0" selects Test Mode.
                                If _Mode.Items.Item(i).Value = curSettings.Item("Mode") Then
                                    _Mode.Items(i).Selected = True
                                End If
                            Next
                        End If
                    End If

                    If curSettings.Contains("TestURL") Then
                        If curSettings.Item("TestURL") IsNot Nothing Then
                            _TestURL.Text = CStr(curSettings.Item("TestURL"))
                        End If
                    End If

                    ' set default for testurl
                    If _TestURL.Text.Trim.Length < 1 Then
                        _TestURL.Text = "https://staging.linkpt.net/lpcentral/servlet/lppay"
                    End If

                    If curSettings.Contains("LiveURL") Then
                        If curSettings.Item("LiveURL") IsNot Nothing Then
                            _LiveURL.Text = CStr(curSettings.Item("LiveURL"))
                        End If
                    End If

                    ' set default for liveurl
                    If _LiveURL.Text.Trim.Length < 1 Then
                        _LiveURL.Text = "https://secure.linkpt.net/lpcentral/servlet/lppay"
                    End If

                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Persists the five fields under ComponentID in a fixed order; values are saved exactly as
    ''' typed, without trimming or validation.
    ''' </summary>
    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _SaveButton.Click
        EnsureChildControls()
        ' If Configure was never called, nothing is saved, yet SettingsSaved is still raised
        ' below.
        If _ConfigurationProvider IsNot Nothing Then
            With _ConfigurationProvider
                Try
                    .SaveSetting(Me.ComponentID, "Username", _Username.Text)
                    .SaveSetting(Me.ComponentID, "Referrer", _Referrer.Text)
                    ' SelectedValue is the item's Value ("0" or "1"), the same form Populate
                    ' matches against when loading.
                    .SaveSetting(Me.ComponentID, "Mode", _Mode.SelectedValue)

                    .SaveSetting(Me.ComponentID, "TestURL", _TestURL.Text)
                    .SaveSetting(Me.ComponentID, "LiveURL", _LiveURL.Text)

                Catch ex As Exception
                    ' Any provider failure is rethrown as an ArgumentException wrapping the
                    ' original error, so SettingsSaved is not raised, and settings saved before
                    ' the failing call stay saved.
                    Throw New ArgumentException("Failed to save component settings", ex)
                End Try
            End With
        End If
        ' The save button, not the original sender, is passed as the event source.
        RaiseEvent SettingsSaved(_SaveButton, New EventArgs)
    End Sub
    'handle the cancel button on the configuration form
    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _CancelButton.Click
        EnsureChildControls()
        ' Raises the event only; no field values are reset or reloaded, so the host must call
        ' Populate again to discard edits.
        RaiseEvent SettingsCanceled(_CancelButton, New EventArgs)
    End Sub
#End Region

#Region " Render "
    ''' <summary>
    ''' Writes the markup directly instead of calling the base renderer, so the layout follows the
    ''' order of the statements here and not the order children were added to Controls.
    ''' </summary>
    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
        ' Attributes must be added before RenderBeginTag because the writer attaches pending
        ' attributes to the next tag it opens.
        output.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "3")
        output.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0")
        output.AddAttribute(HtmlTextWriterAttribute.Width, Unit.Percentage(100).ToString)
        output.RenderBeginTag(HtmlTextWriterTag.Table)

        ' Each row pairs a right-aligned label cell with a left-aligned input cell; the second
        ' RenderEndTag closes the row after the input cell.
        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.AddAttribute(HtmlTextWriterAttribute.Align, "right")
        output.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        _UsernameLabel.RenderControl(output)
        output.RenderEndTag()

        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        _Username.RenderControl(output)
        output.RenderEndTag()
        output.RenderEndTag()

        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.AddAttribute(HtmlTextWriterAttribute.Align, "right")
        output.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        _ReferrerLabel.RenderControl(output)
        output.RenderEndTag()

        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        _Referrer.RenderControl(output)
        output.RenderEndTag()
        output.RenderEndTag()

        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.AddAttribute(HtmlTextWriterAttribute.Align, "right")
        output.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        _ModeLabel.RenderControl(output)
        output.RenderEndTag()

        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        _Mode.RenderControl(output)
        output.RenderEndTag()
        output.RenderEndTag()

        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.AddAttribute(HtmlTextWriterAttribute.Align, "right")
        output.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        _TestURLLabel.RenderControl(output)
        output.RenderEndTag()

        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        _TestURL.RenderControl(output)
        output.RenderEndTag()
        output.RenderEndTag()

        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.AddAttribute(HtmlTextWriterAttribute.Align, "right")
        output.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        _LiveURLLabel.RenderControl(output)
        output.RenderEndTag()

        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        _LiveURL.RenderControl(output)
        output.RenderEndTag()
        output.RenderEndTag()

        output.RenderBeginTag(HtmlTextWriterTag.Tr)
        output.AddAttribute(HtmlTextWriterAttribute.Align, "right")
        output.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
        ' The button row reuses the label/input alignment, putting Cancel in the right-aligned
        ' first cell and Save in the left-aligned second cell.
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        _CancelButton.RenderControl(output)
        output.RenderEndTag()

        output.AddAttribute(HtmlTextWriterAttribute.Align, "left")
        output.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
        output.RenderBeginTag(HtmlTextWriterTag.Td)
        _SaveButton.RenderControl(output)
        output.RenderEndTag()
        output.RenderEndTag()

        ' Closes the table opened at the start; each RenderBeginTag above has a matching
        ' RenderEndTag, and a missing one would leave later markup inside the table.
        output.RenderEndTag() 'table
    End Sub
#End Region

#Region " Child Control Creation "
    ''' <summary>
    ''' Clearing first keeps a repeated creation pass from adding a second set of children beside
    ''' the old ones.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        Me.Controls.Clear()

        ' Username label
        _UsernameLabel = New Label
        _UsernameLabel.CssClass = "FormLabel"
        ' This text replaces the DefaultValue declared on UsernameLabel, so the form shows "Store
        ' Name" unless a page sets the property.
        _UsernameLabel.Text = "Store Name"

        ' Referrer label
        _ReferrerLabel = New Label
        _ReferrerLabel.CssClass = "FormLabel"
        _ReferrerLabel.Text = "Referrer URL"

        ' Mode label
        _ModeLabel = New Label
        _ModeLabel.CssClass = "FormLabel"
        _ModeLabel.Text = "Mode"

        ' Test URL (New)
        _TestURLLabel = New Label
        _TestURLLabel.Text = "Test URL"
        _TestURLLabel.CssClass = "FormLabel"

        ' Live URL (New)
        _LiveURLLabel = New Label
        _LiveURLLabel.Text = "Live URL"
        _LiveURLLabel.CssClass = "FormLabel"

        ' Username textbox
        _Username = New TextBox
        _Username.CssClass = "FormInput"
        ' Fixed IDs let each box find its posted value again on postback; renaming an ID breaks
        ' restoring the typed text.
        _Username.ID = "Username"

        ' Referrer textbox
        _Referrer = New TextBox
        _Referrer.CssClass = "FormInput"
        ' This initial text is shown only until Populate runs, which overwrites it with the stored
        ' or fallback referrer.
        _Referrer.Text = "http://10.0.0.1/linkpoint.htm"
        ' The referrer box is posted under the ID "Password", so any page code that locates it by
        ' ID must use that name.
        _Referrer.ID = "Password"

        ' Mode combobox
        _Mode = New DropDownList
        ' Item values "0" and "1" are what gets saved for Mode, so changing them breaks matching
        ' against settings stored earlier.
        _Mode.Items.Add(New ListItem("Test Mode", "0"))
        _Mode.Items.Add(New ListItem("Live Mode", "1"))
        _Mode.ID = "Mode"

        ' Test URL textbox code (New)
        _TestURL = New TextBox
        _TestURL.CssClass = "FormInput"
        _TestURL.ID = "TestURL"


        ' Live URL textbox code (New)
        _LiveURL = New TextBox
        _LiveURL.CssClass = "FormInput"
        _LiveURL.ID = "LiveURL"

        _SaveButton = New Button
        ' Buttons need stable IDs so a postback click is routed back to the handlers wired through
        ' WithEvents.
        _SaveButton.ID = "SaveButton"
        _SaveButton.Text = "Save Settings"

        _CancelButton = New Button
        _CancelButton.ID = "CancelButton"
        _CancelButton.Text = "Cancel"

        ' Every child must be in Controls for view state and postback data to reach it, even
        ' though Render places them itself.
        Me.Controls.Add(_UsernameLabel)
        Me.Controls.Add(_ReferrerLabel)
        Me.Controls.Add(_ModeLabel)
        Me.Controls.Add(_Username)
        Me.Controls.Add(_Referrer)
        Me.Controls.Add(_Mode)
        Me.Controls.Add(_SaveButton)
        Me.Controls.Add(_CancelButton)

        ' Add test and live URL controls to page
        Me.Controls.Add(_TestURLLabel)
        Me.Controls.Add(_TestURL)
        Me.Controls.Add(_LiveURLLabel)
        Me.Controls.Add(_LiveURL)

    End Sub

    Public Overrides ReadOnly Property Controls() As System.Web.UI.ControlCollection
        Get
            ' Overriding Controls to call EnsureChildControls means any outside access to the
            ' collection, such as FindControl during postback, sees the fully built children.
            EnsureChildControls()
            Return MyBase.Controls
        End Get
    End Property
#End Region

End Class
