Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports Functions3DG

Namespace Handlers.Webshop.Payment
    ''' <summary>
    ''' Builds auto-submitting HTML forms that send shop orders, bookings or caller-supplied item
    ''' lists to the payment gateway URL in the app setting "Dibs.PaymentUrl". It also handles the
    ''' gateway's server-to-server callbacks for each of these three flows. The outgoing and
    ''' incoming sides must agree on the MAC format: fields are joined as name=value with "&amp;" in
    ''' sorted name order, then signed with HMAC-SHA256 under the configured key.
    ''' </summary>
    Public Class Dibs

#Region "Structures"
        ''' <summary>
        ''' Input row for GenericWindow. AMOUNT and VATAMOUNT are per-unit values in whole currency
        ''' units; GenericWindow multiplies them by QUANTITY for the total and by 100 for each row.
        ''' </summary>
        Public Class structGenericWindowProducts
            Public Property QUANTITY As Integer = 1
            Public Property UNITCODE As String = ""
            Public Property DESCRIPTION As String = ""
            Public Property AMOUNT As Double = 0
            Public Property ITEMID As String = ""
            Public Property VATAMOUNT As Double = 0
        End Class

        ''' <summary>
        ''' One outgoing form field. Lists of these are sorted by Name before the MAC is computed,
        ''' and each one becomes a hidden input in that same order.
        ''' </summary>
        Private Structure FieldsValues
            Public Property Name As String
            Public Property Value As String
        End Structure
#End Region

#Region "Enums"
        ''' <summary>
        ''' Chooses which booking store ShopBooking reads. It also sets the order id prefix that
        ''' ServerCallBooking later uses to find the booking again.
        ''' </summary>
        Public Enum eBookingType
            ObjectBooking = 0
            PlaceBooking = 1
        End Enum
#End Region

#Region "Private fields"

#End Region

#Region "Properties"
        ''' <summary>
        ''' Selects the language of the standard texts and the gateway "lang" field. ShopWindow and
        ''' both booking handlers overwrite it from the order or the query string; ServerCall and
        ''' GenericWindow use whatever the caller set.
        ''' </summary>
        Property LanguageId As Integer
        ''' <summary>
        ''' Passed on into the return URLs so the customer lands on the matching checkout or
        ''' thank-you page.
        ''' </summary>
        Property IsMobile As Boolean = False

#End Region

#Region "Functions and Subs"
        ''' <summary>
        ''' Signs MacString with HMAC-SHA256. The key bytes come from
        ''' Functions3DG.Conversion.StringToByteArray and the message is encoded as UTF-8.
        ''' </summary>
        Protected Friend Function CalculateHMAC(ByVal MacKey As String, ByVal MacString As String) As String
            Dim HMac As New HMACSHA256(Functions3DG.Conversion.StringToByteArray(MacKey))
            ' BitConverter gives "AB-01-..." for the 32-byte hash. Removing the dashes and
            ' lowercasing yields 64 lowercase hex characters. Callback checks compare this text to
            ' the posted MAC with ordinary string equality, so the case must match.
            Return BitConverter.ToString(HMac.ComputeHash(Encoding.UTF8.GetBytes(MacString))).Replace("-", "").ToLower()
        End Function

        ''' <summary>
        ''' Comparison used to order posted callback fields before the MAC is recomputed. Where two
        ''' keys share the same text up to a position and differ there only in letter case, the key
        ''' with the uppercase character sorts first. Otherwise ordinary String.CompareTo decides.
        ''' </summary>
        Private Function MyFormSort(ByVal a As QuasaDex.Functions.FormPosts.structValuePairs, ByVal b As QuasaDex.Functions.FormPosts.structValuePairs) As Integer
            ' 100 means "not uppercase". Setting the value to 1 makes 1.CompareTo(100) = -1, which
            ' places the uppercase key first.
            Dim A_Uppercase As Integer = 100
            Dim B_Uppercase As Integer = 100
            Dim Result As Integer = 0

            ' The loop runs up to the length of the shorter key. Two empty keys give a loop of 0
            ' To -1, so there are no iterations and the final CompareTo decides.
            For Position As Integer = 0 To If(a.Key.Length > b.Key.Length, b.Key.Length - 1, a.Key.Length - 1)
                ' Characters that have no case, such as digits or "_", equal their own ToUpper.
                ' They therefore count as uppercase here.
                Dim IsUpper_A As Boolean = (a.Key.Substring(Position, 1) = a.Key.Substring(Position, 1).ToUpper())
                Dim IsUpper_B As Boolean = (b.Key.Substring(Position, 1) = b.Key.Substring(Position, 1).ToUpper())

                ' Before checking the case at this position, the preceding prefix is compared. An
                ' earlier difference then decides the order, and the loop exits before the case
                ' rule can override it.
                If Position > 0 Then
                    Result = a.Key.Substring(0, Position).CompareTo(b.Key.Substring(0, Position))
                End If
                ' Example with "MAC" and "merchant": at position 0 there is no prefix, so Result
                ' is 0. "M" is upper and "m" is not, so A_Uppercase becomes 1, Result is
                ' 1.CompareTo(100) = -1, and "MAC" sorts first.
                If Result = 0 AndAlso IsUpper_A <> IsUpper_B Then
                    If IsUpper_A Then
                        A_Uppercase = 1
                    End If
                    If IsUpper_B Then
                        B_Uppercase = 1
                    End If
                    If A_Uppercase = 1 Or B_Uppercase = 1 Then
                        Result = A_Uppercase.CompareTo(B_Uppercase)
                    End If
                End If

                If Result <> 0 Then
                    Exit For
                End If
            Next

            ' This line is reached when no prefix or case difference was found within the shorter
            ' length, for example "test" against "testMode". The full comparison then orders the
            ' keys.
            If Result = 0 Then
                Result = a.Key.CompareTo(b.Key)
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Writes directly to the response an HTML page holding a form for the current cart's
        ''' temporary order, which the browser posts to the gateway. If the cart GUID has no
        ''' temporary order, nothing is written, but the log entry is still saved in Finally.
        ''' </summary>
        Protected Friend Sub ShopWindow(ByRef context As HttpContext)
            ' Records the last stage reached so that the exception message reports it in brackets.
            ' For example, a missing currency entry fails at step 200 and the message contains
            ' "[200]".
            Dim Step_ As Integer = 0
            Dim Error_ As String = ""
            ' Collects lines for the payment log file, which is written in Finally whether the
            ' form was built or not.
            Dim MyLog As String = ""
            Try
                Step_ = 10
                Dim MyOrder As New QuasaDex.DataTypes.Webshop.Order()
                ' Gets the GUID of the visitor's current cart. A temporary order keyed by that
                ' GUID must already exist for the form to be built.
                Dim MyOrderGuid As String = New ShoppingCartHandler().CartGuid(False)
                If MyOrder.TempOrderList.Exists(Function(n) n.OrderGuid = MyOrderGuid) Then
                    MyLog &= "Shop Window creation for order : " & MyOrderGuid & vbNewLine
                    Step_ = 20
                    MyOrder = MyOrder.TempOrderList.Find(Function(n) n.OrderGuid = MyOrderGuid)

                    Step_ = 30
                    Me.LanguageId = MyOrder.LanguageId
                    ' The query string text is converted implicitly to Boolean, so "true" and
                    ' "false" work. Text that does not convert throws, and the error is reported
                    ' with step 30.
                    If context.Request.QueryString("ismobile") IsNot Nothing Then Me.IsMobile = context.Request.QueryString("ismobile")

                    Step_ = 40
                    Dim MyShopSettings As New QuasaDex.DataTypes.Webshop.Settings(True)
                    Dim MyPaymentDibsSettings As New QuasaDex.DataTypes.Webshop.PaymenttypesCustomer.Settings.Dibs(DataTypes.Webshop.PaymenttypesCustomer.tUseFor.Webshop)
                    Dim MyTexts As New QuasaDex.DataTypes.TextsStandard With {.LanguageId = Me.LanguageId}

                    Step_ = 50
                    context.Response.Write("<html>" & vbNewLine)
                    context.Response.Write("<head>" & vbNewLine)
                    context.Response.Write("<title>Start payment</title>" & vbNewLine)
                    context.Response.Write("</head>" & vbNewLine)
                    context.Response.Write("<body>" & vbNewLine)

                    Step_ = 100
                    ' The same app setting serves as the form action in all three builders.
                    Dim DibsActionUrl As String = System.Configuration.ConfigurationManager.AppSettings("Dibs.PaymentUrl")
                    MyLog &= "Action URL : " & DibsActionUrl & vbNewLine
                    context.Response.Write("<form id=""startdibsform"" name=""startdibsform"" method=""post"" action=""" & DibsActionUrl & """>" & vbNewLine)

                    Step_ = 150
                    Dim DibsFields As New List(Of FieldsValues)

                    DibsFields.Add(New FieldsValues() With {.Name = "merchant", .Value = MyPaymentDibsSettings.MerchantID})

                    Step_ = 200
                    ' The gross total comes from the order's own PriceTotal plus VatTotal, in the
                    ' shop's standard currency.
                    Dim TotalValue As Double = MyOrder.PriceTotal + MyOrder.VatTotal
                    Dim Currency_Payment As String = MyOrder.Currency

                    Dim MyCurrency As New QuasaDex.DataTypes.Webshop.Currency
                    ' A foreign currency is used only when it appears in the semicolon-separated
                    ' Currency list of the payment settings. The total is then converted with the
                    ' order's Rate. Any other currency falls back to the standard currency and the
                    ' unconverted total.
                    If Currency_Payment <> MyShopSettings.Currency_Standard Then
                        Dim PaymentCurrencies As List(Of String) = MyPaymentDibsSettings.Currency.Split(";"c).ToList
                        If PaymentCurrencies.Exists(Function(n) n = Currency_Payment) Then
                            TotalValue *= MyOrder.Rate
                        Else
                            Currency_Payment = MyShopSettings.Currency_Standard
                        End If
                    End If

                    ' The gateway amount is in minor units. For example, 19.99 * 100 gives
                    ' 1998.9999999999998 as a Double. Its text contains a separator, so Ceiling
                    ' makes it 1999; a whole result such as 2000 is left as is. Both "," and "."
                    ' are checked because ToString follows the current culture's decimal
                    ' separator.
                    Dim AmountTotal As Double = TotalValue * 100
                    If AmountTotal.ToString.IndexOf(",") > -1 Or AmountTotal.ToString.IndexOf(".") > -1 Then
                        AmountTotal = Math.Ceiling(AmountTotal)
                    End If
                    ' Running sum, in minor units, of what the item rows below add up to. It is
                    ' compared with AmountTotal to decide whether an adjustment row is needed.
                    Dim AmountTotal_Given As Double = 0
                    ' Sends the numeric ISO 4217 code padded to three digits, so 36 becomes "036".
                    ' If the currency is not in CurrencyList, Find returns Nothing and the access
                    ' throws at step 200.
                    DibsFields.Add(New FieldsValues() With {.Name = "currency", .Value = MyCurrency.CurrencyList.Find(Function(n) n.CurrencyShort = Currency_Payment).ISO4217Number.ToString("000")})
                    DibsFields.Add(New FieldsValues() With {.Name = "amount", .Value = AmountTotal})
                    MyCurrency = Nothing

                    Step_ = 250
                    ' OrderNo is what ServerCall later reads back from the posted "orderId" and
                    ' converts with CLng to find this order.
                    DibsFields.Add(New FieldsValues() With {.Name = "orderid", .Value = MyOrder.OrderNo})

                    Dim ReturnURL As String = New ShoppingCartHandler() With {.LanguageId = Me.LanguageId, .IsMobile = Me.IsMobile}.URL_Checkout
                    ' The accept URL brings the customer back to the checkout page in its finished
                    ' step, carrying the order GUID as "og".
                    DibsFields.Add(New FieldsValues() With {.Name = "accepturl", .Value = Functions3DG.URL.GetFullHost(True, True) & ReturnURL & "?step=finished&og=" & MyOrder.OrderGuid})
                    DibsFields.Add(New FieldsValues() With {.Name = "cancelurl", .Value = Functions3DG.URL.GetFullHost(True, True) & ReturnURL})
                    ' The gateway posts its server-to-server result to this address. The host is
                    ' forced to plain http, and the page at this path is expected to reach
                    ' ServerCall.
                    DibsFields.Add(New FieldsValues() With {.Name = "callbackUrl", .Value = Functions3DG.URL.GetFullHost(True, True).Replace("https://", "http://") & "/dibsshop.system.htm"})
                    Step_ = 300
                    ' Language ids 1 to 3 map to Swedish, Norwegian and Danish locale codes. Any
                    ' other id, including 0, gets English.
                    Select Case Me.LanguageId
                        Case 1
                            DibsFields.Add(New FieldsValues() With {.Name = "lang", .Value = "sv_SE"})
                        Case 2
                            DibsFields.Add(New FieldsValues() With {.Name = "lang", .Value = "nb_NO"})
                        Case 3
                            DibsFields.Add(New FieldsValues() With {.Name = "lang", .Value = "da_DK"})
                        Case Else
                            DibsFields.Add(New FieldsValues() With {.Name = "lang", .Value = "en_US"})
                    End Select
                    Step_ = 350
                    ' Both flags are sent only when true. When false the field is left out
                    ' entirely, so it is also absent from the MAC string.
                    If MyPaymentDibsSettings.InstantCapture = True Then DibsFields.Add(New FieldsValues() With {.Name = "capturenow", .Value = "1"})
                    If MyPaymentDibsSettings.Test = True Then DibsFields.Add(New FieldsValues() With {.Name = "test", .Value = "1"})

                    DibsFields.Add(New FieldsValues() With {.Name = "billingFirstName", .Value = MyOrder.FirstName})
                    DibsFields.Add(New FieldsValues() With {.Name = "billingLastName", .Value = MyOrder.LastName})
                    DibsFields.Add(New FieldsValues() With {.Name = "billingAddress", .Value = MyOrder.PostAdress1})
                    DibsFields.Add(New FieldsValues() With {.Name = "billingAddress2", .Value = MyOrder.PostAdress2})
                    DibsFields.Add(New FieldsValues() With {.Name = "billingPostalCode", .Value = MyOrder.PostZip})
                    DibsFields.Add(New FieldsValues() With {.Name = "billingPostalPlace", .Value = MyOrder.PostCity})
                    DibsFields.Add(New FieldsValues() With {.Name = "billingEmail", .Value = MyOrder.Mail})
                    ' Keeps digits only, so "+46 70-12" becomes "467012".
                    DibsFields.Add(New FieldsValues() With {.Name = "billingMobile", .Value = Regex.Replace(MyOrder.MobileNo, "\D", "")})

                    Step_ = 400
                    ' Item rows are sent only when paying in the standard currency. Row prices are
                    ' in that currency and are not converted, so with a converted total they would
                    ' not add up to the amount.
                    If Currency_Payment = MyShopSettings.Currency_Standard Then
                        DibsFields.Add(New FieldsValues() With {.Name = "oiTypes", .Value = "QUANTITY;UNITCODE;DESCRIPTION;AMOUNT;ITEMID;VATAMOUNT"})
                        ' Six column headings in the standard texts' language, in the same order
                        ' as the six oiTypes columns.
                        DibsFields.Add(New FieldsValues() With {.Name = "oiNames", .Value = MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.Quantity) & ";" & MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.Unit) & ";" & MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.Description) & ";" & MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.Price) & ";" & MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.Artnr) & ";" & MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.TotalVat)})
                        Dim RowNo As Integer = 1
                        For Each MyCartItem As DataTypes.Webshop.ShoppingCart In MyOrder.TempOrderDetailList
                            Dim MyProductHandler As New ProductHandler() With {.ProductId = MyCartItem.ProductId, .LanguageId = Me.LanguageId}

                            ' Unit prices are derived from row totals in minor units. The net
                            ' amount is rounded up and the VAT rounded down. For example, RowPrice
                            ' 100 and RowVat 25 over 3 units give ceiling(3333.33) = 3334 and
                            ' floor(833.33) = 833.
                            Dim MyAmount As Double = Math.Ceiling(MyCartItem.RowPrice / MyCartItem.Amount * 100)
                            Dim MyVatAmount As Double = Math.Floor(MyCartItem.RowVat / MyCartItem.Amount * 100)
                            ' Continuing the example, (3334 + 833) * 3 = 12501 is added to the sum
                            ' of given rows. The per-unit rounding is multiplied by the quantity
                            ' here, which is why an adjustment row can be needed.
                            AmountTotal_Given += (MyAmount + MyVatAmount) * MyCartItem.Amount

                            ' Columns follow oiTypes order and are separated by ";". Semicolons
                            ' and double quotes are removed from the name and article number so
                            ' they cannot shift or break columns, and an empty unit becomes a
                            ' single space so the column is not blank.
                            DibsFields.Add(New FieldsValues() With {.Name = "oiRow" & RowNo, .Value = MyCartItem.Amount & ";" & If(MyProductHandler.Unit.Length > 0, MyProductHandler.Unit, " ") & ";" & MyProductHandler.Name.Replace(";", "").Replace("""", "") & ";" & MyAmount & ";" & MyProductHandler.ArtNo.Replace(";", "").Replace("""", "") & ";" & MyVatAmount})
                            MyProductHandler = Nothing

                            RowNo += 1
                        Next

                        ' Default VAT percentage used to split freight and payment costs when no
                        ' per-country rate is applied.
                        Dim AddedVat As Integer = 25
                        ' The per-country rate is looked up only when the shop allows this
                        ' function. A country with no entry keeps the default.
                        If MyShopSettings.IsFunctionAllowed(26) = True Then
                            Dim MyCountry As New QuasaDex.DataTypes.Webshop.VatPerCountry
                            If MyCountry.VatList.Exists(Function(n) n.Country = MyOrder.Country) Then AddedVat = MyCountry.VatList.Find(Function(n) n.Country = MyOrder.Country).VAT
                            MyCountry = Nothing
                        End If

                        If MyOrder.FreightCost > 0 Then
                            AmountTotal_Given += MyOrder.FreightCost * 100
                            ' FreightCost is treated as including VAT. With a cost of 125 and a
                            ' VAT rate of 25, net = 125 / 1.25 * 100 = 10000 and VAT = (125 - 100)
                            ' * 100 = 2500. AddedVat / 100 is Double division in VB, so 25 / 100 =
                            ' 0.25, not 0. These values can carry decimals and are not rounded.
                            DibsFields.Add(New FieldsValues() With {.Name = "oiRow" & RowNo, .Value = "1; ;" & MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.Freight) & ";" & MyOrder.FreightCost / (1 + AddedVat / 100) * 100 & ";freight_1;" & (MyOrder.FreightCost - MyOrder.FreightCost / (1 + AddedVat / 100)) * 100})
                            RowNo += 1
                        End If

                        ' Same split as freight, using the payment method's name as the
                        ' description.
                        If MyOrder.PaymentCost > 0 Then
                            AmountTotal_Given += MyOrder.PaymentCost * 100
                            DibsFields.Add(New FieldsValues() With {.Name = "oiRow" & RowNo, .Value = "1; ;" & MyOrder.PaymentName & ";" & MyOrder.PaymentCost / (1 + AddedVat / 100) * 100 & ";pay_1;" & (MyOrder.PaymentCost - MyOrder.PaymentCost / (1 + AddedVat / 100)) * 100})
                            RowNo += 1
                        End If

                        ' CLng rounds both sums to whole minor units, so a fractional freight
                        ' share does not on its own produce an adjustment.
                        If CLng(AmountTotal) <> CLng(AmountTotal_Given) Then
                            ' A single row with VAT 0 absorbs the difference so that the rows add
                            ' up to "amount". In the earlier example, 12500 - 12501 gives an
                            ' amount of "-1".
                            DibsFields.Add(New FieldsValues() With {.Name = "oiRow" & RowNo, .Value = "1; ;Adjustment;" & CLng(AmountTotal) - CLng(AmountTotal_Given) & ";adj_1;0"})
                            RowNo += 1
                        End If
                    End If

                    Step_ = 450
                    ' Sorts by name with String.CompareTo. The MAC string and the order of the
                    ' hidden inputs both follow this order.
                    DibsFields.Sort(Function(a As FieldsValues, b As FieldsValues) a.Name.CompareTo(b.Name))

                    Step_ = 500
                    ' A MAC is added only when the configured key is longer than 60 characters.
                    ' With a shorter key, the form is posted without one.
                    If MyPaymentDibsSettings.MacKey.Length > 60 Then
                        Step_ = 510
                        Dim MyMacString As String = ""
                        For Each item As FieldsValues In DibsFields
                            If MyMacString.Length > 0 Then MyMacString &= "&"
                            MyMacString &= item.Name & "=" & item.Value
                        Next
                        ' MAC is appended after the string has been built, so its own value is
                        ' never part of what it signs.
                        DibsFields.Add(New FieldsValues() With {.Name = "MAC", .Value = CalculateHMAC(MyPaymentDibsSettings.MacKey, MyMacString)})
                    End If

                    Step_ = 550
                    For Each item As FieldsValues In DibsFields
                        context.Response.Write("<input type=""hidden"" name=""" & item.Name & """ value=""" & item.Value & """ />" & vbNewLine)
                        ' Each hidden input is also written to the log exactly as it was sent.
                        MyLog &= "<input type=""hidden"" name=""" & item.Name & """ value=""" & item.Value & """ />" & vbNewLine
                    Next

                    context.Response.Write("<input type=""submit"" value=""" & MyTexts.Text(TextsStandardEnum.Webshop.GoToPayment, 0) & """ />" & vbNewLine)
                    context.Response.Write("</form>" & vbNewLine)
                    context.Response.Write("<script type=""text/javascript"">" & vbNewLine)
                    ' The script submits the form as soon as the page loads. The visible submit
                    ' button remains as a fallback when scripts do not run.
                    context.Response.Write("document.startdibsform.submit();" & vbNewLine)
                    context.Response.Write("</script>" & vbNewLine)
                    context.Response.Write("</body>" & vbNewLine)
                    context.Response.Write("</html>" & vbNewLine)

                    MyOrder = Nothing
                    MyPaymentDibsSettings = Nothing
                    MyTexts = Nothing
                End If

            Catch ex As Exception
                ' Error_ is set before rethrowing so that the Finally block can add it to the log
                ' entry.
                Error_ = "Unable to start payment (Handlers.Webshop.Payment.Dibs.ShopWindow) [" & Step_ & "] " & ex.Message
                Throw New Exception("Unable to start payment (Handlers.Webshop.Payment.Dibs.ShopWindow) [" & Step_ & "] " & ex.Message, ex)
            Finally
                ' Logging must not mask the result. Any failure while writing the log is
                ' swallowed, and the original exception, if there was one, still propagates.
                Try
                    Step_ = 1000
                    ' Logs go to a paymentlog folder under the site's base folder, which is
                    ' created on first use.
                    Dim MyFileDir As String = HttpContext.Current.Server.MapPath("~/" & Functions3DG.Files.BaseFolderName & "/paymentlog/")
                    If Not System.IO.Directory.Exists(MyFileDir) Then System.IO.Directory.CreateDirectory(MyFileDir)

                    Step_ = 1100
                    Dim MyFile As String = Date.Now & vbNewLine

                    Step_ = 1110
                    MyFile &= "== LOG ==" & vbNewLine
                    MyFile &= MyLog

                    If Error_.Length > 0 Then MyFile &= "ERROR: " & Error_ & vbNewLine

                    Step_ = 1130
                    MyFile &= "####################################" & vbNewLine

                    Step_ = 1140
                    ' One file per day, named with the date in yyyyMMdd form. Every call in this
                    ' class appends to the same daily file.
                    Dim MyFileName As String = MyFileDir & "dibs_call_" & Date.Now.ToString("yyyyMMdd") & ".txt"
                    Step_ = 1150
                    ' FileMode.Create for a new file and FileMode.Append for an existing one. The
                    ' Seek to the end matters only for the new file, which is empty anyway.
                    If Not System.IO.File.Exists(MyFileName) Then
                        Step_ = 1160
                        Dim fs As New System.IO.FileStream(MyFileName, IO.FileMode.Create, IO.FileAccess.Write)
                        Dim sr As New IO.StreamWriter(fs)
                        sr.BaseStream.Seek(0, IO.SeekOrigin.End)
                        sr.WriteLine(MyFile)
                        sr.Close()
                    Else
                        Step_ = 1170
                        Dim fs As New System.IO.FileStream(MyFileName, IO.FileMode.Append, IO.FileAccess.Write)
                        Dim sr As New IO.StreamWriter(fs)
                        sr.BaseStream.Seek(0, IO.SeekOrigin.End)
                        sr.WriteLine(MyFile)
                        sr.Close()
                    End If
                Catch ex2 As Exception
                    'Do nothing
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Builds the gateway form for an object or place booking found by the "bg" query GUID, and
        ''' writes it to the response with a five-minute warning before auto-posting. An unknown
        ''' GUID or booking type returns without writing anything. Nothing is logged to the payment
        ''' log file.
        ''' </summary>
        Protected Friend Sub ShopBooking(ByRef context As HttpContext, ByVal MyBookingType As eBookingType)
            Dim Step_ As Integer = 0

            Try
                Step_ = 10
                Dim MyBookingGUID As String = context.Request.QueryString("bg")
                ' "lang" and "ismobile" are converted implicitly from query text. A missing or
                ' non-numeric lang, or a non-Boolean ismobile, throws with step 10.
                Me.LanguageId = context.Request.QueryString("lang")
                Me.IsMobile = context.Request.QueryString("ismobile")

                Step_ = 50
                Dim Amount As Double = 0
                Dim OrderId As String = ""
                Dim FirstName As String = ""
                Dim LastName As String = ""
                Dim BillingAdress1 As String = ""
                Dim BillingAdress2 As String = ""
                Dim BillingZip As String = ""
                Dim BillingCity As String = ""
                Dim Mail As String = ""
                Dim MobileNo As String = ""

                Step_ = 100
                Select Case MyBookingType
                    Case eBookingType.ObjectBooking
                        Dim MyBooking As New QuasaDex.DataTypes.Booking.Objects.Booking
                        ' The booking list is indexed with False before searching. The same
                        ' indexing is used again to fetch the match.
                        If MyBooking(False).Exists(Function(n) n.BookingGUID = MyBookingGUID) = False Then Exit Sub
                        MyBooking = MyBooking(False).Find(Function(n) n.BookingGUID = MyBookingGUID)

                        Amount = MyBooking.Price
                        ' The order id is a three-letter prefix plus the numeric BookingId.
                        ' ServerCallBooking splits off the first three characters to choose the
                        ' booking store and parses the rest as the id.
                        OrderId = "OBN" & MyBooking.BookingId
                        FirstName = MyBooking.FirstName
                        LastName = MyBooking.LastName
                        BillingAdress1 = MyBooking.PostAdress1
                        BillingAdress2 = MyBooking.PostAdress2
                        BillingZip = MyBooking.PostZip
                        BillingCity = MyBooking.PostCity
                        Mail = MyBooking.Mail
                        MobileNo = MyBooking.MobileNo
                        MyBooking = Nothing

                    Case eBookingType.PlaceBooking
                        Dim MyBooking As New QuasaDex.DataTypes.Booking.Place.Booking
                        If MyBooking(False).Exists(Function(n) n.BookingGUID = MyBookingGUID) = False Then Exit Sub
                        MyBooking = MyBooking(False).Find(Function(n) n.BookingGUID = MyBookingGUID)

                        Amount = MyBooking.Price
                        OrderId = "PLB" & MyBooking.BookingId
                        FirstName = MyBooking.FirstName
                        LastName = MyBooking.LastName
                        BillingAdress1 = MyBooking.PostAdress1
                        BillingAdress2 = MyBooking.PostAdress2
                        BillingZip = MyBooking.PostZip
                        BillingCity = MyBooking.PostCity
                        Mail = MyBooking.Mail
                        MobileNo = MyBooking.MobileNo
                        MyBooking = Nothing

                    Case Else
                        Exit Sub
                End Select

                Step_ = 200
                ' Booking settings supply the currency, so bookings are always charged in their
                ' standard currency with no conversion.
                Dim MyBookingShopSettings As New QuasaDex.DataTypes.Booking.Settings(True)
                Dim MyPaymentDibsSettings As New QuasaDex.DataTypes.Webshop.PaymenttypesCustomer.Settings.Dibs(DataTypes.Webshop.PaymenttypesCustomer.tUseFor.Booking)
                Dim MyTexts As New QuasaDex.DataTypes.TextsStandard With {.LanguageId = Me.LanguageId}

                Step_ = 250
                context.Response.Write("<html>" & vbNewLine)
                context.Response.Write("<head>" & vbNewLine)
                context.Response.Write("<title>Start payment</title>" & vbNewLine)
                context.Response.Write("</head>" & vbNewLine)
                context.Response.Write("<body>" & vbNewLine)

                Step_ = 300
                Dim DibsActionUrl As String = System.Configuration.ConfigurationManager.AppSettings("Dibs.PaymentUrl")
                context.Response.Write("<form id=""startdibsform"" name=""startdibsform"" method=""post"" action=""" & DibsActionUrl & """>" & vbNewLine)

                Step_ = 350
                Dim DibsFields As New List(Of FieldsValues)

                DibsFields.Add(New FieldsValues() With {.Name = "merchant", .Value = MyPaymentDibsSettings.MerchantID})

                Step_ = 400
                Dim MyCurrency As New QuasaDex.DataTypes.Webshop.Currency
                DibsFields.Add(New FieldsValues() With {.Name = "currency", .Value = MyCurrency.CurrencyList.Find(Function(n) n.CurrencyShort = MyBookingShopSettings.Currency_Standard).ISO4217Number.ToString("000")})
                ' The price is rounded up in minor units. 99.991 gives 9999.1, which becomes
                ' 10000.
                DibsFields.Add(New FieldsValues() With {.Name = "amount", .Value = Math.Ceiling(Amount * 100)})
                MyCurrency = Nothing

                Step_ = 450
                DibsFields.Add(New FieldsValues() With {.Name = "orderid", .Value = OrderId})

                ' The thank-you page receives the language, the lowercase mobile flag and the
                ' booking GUID, so it can show the same booking in the same language.
                Dim Returnurl As String = "/bookingthankyou.system.htm?lang=" & Me.LanguageId & "&ismobile=" & Me.IsMobile.ToString.ToLower & "&bg=" & MyBookingGUID

                DibsFields.Add(New FieldsValues() With {.Name = "accepturl", .Value = (Functions3DG.URL.GetFullHost(True, True) & Returnurl) & ""})
                ' Cancelling returns the customer to the site root rather than a booking page.
                DibsFields.Add(New FieldsValues() With {.Name = "cancelurl", .Value = Functions3DG.URL.GetFullHost(True, True)})
                ' The language id is carried in the callback URL because ServerCallBooking reads
                ' it from the query string to send the confirmation in that language.
                DibsFields.Add(New FieldsValues() With {.Name = "callbackUrl", .Value = Functions3DG.URL.GetFullHost(True, True) & "/dibsbooking.system.htm?lang=" & Me.LanguageId})
                Step_ = 500
                Select Case Me.LanguageId
                    Case 1
                        DibsFields.Add(New FieldsValues() With {.Name = "lang", .Value = "sv_SE"})
                    Case 2
                        DibsFields.Add(New FieldsValues() With {.Name = "lang", .Value = "nb_NO"})
                    Case 3
                        DibsFields.Add(New FieldsValues() With {.Name = "lang", .Value = "da_DK"})
                    Case Else
                        DibsFields.Add(New FieldsValues() With {.Name = "lang", .Value = "en_US"})
                End Select
                Step_ = 550
                If MyPaymentDibsSettings.InstantCapture = True Then DibsFields.Add(New FieldsValues() With {.Name = "capturenow", .Value = "1"})
                If MyPaymentDibsSettings.Test = True Then DibsFields.Add(New FieldsValues() With {.Name = "test", .Value = "1"})

                DibsFields.Add(New FieldsValues() With {.Name = "billingFirstName", .Value = FirstName})
                DibsFields.Add(New FieldsValues() With {.Name = "billingLastName", .Value = LastName})
                DibsFields.Add(New FieldsValues() With {.Name = "billingAddress", .Value = BillingAdress1})
                DibsFields.Add(New FieldsValues() With {.Name = "billingAddress2", .Value = BillingAdress2})
                DibsFields.Add(New FieldsValues() With {.Name = "billingPostalCode", .Value = BillingZip})
                DibsFields.Add(New FieldsValues() With {.Name = "billingPostalPlace", .Value = BillingCity})
                DibsFields.Add(New FieldsValues() With {.Name = "billingEmail", .Value = Mail})
                DibsFields.Add(New FieldsValues() With {.Name = "billingMobile", .Value = Regex.Replace(MobileNo, "\D", "")})

                Step_ = 600
                DibsFields.Add(New FieldsValues() With {.Name = "oiTypes", .Value = "QUANTITY;UNITCODE;DESCRIPTION;AMOUNT;ITEMID;VATAMOUNT"})
                DibsFields.Add(New FieldsValues() With {.Name = "oiNames", .Value = MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.Quantity) & ";" & MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.Unit) & ";" & MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.Description) & ";" & MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.Price) & ";" & MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.Artnr) & ";" & MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.TotalVat)})
                Dim RowNo As Integer = 1

                ' A single row in which VAT is ceiling(20% of the price) and net is the rounded
                ' total minus that VAT, so the row always equals "amount". For example, a price of
                ' 99.99 gives total 9999, VAT ceiling(1999.8) = 2000 and net 7999.
                DibsFields.Add(New FieldsValues() With {.Name = "oiRow" & RowNo, .Value = "1; ;Booking;" & (Math.Ceiling(Amount * 100) - Math.Ceiling(Amount * 0.2 * 100)) & ";booking_1;" & Math.Ceiling(Amount * 0.2 * 100)})

                Step_ = 650
                DibsFields.Sort(Function(a As FieldsValues, b As FieldsValues) a.Name.CompareTo(b.Name))

                Step_ = 700
                ' As in ShopWindow, a MAC is added only for keys longer than 60 characters, and it
                ' covers the fields sorted above.
                If MyPaymentDibsSettings.MacKey.Length > 60 Then
                    Step_ = 710
                    Dim MyMacString As String = ""
                    For Each item As FieldsValues In DibsFields
                        If MyMacString.Length > 0 Then MyMacString &= "&"
                        MyMacString &= item.Name & "=" & item.Value
                    Next
                    DibsFields.Add(New FieldsValues() With {.Name = "MAC", .Value = CalculateHMAC(MyPaymentDibsSettings.MacKey, MyMacString)})
                End If

                Step_ = 750
                For Each item As FieldsValues In DibsFields
                    context.Response.Write("<input type=""hidden"" name=""" & item.Name & """ value=""" & item.Value & """ />" & vbNewLine)
                Next

                context.Response.Write("<input type=""submit"" value=""" & MyTexts.Text(TextsStandardEnum.Webshop.GoToPayment, 0) & """ />" & vbNewLine)
                context.Response.Write("</form>" & vbNewLine)
                context.Response.Write("<script type=""text/javascript"">" & vbNewLine)
                ' The %%MINUTES%% placeholder in the text is filled with 5 before the alert is
                ' shown. Because alert blocks the script, the form is submitted only after the
                ' customer dismisses it.
                context.Response.Write("alert('" & MyTexts.Text(TextsStandardEnum.Webshop.SecondsToPayIsLeft, 0).Replace("%%MINUTES%%", "5") & "');" & vbNewLine)
                context.Response.Write("document.startdibsform.submit();" & vbNewLine)
                context.Response.Write("</script>" & vbNewLine)
                context.Response.Write("</body>" & vbNewLine)
                context.Response.Write("</html>" & vbNewLine)

                MyPaymentDibsSettings = Nothing
                MyTexts = Nothing
            Catch ex As Exception
                ' Unlike the shop flow, this handler has no Finally logging. The failing step
                ' appears only in the exception message.
                Throw New Exception("Unable to start payment (Handlers.Webshop.Payment.Dibs.ShopBooking) [" & Step_ & "] " & ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Returns, rather than writes, the form HTML for an arbitrary item list, using the
        ''' merchant, key and flags that the caller passes in. The currency is fixed and the total
        ''' is derived from the items. The encrypted key and optional notify URL are placed in the
        ''' form, because ServerCallGeneric reads both from the posted callback fields.
        ''' </summary>
        Protected Friend Function GenericWindow(ByVal MerchantID As String, ByVal MacKey As String, ByVal InstantCapture As Boolean, ByVal Test As Boolean _
                                , ByVal OrderId As String, ByVal ItemList As List(Of structGenericWindowProducts) _
                                , ByVal acceptReturnUrl As String, ByVal cancelreturnurl As String _
                                , ByVal billingFirstName As String, ByVal billingLastName As String, ByVal billingAddress As String, ByVal billingAddress2 As String _
                                , ByVal billingPostalCode As String, ByVal billingPostalPlace As String, ByVal billingEmail As String, ByVal billingMobile As String _
                                , Optional AutoPost As Boolean = True _
                                , Optional ByVal NotifyURL As String = "" _
                                ) As String
            Dim Step_ As Integer = 0

            Try
                Dim MyHTML As String = ""

                Step_ = 10
                Dim MyTexts As New QuasaDex.DataTypes.TextsStandard With {.LanguageId = Me.LanguageId}

                MyHTML = ""

                Step_ = 50
                Dim DibsActionUrl As String = System.Configuration.ConfigurationManager.AppSettings("Dibs.PaymentUrl")
                MyHTML &= "<html>" & vbNewLine
                MyHTML &= "<head>" & vbNewLine
                MyHTML &= "<title>Start payment</title>" & vbNewLine
                MyHTML &= "</head>" & vbNewLine
                MyHTML &= "<body>" & vbNewLine
                MyHTML &= "<form id=""startdibsform"" name=""startdibsform"" method=""post"" action=""" & DibsActionUrl & """>" & vbNewLine

                Step_ = 100
                Dim DibsFields As New List(Of FieldsValues)

                DibsFields.Add(New FieldsValues() With {.Name = "merchant", .Value = MerchantID})

                Step_ = 150
                ' Gross total in whole currency units, summed over all rows. For example, AMOUNT
                ' 80 and VATAMOUNT 20 with QUANTITY 2 give 200.
                Dim TotalValueInclVat As Double = ItemList.Sum(Function(item) (item.AMOUNT + item.VATAMOUNT) * item.QUANTITY)

                Step_ = 200
                ' The currency code is fixed, so the total and rows are never converted.
                Dim Currency As String = "SEK"

                Dim MyCurrency As New QuasaDex.DataTypes.Webshop.Currency
                Dim AmountTotal As Double = TotalValueInclVat * 100
                ' Same minor-unit rounding as ShopWindow: a fractional product of 100 is rounded
                ' up, and a whole one is kept.
                If AmountTotal.ToString.IndexOf(",") > -1 Or AmountTotal.ToString.IndexOf(".") > -1 Then
                    AmountTotal = Math.Ceiling(AmountTotal)
                End If
                Dim AmountTotal_Given As Double = 0.0
                DibsFields.Add(New FieldsValues() With {.Name = "currency", .Value = MyCurrency.CurrencyList.Find(Function(n) n.CurrencyShort = Currency).ISO4217Number.ToString("000")})
                DibsFields.Add(New FieldsValues() With {.Name = "amount", .Value = AmountTotal})
                MyCurrency = Nothing

                Step_ = 250
                DibsFields.Add(New FieldsValues() With {.Name = "orderid", .Value = OrderId})

                DibsFields.Add(New FieldsValues() With {.Name = "accepturl", .Value = acceptReturnUrl})
                DibsFields.Add(New FieldsValues() With {.Name = "cancelurl", .Value = cancelreturnurl})
                DibsFields.Add(New FieldsValues() With {.Name = "callbackUrl", .Value = Functions3DG.URL.GetFullHost(True, True) & "/dibsgeneric.system.htm"})

                Step_ = 300
                Select Case Me.LanguageId
                    Case 1
                        DibsFields.Add(New FieldsValues() With {.Name = "lang", .Value = "sv_SE"})
                    Case 2
                        DibsFields.Add(New FieldsValues() With {.Name = "lang", .Value = "nb_NO"})
                    Case 3
                        DibsFields.Add(New FieldsValues() With {.Name = "lang", .Value = "da_DK"})
                    Case Else
                        DibsFields.Add(New FieldsValues() With {.Name = "lang", .Value = "en_US"})
                End Select
                Step_ = 350
                If InstantCapture = True Then DibsFields.Add(New FieldsValues() With {.Name = "capturenow", .Value = "1"})
                If Test = True Then DibsFields.Add(New FieldsValues() With {.Name = "test", .Value = "1"})

                ' The notify URL is stored in the form in encrypted form. ServerCallGeneric
                ' decrypts it and forwards the result there. When NotifyURL is empty, the field is
                ' omitted.
                If NotifyURL.Length > 0 Then
                    DibsFields.Add(New FieldsValues() With {.Name = "notifyurl", .Value = Functions3DG.Security.Encrypt(NotifyURL)})
                End If
                ' The caller's MAC key travels encrypted in the form field s_mk. ServerCallGeneric
                ' recovers the key from it to verify the callback, since that handler has no
                ' stored settings of its own.
                DibsFields.Add(New FieldsValues() With {.Name = "s_mk", .Value = Functions3DG.Security.Encrypt(MacKey)})

                DibsFields.Add(New FieldsValues() With {.Name = "billingFirstName", .Value = billingFirstName})
                DibsFields.Add(New FieldsValues() With {.Name = "billingLastName", .Value = billingLastName})
                DibsFields.Add(New FieldsValues() With {.Name = "billingAddress", .Value = billingAddress})
                DibsFields.Add(New FieldsValues() With {.Name = "billingAddress2", .Value = billingAddress2})
                DibsFields.Add(New FieldsValues() With {.Name = "billingPostalCode", .Value = billingPostalCode})
                DibsFields.Add(New FieldsValues() With {.Name = "billingPostalPlace", .Value = billingPostalPlace})
                DibsFields.Add(New FieldsValues() With {.Name = "billingEmail", .Value = billingEmail})
                DibsFields.Add(New FieldsValues() With {.Name = "billingMobile", .Value = Regex.Replace(billingMobile, "\D", "")})

                Step_ = 400
                DibsFields.Add(New FieldsValues() With {.Name = "oiTypes", .Value = "QUANTITY;UNITCODE;DESCRIPTION;AMOUNT;ITEMID;VATAMOUNT"})
                DibsFields.Add(New FieldsValues() With {.Name = "oiNames", .Value = MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.Quantity) & ";" & MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.Unit) & ";" & MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.Description) & ";" & MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.Price) & ";" & MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.Artnr) & ";" & MyTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.TotalVat)})

                Step_ = 405
                Dim RowNo As Integer = 1
                ' Per-unit net is rounded up and VAT rounded down, in minor units. For example,
                ' AMOUNT 33.333 and VATAMOUNT 8.333 become 3334 and 833. With quantity 3, that
                ' adds 12501.
                For Each MyProduct As structGenericWindowProducts In ItemList
                    Dim MyAmount As Double = Math.Ceiling(MyProduct.AMOUNT * 100)
                    Dim MyVatAmount As Double = Math.Floor(MyProduct.VATAMOUNT * 100)
                    AmountTotal_Given += (MyAmount + MyVatAmount) * MyProduct.QUANTITY

                    ' Columns are cleaned as in ShopWindow. Semicolons and quotes are removed from
                    ' the description and item id, and an empty unit becomes a space.
                    DibsFields.Add(New FieldsValues() With {.Name = "oiRow" & RowNo, .Value = MyProduct.QUANTITY & ";" & If(MyProduct.UNITCODE.Length > 0, MyProduct.UNITCODE, " ") & ";" & MyProduct.DESCRIPTION.Replace(";", "").Replace("""", "") & ";" & MyAmount & ";" & MyProduct.ITEMID.Replace(";", "").Replace("""", "") & ";" & MyVatAmount})
                    RowNo += 1
                Next

                ' Compared as Doubles, not rounded with CLng as in ShopWindow. Any non-zero
                ' difference adds a VAT-free adjustment row, so the rows add up to "amount".
                If AmountTotal <> AmountTotal_Given Then
                    DibsFields.Add(New FieldsValues() With {.Name = "oiRow" & RowNo, .Value = "1; ;Adjustment;" & AmountTotal - AmountTotal_Given & ";adj_1;0"})
                    RowNo += 1
                End If

                Step_ = 450
                DibsFields.Sort(Function(a As FieldsValues, b As FieldsValues) a.Name.CompareTo(b.Name))

                Step_ = 500
                ' The MAC is appended only when the passed key is longer than 60 characters. It
                ' covers every sorted field, including the encrypted s_mk and notifyurl.
                If MacKey.Length > 60 Then
                    Step_ = 510
                    Dim MyMacString As String = ""
                    For Each item As FieldsValues In DibsFields
                        If MyMacString.Length > 0 Then MyMacString &= "&"
                        MyMacString &= item.Name & "=" & item.Value
                    Next
                    DibsFields.Add(New FieldsValues() With {.Name = "MAC", .Value = CalculateHMAC(MacKey, MyMacString)})
                End If

                Step_ = 550
                For Each item As FieldsValues In DibsFields
                    MyHTML &= "<input type=""hidden"" name=""" & item.Name & """ value=""" & item.Value & """ />" & vbNewLine
                Next

                MyHTML &= "<input type=""submit"" value=""" & MyTexts.Text(TextsStandardEnum.Webshop.GoToPayment, 0) & """ />" & vbNewLine
                MyHTML &= "</form>" & vbNewLine
                ' With AutoPost set to False the page has no script, and the customer must press
                ' the submit button.
                If AutoPost = True Then
                    MyHTML &= "<script type=""text/javascript"">" & vbNewLine
                    MyHTML &= "document.startdibsform.submit();" & vbNewLine
                    MyHTML &= "</script>" & vbNewLine
                End If
                MyHTML &= "</body>" & vbNewLine
                MyHTML &= "</html>" & vbNewLine

                MyTexts = Nothing

                Return MyHTML
            Catch ex As Exception
                Throw New Exception("Unable to start payment (Handlers.Webshop.Payment.Dibs.GenericWindow) [" & Step_ & "] " & ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Handles the gateway callback for shop orders. The posted MAC is verified, and accepted
        ''' or pending payments are applied either to the temporary order or to an existing order.
        ''' Every call, whether successful, rejected or failed, is logged in Finally with the posted
        ''' fields and the computed MAC.
        ''' </summary>
        Protected Friend Sub ServerCall(ByRef context As HttpContext)
            Dim Step_ As Integer = 0
            Dim MacString As String = ""
            Dim MacStringCalc As String = ""
            Dim Error_ As String = ""
            Try
                Step_ = 10
                Dim MyPaymentDibsSettings As New QuasaDex.DataTypes.Webshop.PaymenttypesCustomer.Settings.Dibs(DataTypes.Webshop.PaymenttypesCustomer.tUseFor.Webshop)

                Step_ = 20
                ' The callback fields are turned into key/value pairs and sorted with MyFormSort.
                ' This must reproduce the name order the gateway used, or the MAC will not match.
                Dim MyItemList As List(Of QuasaDex.Functions.FormPosts.structValuePairs) = New QuasaDex.Functions.FormPosts().PostToList(context.Request.Form)
                MyItemList.Sort(AddressOf MyFormSort)

                ' The posted MAC is skipped whatever the case of its key. Every other field,
                ' including any the gateway adds, is signed as key=value joined by "&".
                For Each Item As QuasaDex.Functions.FormPosts.structValuePairs In MyItemList
                    If Item.Key.ToLower <> "mac" Then
                        MacStringCalc &= If(MacStringCalc.Length > 0, "&", "") & Item.Key & "=" & Item.Value
                    End If
                Next
                MacString = CalculateHMAC(MyPaymentDibsSettings.MacKey, MacStringCalc)

                Step_ = 30
                Dim cardTypeName As String = If(context.Request.Form("cardTypeName") IsNot Nothing, context.Request.Form("cardTypeName"), "")
                ' A missing orderId becomes 0. A non-numeric one makes CLng throw at step 30, so
                ' the order is not touched.
                Dim orderId As Long = If(context.Request.Form("orderId") IsNot Nothing, CLng(context.Request.Form("orderId")), 0)
                ' A missing status counts as "DECLINED", so the payment is not applied.
                Dim status As String = If(context.Request.Form("status") IsNot Nothing, context.Request.Form("status"), "DECLINED")
                Dim Test As Boolean = If(context.Request.Form("test") IsNot Nothing, CBool(context.Request.Form("test")), False)
                Dim Transaction As Long = If(context.Request.Form("transaction") IsNot Nothing, CLng(context.Request.Form("transaction")), 0)
                Dim MacGiven As String = If(context.Request.Form("MAC") IsNot Nothing, context.Request.Form("MAC"), "")

                Step_ = 50
                ' Both conditions are required. The status must be ACCEPTED or PENDING, and the
                ' recomputed lowercase hex MAC must equal the posted text exactly.
                If (status = "ACCEPTED" Or status = "PENDING") And MacString = MacGiven Then
                    Step_ = 100
                    Dim MyOrder As New QuasaDex.DataTypes.Webshop.Order

                    Dim NewOrder As Boolean = True
                    ' The temporary order list is searched first. A hit means payment is
                    ' completing a new order. A hit only in OrderList means the order already
                    ' exists and only its payment fields change. An order number in neither list
                    ' ends the call without changes.
                    If MyOrder.TempOrderList.Exists(Function(n) n.OrderNo = orderId) Then
                        MyOrder = MyOrder.TempOrderList.Find(Function(n) n.OrderNo = orderId)
                    ElseIf MyOrder.OrderList.Exists(Function(n) n.OrderNo = orderId) Then
                        NewOrder = False
                        MyOrder = MyOrder.OrderList.Find(Function(n) n.OrderNo = orderId)
                    Else
                        Exit Sub
                    End If

                    ' Both statuses are set to paid for PENDING as well as ACCEPTED. Test payments
                    ' are marked by prefixing the card type.
                    MyOrder.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.Payed
                    MyOrder.Transact = Transaction
                    MyOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.Payed
                    MyOrder.TransactCardtype = If(Test = True, "TEST - ", "") & cardTypeName

                    If NewOrder = True Then
                        Step_ = 200
                        ' The payment fields are saved onto the temporary order first, and
                        ' CreateOrder then turns it into a real order. Its return value replaces
                        ' MyOrder so that the confirmation uses the new OrderId.
                        MyOrder.TempSave()
                        Step_ = 210
                        MyOrder = MyOrder.CreateOrder()

                        Step_ = 250
                        ' The order confirmation report is created in the language set on this
                        ' instance, since ServerCall does not read a language from the request.
                        Call New QuasaDex.Reports.Webshop.Order() With {.OrderId = MyOrder.OrderId, .LanguageId = Me.LanguageId, .ReportType = QuasaDex.Reports.Webshop.Order.tReportType.ConfirmationSend, .SendToShop = True}.CreateReport(False)
                    Else
                        Step_ = 300
                        ' For an existing order, only the payment status fields are saved. No new
                        ' confirmation is sent.
                        MyOrder.SaveOrderPaymentstatus()
                    End If

                    MyOrder = Nothing
                End If

            Catch ex As Exception
                ' Error_ is kept so that Finally writes it into the log before the exception
                ' leaves the handler.
                Error_ = "Unable process servercall (Handlers.Webshop.Payment.Dibs.ServerCall) [" & Step_ & "] " & ex.Message
                Throw New Exception("Unable process servercall (Handlers.Webshop.Payment.Dibs.ServerCall) [" & Step_ & "] " & ex.Message, ex)
            Finally
                Try
                    Step_ = 1000
                    Dim MyFileDir As String = HttpContext.Current.Server.MapPath("~/" & Functions3DG.Files.BaseFolderName & "/paymentlog/")
                    If Not System.IO.Directory.Exists(MyFileDir) Then System.IO.Directory.CreateDirectory(MyFileDir)

                    Step_ = 1100
                    Dim MyFile As String = Date.Now & vbNewLine
                    Step_ = 1110
                    ' The log lists the raw posted fields, the computed MAC and the exact string
                    ' it was computed over. This allows a mismatch to be compared field by field.
                    For Each Key As String In context.Request.Form.Keys
                        MyFile &= Key & " = " & context.Request.Form(Key) & vbNewLine
                    Next
                    Step_ = 1120
                    MyFile &= "MAC calculated = " & MacString & vbNewLine
                    MyFile &= "MACstring = " & MacStringCalc & vbNewLine
                    If Error_.Length > 0 Then MyFile &= "ERROR: " & Error_ & vbNewLine

                    Step_ = 1130
                    MyFile &= "####################################" & vbNewLine

                    Step_ = 1140
                    Dim MyFileName As String = MyFileDir & "dibs_call_" & Date.Now.ToString("yyyyMMdd") & ".txt"
                    Step_ = 1150
                    If Not System.IO.File.Exists(MyFileName) Then
                        Step_ = 1160
                        Dim fs As New System.IO.FileStream(MyFileName, IO.FileMode.Create, IO.FileAccess.Write)
                        Dim sr As New IO.StreamWriter(fs)
                        sr.BaseStream.Seek(0, IO.SeekOrigin.End)
                        sr.WriteLine(MyFile)
                        sr.Close()
                    Else
                        Step_ = 1170
                        Dim fs As New System.IO.FileStream(MyFileName, IO.FileMode.Append, IO.FileAccess.Write)
                        Dim sr As New IO.StreamWriter(fs)
                        sr.BaseStream.Seek(0, IO.SeekOrigin.End)
                        sr.WriteLine(MyFile)
                        sr.Close()
                    End If
                Catch ex2 As Exception
                    'Do nothing
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Handles the gateway callback for bookings. It verifies the MAC with the booking payment
        ''' key, finds the booking by the prefixed order id, marks its payment as paid and sends the
        ''' matching confirmation. Logging works as in ServerCall.
        ''' </summary>
        Protected Friend Sub ServerCallBooking(ByRef context As HttpContext)
            Dim Step_ As Integer = 0
            Dim MacString As String = ""
            Dim MacStringCalc As String = ""
            Dim Error_ As String = ""
            Try
                Step_ = 10
                ' The language comes from the callback URL that ShopBooking built. A missing or
                ' non-numeric value throws at step 10.
                Me.LanguageId = context.Request.QueryString("lang")

                Dim MyPaymentDibsSettings As New QuasaDex.DataTypes.Webshop.PaymenttypesCustomer.Settings.Dibs(DataTypes.Webshop.PaymenttypesCustomer.tUseFor.Booking)

                Step_ = 20
                Dim MyItemList As List(Of QuasaDex.Functions.FormPosts.structValuePairs) = New QuasaDex.Functions.FormPosts().PostToList(context.Request.Form)
                MyItemList.Sort(AddressOf MyFormSort)

                For Each Item As QuasaDex.Functions.FormPosts.structValuePairs In MyItemList
                    If Item.Key.ToLower <> "mac" Then
                        MacStringCalc &= If(MacStringCalc.Length > 0, "&", "") & Item.Key & "=" & Item.Value
                    End If
                Next
                MacString = CalculateHMAC(MyPaymentDibsSettings.MacKey, MacStringCalc)

                Step_ = 30
                Dim cardTypeName As String = If(context.Request.Form("cardTypeName") IsNot Nothing, context.Request.Form("cardTypeName"), "")
                Dim orderId As String = If(context.Request.Form("orderId") IsNot Nothing, context.Request.Form("orderId"), "")
                Dim status As String = If(context.Request.Form("status") IsNot Nothing, context.Request.Form("status"), "DECLINED")
                Dim Test As Boolean = If(context.Request.Form("test") IsNot Nothing, CBool(context.Request.Form("test")), False)
                Dim Transaction As Long = If(context.Request.Form("transaction") IsNot Nothing, CLng(context.Request.Form("transaction")), 0)
                Dim MacGiven As String = If(context.Request.Form("MAC") IsNot Nothing, context.Request.Form("MAC"), "")

                Step_ = 50
                ' Same rule as ServerCall: only ACCEPTED or PENDING with an exactly matching MAC
                ' is processed.
                If (status = "ACCEPTED" Or status = "PENDING") And MacString = MacGiven Then
                    Step_ = 100
                    Dim MyBookingGUID As String = ""
                    ' The order id must have at least three characters. The prefix chooses the
                    ' store and the remainder is parsed with CInt as the BookingId. With any other
                    ' prefix, MyBookingGUID stays empty.
                    Select Case orderId.Substring(0, 3).ToUpper
                        Case "OBN"
                            ' An id that matches no booking makes Find return Nothing, so reading
                            ' BookingGUID throws at step 100.
                            MyBookingGUID = (New QuasaDex.DataTypes.Booking.Objects.Booking())(False).Find(Function(n) n.BookingId = CInt(orderId.Substring(3))).BookingGUID
                        Case "PLB"
                            MyBookingGUID = (New QuasaDex.DataTypes.Booking.Place.Booking())(False).Find(Function(n) n.BookingId = CInt(orderId.Substring(3))).BookingGUID
                    End Select

                    Step_ = 200
                    ' The payment record is found by booking GUID, updated and saved. If no
                    ' payment record exists for the GUID, MyPayment is Nothing and the next line
                    ' throws at step 200.
                    Dim MyPayment As DataTypes.Booking.Payment = New DataTypes.Booking.Payment().PaymentList.Find(Function(n) n.BookingGUID = MyBookingGUID)
                    MyPayment.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.Payed

                    MyPayment.Transact = Transaction
                    MyPayment.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.Payed
                    MyPayment.TransactCardtype = If(Test = True, "TEST - ", "") & cardTypeName
                    MyPayment.Save()

                    Step_ = 300
                    ' The confirmation is sent by the handler that belongs to the prefix, after
                    ' the payment has been saved.
                    Select Case orderId.Substring(0, 3).ToUpper
                        Case "OBN"
                            Call New QuasaDex.Handlers.Booking.Objects.Objects() With {.LanguageId = Me.LanguageId}.SendConfirmation(MyBookingGUID)
                        Case "PLB"
                            Call New QuasaDex.Handlers.Booking.Place.Place() With {.LanguageId = Me.LanguageId}.SendConfirmation(MyBookingGUID)
                    End Select
                End If

            Catch ex As Exception
                Error_ = "Unable process servercall (Handlers.Webshop.Payment.Dibs.ServerCallBooking) [" & Step_ & "] " & ex.Message
                Throw New Exception("Unable process servercall (Handlers.Webshop.Payment.Dibs.ServerCallBooking) [" & Step_ & "] " & ex.Message, ex)
            Finally
                Try
                    Step_ = 1000
                    Dim MyFileDir As String = HttpContext.Current.Server.MapPath("~/" & Functions3DG.Files.BaseFolderName & "/paymentlog/")
                    If Not System.IO.Directory.Exists(MyFileDir) Then System.IO.Directory.CreateDirectory(MyFileDir)

                    Step_ = 1100
                    Dim MyFile As String = Date.Now & vbNewLine
                    Step_ = 1110
                    For Each Key As String In context.Request.Form.Keys
                        MyFile &= Key & " = " & context.Request.Form(Key) & vbNewLine
                    Next
                    Step_ = 1120
                    MyFile &= "MAC calculated = " & MacString & vbNewLine
                    MyFile &= "MACstring = " & MacStringCalc & vbNewLine
                    If Error_.Length > 0 Then MyFile &= "ERROR: " & Error_ & vbNewLine

                    Step_ = 1130
                    MyFile &= "####################################" & vbNewLine

                    Step_ = 1140
                    Dim MyFileName As String = MyFileDir & "dibs_call_" & Date.Now.ToString("yyyyMMdd") & ".txt"
                    Step_ = 1150
                    If Not System.IO.File.Exists(MyFileName) Then
                        Step_ = 1160
                        Dim fs As New System.IO.FileStream(MyFileName, IO.FileMode.Create, IO.FileAccess.Write)
                        Dim sr As New IO.StreamWriter(fs)
                        sr.BaseStream.Seek(0, IO.SeekOrigin.End)
                        sr.WriteLine(MyFile)
                        sr.Close()
                    Else
                        Step_ = 1170
                        Dim fs As New System.IO.FileStream(MyFileName, IO.FileMode.Append, IO.FileAccess.Write)
                        Dim sr As New IO.StreamWriter(fs)
                        sr.BaseStream.Seek(0, IO.SeekOrigin.End)
                        sr.WriteLine(MyFile)
                        sr.Close()
                    End If
                Catch ex2 As Exception
                    'Do nothing
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Handles callbacks for forms built by GenericWindow. The MAC key and notify URL are
        ''' recovered from the encrypted fields posted back. If the payment is accepted or pending
        ''' and the MAC matches, the result is re-posted to the notify URL. Nothing is stored
        ''' locally apart from the log entry.
        ''' </summary>
        Protected Friend Sub ServerCallGeneric(ByRef context As HttpContext)
            Dim Step_ As Integer = 0
            Dim MacString As String = ""
            Dim MacStringCalc As String = ""
            Dim Error_ As String = ""

            Try
                Step_ = 10
                Dim MyItemList As List(Of QuasaDex.Functions.FormPosts.structValuePairs) = New QuasaDex.Functions.FormPosts().PostToList(context.Request.Form)
                MyItemList.Sort(AddressOf MyFormSort)

                For Each Item As QuasaDex.Functions.FormPosts.structValuePairs In MyItemList
                    If Item.Key.ToLower <> "mac" Then
                        MacStringCalc &= If(MacStringCalc.Length > 0, "&", "") & Item.Key & "=" & Item.Value
                    End If
                Next

                ' The key comes only from the decrypted s_mk field. When that field is missing,
                ' the key is empty.
                Dim MacKey As String = If(context.Request.Form("s_mk") Is Nothing, "", Functions3DG.Security.Decrypt(context.Request.Form("s_mk")))
                ' With an empty key no MAC is computed, and MacString stays empty.
                MacString = If(String.IsNullOrEmpty(MacKey), "", CalculateHMAC(MacKey, MacStringCalc))

                Step_ = 30
                With context.Request
                    Dim cardTypeName As String = If(.Form("cardTypeName") IsNot Nothing, .Form("cardTypeName"), "")
                    Dim orderId As String = If(.Form("orderId") IsNot Nothing, .Form("orderId"), "")
                    Dim status As String = If(.Form("status") IsNot Nothing, .Form("status"), "DECLINED")
                    Dim Test As Boolean = If(.Form("test") IsNot Nothing, CBool(.Form("test")), False)
                    Dim Transaction As Long = If(.Form("transaction") IsNot Nothing, CLng(.Form("transaction")), 0)
                    Dim MacGiven As String = If(.Form("MAC") IsNot Nothing, .Form("MAC"), "")
                    ' notifyurl is decrypted just as GenericWindow encrypted it. A missing field
                    ' gives an empty URL, and nothing is forwarded.
                    Dim NotifyURL As String = If(.Form("notifyurl") IsNot Nothing, Functions3DG.Security.Decrypt(.Form("notifyurl")), "")

                    Step_ = 50
                    ' The extra MacString.Length check means that a callback without a usable key
                    ' is never accepted, even if the posted MAC is also empty.
                    If (status = "ACCEPTED" Or status = "PENDING") And MacString.Length > 0 And MacString = MacGiven Then
                        Step_ = 100
                        If NotifyURL.Length > 0 Then
                            ' Forwards five result fields as a form-urlencoded body. The test flag
                            ' is sent as "true" or "false".
                            Dim postData As String = String.Format("orderId={0}&cardTypeName={1}&status={2}&test={3}&transaction={4}", orderId, cardTypeName, status, Test.ToString.ToLower, Transaction.ToString)
                            Dim req As WebRequest = WebRequest.Create(NotifyURL)
                            req.Method = "POST"
                            req.ContentType = "application/x-www-form-urlencoded"

                            Dim postStream As New IO.StreamWriter(req.GetRequestStream())
                            postStream.Write(postData)
                            postStream.Close()

                            ' GetResponse waits for the notify target to answer. A failure such as
                            ' a non-success status throws at step 100 and is logged.
                            Dim res As WebResponse = req.GetResponse()

                            ' The response body is not read; the stream is only closed to release
                            ' the connection.
                            Dim response As IO.Stream = res.GetResponseStream()
                            response.Close()
                            response.Dispose()
                            res.Close()

                            req = Nothing
                        End If
                    End If
                End With

            Catch ex As Exception
                Error_ = "Unable process servercall (Handlers.Webshop.Payment.Dibs.ServerCallGeneric) [" & Step_ & "] " & ex.Message
                Throw New Exception("Unable process servercall (Handlers.Webshop.Payment.Dibs.ServerCallGeneric) [" & Step_ & "] " & ex.Message, ex)
            Finally
                Try
                    Step_ = 1000
                    Dim MyFileDir As String = HttpContext.Current.Server.MapPath("~/" & Functions3DG.Files.BaseFolderName & "/paymentlog/")
                    If Not System.IO.Directory.Exists(MyFileDir) Then System.IO.Directory.CreateDirectory(MyFileDir)

                    Step_ = 1100
                    Dim MyFile As String = Date.Now & vbNewLine
                    Step_ = 1110
                    For Each Key As String In context.Request.Form.Keys
                        MyFile &= Key & " = " & context.Request.Form(Key) & vbNewLine
                    Next
                    Step_ = 1120
                    MyFile &= "MAC calculated = " & MacString & vbNewLine
                    MyFile &= "MACstring = " & MacStringCalc & vbNewLine
                    If Error_.Length > 0 Then MyFile &= "ERROR: " & Error_ & vbNewLine

                    Step_ = 1130
                    MyFile &= "####################################" & vbNewLine

                    Step_ = 1140
                    Dim MyFileName As String = MyFileDir & "dibs_call_" & Date.Now.ToString("yyyyMMdd") & ".txt"
                    Step_ = 1150
                    If Not System.IO.File.Exists(MyFileName) Then
                        Step_ = 1160
                        Dim fs As New System.IO.FileStream(MyFileName, IO.FileMode.Create, IO.FileAccess.Write)
                        Dim sr As New IO.StreamWriter(fs)
                        sr.BaseStream.Seek(0, IO.SeekOrigin.End)
                        sr.WriteLine(MyFile)
                        sr.Close()
                    Else
                        Step_ = 1170
                        Dim fs As New System.IO.FileStream(MyFileName, IO.FileMode.Append, IO.FileAccess.Write)
                        Dim sr As New IO.StreamWriter(fs)
                        sr.BaseStream.Seek(0, IO.SeekOrigin.End)
                        sr.WriteLine(MyFile)
                        sr.Close()
                    End If
                Catch ex2 As Exception
                    'Do nothing
                End Try
            End Try
        End Sub
#End Region

    End Class

End Namespace
