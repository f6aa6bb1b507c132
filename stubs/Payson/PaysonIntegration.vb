' Stands in for Payson's .NET SDK PaysonIntegration (Payson API 1.0: Pay, IPN validation). Written from
' the project's callers (Handlers/Webshop/Payment/Payson.vb); it holds only what they use. The server is
' the address in the appSettings key "Payson.BaseUrl" (test and live alike): POST {base}/1.0/Pay/ and
' {base}/1.0/Validate/ with name=value pairs; the buyer is sent to {base}/paySecure/?token=.
Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Globalization
Imports System.Net
Imports System.Web
Imports PaysonIntegration.Data
Imports PaysonIntegration.Response
Imports PaysonIntegration.Utils

Namespace PaysonIntegration
    Public Class PaysonApi
        Private ReadOnly _userId, _userKey, _applicationId As String
        Private ReadOnly _timeout As Integer

        ''' <summary>
        ''' The isTestMode flag is not used in this stub, so Pay, Validate and the forward address
        ''' all use the configured base address. The Payson SDK uses this flag to choose between its
        ''' test server and its live server.
        ''' </summary>
        Public Sub New(userId As String, userKey As String, applicationId As String, isTestMode As Boolean, timeout As Integer)
            _userId = userId : _userKey = userKey : _applicationId = applicationId : _timeout = timeout
        End Sub

        Public Function MakePayRequest(data As PayData) As PayResponse
            Dim nvp = HttpUtility.ParseQueryString(Post("1.0/Pay/", data.ToNvp()))
            Dim r As New PayResponse With {.Success = nvp("responseEnvelope.ack") = "SUCCESS", .Token = nvp("TOKEN")}
            Dim i = 0
            While nvp("errorList.error(" & i & ").errorId") IsNot Nothing
                r.ErrorMessages.Add(nvp("errorList.error(" & i & ").errorId"), nvp("errorList.error(" & i & ").message"))
                i += 1
            End While
            Return r
        End Function

        Public Function GetForwardPayUrl(token As String) As String
            Return BaseUrl() & "/paySecure/?token=" & HttpUtility.UrlEncode(token)
        End Function

        ''' <summary>Posts the IPN body back unchanged; Payson answers VERIFIED for a genuine one.</summary>
        Public Function MakeValidateIpnContentRequest(content As String) As ValidateResponse
            Dim ipn = HttpUtility.ParseQueryString(content)
            Dim details As New PaymentDetails With {.TrackingId = ipn("trackingId"), .PurchaseId = ipn("purchaseId")}
            Dim status As PaymentStatus
            If [Enum].TryParse(ipn("status"), True, status) Then details.PaymentStatus = status
            Return New ValidateResponse With {.Success = Post("1.0/Validate/", content).Trim() = "VERIFIED", .ProcessedIpnMessage = details}
        End Function

        Private Shared Function BaseUrl() As String
            Dim url = ConfigurationManager.AppSettings("Payson.BaseUrl")
            If String.IsNullOrEmpty(url) Then Throw New ConfigurationErrorsException("appSettings key Payson.BaseUrl is not set")
            Return url.TrimEnd("/"c)
        End Function

        Private Function Post(path As String, body As String) As String
            Dim req = CType(WebRequest.Create(BaseUrl() & "/" & path), HttpWebRequest)
            req.Method = "POST"
            req.Timeout = _timeout
            req.ContentType = "application/x-www-form-urlencoded"
            req.Headers("PAYSON-SECURITY-USERID") = _userId
            req.Headers("PAYSON-SECURITY-PASSWORD") = _userKey
            req.Headers("PAYSON-APPLICATION-ID") = _applicationId
            Dim bytes = System.Text.Encoding.UTF8.GetBytes(body)
            Using s = req.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using
            Using resp = req.GetResponse(), r As New IO.StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                Return r.ReadToEnd()
            End Using
        End Function
    End Class
End Namespace

Namespace PaysonIntegration.Data
    Public Class PayData
        Private ReadOnly _f As New List(Of KeyValuePair(Of String, String))
        Public Property GuaranteeOffered As GuaranteeOffered?

        Public Sub New(returnUrl As String, cancelUrl As String, memo As String, sender As Sender, receivers As List(Of Receiver))
            Add("returnUrl", returnUrl) : Add("cancelUrl", cancelUrl) : Add("memo", memo)
            Add("senderEmail", sender.Email) : Add("senderFirstName", sender.FirstName) : Add("senderLastName", sender.LastName)
            For i = 0 To receivers.Count - 1
                Dim p = "receiverList.receiver(" & i & ")."
                Add(p & "email", receivers(i).Email) : Add(p & "amount", Num(receivers(i).Amount))
                Add(p & "firstName", receivers(i).FirstName) : Add(p & "lastName", receivers(i).LastName)
                Add(p & "primary", If(receivers(i).Primary, "true", "false"))
            Next
        End Sub

        Public Sub SetIpnNotificationUrl(url As String)
            Add("ipnNotificationUrl", url)
        End Sub
        Public Sub SetCurrencyCode(code As String)
            Add("currencyCode", code)
        End Sub
        Public Sub SetLocaleCode(code As String)
            Add("localeCode", code)
        End Sub
        Public Sub SetTrackingId(id As String)
            Add("trackingId", id)
        End Sub
        Public Sub SetFundingConstraints(constraints As List(Of FundingConstraint))
            For i = 0 To constraints.Count - 1
                Add("fundingList.fundingConstraint(" & i & ").constraint", constraints(i).ToString().ToUpperInvariant())
            Next
        End Sub
        Public Sub SetOrderItems(items As List(Of OrderItem))
            For i = 0 To items.Count - 1
                Dim p = "orderItemList.orderItem(" & i & ")."
                Add(p & "description", items(i).Description) : Add(p & "sku", items(i).Sku)
                Add(p & "quantity", Num(items(i).Quantity)) : Add(p & "unitPrice", Num(items(i).UnitPrice))
                Add(p & "taxPercentage", Num(items(i).TaxPercentage))
            Next
        End Sub

        Friend Function ToNvp() As String
            Dim all = New List(Of KeyValuePair(Of String, String))(_f)
            If GuaranteeOffered.HasValue Then all.Add(New KeyValuePair(Of String, String)("guaranteeOffered", GuaranteeOffered.Value.ToString().ToUpperInvariant()))
            Return String.Join("&", all.Select(Function(kv) kv.Key & "=" & HttpUtility.UrlEncode(kv.Value)))
        End Function

        Private Sub Add(key As String, value As String)
            If value IsNot Nothing Then _f.Add(New KeyValuePair(Of String, String)(key, value))
        End Sub
        Private Shared Function Num(d As Decimal) As String
            Return d.ToString(CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace

Namespace PaysonIntegration.Response
    Public Class PayResponse
        Public Property Success As Boolean
        Public Property Token As String
        Public ReadOnly Property ErrorMessages As New NameValueCollection
    End Class

    Public Class ValidateResponse
        Public Property Success As Boolean
        Public Property ProcessedIpnMessage As PaymentDetails
    End Class
End Namespace

Namespace PaysonIntegration.Utils
    Public Class Sender
        Public ReadOnly Property Email As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Sub New(email As String)
            Me.Email = email
        End Sub
    End Class

    Public Class Receiver
        Public ReadOnly Property Email As String
        Public ReadOnly Property Amount As Decimal
        Public Property FirstName As String
        Public Property LastName As String
        Friend Primary As Boolean
        Public Sub New(email As String, amount As Decimal)
            Me.Email = email : Me.Amount = amount
        End Sub
        Public Sub SetPrimaryReceiver(primary As Boolean)
            Me.Primary = primary
        End Sub
    End Class

    Public Class OrderItem
        Friend Description, Sku As String
        Friend Quantity, UnitPrice, TaxPercentage As Decimal
        Public Sub New(description As String)
            Me.Description = description
        End Sub
        ''' <summary>Unit price excluding VAT; tax as a fraction (0.25).</summary>
        Public Sub SetOptionalParameters(sku As String, quantity As Decimal, unitPrice As Decimal, taxPercentage As Decimal)
            Me.Sku = sku : Me.Quantity = quantity : Me.UnitPrice = unitPrice : Me.TaxPercentage = taxPercentage
        End Sub
    End Class

    Public Class PaymentDetails
        Public Property PaymentStatus As PaymentStatus?
        Public Property TrackingId As String
        Public Property PurchaseId As String
    End Class

    Public Enum GuaranteeOffered
        Required
        [Optional]
        No
    End Enum

    Public Enum FundingConstraint
        CreditCard
        Bank
        Invoice
    End Enum

    Public Enum PaymentStatus
        Created
        Pending
        Processing
        Completed
        Credited
        Incomplete
        [Error]
        Expired
        ReversalError
        Aborted
        Transferred
    End Enum
End Namespace
