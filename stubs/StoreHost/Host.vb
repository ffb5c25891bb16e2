' Stand-in for the store program that loads this plug-in: its plain settings provider and
' payment terminal, as the example host and the tests use them.

Namespace BVC

    ''' <summary>
    ''' Keeps settings in memory, one table per component ID, for the life of the process.
    ''' </summary>
    Public Class MemoryConfigurationProvider
        Implements Interfaces.IConfigurationProvider

        Private ReadOnly _Settings As New Hashtable

        Public Function GetAllSettings(ByVal componentID As String) As Hashtable Implements Interfaces.IConfigurationProvider.GetAllSettings
            SyncLock _Settings
                If _Settings.Contains(componentID) Then Return CType(CType(_Settings(componentID), Hashtable).Clone, Hashtable)
                Return New Hashtable
            End SyncLock
        End Function

        Public Sub SaveSetting(ByVal componentID As String, ByVal settingName As String, ByVal settingValue As String) Implements Interfaces.IConfigurationProvider.SaveSetting
            SyncLock _Settings
                If Not _Settings.Contains(componentID) Then _Settings(componentID) = New Hashtable
                CType(_Settings(componentID), Hashtable)(settingName) = settingValue
            End SyncLock
        End Sub
    End Class

    Public Class CreditCardTerminal
        Implements Interfaces.ICreditCardTerminal

        Public Property CreditCardExpirationMonth As Integer Implements Interfaces.ICreditCardTerminal.CreditCardExpirationMonth
        Public Property CreditCardExpirationYear As Integer Implements Interfaces.ICreditCardTerminal.CreditCardExpirationYear
        Public Property Amount As Decimal Implements Interfaces.ICreditCardTerminal.Amount
        Public Property CreditCardType As Interfaces.CreditCardType Implements Interfaces.ICreditCardTerminal.CreditCardType
        Public Property CreditCardNumber As String = "" Implements Interfaces.ICreditCardTerminal.CreditCardNumber
        Public Property CreditCardVerificationCode As String = "" Implements Interfaces.ICreditCardTerminal.CreditCardVerificationCode
        Public Property CreditCardHolderName As String = "" Implements Interfaces.ICreditCardTerminal.CreditCardHolderName
        Public Property AddressLine1 As String = "" Implements Interfaces.ICreditCardTerminal.AddressLine1
        Public Property City As String = "" Implements Interfaces.ICreditCardTerminal.City
        Public Property Region As String = "" Implements Interfaces.ICreditCardTerminal.Region
        Public Property PostalCode As String = "" Implements Interfaces.ICreditCardTerminal.PostalCode
        Public Property Country As String = "" Implements Interfaces.ICreditCardTerminal.Country
        Public Property EmailAddress As String = "" Implements Interfaces.ICreditCardTerminal.EmailAddress
        Public Property OrderNumber As String = "" Implements Interfaces.ICreditCardTerminal.OrderNumber
        Public Property OriginalTransactionID As String = "" Implements Interfaces.ICreditCardTerminal.OriginalTransactionID
        Public Property ResponseCode As String = "" Implements Interfaces.ICreditCardTerminal.ResponseCode
        Public Property ResponseTransactionID As String = "" Implements Interfaces.ICreditCardTerminal.ResponseTransactionID
        Public Property AVSResponseCode As String = "" Implements Interfaces.ICreditCardTerminal.AVSResponseCode
        Public Property ResponseMessage As String = "" Implements Interfaces.ICreditCardTerminal.ResponseMessage
    End Class

End Namespace
