' Builds the list of payment options a webshop checkout offers for a given country, delivery type
' and order total. The default indexed property walks the customer's payment types configured for
' webshop use and filters them by amount range, reseller status, the domestic-only flags, allowed
' delivery types and provider settings, using CheckUserType, CheckDelivery and CheckSettings. Each
' entry that survives becomes a new PaymentTypesHandler carrying the country VAT, the fee, a name
' and an image. Some provider branches (Klarna, Handelsbanken, member credit, Klarna Payments) add
' HTML in AdditionalHTML or drop the entry. These branches read the lazily cached tOrder for the
' selected payment and part-payment plan, and in edit mode they write the effective plan back
' through CheckOutHandler. Any failure is rethrown with the last iStep checkpoint in its message.
Imports System.Web
Imports System.Web.UI
Imports Functions3DG
Imports QuasaDex.DataTypes
Imports QuasaDex.DataTypes.Webshop

Namespace Handlers.Webshop
    Partial Public Class CheckOutHandler
        Inherits System.Web.UI.Page

#Region "Paymenttypes"


        Partial Public Class PaymentTypesHandler

            ''' <summary>
            ''' Raw fee as assigned through the Price setter; the Price getter never returns it
            ''' directly but converts it using VAT.
            ''' </summary>
            Private _Price As Double

            ''' <summary>
            ''' Loads the order once and caches it in _tOrder, so every read during one PaymentTypes
            ''' call sees the same order. It uses the cart guid from
            ''' ShoppingCartHandler.CartGuid(False) to find a matching temporary order. If none
            ''' matches, the fresh Order is kept, its temp cache is cleared and it is stamped with
            ''' the cart guid.
            ''' </summary>
            Protected ReadOnly Property tOrder() As DataTypes.Webshop.Order
                Get
                    If _tOrder Is Nothing Then
                        Dim cartGuid As String = New ShoppingCartHandler().CartGuid(False)
                        _tOrder = New DataTypes.Webshop.Order
                        If _tOrder.TempOrderList.Exists(Function(n) n.OrderGuid = cartGuid) Then
                            _tOrder = _tOrder.TempOrderList.Find(Function(n) n.OrderGuid = cartGuid)
                        Else
                            ' No temporary order exists for this cart, so the new Order stands in
                            ' after clearing its temp cache and taking the cart guid as its
                            ' OrderGuid.
                            _tOrder.TempClearCache()
                            _tOrder.OrderGuid = cartGuid
                        End If
                    End If
                    Return _tOrder
                End Get
            End Property

            Public Property PaymentId() As Integer
            Public Property Name() As String
            Public Property ExtraInfo() As String
            Public Property Image() As String
            ''' <summary>
            ''' The getter treats the stored fee as including 25% VAT and re-prices it at the
            ''' country VAT. VB's / is floating division, so VAT / 100 does not truncate. Example:
            ''' stored 125 with VAT 12 gives 125 / 125 * 100 = 100, then 100 * 1.12 = 112; with VAT
            ''' 0 it gives 100.
            ''' </summary>
            Public Property Price() As Double
                Get
                    Price = _Price / 125 * 100 * (1 + VAT / 100)
                End Get
                Set(ByVal value As Double)
                    _Price = value
                End Set
            End Property
            Public ReadOnly Property PriceNoVat() As Double
                Get
                    ' Strips the country VAT back out of Price, so the result always equals _Price
                    ' / 125 * 100. Example: Price 112 with VAT 12 gives 112 / 112 * 100 = 100.
                    PriceNoVat = Price / (100 + VAT) * 100
                End Get
            End Property
            Public ReadOnly Property PriceVatOnly() As Double
                Get
                    ' VAT part of the fee; for the example above, 112 - 100 = 12.
                    PriceVatOnly = Price - PriceNoVat
                End Get
            End Property
            ''' <summary>
            ''' Set by PaymentTypes from VatPerCountry and copied into each created entry. If the
            ''' country has no VAT row, the value is left unchanged, which is 0 on a new instance.
            ''' </summary>
            Protected Friend Property VAT() As Integer
            ''' <summary>
            ''' Display string for the fee. It is empty when the raw fee is zero; the check is on
            ''' _Price, not Price. When the request carries a numeric "lang" query value, a
            ''' ProductHandler in that language formats the net and VAT parts. Otherwise the gross
            ''' Price goes through CurrencyCalculate. An active HttpContext is required.
            ''' </summary>
            Public ReadOnly Property PriceShow() As String
                Get
                    If _Price = 0 Then
                        Return ""
                    ElseIf HttpContext.Current.Request.QueryString("lang") IsNot Nothing AndAlso IsNumeric(HttpContext.Current.Request.QueryString("lang")) Then
                        Dim oPH = New QuasaDex.Handlers.Webshop.ProductHandler() With {.LanguageId = CType(HttpContext.Current.Request.QueryString("lang"), Integer)}
                        Return oPH.PriceDisplay(PriceNoVat, PriceVatOnly, True)
                    Else
                        Return (New ProductHandler).CurrencyCalculate(Price)
                    End If
                End Get
            End Property
            ''' <summary>
            ''' Provider-specific markup built by PaymentTypes, which writes the _AdditionalHTML
            ''' field directly on the new entry. Payment ids without such a branch leave it unset.
            ''' </summary>
            Public ReadOnly Property AdditionalHTML As String
                Get
                    Return _AdditionalHTML
                End Get
            End Property

            ''' <summary>
            ''' Returns a new list on each call, in the order of the customer configuration, holding
            ''' only the entries that pass every filter. isEditmode switches the part-payment
            ''' branches between radio-button selection and a read-only display of the chosen plan,
            ''' and it also controls the Klarna Payments handling.
            ''' </summary>
            Default Public ReadOnly Property PaymentTypes(ByVal CountryId As Integer, ByVal DeliveryType As Integer, ByVal PriceTotal As Double, FreightPrice As Double, Optional isEditmode As Boolean = False) As List(Of PaymentTypesHandler)
                Get
                    ' Checkpoint counter, advanced at each stage so the wrapped exception at the
                    ' end shows how far the build got.
                    Dim iStep As Integer = 0
                    Try
                        iStep = 1
                        Dim PaymentTypesList As New List(Of PaymentTypesHandler)
                        ' Catalog of built-in payment types, addressed by ids below 1000.
                        Dim PaymentTypeList As New DataTypes.Webshop.Paymenttypes
                        ' Customer-defined payment types. A payment id above 1000 refers to the
                        ' definition whose DefinitionId is the id minus 1000.
                        Dim PaymentTypeOwnDefinitionList As New DataTypes.Webshop.PaymenttypesCustomer.OwnDefinition
                        Dim PaymentTypeCustomerList As New DataTypes.Webshop.PaymenttypesCustomer

                        iStep = 5
                        Dim oCountry = (New DataTypes.Country).Countries.Find(Function(n) n.CountryId = CountryId)


                        iStep = 10
                        Dim oVat = New DataTypes.Webshop.VatPerCountry()
                        ' VAT is taken from the country's row when one exists; otherwise this
                        ' instance keeps its current VAT value.
                        If oVat.VatList.Exists(Function(n) n.Country = CountryId) Then VAT = oVat.VatList.Find(Function(n) n.Country = CountryId).VAT
                        oVat = Nothing

                        iStep = 15
                        ' Localized texts, used only for the link labels and terms texts in the
                        ' Klarna and Handelsbanken branches.
                        Dim cText As New DataTypes.TextsStandard With {
                            .LanguageId = _LanguageId
                        }

                        ' Only entries configured for webshop use are considered.
                        For Each foundPaymentCustomer In PaymentTypeCustomerList(DataTypes.Webshop.PaymenttypesCustomer.tUseFor.Webshop)

                            ' Both amount bounds are inclusive, and a MaxAmount of 0 means no
                            ' upper limit. Example: Min 0 and Max 5000 accept a total of 5000 but
                            ' reject 5000.01. The non-short-circuit And means CheckUserType is
                            ' evaluated even when the amount test fails.
                            If foundPaymentCustomer.MinAmount <= PriceTotal And (foundPaymentCustomer.MaxAmount = 0 Or foundPaymentCustomer.MaxAmount >= PriceTotal) And CheckUserType(foundPaymentCustomer.UserType) Then

                                Dim iPaymentId As Integer = foundPaymentCustomer.PaymentId
                                iStep = 20
                                ' Id 1003 resolves to own definition 3 and id 7 to catalog type 7.
                                ' Id 1000 matches neither lookup, so it is skipped on the next
                                ' line, as is any id with no matching record.
                                Dim oPaymentType = If(iPaymentId < 1000, PaymentTypeList.PaymentTypes.Find(Function(n) n.PaymentId = iPaymentId), Nothing)
                                Dim oPaymentTypeOwn = If(iPaymentId > 1000, PaymentTypeOwnDefinitionList.OwnDefinitionList.Find(Function(n) n.DefinitionId = iPaymentId - 1000), Nothing)
                                If oPaymentType Is Nothing AndAlso oPaymentTypeOwn Is Nothing Then Continue For

                                iStep = 30
                                ' Country id 43 is the only country that satisfies an OnlyDomestic
                                ' flag. If either the customer entry or the catalog type is
                                ' flagged, the country must be 43. Own definitions (oPaymentType
                                ' Nothing) always pass this test, and OrElse stops evaluation
                                ' before oPaymentType is dereferenced. Example: customer flag
                                ' false, catalog flag true, country 34 makes all four terms false,
                                ' so the entry is rejected.
                                If ((foundPaymentCustomer.OnlyDomestic And CountryId = 43) OrElse oPaymentType Is Nothing OrElse (oPaymentType.OnlyDomestic And CountryId = 43) OrElse (Not foundPaymentCustomer.OnlyDomestic And Not oPaymentType.OnlyDomestic)) Then
                                    iStep = 50
                                    ' The delivery check uses the allowed delivery list of
                                    ' whichever source record was found. CheckSettings rejects
                                    ' providers whose stored credentials or country list are
                                    ' incomplete.
                                    If CheckDelivery(DeliveryType, If(oPaymentType IsNot Nothing, oPaymentType.DeliveryTypes, oPaymentTypeOwn.DeliveryTypes), iPaymentId) AndAlso CheckSettings(iPaymentId, CountryId) Then
                                        iStep = 100
                                        Dim bAddPaymentType As Boolean = True
                                        ' The new entry carries the same language and mobile flags
                                        ' plus the VAT just resolved, so its Price getter converts
                                        ' the fee at this country's rate.
                                        Dim nepPaymenttypes As New PaymentTypesHandler(_LanguageId, _IsMobile) With {.VAT = VAT}
                                        nepPaymenttypes.PaymentId = iPaymentId
                                        nepPaymenttypes.Name = If(oPaymentType IsNot Nothing, oPaymentType.FullName, oPaymentTypeOwn.FullName)
                                        nepPaymenttypes.ExtraInfo = foundPaymentCustomer.ExtraInfo
                                        ' A catalog image gets the checkout-logo folder prefix, or
                                        ' stays empty when it has no picture. An own definition's
                                        ' Pic is used as stored. Several branches below replace it
                                        ' with a provider logo link.
                                        nepPaymenttypes.Image = If(oPaymentType IsNot Nothing, If(oPaymentType.Pic.Length > 0, "/files/css/CheckOutLogo/" & oPaymentType.Pic, ""), oPaymentTypeOwn.Pic)
                                        ' From here on, reading nepPaymenttypes.Price returns the
                                        ' VAT-converted fee, not the raw Fee. The part-payment
                                        ' totals below use that converted value.
                                        nepPaymenttypes.Price = foundPaymentCustomer.Fee
                                        iStep = 200
                                        ' Ids without a case, and the empty cases, keep the basic
                                        ' entry with no AdditionalHTML and are always added.
                                        Select Case iPaymentId


                                            ' Id 5 selects the invoice logo and terms, and id 13
                                            ' selects the account logo and terms and also gets a
                                            ' part-payment plan list.
                                            Case 5, 13
                                                Dim kpClass As New QuasaDex.Handlers.Webshop.Payment.Klarna With {
                                                    .IsMobile = _IsMobile,
                                                    .LanguageId = _LanguageId
                                                }

                                                ' The country id decides the Klarna language,
                                                ' overriding the LanguageId set in the initializer;
                                                ' any other country gets 0.
                                                Select Case CountryId
                                                    Case Is = 43
                                                        kpClass.LanguageId = 1
                                                    Case Is = 34
                                                        kpClass.LanguageId = 2
                                                    Case Is = 13
                                                        kpClass.LanguageId = 3
                                                    Case Is = 15
                                                        kpClass.LanguageId = 4
                                                    Case Else
                                                        kpClass.LanguageId = 0
                                                End Select
                                                nepPaymenttypes.Image = kpClass.GetLogoLink(If(iPaymentId = 5, Payment.Klarna.tLogo.CheckoutInvoiceBlue, Payment.Klarna.tLogo.CheckoutAccountBlue))
                                                ' The wrapper div id and the terms link id depend on
                                                ' the payment id. The terms link is built from the
                                                ' VAT-converted fee and carries the "iframe" class.
                                                Dim readMore As String = "<div id=""PaymentType" & (If(iPaymentId = 5, "KlarnaInvoice", "KlarnaAccount")) & """>"
                                                readMore = readMore & "<span id=""KlarnaTextReadmore""><a id=""link" _
                                                    & (If(iPaymentId = 5, "KlarnaTermsInvoice", "KlarnaTermsAccount")) _
                                                    & """ class=""iframe"" href=""" _
                                                    & kpClass.GetTermsLink(If(iPaymentId = 5, Payment.Klarna.tTerms.Invoice, Payment.Klarna.tTerms.Account), nepPaymenttypes.Price) _
                                                    & """>" & cText.Text(TextsStandardEnum.Standard.Read_more_about_Klarna_Payments, TextsStandardEnum.Webshop.Webshop) & "</a></span>"
                                                ' Plans are requested for the full amount, which is
                                                ' goods plus freight plus this fee. A Nothing or
                                                ' empty plan list removes the account option
                                                ' entirely, through bAddPaymentType at the Else
                                                ' branch.
                                                If iPaymentId = 13 Then
                                                    'Partpayment
                                                    Dim klarna_partpayments = kpClass.GetPartpaymentList(CountryId, PriceTotal + FreightPrice + nepPaymenttypes.Price)
                                                    If klarna_partpayments IsNot Nothing AndAlso klarna_partpayments.Count > 0 Then
                                                        ' Previously chosen plan from the order. Negative
                                                        ' values become 0, and a positive value no longer
                                                        ' offered in the current list also becomes 0, so 0
                                                        ' always means no valid choice.
                                                        Dim _klarna_pclass As Integer = tOrder.KlarnaPclass
                                                        If _klarna_pclass < 0 Then _klarna_pclass = 0
                                                        If _klarna_pclass > 0 Then
                                                            If Not klarna_partpayments.Exists(Function(n) n.PClassID = _klarna_pclass) Then
                                                                _klarna_pclass = 0
                                                            End If
                                                        End If
                                                        ' Edit mode renders one radio button per plan. The
                                                        ' radios are enabled only when the order currently
                                                        ' pays with this id, and the table class marks the
                                                        ' option as active or inactive on the same
                                                        ' condition.
                                                        If isEditmode Then
                                                            readMore = readMore _
                                                                    & "<table id=""PaymentTypeKlarnaAccountTable"" class=""PaymentTypeKlarnaAccountTable " _
                                                                    & (If(tOrder.Payment = iPaymentId, "KlarnaAccountActive", "KlarnaAccountInactive") _
                                                                    & """>")
                                                            For Each partpayment In klarna_partpayments
                                                                ' When no valid plan was stored, the first plan in
                                                                ' the list becomes the checked one and the value
                                                                ' written back below.
                                                                If _klarna_pclass = 0 Then _klarna_pclass = partpayment.PClassID
                                                                readMore = readMore _
                                                                    & "<tr><td><input type=""radio"" id=""PaymentTypeKlarnaAccountSelect" & partpayment.PClassID _
                                                                    & """ name=""PaymentTypeKlarnaAccountSelect"" value=""" & partpayment.PClassID _
                                                                    & """" & (If(_klarna_pclass = partpayment.PClassID, " checked=""checked""", "")) _
                                                                    & (If(tOrder.Payment = iPaymentId, "", " disabled=""disabled""")) _
                                                                    & " onclick=""ValueChange(this, " & partpayment.PClassID _
                                                                    & ", 'klarna_partpayment_save')"" /><label for=""PaymentTypeKlarnaAccountSelect" & partpayment.PClassID _
                                                                    & """>" & partpayment.Description & "</label></td></tr>"
                                                            Next
                                                            readMore = readMore _
                                                                    & "</table>"
                                                            ' The order keeps the effective plan only while it
                                                            ' pays with this id. Otherwise the stored plan is
                                                            ' reset to 0.
                                                            If tOrder.Payment = iPaymentId Then
                                                                Call New CheckOutHandler().SetKlarnaPclass(_klarna_pclass)
                                                            Else
                                                                Call New CheckOutHandler().SetKlarnaPclass(0)
                                                            End If
                                                        Else
                                                            ' Outside edit mode, an order paying by id 13 must
                                                            ' hold a valid plan. The exception surfaces from the
                                                            ' catch block as "[200] No selected pclass for
                                                            ' Klarna!".
                                                            If _klarna_pclass = 0 And tOrder.Payment = 13 Then
                                                                Throw New Exception("No selected pclass for Klarna!")
                                                            End If
                                                            ' Shows the chosen plan's description as read-only
                                                            ' text; nothing is shown when no plan is chosen.
                                                            If _klarna_pclass > 0 Then
                                                                Dim partpayment = klarna_partpayments.Find(Function(n) n.PClassID = _klarna_pclass)
                                                                readMore = readMore _
                                                                     & "<span id=""PaymentTypeKlarnaAccountSelected" & partpayment.PClassID _
                                                                     & """>" & partpayment.Description & "</span>"
                                                                partpayment = Nothing
                                                            End If
                                                        End If
                                                    Else
                                                        bAddPaymentType = False
                                                    End If
                                                End If

                                                ' The closing div is appended and the markup
                                                ' assigned in every path, including when the entry
                                                ' has been dropped.
                                                readMore = readMore _
                                                    & "</div>"
                                                nepPaymenttypes._AdditionalHTML = readMore
                                                kpClass = Nothing
                                            ' The read-more link points at an in-page anchor whose
                                            ' hidden div holds the localized invoice terms text,
                                            ' not at an external terms page.
                                            Case 11
                                                'Handelsbanken Invoice
                                                Dim hbClass As New QuasaDex.Handlers.Webshop.Payment.Handelsbanken With {
                                                    .IsMobile = _IsMobile,
                                                    .LanguageId = _LanguageId
                                                }
                                                nepPaymenttypes.Image = hbClass.GetLogoLink(Payment.Handelsbanken.tLogo.Invoice)
                                                Dim readMore As String = "<div id=""PaymentTypeHandelsbankenInvoice"">"
                                                readMore = readMore & "<span id=""HandelsbankenInvoiceTextReadmore""><a id=""linkHandelsbankenTermsInvoice"" href=""#HandelsbankenTermsInvoice"">" _
                                                    & cText.Text(TextsStandardEnum.Standard.Read_more_about_Klarna_Payments, TextsStandardEnum.Webshop.Webshop) & "</a></span>"
                                                readMore = readMore & "<div style=""display:none;""><div id=""HandelsbankenTermsInvoice"">" _
                                                    & cText.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.Text_287_Webshop) & "</div></div>"
                                                readMore = readMore & "</div>"
                                                nepPaymenttypes._AdditionalHTML = readMore
                                                hbClass = Nothing
                                            ' Handles part payment like the Klarna account branch,
                                            ' but plans are identified by Extcampid and the terms
                                            ' text sits in a hidden in-page div.
                                            Case 12
                                                'Handelsbanken Partpayment
                                                Dim hbClass As New QuasaDex.Handlers.Webshop.Payment.Handelsbanken With {
                                                    .IsMobile = _IsMobile,
                                                    .LanguageId = _LanguageId
                                                }
                                                nepPaymenttypes.Image = hbClass.GetLogoLink(Payment.Handelsbanken.tLogo.PartPayment)
                                                Dim readMore As String = "<div id=""PaymentTypeHandelsbankenAccount"">"
                                                readMore = readMore & "<span id=""HandelsbankenAccountTextReadmore""><a id=""linkHandelsbankenTermsAccount"" href=""#HandelsbankenTermsAccount"">" _
                                                    & cText.Text(TextsStandardEnum.Standard.Read_more_about_Klarna_Payments, TextsStandardEnum.Webshop.Webshop) & "</a></span>"
                                                readMore = readMore & "<div style=""display:none;""><div id=""HandelsbankenTermsAccount"">" _
                                                    & cText.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.Text_288_Webshop) & "</div></div>"
                                                ' Plans are requested for goods plus freight plus
                                                ' the VAT-converted fee. An empty or Nothing list
                                                ' drops this option.
                                                Dim handelsbanken_partpayments = hbClass.GetPartpaymentList(CountryId, PriceTotal + FreightPrice + nepPaymenttypes.Price)
                                                If handelsbanken_partpayments IsNot Nothing AndAlso handelsbanken_partpayments.Count > 0 Then
                                                    ' Unlike the Klarna branch, negative stored ids are
                                                    ' not reset first. Only a non-zero id missing from
                                                    ' the current plans is reset to 0.
                                                    Dim _extcampid As Integer = tOrder.HandelsbankenExtcampid
                                                    If _extcampid <> 0 Then
                                                        If Not handelsbanken_partpayments.Exists(Function(n) n.Extcampid = _extcampid) Then
                                                            _extcampid = 0
                                                        End If
                                                    End If
                                                    If isEditmode Then
                                                        readMore = readMore _
                                                            & "<table id=""PaymentTypeHandelsbankenAccountTable"" class=""PaymentTypeHandelsbankenAccountTable " _
                                                            & (If(tOrder.Payment = iPaymentId, "HandelsbankenAccountActive", "HandelsbankenAccountInactive") _
                                                            & """>")
                                                        For Each partpayment In handelsbanken_partpayments
                                                            ' With no valid stored id, the first plan becomes
                                                            ' checked and is written back below.
                                                            If _extcampid = 0 Then _extcampid = partpayment.Extcampid
                                                            readMore = readMore _
                                                                    & "<tr><td><input type=""radio"" id=""PaymentTypeHandelsbankenAccountSelect" & partpayment.Extcampid _
                                                                    & """ name=""PaymentTypeHandelsbankenAccountSelect"" value=""" & partpayment.Extcampid _
                                                                    & """" & (If(_extcampid = partpayment.Extcampid, " checked=""checked""", "")) _
                                                                    & (If(tOrder.Payment = iPaymentId, "", " disabled=""disabled""")) _
                                                                    & " onclick=""ValueChange(this, " & partpayment.Extcampid _
                                                                    & ", 'handelsbanken_partpayment_save')"" /><label for=""PaymentTypeHandelsbankenAccountSelect" & partpayment.Extcampid _
                                                                    & """>" & partpayment.Description & "</label></td></tr>"
                                                        Next
                                                        readMore = readMore _
                                                            & "</table>"
                                                        ' The order keeps the campaign id only while it pays
                                                        ' with this id; otherwise the stored id is cleared
                                                        ' to 0.
                                                        If tOrder.Payment = iPaymentId Then
                                                            Call New CheckOutHandler().SetHandelsbankenExtcampid(_extcampid)
                                                        Else
                                                            Call New CheckOutHandler().SetHandelsbankenExtcampid(0)
                                                        End If
                                                    Else
                                                        ' Outside edit mode, an order paying by id 12 must
                                                        ' have a valid campaign id, or the whole list fails
                                                        ' with step 200 in the message.
                                                        If _extcampid = 0 And tOrder.Payment = 12 Then
                                                            Throw New Exception("No selected extcampid for Handelsbanken!")
                                                        End If
                                                        ' Only positive ids are displayed, so a negative id
                                                        ' kept above produces no description.
                                                        If _extcampid > 0 Then
                                                            Dim partpayment = handelsbanken_partpayments.Find(Function(n) n.Extcampid = _extcampid)
                                                            readMore = readMore _
                                                                 & "<span id=""PaymentTypeHandelsbankenAccountSelect" & partpayment.Extcampid _
                                                                 & """>" & partpayment.Description & "</span>"
                                                            partpayment = Nothing
                                                        End If
                                                    End If
                                                Else
                                                    bAddPaymentType = False
                                                End If
                                                readMore = readMore _
                                                    & "</div>"
                                                nepPaymenttypes._AdditionalHTML = readMore
                                                hbClass = Nothing
                                            Case 15
                                                Dim mcClass As New QuasaDex.Handlers.Webshop.Payment.MemberCredit With {
                                                    .IsMobile = _IsMobile,
                                                    .LanguageId = _LanguageId
                                                }
                                                ' The wrapper gets class "obs" when the member
                                                ' credit cannot cover goods plus freight. Freight
                                                ' counts in full when prices include VAT, otherwise
                                                ' at 0.8. Example: credit 930, total 800, freight
                                                ' 150 gives 950 (obs) with VAT included, but 920 (no
                                                ' class) without.
                                                Dim readMore As String = String.Format("<div id=""PaymentTypememberCredit"" class=""{0}"">", If(mcClass.Credit < PriceTotal + If(New QuasaDex.DataTypes.Webshop.Settings(True).PriceIncludeVAT, FreightPrice, FreightPrice * 0.8), "obs", ""))
                                                readMore = readMore & mcClass.InfoText
                                                readMore = readMore & "</div>"
                                                nepPaymenttypes._AdditionalHTML = readMore
                                                mcClass = Nothing
                                            ' Ids 16 and 17 need no extra markup and are added as
                                            ' built.
                                            Case 16
                                            Case 17
                                            Case 19, 20

                                                ' The test is whether the order pays by 19 or 20,
                                                ' not whether it pays by this id. Both configured
                                                ' entries therefore get a widget when the order uses
                                                ' either one, and in edit mode both clear the card
                                                ' type and save.
                                                If Not isEditmode And (tOrder.Payment = 19 Or tOrder.Payment = 20) Then

                                                    Dim kpClass As New QuasaDex.Handlers.Webshop.Payment.KlarnaPayments With {
                                                        .IsMobile = _IsMobile,
                                                        .LanguageId = _LanguageId
                                                    }

                                                    ' The country id sets the Klarna Payments language,
                                                    ' using the same mapping as the Klarna branch.
                                                    Select Case CountryId
                                                        Case Is = 43
                                                            kpClass.LanguageId = 1
                                                        Case Is = 34
                                                            kpClass.LanguageId = 2
                                                        Case Is = 13
                                                            kpClass.LanguageId = 3
                                                        Case Is = 15
                                                            kpClass.LanguageId = 4
                                                        Case Else
                                                            kpClass.LanguageId = 0
                                                    End Select

                                                    ' A Klarna Payments session id must already be on
                                                    ' the order; otherwise the build fails with step
                                                    ' 200.
                                                    If String.IsNullOrWhiteSpace(tOrder.KlarnaPaymentsSessionId) Then
                                                        Throw New Exception("Could not create Klarna payment session")
                                                    End If

                                                    ' A client token already held by the provider object
                                                    ' is reused. Only when it is blank is one fetched
                                                    ' for the order's session.
                                                    Dim clientToken = kpClass.ClientToken
                                                    If String.IsNullOrWhiteSpace(clientToken) Then
                                                        clientToken = kpClass.GetClientToken(tOrder.KlarnaPaymentsSessionId)
                                                    End If

                                                    Dim str As String = kpClass.GetPaymentPageWidget(tOrder, clientToken)
                                                    nepPaymenttypes._AdditionalHTML = str
                                                    kpClass = Nothing

                                                ElseIf tOrder.Payment = 19 Or tOrder.Payment = 20 Then
                                                    ' In edit mode an order paying by one of these methods
                                                    ' drops its session and the temporary order is saved.
                                                    tOrder.TransactCardtype = String.Empty
                                                    tOrder.TempSave()
                                                End If

                                            ' PayPal and Nets need no markup here; their
                                            ' credentials are checked in CheckSettings before the
                                            ' entry is built.
                                            Case 14 'Paypal
                                            Case 18 'Nets Easy Checkout

                                        End Select
                                        iStep = 300
                                        ' Entries dropped by a branch (no part-payment plans)
                                        ' never reach the list.
                                        If bAddPaymentType Then PaymentTypesList.Add(nepPaymenttypes)
                                        iStep = 310
                                    End If
                                End If
                            End If

                        Next

                        iStep = 500
                        cText = Nothing
                        Return PaymentTypesList
                    Catch ex As Exception
                        ' The original exception is kept as InnerException, and the message is
                        ' prefixed with the checkpoint reached, for example [50] when the delivery
                        ' or settings check threw.
                        Throw New Exception("Unable to get paymenttypes (Handlers.Webshop.CheckOutHandler.PaymentTypesHandler.PaymentType) [" & iStep & "] " & ex.Message, ex)
                    End Try
                End Get
            End Property
            ''' <summary>
            ''' A selected value of 0 means no delivery type is chosen yet, and every payment type
            ''' passes. An id above 1000 passes when an own delivery definition with id minus 1000
            ''' exists; the Allowed list is not consulted for it. Other ids must appear as an exact
            ''' token in the semicolon-separated Allowed list. Example: "1;3;7" accepts 3, but "1;
            ''' 3" does not, because of the leading space.
            ''' </summary>
            Private Function CheckDelivery(ByVal IsSelected As Integer, ByVal Allowed As String, ByVal MyPaymentId As Integer) As Boolean
                If IsSelected = 0 Then
                    Return True
                ElseIf IsSelected > 1000 Then
                    Dim OwnDeliveryType = New DataTypes.Webshop.DeliverytypesCustomer.OwnDefinition
                    Return OwnDeliveryType.OwnDefinitionList.Exists(Function(n) n.DefinitionId = IsSelected - 1000)
                Else
                    Dim bPassed As Boolean = False
                    For Each anAllowed In Allowed.Split(CChar(";"))
                        If anAllowed = CStr(IsSelected) Then Return True
                    Next
                    Return bPassed
                End If
            End Function
            ''' <summary>
            ''' Returns False only when a provider with an explicit case has incomplete settings.
            ''' Every other id passes, including 15, 16, 17 and any id not listed.
            ''' </summary>
            Private Function CheckSettings(ByVal PaymentId As Integer, ByVal CountryId As Integer) As Boolean
                Select Case PaymentId
                    ' Klarna needs an Eid and Key of at least two characters, and the country id
                    ' must appear in its semicolon-separated country list. Example: "43;34"
                    ' accepts 34 and rejects 13.
                    Case 5, 13 'Klarna
                        With New DataTypes.Webshop.PaymenttypesCustomer.Settings.Klarna
                            If .Eid.Length < 2 _
                                OrElse .Key.Length < 2 _
                                OrElse Not (.Countries.Split(CChar(";")).ToList.Exists(Function(n) n = CountryId)) Then
                                Return False
                            End If
                        End With
                    Case 7 'Dibs
                        ' Dibs needs a merchant id, a MAC key of at least 60 characters and a
                        ' currency code of at least two characters.
                        With New DataTypes.Webshop.PaymenttypesCustomer.Settings.Dibs(DataTypes.Webshop.PaymenttypesCustomer.tUseFor.Webshop)
                            If .MerchantID.Length < 2 _
                                Or .MacKey.Length < 60 _
                                Or .Currency.Length < 2 Then
                                Return False
                            End If
                        End With
                    Case 14 'Paypal
                        With New DataTypes.Webshop.PaymenttypesCustomer.Settings.PayPal
                            If .Username.Length < 2 _
                                OrElse .Password.Length < 2 _
                                Or .Signature.Length < 2 Then
                                Return False
                            End If
                        End With
                    Case 18 'Nets Easy Checkout
                        With New DataTypes.Webshop.PaymenttypesCustomer.Settings.NetsEasyCheckout
                            ' Nets Easy fails when any one of the three keys is blank or
                            ' whitespace.
                            If .MerchantId.IsNullOrWhiteSpace Or .Secretkey.IsNullOrWhiteSpace Or .Checkoutkey.IsNullOrWhiteSpace Then Return False
                        End With
                    Case 19, 20 'KlarnaPayments
                        ' Klarna Payments (19 and 20) uses the same length and country-list rules
                        ' as Klarna, applied to its own settings object.
                        With New DataTypes.Webshop.PaymenttypesCustomer.Settings.KlarnaPayments
                            If .Eid.Length < 2 _
                                OrElse .Key.Length < 2 _
                                OrElse Not (.Countries.Split(CChar(";")).ToList.Exists(Function(n) n = CountryId)) Then
                                Return False
                            End If
                        End With
                    Case 15
                    Case 16
                    Case 17
                End Select
                Return True
            End Function
            ''' <summary>
            ''' NotReseller passes when the LoginHandler reseller check fails, and IsReseller passes
            ''' when it succeeds; any other user type always passes. Shared, so it needs no instance
            ''' state. iStep is never advanced, so a wrapped failure always reports [0].
            ''' </summary>
            Protected Friend Shared Function CheckUserType(ByVal UserType As DataTypes.Webshop.PaymenttypesCustomer.tUserType) As Boolean
                Dim iStep As Integer = 0
                Try
                    Select Case UserType
                        Case PaymenttypesCustomer.tUserType.NotReseller : Return Conversion.BooleanReverse((New LoginHandler)(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0))
                        Case PaymenttypesCustomer.tUserType.IsReseller : Return (New LoginHandler)(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0)
                        Case Else : Return True
                    End Select
                Catch ex As Exception
                    Throw New Exception("Unable to check usertype (Handlers.Webshop.CheckOutHandler.PaymentTypesHandler.CheckUserType) [" & iStep & "] " & ex.Message, ex)
                End Try
            End Function
        End Class

#End Region

    End Class
End Namespace
