' Runs the payment and registration steps of checkout and serves the small XML replies the
' checkout script posts to. CheckRegistration and PaymentInline both read the page's tOrder,
' _IsMobile and _LanguageId, so those must be filled before either runs. PaymentInline acts on the
' order's payment type in one of three ways. It redirects to a start page, or calls a provider's
' ShopWindow and returns an empty container, or returns a container holding either the
' default-property output Me(False) or an error box with a Back button. The nested Feeds class
' works without the page state: each method either finds the temp order whose OrderGuid matches
' the cart's CartGuid, or builds a fresh CheckOutHandler to store one value, and then writes a
' no-cache UTF-8 XML reply. Every method wraps failures in an exception whose message carries the
' last iStep reached, so that number locates the failing step.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Handlers.Webshop
Partial Public Class CheckOutHandler
    Inherits Page

#Region "Defaults"
#End Region

#Region "Registration"
    ''' <summary>
    ''' Creates and logs in a webshop member only when registration is enabled and the chkRegister
    ''' checkbox was posted as "on". The username and password come from the form and every other
    ''' profile field comes from tOrder, so tOrder must already hold the customer's details.
    ''' </summary>
    Private Sub CheckRegistration()
        Dim iStep As Integer = 0
        Dim sUsername, sPassword As String

        Try
            iStep = 10
            If EnableRegistration AndAlso HttpContext.Current.Request.Form.Item("chkRegister") = "on" Then
                iStep = 100
                sUsername = ""
                sPassword = ""

                iStep = 110
                ' Form keys are matched by suffix, so a prefixed control name such as
                ' ctl00$Main$txtUsername still matches. If several keys end the same way, the last
                ' one in form order wins.
                For Each key As Object In HttpContext.Current.Request.Form
                    iStep = 120
                    If key.ToString IsNot Nothing AndAlso key.ToString.EndsWith("txtUsername") Then
                        sUsername = HttpContext.Current.Request.Form.Item(key.ToString)
                    End If

                    iStep = 130
                    If key.ToString IsNot Nothing AndAlso key.ToString.EndsWith("txtPassword1") Then
                        sPassword = HttpContext.Current.Request.Form.Item(key.ToString)
                    End If
                Next

                iStep = 200
                ' If either value is still empty, registration is skipped without any error or
                ' message.
                If sUsername.Length > 0 AndAlso sPassword.Length > 0 Then
                    iStep = 210
                    ' The member is created active and tagged as coming from the webshop.
                    Dim member As New DataTypes.SiteFunctions.PasswordProtection With {
                        .FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember,
                        .Active = True
                    }

                    iStep = 220
                    Dim groups As New DataTypes.SiteFunctions.PasswordProtection.Groups
                    ' The first group flagged both WebshopUsers and AutoConnect becomes the login
                    ' group. If no group has both flags, LoginGroup keeps whatever default the
                    ' member type gives it.
                    If groups.GroupsList.Exists(Function(n) n.WebshopUsers And n.AutoConnect) Then
                        member.LoginGroup = groups.GroupsList.Find(Function(n) n.WebshopUsers And n.AutoConnect).GroupId
                    End If
                    groups = Nothing

                    iStep = 250
                    member.UserName = sUsername
                    member.Password = sPassword
                    member.FirstName = tOrder.FirstName
                    member.LastName = tOrder.LastName
                    member.Company = tOrder.Company
                    member.OrgNo = tOrder.OrgNo
                    member.PostAdress1 = tOrder.PostAdress1
                    member.PostAdress2 = tOrder.PostAdress2
                    member.PostZip = tOrder.PostZip
                    member.PostCity = tOrder.PostCity
                    member.Country = tOrder.Country
                    member.PhoneNo = tOrder.PhoneNo
                    member.MobileNo = tOrder.MobileNo
                    member.FaxNo = tOrder.FaxNo
                    member.Mail = tOrder.Mail
                    ' The order holds no alternative mail or homepage, so those profile fields are
                    ' stored empty.
                    member.MailAlternative = ""
                    member.Homepage = ""
                    member.Save()

                    iStep = 260
                    ' Login runs only after Save has returned, using the same username and
                    ' password that were just stored.
                    Dim login As New LoginHandler
                    login.Login(member.UserName, member.Password, False)
                End If
            End If
        Catch ex As Exception
            ' The bracketed step shows where it failed: for example, [220] points at the group
            ' lookup, [250] at filling or saving the member, and [260] at the login.
            Throw New Exception("Unable to preform registration (Handlers.Webshop.CheckOutHandler.CheckRegistration) [" & iStep.ToString & "] " & ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "Payment"
    ''' <summary>
    ''' Every read of this property performs the payment call again, because the getter builds
    ''' everything anew, so read it once per request. Success and failure both come back as a
    ''' container control; redirect paths never return.
    ''' </summary>
    Private ReadOnly Property PaymentInline As Control
        Get
            Dim iStep As Integer = 0
            Try
                iStep = 10
                Dim ctrl As New Control

                iStep = 20
                Select Case tOrder.Payment
                    Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Klarna, DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.KlarnaAccount
                        '-------------------------------------------------------------------------------------------------
                        iStep = 5000
                        Dim klarna As New Payment.Klarna With {
                            .IsMobile = _IsMobile,
                            .LanguageId = _LanguageId
                        }
                        ' The reservation result decides between the success content and an error
                        ' box. On failure, the provider's KlarnaError text is appended to the
                        ' localized message.
                        If klarna.CreateReservation(tOrder) Then
                            iStep = 5100
                            ' On success the container receives whatever the class's default
                            ' property returns for False; the Handelsbanken, PayPal and
                            ' MemberCredit success paths add the same thing.
                            ctrl.Controls.Add(Me(False))
                        Else
                            iStep = 5200
                            Dim txt As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}
                            ' This literal opens the CheckOutButton div and the matching "</div>"
                            ' comes two controls later, so the Back button renders inside it;
                            ' these three Adds must stay in this order.
                            ctrl.Controls.Add(New Literal With {.Text = "<div id=""CheckOutInfo""><span class=""CheckOutInfo1"">" & txt.Text(Functions3DG.TextsStandardEnum.Standard.None, Functions3DG.TextsStandardEnum.Webshop.CheckOutPaymentError) & "</span><span class=""CheckOutInfo2"">" & txt.Text(Functions3DG.TextsStandardEnum.Standard.None, Functions3DG.TextsStandardEnum.Webshop.CheckOutKlarnaError) & "<br />" & klarna.KlarnaError & "</span></div>" & vbCrLf & "<div id=""CheckOutButton"">"})
                            ' The Back button posts to the address GetFullRawURL(False, True)
                            ' returns, which returns the customer to the checkout page to choose
                            ' again.
                            ctrl.Controls.Add(New Button With {.CssClass = "button", .Text = txt.Text(Functions3DG.TextsStandardEnum.Standard.Back, Functions3DG.TextsStandardEnum.Webshop.None), .PostBackUrl = Functions3DG.URL.GetFullRawURL(False, True)})
                            ctrl.Controls.Add(New Literal With {.Text = "</div>"})
                            txt = Nothing
                        End If
                        klarna = Nothing
                        '-------------------------------------------------------------------------------------------------
                    Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Dibs
                        '-------------------------------------------------------------------------------------------------
                        iStep = 7000
                        ' Dibs, like KlarnaPayments below, leaves via a redirect to a start page
                        ' on the full host, with the mobile flag as lowercase text, e.g.
                        ' ismobile=true. Response.Redirect ends the response, so the container is
                        ' never returned on this path.
                        HttpContext.Current.Response.Redirect(Functions3DG.URL.GetFullHost(True, True) & "/startshopdibs.system.htm?ismobile=" & _IsMobile.ToString.ToLower)
                        '-------------------------------------------------------------------------------------------------
                    Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Payson
                        '-------------------------------------------------------------------------------------------------
                        iStep = 8000
                        Dim payson As New Payment.Payson
                        payson.IsMobile = _IsMobile
                        ' The current context is handed to ShopWindow and the container is then
                        ' returned with no children; NetsEasyCheckout follows the same pattern.
                        payson.ShopWindow(HttpContext.Current)
                        '-------------------------------------------------------------------------------------------------
                    Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Handelsbanken, DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.HandelsbankenAccount
                        '-------------------------------------------------------------------------------------------------
                        iStep = 11000
                        ' An account purchase whose HandelsbankenExtcampid is still -1 is
                        ' redirected to the Handelsbanken start page instead of creating anything.
                        ' That value is set through SetHandelsbankenExtcampid by the
                        ' handelsbanken_partpayment_save feed.
                        If tOrder.Payment = DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.HandelsbankenAccount And tOrder.HandelsbankenExtcampid = -1 Then
                            HttpContext.Current.Response.Redirect(Functions3DG.URL.GetFullHost(True, True) & "/startshophandelsbanken.system.htm?ismobile=" & _IsMobile.ToString.ToLower)
                        Else
                            Dim handelsbanken As New Payment.Handelsbanken With {
                                .IsMobile = _IsMobile,
                                .LanguageId = _LanguageId
                            }
                            Dim bOk As Boolean = False
                            Dim sError As String = ""
                            ' Plain Handelsbanken creates an invoice and HandelsbankenAccount
                            ' creates an account. Both calls report failure text back through
                            ' sError.
                            If tOrder.Payment = DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Handelsbanken Then
                                bOk = handelsbanken.CreateInvoice(tOrder, sError)
                            Else
                                bOk = handelsbanken.CreateAccount(tOrder, sError)
                            End If

                            If bOk Then
                                iStep = 11100
                                ctrl.Controls.Add(Me(False))
                            Else
                                iStep = 11200
                                ' On failure the order number is reset to 0 and the temp order is
                                ' saved, so the stored order carries no number when the customer
                                ' retries.
                                tOrder.OrderNo = 0
                                tOrder.TempSave()

                                iStep = 11210
                                Dim txt As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}
                                ctrl.Controls.Add(New Literal With {.Text = "<div id=""CheckOutInfo""><span class=""CheckOutInfo1"">" & txt.Text(Functions3DG.TextsStandardEnum.Standard.None, Functions3DG.TextsStandardEnum.Webshop.CheckOutPaymentError) & "</span><span class=""CheckOutInfo2"">" & txt.Text(Functions3DG.TextsStandardEnum.Standard.None, Functions3DG.TextsStandardEnum.Webshop.CheckOutHandelsbankenError)})
                                If sError.Trim.Length > 0 Then
                                    ctrl.Controls.Add(New Literal With {.Text = " "})
                                    ' The message is compared trimmed and lower-cased, so "Invalid
                                    ' SSN " is replaced by the localized InvalidSsn text. Any
                                    ' other message is shown exactly as the provider returned it.
                                    Select Case sError.Trim.ToLower
                                        Case "invalid ssn"
                                            ctrl.Controls.Add(New Literal With {.Text = txt.Text(Functions3DG.TextsStandardEnum.Standard.None, Functions3DG.TextsStandardEnum.Webshop.InvalidSsn)})
                                        Case Else
                                            ctrl.Controls.Add(New Literal With {.Text = sError})
                                    End Select
                                End If
                                ' This closes the spans opened in the first error literal
                                ' whichever message branch ran, then opens the button div that the
                                ' next two Adds fill and close.
                                ctrl.Controls.Add(New Literal With {.Text = "</span></div>" & vbCrLf & "<div id=""CheckOutButton"">"})
                                ctrl.Controls.Add(New Button With {.CssClass = "button", .Text = txt.Text(Functions3DG.TextsStandardEnum.Standard.Back, Functions3DG.TextsStandardEnum.Webshop.None), .PostBackUrl = Functions3DG.URL.GetFullRawURL(False, True)})
                                ctrl.Controls.Add(New Literal With {.Text = "</div>"})
                                txt = Nothing
                            End If
                            handelsbanken = Nothing
                        End If
                        '-------------------------------------------------------------------------------------------------
                    Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.PayPal
                        '-------------------------------------------------------------------------------------------------
                        iStep = 14000
                        Dim paypal As New Payment.PayPal With {
                            .IsMobile = _IsMobile,
                            .LanguageId = _LanguageId
                        }
                        ' The success content is added once DoExpressCheckoutPayment returns; only
                        ' an exception from that call leads elsewhere, to the wrapped exception at
                        ' step 14000.
                        paypal.DoExpressCheckoutPayment(tOrder)
                        ctrl.Controls.Add(Me(False))
                        '-------------------------------------------------------------------------------------------------
                    Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.MemberCredit
                        '-------------------------------------------------------------------------------------------------
                        iStep = 15000
                        ' When ProcessPayment returns True, the order is marked Payed and
                        ' temp-saved before the success content is added.
                        If (New Payment.MemberCredit With {.IsMobile = _IsMobile, .LanguageId = _LanguageId}).ProcessPayment(tOrder) Then
                            iStep = 15100
                            tOrder.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.Payed
                            tOrder.TempSave()

                            iStep = 15110
                            ctrl.Controls.Add(Me(False))
                        Else
                            iStep = 15200
                            Dim txt As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}
                            ' Failure on this path always shows the InsufficientCredit text, with
                            ' no provider detail.
                            ctrl.Controls.Add(New Literal With {.Text = "<div id=""CheckOutInfo""><span class=""CheckOutInfo1"">" & txt.Text(Functions3DG.TextsStandardEnum.Standard.None, Functions3DG.TextsStandardEnum.Webshop.CheckOutPaymentError) & "</span><span class=""CheckOutInfo2"">" & txt.Text(Functions3DG.TextsStandardEnum.Standard.InsufficientCredit, Functions3DG.TextsStandardEnum.Webshop.None) & "</span></div>" & vbCrLf & "<div id=""CheckOutButton"">"})
                            ctrl.Controls.Add(New Button With {.CssClass = "button", .Text = txt.Text(Functions3DG.TextsStandardEnum.Standard.Back, Functions3DG.TextsStandardEnum.Webshop.None), .PostBackUrl = Functions3DG.URL.GetFullRawURL(False, True)})
                            ctrl.Controls.Add(New Literal With {.Text = "</div>"})
                            txt = Nothing
                        End If
                        '-------------------------------------------------------------------------------------------------
                    Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.NetsEasyCheckout
                        '-------------------------------------------------------------------------------------------------
                        iStep = 16000
                        Dim netsEasy As New Payment.NetsEasyCheckout
                        netsEasy.IsMobile = _IsMobile
                        netsEasy.ShopWindow(HttpContext.Current)
                        '-------------------------------------------------------------------------------------------------
                    Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.KlarnaPayments, DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.KlarnaPaymentsPartPayment
                        '-------------------------------------------------------------------------------------------------
                        iStep = 17000
                        HttpContext.Current.Response.Redirect(Functions3DG.URL.GetFullHost(True, True) & "/startklarnapayments.system.htm?ismobile=" & _IsMobile.ToString.ToLower)
                        '-------------------------------------------------------------------------------------------------
                    Case Else
                        ' Any other payment type is not handled here; the Catch rewraps this error
                        ' with step 20, since that was the last step set.
                        Throw New Exception("Payment not inline?")
                End Select

                iStep = 100000
                Return ctrl
            Catch ex As Exception
                Throw New Exception("Unable to get paymentcontrol (Handlers.Webshop.CheckOutHandler.PaymentInline) [" & iStep.ToString & "] " & ex.Message, ex)
            End Try
        End Get
    End Property
#End Region

#Region "Feeds"
    Partial Protected Friend Class Feeds

#Region "Temp"
        ''' <summary>
        ''' Answers checkout posts whose form field a selects the action. Each action writes an
        ''' element named after itself containing status ok, or status error plus an Error element
        ''' with the setter's message; an empty string returned by a setter means success. If a is
        ''' missing or unknown, no root element is written, so WriteEndDocument throws and the error
        ''' surfaces with step 1000.
        ''' </summary>
        Protected Friend Sub CheckoutTemp(ByRef context As HttpContext)
            Dim iStep As Integer = 0

            Try
                iStep = 10

                context.Response.Clear()
                context.Response.AddHeader("Cache-Control", "no-cache")
                context.Response.Expires = 0
                context.Response.Cache.SetNoStore()
                context.Response.AddHeader("Pragma", "no-cache")
                context.Response.ContentType = "application/xml"

                ' The writer goes straight to the response stream as UTF-8; Close at the end
                ' flushes what was written.
                Dim xmlWrt As New System.Xml.XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)
                xmlWrt.WriteStartDocument()
                iStep = 50

                Select Case context.Request.Form.Item("a")
                    Case "delivery_address_save"
                        '-------------------------------------------------------------------------------------------------
                        iStep = 100

                        xmlWrt.WriteStartElement("delivery_address_save")

                        Dim fieldvalue As String = context.Request.Form.Item("field")
                        Dim valuevalue As String = context.Request.Form.Item("value")

                        ' A new CheckOutHandler is built only to call its setter; nothing else
                        ' from that instance is used.
                        Dim ret As String = New CheckOutHandler().SetValueAddress(fieldvalue, valuevalue)
                        If ret.Length = 0 Then
                            xmlWrt.WriteElementString("status", "ok")
                        Else
                            xmlWrt.WriteElementString("status", "error")
                            xmlWrt.WriteElementString("Error", ret)
                        End If

                        xmlWrt.WriteEndElement()
                        '-------------------------------------------------------------------------------------------------
                    Case "invoice_address_save"
                        '-------------------------------------------------------------------------------------------------
                        iStep = 200

                        xmlWrt.WriteStartElement("invoice_address_save")

                        Dim fieldvalue As String = context.Request.Form.Item("field")
                        Dim valuevalue As String = context.Request.Form.Item("value")

                        Dim ret As String = New CheckOutHandler().SetValueInvoiceAddress(fieldvalue, valuevalue)
                        If ret.Length = 0 Then
                            xmlWrt.WriteElementString("status", "ok")
                        Else
                            xmlWrt.WriteElementString("status", "error")
                            xmlWrt.WriteElementString("Error", ret)
                        End If

                        xmlWrt.WriteEndElement()
                        '-------------------------------------------------------------------------------------------------
                    Case "invoice_address_delete"
                        '-------------------------------------------------------------------------------------------------
                        iStep = 300

                        xmlWrt.WriteStartElement("invoice_address_delete")

                        ' Deleting the invoice address reuses SetValueInvoiceAddress with the
                        ' field name "Delete" and an empty value.
                        Dim ret As String = New CheckOutHandler().SetValueInvoiceAddress("Delete", "")
                        If ret.Length = 0 Then
                            xmlWrt.WriteElementString("status", "ok")
                        Else
                            xmlWrt.WriteElementString("status", "error")
                            xmlWrt.WriteElementString("Error", ret)
                        End If

                        xmlWrt.WriteEndElement()
                        '-------------------------------------------------------------------------------------------------
                    Case "klarna_partpayment_save"
                        '-------------------------------------------------------------------------------------------------
                        iStep = 400

                        xmlWrt.WriteStartElement("klarna_partpayment_save")

                        ' A non-numeric posted value such as "abc" makes CInt throw, and the error
                        ' is reported with step 400.
                        Dim ret As String = New CheckOutHandler().SetKlarnaPclass(CInt(context.Request.Form.Item("value")))
                        If ret.Length = 0 Then
                            xmlWrt.WriteElementString("status", "ok")
                        Else
                            xmlWrt.WriteElementString("status", "error")
                            xmlWrt.WriteElementString("Error", ret)
                        End If

                        xmlWrt.WriteEndElement()
                        '-------------------------------------------------------------------------------------------------
                    Case "handelsbanken_partpayment_save"
                        '-------------------------------------------------------------------------------------------------

                        iStep = 400

                        xmlWrt.WriteStartElement("handelsbanken_partpayment_save")

                        ' This action also sets step 400, so a [400] in an error message can come
                        ' from either part-payment action.
                        Dim ret As String = New CheckOutHandler().SetHandelsbankenExtcampid(CInt(context.Request.Form.Item("value")))
                        If ret.Length = 0 Then
                            xmlWrt.WriteElementString("status", "ok")
                        Else
                            xmlWrt.WriteElementString("status", "error")
                            xmlWrt.WriteElementString("Error", ret)
                        End If

                        xmlWrt.WriteEndElement()
                        '-------------------------------------------------------------------------------------------------
                End Select

                iStep = 1000

                xmlWrt.WriteEndDocument()
                xmlWrt.Close()
            Catch ex As Exception
                Throw New Exception("Unable to create XML (Handlers.Webshop.CheckOutHandler.Feeds.CheckoutTemp) [" & iStep.ToString & "] " & ex.Message, ex)
            End Try
        End Sub
#End Region

#Region "Klarna"
        ''' <summary>
        ''' Looks up an address by the posted nr through Klarna. Normally it copies the address into
        ''' the cart's temp order; when unselect is posted true, it instead blanks the order fields
        ''' that still match the looked-up address. Either way it saves the order and echoes the
        ''' resulting fields as XML.
        ''' </summary>
        Protected Friend Sub GetAddressKlarna(ByRef context As HttpContext)
            '------------------------------------------------------
            'Used to populate information in "klarnaKoKoKartaIntegration" function.
            '
            'Document
            '<getaddress_klarna>
            '  <Firstname></Firstname>
            '  <Lastname></Lastname>
            '  <Company></Company>
            '  <Street></Street>
            '  <ZipCode></ZipCode>
            '  <City></City>
            '</getaddress_klarna>
            '
            'Example
            'checkout.ashx/getaddress_klarna?nr=p#####
            '
            '------------------------------------------------------
            Dim iStep As Integer = 0
            Try
                Dim iCartGuid As String = ""

                iStep = 10
                Dim ssn As String = "", unselect As Boolean = False
                ' nr is read from the posted form and is required; without it the method throws at
                ' step 10 before any output is written.
                If Not context.Request.Form.Item("nr") Is Nothing Then
                    ssn = context.Request.Form.Item("nr")
                Else
                    Throw New Exception("Input data missing or corrupt!")
                End If

                iStep = 20
                ' CBool accepts "true"/"false" in any case or a number, where nonzero means true;
                ' any other text throws at step 20.
                If Not context.Request.Form.Item("unselect") Is Nothing AndAlso CBool(context.Request.Form.Item("unselect")) Then
                    unselect = True
                End If

                iStep = 100

                Dim tOrder As New DataTypes.Webshop.Order
                iCartGuid = New ShoppingCartHandler().CartGuid

                iStep = 110
                If tOrder.TempOrderList.Exists(Function(n) n.OrderGuid = iCartGuid) Then
                    iStep = 120
                    tOrder = tOrder.TempOrderList.Find(Function(n) n.OrderGuid = iCartGuid)
                Else
                    Throw New Exception("Can't find temp order!")
                End If

                iStep = 150
                ' The Klarna-only check is skipped when unselect is true, so clearing still works
                ' after the customer has switched away from Klarna.
                If Not (tOrder.Payment = DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Klarna Or tOrder.Payment = DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.KlarnaAccount) AndAlso Not unselect Then
                    Throw New Exception("This function can only be used for Klarna!")
                End If

                iStep = 200
                ' The lookup always runs with IsMobile False and LanguageId 1, regardless of the
                ' page's settings.
                Dim klarna As New Payment.Klarna With {
                    .IsMobile = False,
                    .LanguageId = 1
                }
                ' The lookup happens before the response is cleared, so if it throws, nothing has
                ' been written yet.
                Dim adress = klarna.GetAddress(ssn)

                context.Response.Clear()
                context.Response.AddHeader("Cache-Control", "no-cache")
                context.Response.Expires = 0
                context.Response.Cache.SetNoStore()
                context.Response.AddHeader("Pragma", "no-cache")

                context.Response.ContentType = "application/xml"

                Dim xmlWrt As New System.Xml.XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)
                xmlWrt.WriteStartDocument()
                xmlWrt.WriteStartElement("getaddress_klarna")

                ' When no address is found, the reply is an empty getaddress_klarna element and
                ' the order is neither changed nor saved.
                If adress IsNot Nothing Then
                    If Not unselect Then
                        iStep = 300
                        ' For a company, the personal names are kept and the company name is
                        ' replaced; for a person it is the other way round. Street, zip and city
                        ' are overwritten in both cases.
                        tOrder.FirstName = If(adress.IsCompany, tOrder.FirstName, adress.Firstname)
                        tOrder.LastName = If(adress.IsCompany, tOrder.LastName, adress.Lastname)
                        tOrder.Company = If(adress.IsCompany, adress.Company, tOrder.Company)
                        tOrder.PostAdress1 = adress.Street
                        tOrder.PostZip = adress.ZipCode
                        tOrder.PostCity = adress.City
                    Else
                        iStep = 350
                        ' Unselect clears only fields that still equal the looked-up value,
                        ' ignoring case, so fields the customer edited survive. For example, a
                        ' stored city "Springfield" against a looked-up "SPRINGFIELD" is cleared,
                        ' while "Shelbyville" stays.
                        If Not adress.IsCompany AndAlso tOrder.FirstName.ToLower = adress.Firstname.ToLower Then
                            tOrder.FirstName = ""
                        End If
                        If Not adress.IsCompany AndAlso tOrder.LastName.ToLower = adress.Lastname.ToLower Then
                            tOrder.LastName = ""
                        End If
                        If adress.IsCompany AndAlso tOrder.Company.ToLower = adress.Company.ToLower Then
                            tOrder.Company = ""
                        End If
                        If tOrder.PostAdress1.ToLower = adress.Street.ToLower Then
                            tOrder.PostAdress1 = ""
                        End If
                        If tOrder.PostZip.ToLower = adress.ZipCode.ToLower Then
                            tOrder.PostZip = ""
                        End If
                        If tOrder.PostCity.ToLower = adress.City.ToLower Then
                            tOrder.PostCity = ""
                        End If
                    End If

                    ' The order is saved in both branches, and the reply is then written from the
                    ' order, so it shows the stored values rather than the raw lookup.
                    tOrder.TempSave()

                    iStep = 400

                    xmlWrt.WriteElementString("Firstname", tOrder.FirstName)
                    xmlWrt.WriteElementString("Lastname", tOrder.LastName)
                    xmlWrt.WriteElementString("Company", tOrder.Company)
                    xmlWrt.WriteElementString("Street", tOrder.PostAdress1)
                    xmlWrt.WriteElementString("ZipCode", tOrder.PostZip)
                    xmlWrt.WriteElementString("City", tOrder.PostCity)
                End If

                xmlWrt.WriteEndElement()

                iStep = 1000

                xmlWrt.WriteEndDocument()
                xmlWrt.Close()
            Catch ex As Exception
                Throw New Exception("Unable to create XML (Handlers.Webshop.CheckOutHandler.Feeds.GetAddressKlarna) [" & iStep.ToString & "] " & ex.Message, ex)
            End Try
        End Sub
#End Region

#Region "Handelsbanken"
        ''' <summary>
        ''' Checks the posted nr, finds the cart's temp order and requires a Handelsbanken payment
        ''' type, then replies with an empty getaddress_handelsbanken element.
        ''' </summary>
        Protected Friend Sub GetAddressHandelsbanken(ByRef context As HttpContext)
            '------------------------------------------------------
            'Used to populate information in "klarnaKoKoKartaIntegration" function.
            '
            'Document
            '<getaddress_handelsbanken>
            '</getaddress_handelsbanken>
            '
            'Example
            'checkout.ashx/getaddress_handelsbanken?nr=p#####
            '
            '------------------------------------------------------
            Dim iStep As Integer = 0
            Try
                Dim iCartGuid As String = ""

                iStep = 10
                Dim ssn As String = ""
                If Not context.Request.Form.Item("nr") Is Nothing Then
                    ssn = context.Request.Form.Item("nr")
                Else
                    Throw New Exception("Input data missing or corrupt!")
                End If

                iStep = 20
                ' The number is validated in PnoOrOrgNo mode before the order is loaded, so an
                ' invalid number fails at step 20 without the order being touched.
                If Not Functions3DG.Validation.isValidPnoOrg(ssn, Functions3DG.Validation.tPnoOrgCheck.PnoOrOrgNo) Then
                    Throw New Exception("Number must be valid swedish pno or orgno!")
                End If

                iStep = 100
                Dim tOrder As New DataTypes.Webshop.Order
                iCartGuid = New ShoppingCartHandler().CartGuid

                iStep = 110
                If tOrder.TempOrderList.Exists(Function(n) n.OrderGuid = iCartGuid) Then
                    iStep = 120
                    tOrder = tOrder.TempOrderList.Find(Function(n) n.OrderGuid = iCartGuid)
                Else
                    Throw New Exception("Can't find temp order!")
                End If

                iStep = 150
                ' Either Handelsbanken type passes this check; unlike the Klarna feed, there is no
                ' unselect bypass.
                If Not (tOrder.Payment = DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Handelsbanken Or tOrder.Payment = DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.HandelsbankenAccount) Then
                    Throw New Exception("This function can only be used for Handelsbanken!")
                End If

                iStep = 200


                context.Response.Clear()
                context.Response.AddHeader("Cache-Control", "no-cache")
                context.Response.Expires = 0
                context.Response.Cache.SetNoStore()
                context.Response.AddHeader("Pragma", "no-cache")

                context.Response.ContentType = "application/xml"

                Dim xmlWrt As New System.Xml.XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)
                xmlWrt.WriteStartDocument()
                xmlWrt.WriteStartElement("getaddress_handelsbanken")


                xmlWrt.WriteEndElement()

                iStep = 1000

                xmlWrt.WriteEndDocument()
                xmlWrt.Close()
            Catch ex As Exception
                Throw New Exception("Unable to create XML (Handlers.Webshop.CheckOutHandler.Feeds.GetAddressHandelsbanken) [" & iStep.ToString & "] " & ex.Message, ex)
            End Try
        End Sub
#End Region

    End Class
#End Region
End Class
End Namespace
