Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TorriTra.BVC
Imports Xunit

''' <summary>
''' xUnit makes a new instance of this class for each test, so each test starts with an empty
''' provider and an unconfigured processor.
''' </summary>
Public Class EditorTests
    Private ReadOnly _Settings As New MemoryConfigurationProvider
    Private ReadOnly _Processor As New LinkPointBasicProcessor
    ''' <summary>
    ''' The cast to the concrete editor gives access to TestURL and LiveURL, which the interface
    ''' lacks. Constructing the class throws if the processor's editor is of another type.
    ''' </summary>
    Private ReadOnly _Editor As LinkPointBasicEditor = CType(_Processor.Editor, LinkPointBasicEditor)

    ''' <summary>
    ''' Looks the child up by its control ID. The result is Nothing if no child has that ID, and the
    ''' cast throws if the child is not a TextBox.
    ''' </summary>
    Private Function Box(ByVal id As String) As TextBox
        Return CType(_Editor.FindControl(id), TextBox)
    End Function

    ''' <summary>
    ''' Raises the button's click as a postback would, with no page or request. The control must
    ''' implement IPostBackEventHandler, as Button does.
    ''' </summary>
    Private Sub Click(ByVal id As String)
        CType(_Editor.FindControl(id), IPostBackEventHandler).RaisePostBackEvent("")
    End Sub

    <Fact>
    Public Sub TheHostConfiguresThePlugin()
        ' The setting is saved before Configure, so Configure and Populate see it.
        _Settings.SaveSetting(_Processor.ComponentID, "TestURL", "http://127.0.0.1:8081/")
        Assert.True(_Processor.Configure(Me, _Settings))
        Assert.True(_Processor.Editor.Populate())
        Assert.Equal("http://127.0.0.1:8081/", _Editor.TestURL)
    End Sub

    <Fact>
    Public Sub PopulateShowsStoredValuesAndDefaultsForBlankURLs()
        _Settings.SaveSetting(_Processor.ComponentID, "Username", "shop")
        _Settings.SaveSetting(_Processor.ComponentID, "Referrer", "http://shop.example/")
        _Settings.SaveSetting(_Processor.ComponentID, "Mode", "1")
        ' A URL of only a space counts as blank, so Populate shows the default test URL instead.
        _Settings.SaveSetting(_Processor.ComponentID, "TestURL", " ")
        _Processor.Configure(Me, _Settings)
        _Editor.Populate()
        Assert.Equal("shop", Box("Username").Text)
        Assert.Equal("http://shop.example/", Box("Password").Text)
        Assert.Equal("1", CType(_Editor.FindControl("Mode"), DropDownList).SelectedValue)
        Assert.Equal("https://staging.linkpt.net/lpcentral/servlet/lppay", _Editor.TestURL)
        Assert.Equal("https://secure.linkpt.net/lpcentral/servlet/lppay", _Editor.LiveURL)
    End Sub

    <Fact>
    Public Sub SaveStoresEverySettingAndRaisesSettingsSaved()
        Dim saved As Boolean = False
        AddHandler _Editor.SettingsSaved, Sub(sender, e) saved = True
        _Processor.Configure(Me, _Settings)
        ' Populate runs before the boxes are edited, so the edits are what the save button sees.
        _Editor.Populate()
        Box("Username").Text = "shop"
        Box("Password").Text = "http://shop.example/"
        CType(_Editor.FindControl("Mode"), DropDownList).SelectedValue = "1"
        _Editor.LiveURL = "http://127.0.0.1:8081/live"
        Click("SaveButton")
        Assert.True(saved)
        Dim stored As Hashtable = _Settings.GetAllSettings(_Processor.ComponentID)
        Assert.Equal("shop", stored("Username"))
        Assert.Equal("http://shop.example/", stored("Referrer"))
        Assert.Equal("1", stored("Mode"))
        ' No TestURL was stored, so the default that Populate put into the editor is what Save
        ' writes.
        Assert.Equal("https://staging.linkpt.net/lpcentral/servlet/lppay", stored("TestURL"))
        Assert.Equal("http://127.0.0.1:8081/live", stored("LiveURL"))
    End Sub

    <Fact>
    Public Sub CancelStoresNothingAndRaisesSettingsCanceled()
        Dim canceled As Boolean = False
        AddHandler _Editor.SettingsCanceled, Sub(sender, e) canceled = True
        _Processor.Configure(Me, _Settings)
        _Editor.Populate()
        Box("Username").Text = "shop"
        Click("CancelButton")
        Assert.True(canceled)
        ' A count of 0 shows that Configure, Populate and Cancel wrote nothing for this component.
        Assert.Equal(0, _Settings.GetAllSettings(_Processor.ComponentID).Count)
    End Sub
End Class
