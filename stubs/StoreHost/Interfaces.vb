' Stand-in for the store program that loads this plug-in: the contracts it hands to a payment
' plug-in, with only the members that the plug-in and the example host call.

Namespace BVC.Interfaces

    Public MustInherit Class TorriTraPlugin
        Protected _Author As String = ""
        Protected _ComponentID As String = ""
        Protected _DisplayName As String = ""
        Protected _Editor As ITorriTraPluginEditor
        Protected _ConfigurationProvider As IConfigurationProvider

        Public ReadOnly Property ComponentID() As String
            Get
                Return _ComponentID
            End Get
        End Property

        Public ReadOnly Property DisplayName() As String
            Get
                Return _DisplayName
            End Get
        End Property

        Public ReadOnly Property Editor() As ITorriTraPluginEditor
            Get
                Return _Editor
            End Get
        End Property

        Public Overridable Function Configure(ByRef owner As Object, ByVal context As IConfigurationProvider) As Boolean
            _ConfigurationProvider = context
            Return True
        End Function
    End Class

    Public Interface ICreditCardProcessor
        Function Authorize(ByVal terminal As ICreditCardTerminal) As Boolean
        Function Charge(ByVal terminal As ICreditCardTerminal) As Boolean
        Function PostAuthorize(ByVal terminal As ICreditCardTerminal) As Boolean
        Function Refund(ByVal terminal As ICreditCardTerminal) As Boolean
        Function VoidCharge(ByVal terminal As ICreditCardTerminal) As Boolean
    End Interface

    Public Enum CreditCardType
        VISA
        MasterCard
        AmericanExpress
        Discover
        DinersClub
        JCB
        Maestro
    End Enum

    Public Interface ICreditCardTerminal
        Property CreditCardExpirationMonth() As Integer
        Property CreditCardExpirationYear() As Integer
        Property Amount() As Decimal
        Property CreditCardType() As CreditCardType
        Property CreditCardNumber() As String
        Property CreditCardVerificationCode() As String
        Property CreditCardHolderName() As String
        Property AddressLine1() As String
        Property City() As String
        Property Region() As String
        Property PostalCode() As String
        Property Country() As String
        Property EmailAddress() As String
        Property OrderNumber() As String
        Property OriginalTransactionID() As String
        Property ResponseCode() As String
        Property ResponseTransactionID() As String
        Property AVSResponseCode() As String
        Property ResponseMessage() As String
    End Interface

    Public Interface IConfigurationProvider
        Function GetAllSettings(ByVal componentID As String) As Hashtable
        Sub SaveSetting(ByVal componentID As String, ByVal settingName As String, ByVal settingValue As String)
    End Interface

    Public Interface ITorriTraPluginEditor
        Property ComponentID() As String
        Function Configure(ByVal context As IConfigurationProvider) As Boolean
        Function Populate() As Boolean
        Event SettingsSaved(ByVal sender As Object, ByVal e As EventArgs)
        Event SettingsCanceled(ByVal sender As Object, ByVal e As EventArgs)
    End Interface

End Namespace

Namespace WebControls

    Public MustInherit Class CompositeControl
        Inherits System.Web.UI.WebControls.CompositeControl
    End Class

End Namespace
