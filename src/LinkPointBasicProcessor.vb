' Sends card transactions for the store to a LinkPoint gateway as a URL-encoded form POST and
' reads the result back out of the returned HTML. Each public operation calls ProcessCard with a
' one-letter type code. ProcessCard reads the stored settings through GetConfiguration, builds the
' form fields from the terminal, and posts them with ReadHtmlPagePost. It then takes the
' approval_code and failReason input values from the page with GetInputTagValueFromHtmlString and
' splits the approval code with ParseApprovalCode. The outcome, codes and a readable message are
' written back onto the same terminal object, and the method returns True only for an approved
' status.
Imports System.Xml.XPath
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Security.Cryptography

''' <summary>
''' Holds the pieces split out of an approval code; every field starts as "" so callers can test
''' Length without a null check.
''' </summary>
Public Class LinkPointResponseValues
    Public Status As String = ""
    Public ApprovalNumber As String = ""
    Public ReferenceNumber As String = ""
    Public AVSCodes As String = ""
End Class

''' <summary>
''' Settings read for one component instance; mode defaults to "1", so the live URL is used unless a
''' stored Mode says otherwise.
''' </summary>
Public Class LinkPointConfiguration
    Public username As String = ""
    Public referrer As String = ""
    Public mode As String = "1"
    Public liveUrl As String = ""
    Public testUrl As String = ""
End Class

Public Class LinkPointBasicProcessor
    Inherits BVC.Interfaces.TorriTraPlugin
    Implements BVC.Interfaces.ICreditCardProcessor

    ''' <summary>
    ''' The editor is given the same ComponentID as the processor, so both work against one settings
    ''' entry.
    ''' </summary>
    Public Sub New()
        _Author = "BV Software"
        _ComponentID = "993C6D37-1263-45af-B15E-BCA1FC8A3425"
        _DisplayName = "Link Point Basic Processor"
        _Editor = New LinkPointBasicEditor
        _Editor.ComponentID = _ComponentID
    End Sub

    ''' <summary>
    ''' Returns True only when an editor exists and its own Configure succeeds; with no editor the
    ''' result is False even after the base call.
    ''' </summary>
    Public Overrides Function Configure(ByRef owner As Object, ByVal context As BVC.Interfaces.IConfigurationProvider) As Boolean
        MyBase.Configure(owner, context)

        If Not _Editor Is Nothing Then
            If _Editor.Configure(context) = True Then
                Return True
            Else
                Return False
            End If
        End If

        Return False
    End Function

    Public Function Authorize(ByVal terminal As BVC.Interfaces.ICreditCardTerminal) As Boolean Implements BVC.Interfaces.ICreditCardProcessor.Authorize
        Return ProcessCard("A", terminal)
    End Function

    Public Function Charge(ByVal terminal As BVC.Interfaces.ICreditCardTerminal) As Boolean Implements BVC.Interfaces.ICreditCardProcessor.Charge
        Return ProcessCard("S", terminal)
    End Function

    Public Function PostAuthorize(ByVal terminal As BVC.Interfaces.ICreditCardTerminal) As Boolean Implements BVC.Interfaces.ICreditCardProcessor.PostAuthorize
        Return ProcessCard("P", terminal)
    End Function

    Public Function Refund(ByVal terminal As BVC.Interfaces.ICreditCardTerminal) As Boolean Implements BVC.Interfaces.ICreditCardProcessor.Refund
        Return ProcessCard("C", terminal)
    End Function

    Public Function VoidCharge(ByVal terminal As BVC.Interfaces.ICreditCardTerminal) As Boolean Implements BVC.Interfaces.ICreditCardProcessor.VoidCharge
        Return ProcessCard("V", terminal)
    End Function

    ''' <summary>
    ''' Each setting is copied only when its key is present and non-null, so missing keys keep the
    ''' class defaults shown in LinkPointConfiguration; with no provider every default is returned.
    ''' </summary>
    Private Function GetConfiguration() As LinkPointConfiguration
        Dim config As New LinkPointConfiguration

        If Not Me._ConfigurationProvider Is Nothing Then
            Dim c As Hashtable = Me._ConfigurationProvider.GetAllSettings(Me.ComponentID)        'note this is important, because per instance data is required by the component.
            'take your custom values. Note NEED TO CAST from object to string when pulling from hashtable.
            If Not c Is Nothing Then
                If c.Contains("Username") AndAlso Not c("Username") Is Nothing Then config.username = CType(c("Username"), String)
                If c.Contains("Referrer") AndAlso Not c("Referrer") Is Nothing Then config.referrer = CType(c("Referrer"), String)
                If c.Contains("Mode") AndAlso Not c("Mode") Is Nothing Then config.mode = CType(c("Mode"), String)
                If c.Contains("TestURL") AndAlso Not c("TestURL") Is Nothing Then config.testUrl = CType(c("TestURL"), String)
                If c.Contains("LiveURL") AndAlso Not c("LiveURL") Is Nothing Then config.liveUrl = CType(c("LiveURL"), String)
            End If
        End If

        Return config
    End Function

    ''' <summary>
    ''' chargeType is one of "A", "S", "P", "V" or "C", as passed by the public methods; it picks
    ''' the txntype field. Any exception inside the Try, including those raised by ReadHtmlPagePost,
    ''' ends in False with its message on the terminal.
    ''' </summary>
    Private Function ProcessCard(ByVal chargeType As String, ByVal terminal As BVC.Interfaces.ICreditCardTerminal) As Boolean
        Dim result As Boolean = False
        Try
            Dim config As LinkPointConfiguration = GetConfiguration()
            Dim url As String = ""

            ' Only the exact string "1" selects the live URL; any other Mode value, such as "0" or
            ' "", selects the test URL.
            If config.mode = "1" Then
                url = config.liveUrl
            Else
                url = config.testUrl
            End If

            Dim expMonth As String = "" 'left zero filled
            Dim expYear As String 'four digit (YYYY)
            ' A one-character month such as "5" becomes "05"; "11" is sent unchanged.
            If CType(terminal.CreditCardExpirationMonth, String).Length < 2 Then
                expMonth = "0" & terminal.CreditCardExpirationMonth
            Else
                expMonth = terminal.CreditCardExpirationMonth
            End If
            expYear = terminal.CreditCardExpirationYear
            ' A two-digit year such as "27" becomes "2027"; a four-digit year is left as is.
            If expYear.Trim.Length < 4 Then
                expYear = "20" & expYear
            End If

            'build web request
            Dim sbInput As New System.Text.StringBuilder
            'merchant details
            sbInput.Append("storename=")
            sbInput.Append(HttpContext.Current.Server.UrlEncode(config.username.Trim))
            'total charge
            sbInput.Append("&chargetotal=")
            sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.Amount))
            'street address
            sbInput.Append("&addr=")
            sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.AddressLine1))
            'zip code
            sbInput.Append("&zip=")
            sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.PostalCode))
            'submit
            sbInput.Append("&2000=")
            sbInput.Append(HttpContext.Current.Server.UrlEncode("Submit"))
            'card numbers
            sbInput.Append("&mode=")
            sbInput.Append(HttpContext.Current.Server.UrlEncode("payonly"))
            sbInput.Append("&cctype=")
            ' A card type not listed here adds nothing, so cctype is sent with an empty value.
            Select Case terminal.CreditCardType
                Case BVC.Interfaces.CreditCardType.AmericanExpress
                    sbInput.Append("A")
                Case BVC.Interfaces.CreditCardType.DinersClub
                    sbInput.Append("C")
                Case BVC.Interfaces.CreditCardType.Discover
                    sbInput.Append("D")
                Case BVC.Interfaces.CreditCardType.JCB
                    sbInput.Append("J")
                Case BVC.Interfaces.CreditCardType.MasterCard
                    sbInput.Append("M")
                Case BVC.Interfaces.CreditCardType.Maestro
                    sbInput.Append("X")
                Case BVC.Interfaces.CreditCardType.VISA
                    sbInput.Append("V")
            End Select
            sbInput.Append("&cardnumber=")
            sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.CreditCardNumber))
            'exp
            sbInput.Append("&expmonth=")
            sbInput.Append(HttpContext.Current.Server.UrlEncode(expMonth))
            sbInput.Append("&expyear=")
            sbInput.Append(HttpContext.Current.Server.UrlEncode(expYear))
            'cvm
            If terminal.CreditCardVerificationCode.Trim.Length > 0 Then
                sbInput.Append("&cvm=")
                sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.CreditCardVerificationCode))
            End If

            'order id
            sbInput.Append("&oid=")
            sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.OrderNumber))

            'sale or preauth
            Select Case chargeType
                Case "S" 'sale
                    sbInput.Append("&txntype=")
                    sbInput.Append(HttpContext.Current.Server.UrlEncode("sale"))
                Case "A" 'preauth
                    sbInput.Append("&txntype=")
                    sbInput.Append(HttpContext.Current.Server.UrlEncode("preauth"))
                Case "P" 'post auth
                    sbInput.Append("&txntype=")
                    sbInput.Append(HttpContext.Current.Server.UrlEncode("postauth"))
                    sbInput.Append("&refnum=")
                    sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.OriginalTransactionID))
                Case "V" 'void 
                    sbInput.Append("&txntype=")
                    sbInput.Append(HttpContext.Current.Server.UrlEncode("void"))
                    sbInput.Append("&refnum=")
                    sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.OriginalTransactionID))
                Case "C" 'credit/refund 
                    sbInput.Append("&txntype=")
                    sbInput.Append(HttpContext.Current.Server.UrlEncode("credit"))
                    sbInput.Append("&refnum=")
                    sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.OriginalTransactionID))
            End Select

            'contact and avs details
            sbInput.Append("&userid=")
            sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.EmailAddress))

            sbInput.Append("&bname=")
            sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.CreditCardHolderName))
            sbInput.Append("&baddr1=")
            sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.AddressLine1))
            sbInput.Append("&bcity=")
            sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.City))

            Dim countryCode As String = ""
            ' Only the last two characters are kept, so a five-character value ending in "CA" is
            ' sent as "CA"; values of two characters or fewer pass through unchanged.
            If terminal.Country.Length > 2 Then
                countryCode = terminal.Country.Substring(terminal.Country.Length - 2, 2)
            Else
                countryCode = terminal.Country
            End If
            sbInput.Append("&bcountry=")
            sbInput.Append(HttpContext.Current.Server.UrlEncode(countryCode))

            ' US addresses send the full Region as bstate; other countries send bstate2 cut to 30
            ' characters, and omit it when the region is blank.
            If countryCode = "US" Then
                sbInput.Append("&bstate=")
                sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.Region))
            ElseIf terminal.Region.Trim.Length > 0 Then
                sbInput.Append("&bstate2=")
                If terminal.Region.Length > 30 Then
                    sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.Region.Substring(0, 30)))
                Else
                    sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.Region))
                End If
            End If
            sbInput.Append("&bzip=")
            sbInput.Append(HttpContext.Current.Server.UrlEncode(terminal.PostalCode))

            'feild to trace current order from
            sbInput.Append("&ip=")
            ' Like every UrlEncode call here, this needs HttpContext.Current, so ProcessCard can
            ' only run inside a web request.
            sbInput.Append(HttpContext.Current.Server.UrlEncode(HttpContext.Current.Request.UserHostAddress))


            Dim sInput As String = sbInput.ToString

            HttpContext.Current.Trace.Write("LinkPT:URL:" & url)
            ' The request is traced through MaskPostData so the card number and verification code
            ' never reach the trace output.
            HttpContext.Current.Trace.Write("LinkPT:PostData:" & MaskPostData(sInput))

            Dim output As String = ReadHtmlPagePost(url, sInput, config.referrer)

            HttpContext.Current.Trace.Write("LinkPT:Response:" & output)

            ' A missing input yields "", which ParseApprovalCode turns into status "X".
            Dim approval As String = GetInputTagValueFromHtmlString(output, "approval_code")
            Dim fail As String = GetInputTagValueFromHtmlString(output, "failReason")

            Dim values As LinkPointResponseValues = ParseApprovalCode(approval)
            terminal.ResponseCode = values.ApprovalNumber
            terminal.ResponseTransactionID = values.ReferenceNumber
            terminal.AVSResponseCode = values.AVSCodes

            ' Only status "Y" sets result to True; "X" and unknown statuses use failReason text
            ' when the page supplied one.
            Select Case values.Status
                Case "X" 'failed
                    result = False
                    If fail.Length > 0 Then
                        terminal.ResponseMessage = "FAILED: " & fail
                    Else
                        terminal.ResponseMessage = "No Transaction Response from LinkPoint. Possible invalid information was passed."
                    End If
                Case "Y" 'approved
                    terminal.ResponseMessage = "Transaction Approved."
                    result = True
                Case "D" 'declined
                    result = False
                    terminal.ResponseMessage = "The transaction was declined."
                Case "R" ' transaction was declined & did an auto voice referral
                    result = False
                    terminal.ResponseMessage = "The transaction was declined and a voice referral was requested."
                Case Else
                    result = False
                    If fail.Length > 0 Then
                        terminal.ResponseMessage = "ERROR: " & fail
                    Else
                        terminal.ResponseMessage = "An unknown LinkPoint Response was encountered."
                    End If
            End Select


            'parse avs
            If values.AVSCodes.Length >= 2 Then
                Dim avs As String = values.AVSCodes.Substring(0, 2)

                Select Case avs
                    Case "YY" 'address & zip matches
                        terminal.ResponseMessage &= " [AVS - Address matches, zip code matches]"
                    Case "YN" 'address matches zip does not
                        terminal.ResponseMessage &= " [AVS - Address matches, zip code does not match]"
                    Case "YX" 'address matches zip not available
                        terminal.ResponseMessage &= " [AVS - Address matches, zip code comparison not available]"
                    Case "NY" 'zip matches address doesn't not
                        terminal.ResponseMessage &= " [AVS - Address does not match, zip code matches]"
                    Case "XY" 'avs not available but zip matches
                        terminal.ResponseMessage &= " [AVS - Address comparison not available, zip code matches]"
                    Case "NN" 'no match
                        terminal.ResponseMessage &= " [AVS - Address comparison does not match, zip code does not match]"
                    Case "NX" 'address no match and avs not available
                        terminal.ResponseMessage &= " [AVS - Address does not match, zip code comparison not available]"
                    Case "XN" 'avs not available and zip does not match
                        terminal.ResponseMessage &= " [AVS - Address comparison not available, zip code does not mat]"
                    Case "XX" 'both not available
                        terminal.ResponseMessage &= " [AVS - Address comparisons not available, zip code comparison not available]"
                    Case Else
                        terminal.ResponseMessage &= " [AVS - Unknown Response Code]"
                End Select
            End If


        Catch ex As Exception
            result = False
            ' Because ReadHtmlPagePost prefixes its errors with the stage that failed, this
            ' message shows whether building, posting or reading broke.
            terminal.ResponseMessage = "An Unknown Payment Error Occred: " & ex.Message
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Works on the encoded string; URL encoding turns any "&amp;" inside a value into %26, so
    ''' splitting on "&amp;" separates whole fields. For example,
    ''' "cardnumber=4111&amp;cvm=123&amp;oid=7" becomes "cardnumber=****&amp;cvm=****&amp;oid=7".
    ''' Pairs are matched by prefix at the start of a pair, so other fields keep their values.
    ''' </summary>
    Private Function MaskPostData(ByVal postData As String) As String
        If postData Is Nothing Then Return ""
        Dim pairs As String() = postData.Split("&"c)
        For i As Integer = 0 To pairs.Length - 1
            If pairs(i).StartsWith("cardnumber=") OrElse pairs(i).StartsWith("cvm=") Then
                pairs(i) = pairs(i).Substring(0, pairs(i).IndexOf("=") + 1) & "****"
            End If
        Next
        Return String.Join("&", pairs)
    End Function

    ''' <summary>
    ''' Splits the HTML on "&lt;" and looks only at fragments that contain "&gt;" and start with
    ''' "input " in any case. The name must appear as name="tagID" with double quotes, compared in
    ''' lower case. For example, the fragment input type="hidden" name="approval_code"
    ''' value="Y:1"&gt; yields "Y:1". Returns "" when no such input exists.
    ''' </summary>
    Private Function GetInputTagValueFromHtmlString(ByVal source As String, ByVal tagID As String) As String
        Dim result As String = ""
        'parse HTML and locate value for tag
        Dim sArray As String() = source.Split("<".ToCharArray)
        For i As Integer = 0 To sArray.Length - 1
            If InStr(sArray(i), ">") <> 0 Then
                If sArray(i).ToLower.StartsWith("input ") Then
                    Dim sTagHTML As String = sArray(i)
                    If InStr(sTagHTML.ToLower, "name=" & """" & tagID.ToLower & """") <> 0 Then
                        Dim nValuePosition As Integer = sTagHTML.ToLower.IndexOf("value=" & """")
                        If nValuePosition >= 0 Then
                            Dim vcArray() As Char = sTagHTML.ToCharArray
                            ' The value starts 7 characters after the match, the length of value
                            ' and its opening quote, and runs up to the next double quote. A
                            ' second matching input would append to the same result.
                            For nIndex As Integer = nValuePosition + 7 To vcArray.Length - 1
                                If vcArray(nIndex) = """"c Then Exit For
                                result &= vcArray(nIndex)
                            Next
                        End If
                    End If
                End If
            End If
        Next
        Return result
    End Function
    Private Function ReadHtmlPagePost(ByVal url As String, ByVal postData As String, ByVal referrer As String) As String
        'Setup postBytes
        Dim PostBytes As Byte()
        Try
            ' The bytes are taken with the system default encoding, and ContentLength below is set
            ' from this byte count, so the two stay in step.
            PostBytes = System.Text.Encoding.Default.GetBytes(postData)
        Catch ex As Exception
            ' Each stage rethrows as ArgumentException with its own prefix, which ProcessCard puts
            ' into the terminal message.
            Throw New ArgumentException("Setup Bytes Exception: " & ex.Message)
        End Try

        'Create web request
        Dim httpWebRequest1 As System.Net.HttpWebRequest
        Try
            httpWebRequest1 = CType(System.Net.HttpWebRequest.Create(url), System.Net.HttpWebRequest)
            httpWebRequest1.Method = "POST"
            ' The referer is the configured Referrer setting, sent as-is with each post.
            httpWebRequest1.Referer = referrer
            httpWebRequest1.PreAuthenticate = False
            httpWebRequest1.ContentLength = PostBytes.Length
            HttpContext.Current.Trace.Write("Content Length", CType(httpWebRequest1.ContentLength, String))
            httpWebRequest1.ContentType = "application/x-www-form-urlencoded"
            HttpContext.Current.Trace.Write("sPostData", MaskPostData(postData))

        Catch ex As Exception
            HttpContext.Current.Trace.Write("URL=" & url)
            HttpContext.Current.Trace.Write("PostData=" & MaskPostData(postData))
            HttpContext.Current.Trace.Write("Error: " & ex.Message)
            Throw New ArgumentException("Error Creating Web Request: " & ex.Message)
        End Try


        'Post data
        Try
            Using newStream As System.IO.Stream = httpWebRequest1.GetRequestStream
                newStream.Write(PostBytes, 0, PostBytes.Length)
                ' The request stream is closed before GetResponse is called, so the body is
                ' complete when the response is requested. Using closes it when Write fails.
                newStream.Close()
            End Using
        Catch ex As Exception
            Throw New ArgumentException("Error Posting Data: " & ex.Message & " " & ex.Source & " " & ex.StackTrace)
        End Try

        'Process Response
        Dim myWebResponse As System.Net.HttpWebResponse
        Dim myStreamReader As System.IO.StreamReader
        Dim returnString As String
        Try
            myWebResponse = CType(httpWebRequest1.GetResponse, System.Net.HttpWebResponse)
            ' The response is read with the default encoding unless the stream starts with a byte
            ' order mark, which the True argument lets the reader detect.
            myStreamReader = New System.IO.StreamReader(myWebResponse.GetResponseStream, System.Text.Encoding.Default, True)
            returnString = myStreamReader.ReadToEnd
            myStreamReader.Close()
        Catch ex As Exception
            Throw New ArgumentException("Stream Reader Error: " & ex.Message & " " & ex.Source)
        Finally
            If myStreamReader IsNot Nothing Then myStreamReader.Close()
            If myWebResponse IsNot Nothing Then myWebResponse.Close()
        End Try
        ' The full response is traced unmasked.
        HttpContext.Current.Trace.Write("Results From HTML Read", returnString)
        Return returnString
    End Function

    ''' <summary>
    ''' Status is the first character of the code, or "X" when the code is empty. For example,
    ''' "Y:123456ABCDEFGHIJ:YNM:" gives status "Y", approvalAndReference "123456ABCDEFGHIJ",
    ''' ApprovalNumber "123456", ReferenceNumber "ABCDEFGHIJ" and AVSCodes "YNM". A "D" code fills
    ''' AVSCodes but neither number. Any other status, including "R", returns only the status.
    ''' </summary>
    Private Function ParseApprovalCode(ByVal code As String) As LinkPointResponseValues
        Dim values As New LinkPointResponseValues
        values.Status = "X"
        If code.Length > 0 Then values.Status = code.Substring(0, 1)
        Dim c() As Char = code.ToCharArray
        Select Case values.Status
            Case "Y", "D"
                Dim colonCount As Integer = 0
                Dim approvalAndReference As String = ""
                For i As Integer = 0 To c.Length - 1
                    ' Characters after the first colon build approvalAndReference, and characters
                    ' after the second colon build AVSCodes. Everything after the third colon is
                    ' ignored.
                    Select Case colonCount
                        Case 1
                            If c(i) <> ":"c Then
                                approvalAndReference &= c(i)
                            End If
                        Case 2
                            If c(i) <> ":"c Then
                                values.AVSCodes &= c(i)
                            End If
                    End Select
                    If c(i) = ":"c Then
                        colonCount += 1
                    End If
                Next
                If values.Status = "Y" Then
                    ' The approval number is only set with at least 6 characters, and the
                    ' reference number only with at least 16. A shorter approvalAndReference
                    ' leaves these fields as "".
                    If approvalAndReference.Length >= 6 Then
                        values.ApprovalNumber = approvalAndReference.Substring(0, 6)
                    End If
                    If approvalAndReference.Length >= 16 Then
                        values.ReferenceNumber = approvalAndReference.Substring(6, 10)
                    End If
                End If
            ' Nothing is split out here, so for a referral only Status is set and the other fields
            ' stay "".
            Case "R"
                'not approved, voice referral
                ' <Y/D/R>:<6-digit approval code>:<Referral Number>
                ' "R::4544444"

        End Select
        Return values
    End Function

End Class
