Imports System.Web
Imports TorriTra.BVC
Imports Xunit

Public Class PaymentTests
    ''' <summary>
    ''' A Shared initializer runs once for the class, so all tests share one gateway and its set of
    ''' issued reference numbers.
    ''' </summary>
    Private Shared ReadOnly GatewayURL As String = StartGateway()
    ''' <summary>
    ''' Used as the URL of the mode under test's other side; a post to it fails, as the offline case
    ''' in FailuresGiveFalseWithTheirMessage expects.
    ''' </summary>
    Private Const Unreachable As String = "http://127.0.0.1:1/"
    Private ReadOnly _Settings As New MemoryConfigurationProvider
    Private ReadOnly _Processor As New LinkPointBasicProcessor

    Private Shared Function StartGateway() As String
        ' Binding to port 0 lets the system choose a free loopback port. The probe stops at once
        ' so the gateway can bind that port.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Gateway.Gateway.Listen(port)
        ' Outside a web host, Mono's web requests fail to read their settings from the web
        ' configuration once an HttpContext exists; one request made before reads them.
        Net.WebRequest.Create("http://127.0.0.1:" & port & "/").GetResponse().Close()
        Return "http://127.0.0.1:" & port & "/"
    End Function

    Public Sub New()
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://127.0.0.1/", ""), New HttpResponse(New IO.StringWriter))
        ' The default setup posts to the gateway in mode "0" through the test URL; the live URL
        ' cannot be reached.
        Configure("shop", "0", GatewayURL, Unreachable)
    End Sub

    ''' <summary>
    ''' SaveSetting replaces each key, and Configure runs again, so a later call in a test overrides
    ''' the constructor's setup.
    ''' </summary>
    Private Sub Configure(ByVal storeName As String, ByVal mode As String, ByVal testURL As String, ByVal liveURL As String)
        _Settings.SaveSetting(_Processor.ComponentID, "Username", storeName)
        _Settings.SaveSetting(_Processor.ComponentID, "Mode", mode)
        _Settings.SaveSetting(_Processor.ComponentID, "TestURL", testURL)
        _Settings.SaveSetting(_Processor.ComponentID, "LiveURL", liveURL)
        _Processor.Configure(Me, _Settings)
    End Sub

    ''' <summary>
    ''' The card number passes the gateway's digit check: the leading 4 doubled gives 8, the seven
    ''' other doubled 1s give 14 and the eight undoubled 1s give 8, for a total of 30, which is
    ''' divisible by 10. A non-blank address and postal code give the AVS code "YY".
    ''' </summary>
    Private Shared Function Card(Optional ByVal original As String = "") As CreditCardTerminal
        Return New CreditCardTerminal With {.Amount = 12.5D, .CreditCardNumber = "4111111111111111",
            .CreditCardExpirationMonth = 3, .CreditCardExpirationYear = 27, .AddressLine1 = "1 Main St",
            .PostalCode = "12345", .Country = "US", .OriginalTransactionID = original}
    End Function

    ''' <summary>
    ''' Six digits match the gateway's approval code, formatted "000000". Ten digits match its
    ''' reference number, drawn from 1000000000 up to Integer.MaxValue.
    ''' </summary>
    Private Shared Sub AssertApproved(ByVal approved As Boolean, ByVal terminal As CreditCardTerminal)
        Assert.True(approved, terminal.ResponseMessage)
        Assert.Equal("Transaction Approved. [AVS - Address matches, zip code matches]", terminal.ResponseMessage)
        Assert.Matches("^\d{6}$", terminal.ResponseCode)
        Assert.Matches("^\d{10}$", terminal.ResponseTransactionID)
        Assert.Equal("YY", terminal.AVSResponseCode)
    End Sub

    ''' <summary>
    ''' Returns the reference number the gateway recorded for a sale. The gateway accepts postauth,
    ''' void and credit only with such a recorded number.
    ''' </summary>
    Private Function Charged() As String
        Dim terminal As CreditCardTerminal = Card()
        Assert.True(_Processor.Charge(terminal), terminal.ResponseMessage)
        Return terminal.ResponseTransactionID
    End Function

    <Fact>
    Public Sub ChargeIsApproved()
        Dim terminal As CreditCardTerminal = Card()
        AssertApproved(_Processor.Charge(terminal), terminal)
    End Sub

    <Fact>
    Public Sub AuthorizeThenPostAuthorizeAreApproved()
        Dim authorization As CreditCardTerminal = Card()
        AssertApproved(_Processor.Authorize(authorization), authorization)
        ' The capture refers to the authorization through its transaction ID, which the gateway
        ' recorded for the preauth.
        Dim capture As CreditCardTerminal = Card(authorization.ResponseTransactionID)
        AssertApproved(_Processor.PostAuthorize(capture), capture)
    End Sub

    <Fact>
    Public Sub RefundOfAChargeIsApproved()
        Dim terminal As CreditCardTerminal = Card(Charged())
        AssertApproved(_Processor.Refund(terminal), terminal)
    End Sub

    <Fact>
    Public Sub VoidOfAChargeIsApproved()
        Dim terminal As CreditCardTerminal = Card(Charged())
        AssertApproved(_Processor.VoidCharge(terminal), terminal)
    End Sub

    <Fact>
    Public Sub ModeOnePostsToTheLiveURLAndAnyOtherModeToTheTestURL()
        ' With mode "1" the live URL, here the gateway, is used. An empty mode falls to the
        ' unreachable test URL, so the charge fails.
        Configure("shop", "1", Unreachable, GatewayURL)
        Assert.True(_Processor.Charge(Card()))
        Configure("shop", "", Unreachable, GatewayURL)
        Assert.False(_Processor.Charge(Card()))
    End Sub

    <Fact>
    Public Sub FailuresGiveFalseWithTheirMessage()
        Dim declined As CreditCardTerminal = Card()
        ' Changing the last digit to 2 raises the check sum to 31, so the gateway declines. The
        ' blank postal code makes the AVS code "YX".
        declined.CreditCardNumber = "4111111111111112"
        declined.PostalCode = ""
        Assert.False(_Processor.Charge(declined))
        Assert.Equal("The transaction was declined. [AVS - Address matches, zip code comparison not available]", declined.ResponseMessage)

        ' This reference number was never issued by a sale or preauth, so the gateway answers with
        ' a failReason.
        Dim unknown As CreditCardTerminal = Card("1234567890")
        Assert.False(_Processor.VoidCharge(unknown))
        Assert.Equal("FAILED: Reference number 1234567890 is unknown", unknown.ResponseMessage)

        ' An empty store name is checked by the gateway before the card, so this gives its "No
        ' store name" failure.
        Configure("", "0", GatewayURL, Unreachable)
        Dim noStore As CreditCardTerminal = Card()
        Assert.False(_Processor.Charge(noStore))
        Assert.Equal("FAILED: No store name was sent", noStore.ResponseMessage)

        ' Mode "1" selects the unreachable live URL, so the post itself fails.
        Configure("shop", "1", GatewayURL, Unreachable)
        Dim offline As CreditCardTerminal = Card()
        Assert.False(_Processor.Charge(offline))
        Assert.StartsWith("An Unknown Payment Error Occred: Error Posting Data: ", offline.ResponseMessage)
    End Sub
End Class
