' Stand-in for the payment gateway: a plain HTTP server on 127.0.0.1 that answers each posted
' payment form with a page holding an approval_code or a failReason input, decided from the
' form itself.

Imports System.Net

Public Module Gateway

    Private ReadOnly _Issued As New HashSet(Of String)
    Private ReadOnly _Random As New Random

    Sub Main(ByVal args As String())
        Dim port As Integer = 8081
        If args.Length > 0 Then port = CInt(args(0))
        Listen(port).Join()
    End Sub

    ''' <summary>
    ''' Serves http://127.0.0.1:port/ on a background thread, which is returned.
    ''' </summary>
    Public Function Listen(ByVal port As Integer) As Threading.Thread
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Gateway stand-in listening on http://127.0.0.1:" & port & "/")
        Dim worker As New Threading.Thread(
            Sub()
                Do
                    Dim context As HttpListenerContext = listener.GetContext()
                    Dim form As String
                    Using reader As New IO.StreamReader(context.Request.InputStream)
                        form = reader.ReadToEnd()
                    End Using
                    Dim page As Byte() = Text.Encoding.UTF8.GetBytes(Answer(Web.HttpUtility.ParseQueryString(form)))
                    context.Response.ContentType = "text/html"
                    context.Response.OutputStream.Write(page, 0, page.Length)
                    context.Response.Close()
                Loop
            End Sub)
        worker.IsBackground = True
        worker.Start()
        Return worker
    End Function

    Private Function Answer(ByVal form As Specialized.NameValueCollection) As String
        Dim txntype As String = form("txntype")
        Dim avs As String = If(String.IsNullOrEmpty(form("addr")), "X", "Y") & If(String.IsNullOrEmpty(form("zip")), "X", "Y")
        If String.IsNullOrEmpty(form("storename")) Then Return Page("failReason", "No store name was sent")
        If Not Luhn(form("cardnumber")) Then Return Page("approval_code", "D::" & avs & ":")
        SyncLock _Issued
            If txntype = "postauth" OrElse txntype = "void" OrElse txntype = "credit" Then
                If Not _Issued.Contains(form("refnum")) Then Return Page("failReason", "Reference number " & form("refnum") & " is unknown")
            End If
            Dim approval As String = _Random.Next(0, 1000000).ToString("000000")
            Dim refnum As String = _Random.Next(1000000000, Integer.MaxValue).ToString()
            If txntype = "sale" OrElse txntype = "preauth" Then _Issued.Add(refnum)
            Return Page("approval_code", "Y:" & approval & refnum & ":" & avs & ":")
        End SyncLock
    End Function

    Private Function Luhn(ByVal number As String) As Boolean
        If String.IsNullOrEmpty(number) OrElse Not number.All(AddressOf Char.IsDigit) Then Return False
        Dim sum As Integer = 0
        For i As Integer = 0 To number.Length - 1
            Dim digit As Integer = AscW(number(number.Length - 1 - i)) - AscW("0"c)
            If i Mod 2 = 1 Then digit = If(digit > 4, digit * 2 - 9, digit * 2)
            sum += digit
        Next
        Return sum Mod 10 = 0
    End Function

    Private Function Page(ByVal name As String, ByVal value As String) As String
        Return "<html><body><form><input type=""hidden"" name=""" & name & """ value=""" & Web.HttpUtility.HtmlAttributeEncode(value) & """></form></body></html>"
    End Function

End Module
