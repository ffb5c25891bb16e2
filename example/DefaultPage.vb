Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports TorriTra.BVC
Imports TorriTra.BVC.Interfaces
Imports TorriTra.CC.LinkPointBasic

''' <summary>
''' Does the store's part: loads the plug-in on every request, shows its settings editor, and
''' fills a terminal from a checkout form for the five payment calls.
''' </summary>
Public Class DefaultPage
    Inherits Page

    ''' <summary>
    ''' Shared, so the settings outlive each request's page instance and the processor that reads
    ''' them. A new page and processor are built for every request, and without Shared the values
    ''' saved by the editor would be gone on the next postback.
    ''' </summary>
    Private Shared ReadOnly Settings As New MemoryConfigurationProvider
    Private ReadOnly _Processor As New LinkPointBasicProcessor
    ''' <summary>
    ''' View state is off, so the message appears only in the response to the request whose editor
    ''' event set it. On any later postback it comes back blank.
    ''' </summary>
    Private ReadOnly _Message As New Label With {.EnableViewState = False}
    Private ReadOnly _Fields As New Dictionary(Of String, TextBox)
    ''' <summary>
    ''' The items are the enum's names, so Checkout can turn SelectedValue back into the enum with
    ''' Enum.Parse.
    ''' </summary>
    Private ReadOnly _CardType As New DropDownList With {.ID = "CardType", .DataSource = [Enum].GetNames(GetType(CreditCardType))}
    Private ReadOnly _Result As New Literal

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        ' The processor is new on every request, so it has to be configured with the shared
        ' settings before its editor is added or populated.
        _Processor.Configure(Me, Settings)
        Dim form As New HtmlForm With {.ID = "Form"}
        ' The opening markup, the form and the closing markup are added in this order, so the form
        ' renders inside the body.
        Controls.Add(New LiteralControl("<html><head><title>Store admin</title></head><body><h1>" & HttpUtility.HtmlEncode(_Processor.DisplayName) & "</h1>"))
        Controls.Add(form)
        Controls.Add(New LiteralControl("</body></html>"))

        ' The editor is typed as the plug-in editor interface, but it must also be a Control to go
        ' into the form; the cast throws if it is not. A fixed ID keeps its child IDs the same on
        ' every request, so posted values and button events reach it.
        Dim editor As Control = CType(_Processor.Editor, Control)
        editor.ID = "Editor"
        form.Controls.Add(_Message)
        form.Controls.Add(editor)
        ' The handlers are attached in OnInit on every request, before ASP.NET raises postback
        ' events, so the editor's save and cancel clicks find them.
        AddHandler _Processor.Editor.SettingsSaved, Sub(sender, args) _Message.Text = "The settings were saved."
        AddHandler _Processor.Editor.SettingsCanceled, Sub(sender, args) _Message.Text = "Editing was canceled."
        ' Stored values are loaded into the editor only on the first request. On postbacks its
        ' controls keep what the browser posted.
        If Not IsPostBack Then _Processor.Editor.Populate()

        form.Controls.Add(New LiteralControl("<h2>Checkout</h2><table>"))
        AddRow(form, "Card type", _CardType)
        ' These labels are also the keys that Checkout reads back from _Fields. Renaming one here
        ' without renaming it there gives a KeyNotFoundException.
        For Each label As String In {"Amount", "Card number", "Expiry month", "Expiry year", "Verification code", "Holder name", "Address", "City", "Region", "Postal code", "Country", "E-mail", "Order number", "Original transaction ID"}
            ' IDs drop spaces and hyphens, so "E-mail" becomes "Email" and "Original transaction
            ' ID" becomes "OriginaltransactionID". They must match on every request for posted
            ' text to land in the same box.
            _Fields(label) = New TextBox With {.ID = label.Replace(" ", "").Replace("-", "")}
            AddRow(form, label, _Fields(label))
        Next
        form.Controls.Add(New LiteralControl("</table>"))
        ' The list is bound once; on postbacks its items and selection come from view state and
        ' posted data.
        If Not IsPostBack Then _CardType.DataBind()

        ' Each entry is one processor method bound to this request's _Processor. Its key is the
        ' button text and, without the hyphen, the button ID ("Post-authorize" gives
        ' "Postauthorize").
        Dim payments As New Dictionary(Of String, Func(Of ICreditCardTerminal, Boolean)) From {
            {"Charge", AddressOf _Processor.Charge}, {"Authorize", AddressOf _Processor.Authorize},
            {"Post-authorize", AddressOf _Processor.PostAuthorize}, {"Refund", AddressOf _Processor.Refund},
            {"Void", AddressOf _Processor.VoidCharge}}
        For Each payment As KeyValuePair(Of String, Func(Of ICreditCardTerminal, Boolean)) In payments
            ' pay is declared inside the loop body, so each click handler closes over the delegate
            ' of its own entry.
            Dim pay As Func(Of ICreditCardTerminal, Boolean) = payment.Value
            Dim button As New Button With {.ID = payment.Key.Replace("-", ""), .Text = payment.Key}
            AddHandler button.Click, Sub(sender, args) Checkout(pay)
            form.Controls.Add(button)
        Next
        form.Controls.Add(_Result)
    End Sub

    Private Shared Sub AddRow(ByVal form As HtmlForm, ByVal label As String, ByVal field As Control)
        form.Controls.Add(New LiteralControl("<tr><td>" & label & "</td><td>"))
        form.Controls.Add(field)
        form.Controls.Add(New LiteralControl("</td></tr>"))
    End Sub

    ''' <summary>
    ''' Runs in the click handler of the chosen button. It builds a new terminal from the posted
    ''' form, hands it to the processor call, then shows what that call wrote back into the
    ''' terminal's response properties.
    ''' </summary>
    Private Sub Checkout(ByVal pay As Func(Of ICreditCardTerminal, Boolean))
        ' Val reads the leading number and gives 0 for empty or non-numeric text, so "12.50 USD"
        ' becomes 12.5 and "" becomes 0. CInt rounds, so an expiry month of "3.6" becomes 4.
        Dim terminal As New CreditCardTerminal With {
            .CreditCardType = CType([Enum].Parse(GetType(CreditCardType), _CardType.SelectedValue), CreditCardType),
            .Amount = CDec(Val(_Fields("Amount").Text)),
            .CreditCardNumber = _Fields("Card number").Text,
            .CreditCardExpirationMonth = CInt(Val(_Fields("Expiry month").Text)),
            .CreditCardExpirationYear = CInt(Val(_Fields("Expiry year").Text)),
            .CreditCardVerificationCode = _Fields("Verification code").Text,
            .CreditCardHolderName = _Fields("Holder name").Text,
            .AddressLine1 = _Fields("Address").Text,
            .City = _Fields("City").Text,
            .Region = _Fields("Region").Text,
            .PostalCode = _Fields("Postal code").Text,
            .Country = _Fields("Country").Text,
            .EmailAddress = _Fields("E-mail").Text,
            .OrderNumber = _Fields("Order number").Text,
            .OriginalTransactionID = _Fields("Original transaction ID").Text}
        ' The call fills ResponseMessage, ResponseCode, ResponseTransactionID and AVSResponseCode
        ' on the same terminal, so they are read only after it returns.
        Dim approved As Boolean = pay(terminal)
        _Result.Text = "<h2>Result</h2><table>" & Row("Result", approved.ToString) & Row("ResponseMessage", terminal.ResponseMessage) &
            Row("ResponseCode", terminal.ResponseCode) & Row("ResponseTransactionID", terminal.ResponseTransactionID) &
            Row("AVSResponseCode", terminal.AVSResponseCode) & "</table>"
    End Sub

    ''' <summary>
    ''' The value is HTML-encoded; the name is written as given, and the names passed in are fixed
    ''' strings from Checkout.
    ''' </summary>
    Private Shared Function Row(ByVal name As String, ByVal value As String) As String
        Return "<tr><td>" & name & "</td><td>" & HttpUtility.HtmlEncode(value) & "</td></tr>"
    End Function
End Class
