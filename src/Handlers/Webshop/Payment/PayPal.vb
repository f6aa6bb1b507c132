' Drives the three PayPal NVP Express Checkout calls for a webshop order. SetExpressCheckout
' returns the PayPal redirect URL. GetExpressCheckoutDetails copies the buyer's data onto the
' order, using the token from the current request's query string. DoExpressCheckoutPayment
' completes the sale. The calls must run in that order, because the payment step reads the token
' and payer id that the details step wrote into the order's TransactCardtype. Each call posts
' credentials plus parameters as a form body, logs the masked request and the raw reply to a daily
' file, and parses the reply with ParseQueryString. Each call also tracks a stage number in
' intProg, which ends up in the wrapped exception message.
Imports System.Web
Imports System.IO
Imports Functions3DG
Imports QuasaDex.DataTypes
Imports QuasaDex.DataTypes.Webshop
Imports QuasaDex.DataTypes.Webshop.Payment
Imports System.Collections.Specialized

Namespace Handlers.Webshop.Payment


    Public Class PayPal

        ''' <summary>
        ''' Taken from the order in SetExpressCheckout; a value of 1 sends LOCALECODE sv_SE and any
        ''' other value sends en_US.
        ''' </summary>
        Protected Friend Property LanguageId As Integer = 0

        Protected Friend Property IsMobile As Boolean = False

        ''' <summary>
        ''' Appends one timestamped line to a per-day file under the paymentlog folder, creating the
        ''' folder on first use. Any exception, including one from having no current HttpContext for
        ''' MapPath, yields False, so a logging failure never aborts a PayPal call.
        ''' </summary>
        Private Function WriteLog(ByVal msg As String) As Boolean
            Try
                msg = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss:ffff") & " - " & msg
                Dim loglocation As String = System.Web.HttpContext.Current.Server.MapPath("~/" & Files.BaseFolderName & "/paymentlog/")
                If Directory.Exists(loglocation) = False Then
                    Directory.CreateDirectory(loglocation)
                End If
                ' One file per calendar day, for example paypal_log_ plus the date in yyyy-MM-dd
                ' form, so each day's calls end up together.
                Dim logpath As String = loglocation & "paypal_log_" & DateTime.Now.ToString("yyyy-MM-dd") & ".txt"
                Dim fs As FileStream = New FileStream(logpath, If(File.Exists(logpath), FileMode.Append, FileMode.Create), FileAccess.Write)
                Dim tSW As StreamWriter = New StreamWriter(fs)
                tSW.BaseStream.Seek(0, SeekOrigin.[End])
                tSW.WriteLine(msg)
                tSW.Close()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Relies on USER, PWD and SIGNATURE being the first three parameters, with VERSION right
        ''' after them. Everything before "&amp;VERSION=" is replaced by a fixed masked prefix, so
        ''' "USER=a&amp;PWD=b&amp;SIGNATURE=c&amp;VERSION=124.0&amp;METHOD=X" becomes
        ''' "USER=***&amp;PWD=***&amp;SIGNATURE=***&amp;VERSION=124.0&amp;METHOD=X". Without that
        ''' marker only the masked prefix is returned, and Nothing is returned unchanged.
        ''' </summary>
        Private Function MaskCredentials(ByVal query As String) As String
            If query Is Nothing Then Return query
            Dim pos As Integer = query.IndexOf("&VERSION=", StringComparison.Ordinal)
            If pos < 0 Then Return "USER=***&PWD=***&SIGNATURE=***"
            Return "USER=***&PWD=***&SIGNATURE=***" & query.Substring(pos)
        End Function

        ''' <summary>
        ''' Default parameterised property, so an instance indexed by an order yields the PayPal
        ''' checkout URL for that order. It sets LanguageId as a side effect and either returns the
        ''' URL or throws.
        ''' </summary>
        Default Protected Friend ReadOnly Property SetExpressCheckout(tOrder As Order) As String
            Get
                Dim intProg As Integer = 0
                Try
                    intProg = 10
                    LanguageId = tOrder.LanguageId
                    intProg = 20
                    Dim o_Settings As QuasaDex.DataTypes.Webshop.Settings = New DataTypes.Webshop.Settings(True)
                    intProg = 30
                    Dim o_PaypalSettings As PaymenttypesCustomer.Settings.PayPal = New PaymenttypesCustomer.Settings.PayPal
                    intProg = 40
                    ' The amount is PriceTotal plus VatTotal in F2 format, with any comma replaced
                    ' by a dot so a comma-decimal culture still sends a dot. For example, 100 + 25
                    ' becomes "125,00" under Swedish formatting and is sent as "125.00". The order
                    ' number travels in the CUSTOM field.
                    Dim strQuery As String = String.Format("USER={0}&PWD={1}&SIGNATURE={2}&VERSION={3}&METHOD={4}&RETURNURL={5}&CANCELURL={6}&LOCALECODE={7}&PAYMENTREQUEST_0_PAYMENTACTION={8}&PAYMENTREQUEST_0_AMT={9}&PAYMENTREQUEST_0_CURRENCYCODE={10}&PAYMENTREQUEST_0_CUSTOM={11}", o_PaypalSettings.Username, o_PaypalSettings.Password, o_PaypalSettings.Signature, "124.0", "SetExpressCheckout", HttpUtility.UrlEncode(URL.GetFullRawURL(True, True)), HttpUtility.UrlEncode(URL.GetFullRawURL(False, True)), If(LanguageId = 1, "sv_SE", "en_US"), "Sale", (tOrder.PriceTotal + tOrder.VatTotal).ToString("F2").Replace(",", "."), o_Settings.Currency_Standard, tOrder.OrderNo)
                    intProg = 100
                    ' The endpoint comes from appSettings, using the sandbox key when
                    ' UseBetaTestServer is set and the live key otherwise.
                    Dim objBetaRequest As System.Net.WebRequest = System.Net.WebRequest.Create(System.Configuration.ConfigurationManager.AppSettings(If(o_PaypalSettings.UseBetaTestServer = True, "PayPal.SandboxNvpUrl", "PayPal.NvpUrl")))
                    objBetaRequest.Method = "POST"
                    objBetaRequest.ContentType = "application/x-www-form-urlencoded"
                    intProg = 110
                    WriteLog("Prepare to send request to " & objBetaRequest.RequestUri.ToString() & " - " & MaskCredentials(strQuery))
                    Dim objStreamWriter As StreamWriter = New StreamWriter(objBetaRequest.GetRequestStream)
                    objStreamWriter.Write(strQuery)
                    objStreamWriter.Close()
                    ' Sending and receiving happen while intProg is still 110, so a network or
                    ' HTTP error surfaces as stage [110] in the wrapped message.
                    Dim objResponseText As Stream = objBetaRequest.GetResponse.GetResponseStream()
                    intProg = 150
                    Dim sr As StreamReader = New StreamReader(objResponseText)
                    Dim response As String = sr.ReadToEnd()
                    sr.Close()
                    intProg = 160
                    WriteLog("Reply from PayPal on SetExpressCheckout: " & response)
                    Dim objColl As NameValueCollection = System.Web.HttpUtility.ParseQueryString(response)
                    intProg = 170
                    ' Only an ACK of exactly "Success" is accepted, so any other value, including
                    ' variants such as SuccessWithWarning, counts as failure. A TOKEN shorter than
                    ' three characters is also rejected.
                    If objColl("ACK") Is Nothing OrElse objColl("ACK").ToString() <> "Success" OrElse objColl("TOKEN") Is Nothing OrElse objColl("TOKEN").ToString().Length < 3 Then Throw New Exception("Not successful reply from PayPal!")
                    intProg = 180
                    ' The redirect target is the configured web base URL plus the express-checkout
                    ' command, with the token appended as PayPal returned it.
                    Dim strReturn As String = System.Configuration.ConfigurationManager.AppSettings(If(o_PaypalSettings.UseBetaTestServer = True, "PayPal.SandboxWebUrl", "PayPal.WebUrl")) & "/cgi-bin/webscr?cmd=_express-checkout&token=" & objColl("TOKEN").ToString()
                    intProg = 190
                    objResponseText = Nothing
                    objBetaRequest = Nothing
                    o_PaypalSettings = Nothing
                    intProg = 200
                    Return strReturn
                Catch ex As Exception
                    ' The stage number tells where it failed: [170] means PayPal answered without
                    ' success, and [110] means the request or response itself failed. The inner
                    ' message is included, and the original exception is kept as InnerException.
                    Throw New Exception("Error when contacting PayPal (Handlers.Webshop.Payment.PayPal.SetExpressCheckout) [" & intProg & "] " & ex.Message, ex)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Fills tOrder with buyer and shipping data for the token on the current request, then
        ''' saves the order. It returns True or throws, and never returns False.
        ''' </summary>
        Protected Friend Function GetExpressCheckoutDetails(ByRef tOrder As DataTypes.Webshop.Order) As Boolean
            Dim intProg As Integer = 0
            Try
                Dim objColl As NameValueCollection
                intProg = 10
                Dim o_PaypalSettings As PaymenttypesCustomer.Settings.PayPal = New PaymenttypesCustomer.Settings.PayPal
                intProg = 20

                Dim tCountry As New Country

                intProg = 50
                ' The token from the query string is URL-decoded and then re-encoded before it
                ' goes into the form body.
                Dim strQuery As String = String.Format("USER={0}&PWD={1}&SIGNATURE={2}&VERSION={3}&METHOD={4}&TOKEN={5}", o_PaypalSettings.Username, o_PaypalSettings.Password, o_PaypalSettings.Signature, "124.0", "GetExpressCheckoutDetails", HttpUtility.UrlEncode(HttpContext.Current.Server.UrlDecode(HttpContext.Current.Request.QueryString("token"))))
                intProg = 100
                Dim objBetaRequest As System.Net.WebRequest = System.Net.WebRequest.Create(System.Configuration.ConfigurationManager.AppSettings(If(o_PaypalSettings.UseBetaTestServer = True, "PayPal.SandboxNvpUrl", "PayPal.NvpUrl")))
                objBetaRequest.Method = "POST"
                objBetaRequest.ContentType = "application/x-www-form-urlencoded"
                intProg = 110
                WriteLog("Prepare to send request to " & objBetaRequest.RequestUri.ToString() & " - " & MaskCredentials(strQuery))
                Dim objStreamWriter As StreamWriter = New StreamWriter(objBetaRequest.GetRequestStream)
                objStreamWriter.Write(strQuery)
                objStreamWriter.Close()
                Dim objResponseText As Stream = objBetaRequest.GetResponse.GetResponseStream()
                intProg = 150
                Dim sr As StreamReader = New StreamReader(objResponseText)
                Dim response As String = sr.ReadToEnd()
                sr.Close()
                intProg = 160
                WriteLog("Reply from PayPal on GetExpressCheckoutDetails: " & response)
                objColl = System.Web.HttpUtility.ParseQueryString(response)
                intProg = 170
                ' Unlike SetExpressCheckout, only ACK is checked here, not the TOKEN value.
                If objColl("ACK") Is Nothing OrElse objColl("ACK").ToString() <> "Success" Then Throw New Exception("Not successful reply from PayPal!")
                intProg = 200
                ' These fields are overwritten with whatever PayPal sent, and a key absent from
                ' the reply assigns Nothing.
                tOrder.FirstName = objColl("FIRSTNAME")
                tOrder.LastName = objColl("LASTNAME")
                tOrder.Company = objColl("BUSINESS")
                tOrder.PostAdress1 = objColl("PAYMENTREQUEST_0_SHIPTOSTREET")
                tOrder.PostAdress2 = objColl("PAYMENTREQUEST_0_SHIPTOSTREET2")
                tOrder.PostZip = objColl("PAYMENTREQUEST_0_SHIPTOZIP")
                tOrder.PostCity = objColl("PAYMENTREQUEST_0_SHIPTOCITY")
                If objColl("PAYMENTREQUEST_0_SHIPTOCOUNTRYCODE").ToString.Length > 0 Then
                    ' The ISO country code is mapped to the shop's own CountryId. A code not in
                    ' the Countries list leaves tOrder.Country as it was.
                    If tCountry.Countries.Exists(Function(n) n.CountryCode = objColl("PAYMENTREQUEST_0_SHIPTOCOUNTRYCODE")) Then
                        tOrder.Country = tCountry.Countries.Find(Function(n) n.CountryCode = objColl("PAYMENTREQUEST_0_SHIPTOCOUNTRYCODE")).CountryId
                    End If
                End If
                ' The phone numbers are replaced only when PayPal supplies a non-empty value, so
                ' numbers already on the order survive otherwise.
                If objColl("PHONENUM") IsNot Nothing AndAlso objColl("PHONENUM").ToString().Length > 0 Then tOrder.PhoneNo = objColl("PHONENUM")
                If objColl("PAYMENTREQUEST_0_SHIPTOPHONENUM") IsNot Nothing AndAlso objColl("PAYMENTREQUEST_0_SHIPTOPHONENUM").ToString().Length > 0 Then tOrder.MobileNo = objColl("PAYMENTREQUEST_0_SHIPTOPHONENUM")
                tOrder.Mail = objColl("EMAIL")
                ' Token and payer id are stored in query-string form so DoExpressCheckoutPayment
                ' can read them back with ParseQueryString.
                tOrder.TransactCardtype = "token=" & HttpContext.Current.Server.UrlEncode(objColl("TOKEN")) & "&payerid=" & HttpContext.Current.Server.UrlEncode(objColl("PAYERID")) '' Väldigt snålt med utrymme :S
                intProg = 250
                ' TempSave is reached only after every field is set, so a failure earlier leaves
                ' the order unsaved.
                tOrder.TempSave()
                intProg = 300
                tCountry = Nothing
                objResponseText = Nothing
                objBetaRequest = Nothing
                o_PaypalSettings = Nothing
                intProg = 310
                Return True
            Catch ex As Exception
                ' This message carries only the stage number; PayPal's reason is in the inner
                ' exception.
                Throw New Exception("Error when contacting PayPal (Handlers.Webshop.Payment.PayPal.GetExpressCheckoutDetails) [" & intProg & "] ", ex)
            End Try
        End Function


        ''' <summary>
        ''' Must run after GetExpressCheckoutDetails on the same order, because the token and payer
        ''' id are read from TransactCardtype.
        ''' </summary>
        Protected Friend Function DoExpressCheckoutPayment(ByRef tOrder As DataTypes.Webshop.Order) As Boolean
            Dim intProg As Integer = 0
            Try
                intProg = 10
                Dim o_PaypalSettings As PaymenttypesCustomer.Settings.PayPal = New PaymenttypesCustomer.Settings.PayPal
                intProg = 20
                Dim o_Settings As QuasaDex.DataTypes.Webshop.Settings = New DataTypes.Webshop.Settings(True)
                intProg = 30
                Dim objConn As NameValueCollection = System.Web.HttpUtility.ParseQueryString(tOrder.TransactCardtype)
                intProg = 50
                ' The amount is computed exactly as in SetExpressCheckout, so it matches what the
                ' buyer approved only if the totals are unchanged since then. OrderNo is sent both
                ' as CUSTOM and as INVNUM.
                Dim strQuery As String = String.Format("USER={0}&PWD={1}&SIGNATURE={2}&VERSION={3}&METHOD={4}&TOKEN={5}&PAYERID={6}&PAYMENTREQUEST_0_PAYMENTACTION={7}&PAYMENTREQUEST_0_AMT={8}&PAYMENTREQUEST_0_CURRENCYCODE={9}&PAYMENTREQUEST_0_CUSTOM={10}&PAYMENTREQUEST_0_INVNUM={11}", o_PaypalSettings.Username, o_PaypalSettings.Password, o_PaypalSettings.Signature, "124.0", "DoExpressCheckoutPayment", HttpUtility.UrlEncode(HttpContext.Current.Server.UrlDecode(objConn("token"))), HttpUtility.UrlEncode(HttpContext.Current.Server.UrlDecode(objConn("payerid"))), "Sale", (tOrder.PriceTotal + tOrder.VatTotal).ToString("F2").Replace(",", "."), o_Settings.Currency_Standard, tOrder.OrderNo, tOrder.OrderNo)
                intProg = 100
                Dim objBetaRequest As System.Net.WebRequest = System.Net.WebRequest.Create(System.Configuration.ConfigurationManager.AppSettings(If(o_PaypalSettings.UseBetaTestServer = True, "PayPal.SandboxNvpUrl", "PayPal.NvpUrl")))
                objBetaRequest.Method = "POST"
                objBetaRequest.ContentType = "application/x-www-form-urlencoded"
                intProg = 110
                WriteLog("Prepare to send request to " & objBetaRequest.RequestUri.ToString() & " - " & MaskCredentials(strQuery))
                Dim objStreamWriter As StreamWriter = New StreamWriter(objBetaRequest.GetRequestStream)
                objStreamWriter.Write(strQuery)
                objStreamWriter.Close()
                Dim objResponseText As Stream = objBetaRequest.GetResponse.GetResponseStream()
                intProg = 150
                Dim sr As StreamReader = New StreamReader(objResponseText)
                Dim response As String = sr.ReadToEnd()
                sr.Close()
                intProg = 160
                WriteLog("Reply from PayPal on DoExpressCheckoutPayment: " & response)
                Dim objColl As NameValueCollection = System.Web.HttpUtility.ParseQueryString(response)
                intProg = 170
                If objColl("ACK") Is Nothing OrElse objColl("ACK").ToString() <> "Success" Then Throw New Exception("Not successful reply from PayPal!")
                intProg = 180
                ' The status is compared case-insensitively against denied, expired and failed.
                ' Any other value falls through and the order is marked paid.
                If objColl("PAYMENTINFO_0_PAYMENTSTATUS").ToString().ToLower() = "denied" OrElse objColl("PAYMENTINFO_0_PAYMENTSTATUS").ToString().ToLower() = "expired" OrElse objColl("PAYMENTINFO_0_PAYMENTSTATUS").ToString().ToLower() = "failed" Then
                    Throw New Exception("Payment failed, reason: " & objColl("PAYMENTINFO_0_PAYMENTSTATUS"))
                End If
                intProg = 200
                tOrder.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.Payed
                tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.Payed
                ' Overwrites the token and payer id with the transaction id, status and pending
                ' reason. After this the order no longer holds a token for a further payment call.
                tOrder.TransactCardtype = "TID=" & HttpContext.Current.Server.UrlEncode(objColl("PAYMENTINFO_0_TRANSACTIONID")) & "&STA=" & HttpContext.Current.Server.UrlEncode(objColl("PAYMENTINFO_0_PAYMENTSTATUS")) & "&PEND=" & HttpContext.Current.Server.UrlEncode(objColl("PAYMENTINFO_0_PENDINGREASON")) '' Väldigt snålt med utrymme :S
                intProg = 250
                ' The paid status and transaction data are saved together in one TempSave call
                ' after PayPal confirmed the sale.
                tOrder.TempSave()
                intProg = 300
                objResponseText = Nothing
                objBetaRequest = Nothing
                o_PaypalSettings = Nothing
                intProg = 310
                Return True
            Catch ex As Exception
                Throw New Exception("Error when contacting PayPal (Handlers.Webshop.Payment.PayPal.DoExpressCheckoutPayment) [" & intProg & "] ", ex)
            End Try
        End Function

    End Class

End Namespace
