Imports System.Collections.Generic
Imports System.Linq
Imports QuasaDex.DataTypes
Imports System.Web
Imports Functions3DG
Imports System.Text.RegularExpressions
Imports QuasaDex.ekonomi.controls.webshop
Imports System.Web.HttpContext
Imports System.Net.Mail


Namespace Reports.Webshop
''' <summary>
''' Builds a customer-facing HTML report for one webshop order. It stores the text in a mail
''' sender's message, can mail it to the customer and shop addresses, and for sent confirmations
''' also mails a per-supplier order confirmation. Instance fields hold the order keys, language and
''' collected shop addresses between calls.
''' </summary>
Public Class Order
    ''' <summary>
    ''' Used only as a source of CurrencyList when CurrencyPrint looks up the sign and placement for
    ''' an order's currency code.
    ''' </summary>
    Private tCurrency As New DataTypes.Webshop.Currency

    ''' <summary>
    ''' The report type selects the headline text, whether the customer comment and confirmation
    ''' extra info appear, and whether CreateReport sends mail. Only ConfirmationSend and
    ''' DeliveryNoteSend trigger mailing. The invoice values only change the headline.
    ''' </summary>
    Public Enum tReportType
        Order
        Confirmation
        DeliveryNote
        InvoiceCreate
        InvoiceShow
        ConfirmationSend
        DeliveryNoteSend
    End Enum

    ''' <summary>
    ''' Zero means "not chosen". CreateReport then takes the language from the order and keeps it in
    ''' this field for later steps, including SupplierOrderConfirmation.
    ''' </summary>
    Private _LanguageId As Integer = 0
    Public Property LanguageId() As Integer
        Get
            Return _LanguageId
        End Get
        Set(ByVal value As Integer)
            _LanguageId = value
        End Set
    End Property
    ''' <summary>
    ''' Zero means unknown, and the order is found by guid instead. CreateReport fills this in from
    ''' the found order because SupplierOrderConfirmation looks the order up by id alone.
    ''' </summary>
    Private _OrderId As Integer = 0
    Public Property OrderId() As Integer
        Get
            Return _OrderId
        End Get
        Set(ByVal value As Integer)
            _OrderId = value
        End Set
    End Property
    ''' <summary>
    ''' Empty means unknown. CreateReport fills it from the found order when the order was located
    ''' by id.
    ''' </summary>
    Private _OrderGuid As String = ""
    Public Property OrderGuid() As String
        Get
            Return _OrderGuid
        End Get
        Set(ByVal value As String)
            _OrderGuid = value
        End Set
    End Property
    Private _ReportType As tReportType
    Public Property ReportType() As tReportType
        Get
            Return _ReportType
        End Get
        Set(ByVal value As tReportType)
            _ReportType = value
        End Set
    End Property
    ''' <summary>
    ''' Only read when the report type is a Send type. It decides whether a second mail goes to the
    ''' addresses in _ShopMail after the customer mail.
    ''' </summary>
    Private _SendToShop As Boolean = False
    Public Property SendToShop() As Boolean
        Get
            Return _SendToShop
        End Get
        Set(ByVal value As Boolean)
            _SendToShop = value
        End Set
    End Property
    ''' <summary>
    ''' Addresses are lowercased and unique. They are gathered during CreateReport from each order
    ''' line's MailExtra and then the shop's own mail address. The list is never cleared in this
    ''' class, so repeated CreateReport calls on one instance keep earlier entries.
    ''' </summary>
    Private _ShopMail As New List(Of String)

    ''' <summary>
    ''' Lowercases before comparing, so two spellings that differ only in letter case are stored
    ''' once. Returns False for a duplicate and True when added; callers here ignore the result.
    ''' </summary>
    Private Function AddToShopMail(ByVal MailAddress As String) As Boolean
        MailAddress = MailAddress.ToLower

        If _ShopMail.Exists(Function(n As String) n = MailAddress) Then Return False

        _ShopMail.Add(MailAddress)
        Return True
    End Function

    ''' <summary>
    ''' Entry point for a web request. Query value "o" is the order guid and "s" is a numeric PDF
    ''' report kind from the webshop control. Both must be present, or an exception is raised before
    ''' any output. A non-numeric "s" makes CInt throw, which is rewrapped below.
    ''' </summary>
    Protected Friend Sub ShowReport(ByRef context As HttpContext)
        Dim cMethod As Integer = 0

        Try
            If context.Request.QueryString("o") Is Nothing Or context.Request.QueryString("s") Is Nothing Then Throw New Exception("Input data missing or corrupt!")
            _OrderGuid = context.Request.QueryString("o")
            ' Delivery-note kinds, including the "send" kind, map to DeliveryNote and everything
            ' else to Confirmation. Because neither is a Send type, no mail is ever sent from this
            ' path. _OrderId keeps whatever value it held (0 on a new instance), so the lookup
            ' normally rests on the guid.
            Select Case CInt(context.Request.QueryString("s"))
                Case ekonomi.controls.webshop.Order.tPdfReportType.DeliveryNote, ekonomi.controls.webshop.Order.tPdfReportType.DeliveryNoteSend
                    _ReportType = tReportType.DeliveryNote
                Case Else
                    _ReportType = tReportType.Confirmation
            End Select

            ' CreateReport catches its own failures and returns an error string, so a report
            ' failure reaches the response as text rather than through the Catch below.
            context.Response.Write(CreateReport(True))
        Catch ex As Exception
            ' cMethod is never advanced in this method, so the bracketed step is always 0 here.
            Throw New Exception("Unable to create report (Reports.Webshop.Order.ShowReport) [" & cMethod & "] " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the report as a series of HTML blocks appended to tSender.Message, separated by hr
    ''' tags, in a fixed order: header, addresses, comment, additional fields, delivery/payment,
    ''' totals, extra info, order lines, shop footer. cMethod records the last step reached so the
    ''' error text can show where it failed. Any exception is turned into a returned message, not
    ''' thrown.
    ''' </summary>
    Public Function CreateReport(Optional ByVal FullHtml As Boolean = True) As String
        Dim cMethod As Integer = 0

        Try
            cMethod = 10
            ' The sender is configured with the shared mail header, CSS, footer and SMTP account.
            ' It is used both to hold the HTML and, for Send types, to deliver it.
            Dim tSender As New Functions3DG.Mail.Sender
            With New QuasaDex.Functions.Mail
                tSender.AddHTML = .HasMailextras
                tSender.Header = .MailHeader
                tSender.CSS = .MailCSS
                tSender.Footer = .MailFooter
                tSender.SMTP_Account = .MailSettings
            End With
            tSender.UseSystemAddress = False
            tSender.IsHTML = True
            tSender.Priority = Net.Mail.MailPriority.Normal

            cMethod = 20
            ' A fresh Order instance serves only to reach OrderList; it is then replaced by the
            ' matching entry.
            Dim tOrder As New QuasaDex.DataTypes.Webshop.Order

            cMethod = 30
            ' Matches on either key, so callers may supply the id, the guid or both. When nothing
            ' matches, the exception text ends up in the string returned under step 30.
            If tOrder.OrderList.Exists(Function(n As QuasaDex.DataTypes.Webshop.Order) n.OrderId = _OrderId Or n.OrderGuid = _OrderGuid) = False Then Throw New Exception("Unable to find requested order!")
            tOrder = tOrder.OrderList.Find(Function(n As QuasaDex.DataTypes.Webshop.Order) n.OrderId = _OrderId Or n.OrderGuid = _OrderGuid)
            ' Back-fills whichever key was not supplied, so later steps and
            ' SupplierOrderConfirmation have both.
            If _OrderId = 0 Then _OrderId = CInt(tOrder.OrderId)
            If _OrderGuid.Length = 0 Then _OrderGuid = tOrder.OrderGuid

            cMethod = 40
            ' Once set here, the language stays on the instance. A later CreateReport for another
            ' order on the same instance keeps this language instead of taking that order's
            ' language.
            If _LanguageId = 0 Then _LanguageId = CInt(tOrder.LanguageId)
            Dim tTexts As New QuasaDex.Reports.Webshop.Order.Texts(_LanguageId, _ReportType)
            Dim tSettings As New QuasaDex.DataTypes.Webshop.Settings(True)

            cMethod = 50
            tSender.FromName = tSettings.ShopName
            tSender.Subject = tTexts.Headline

            cMethod = 100
            ' The order number and date go in as they are, while customer-entered fields further
            ' down pass through HtmlText.
            tSender.Message = "<div>" & vbNewLine & _
                              "<h1>" & tTexts.Headline & "</h1>" & vbNewLine & _
                              "<table border=""0"">" & vbNewLine & _
                              "<tr>" & _
                              "<th style=""text-align:left;"">" & tTexts.OrderId & "</th>" & _
                              "<th style=""width:50px;"" rowspan=""2"">&nbsp;</th>" & _
                              "<th style=""text-align:left;"">" & tTexts.OrderDate & "</th>" & _
                              "</tr>" & vbNewLine & _
                              "<tr>" & _
                              "<td>" & tOrder.OrderNo & "</td>" & _
                              "<td>" & tOrder.OrderDate & "</td>" & _
                              "</tr>" & vbNewLine & _
                              "</table>" & vbNewLine & _
                              "</div>" & vbNewLine
            tSender.Message &= "<hr />" & vbNewLine

            cMethod = 200
            ' Stays Nothing unless the site allows separate invoice addresses and the order has
            ' one. Nothing switches the address table to a single "Address" column, with no
            ' invoice column.
            Dim tInvoiceAddress As DataTypes.Webshop.Order.InvoiceAddress = Nothing
            Dim cInvoiceMainInfo As String = ""
            If tSettings.IsFunctionAllowed(DataTypes.SiteFunctions.tFunction.InvoiceAddress) Then
                cMethod = 210
                tInvoiceAddress = tOrder.OrderInvoiceAddress(False)
                If tInvoiceAddress IsNot Nothing Then
                    ' Collects the invoice contact details into one comma-separated string. For
                    ' example, a phone "08-1" plus a fax "08-2" give "(08-1, Fax: 08-2)", using
                    ' the localized fax label. If all are empty the string stays empty and the
                    ' cell shows a non-breaking space.
                    If tInvoiceAddress.PhoneNo.Length > 0 Then cInvoiceMainInfo &= If(cInvoiceMainInfo.Length > 0, ", ", "") & HtmlText(tInvoiceAddress.PhoneNo)
                    If tInvoiceAddress.MobileNo.Length > 0 Then cInvoiceMainInfo &= If(cInvoiceMainInfo.Length > 0, ", ", "") & HtmlText(tInvoiceAddress.MobileNo)
                    If tInvoiceAddress.Mail.Length > 0 Then cInvoiceMainInfo &= If(cInvoiceMainInfo.Length > 0, ", ", "") & HtmlText(tInvoiceAddress.Mail)
                    If tInvoiceAddress.FaxNo.Length > 0 Then cInvoiceMainInfo &= If(cInvoiceMainInfo.Length > 0, ", ", "") & tTexts.InvoiceAddress_FaxNo & ": " & HtmlText(tInvoiceAddress.FaxNo)
                    If cInvoiceMainInfo.Length > 0 Then cInvoiceMainInfo = "(" & cInvoiceMainInfo & ")"
                End If
            End If
            cMethod = 220
            ' The address table has exactly 8 rows. Each 25px spacer header spans all of them, so
            ' the following rows contain only their own data cells. Adding or removing a row here
            ' needs this number changed to match.
            Dim nRowSpanAddress As Integer = 8
            ' Columns 1 and 2 carry pairs of label and value rows: customer/org no, then
            ' phone/mobile, then mail/fax. Column 3 is the delivery (or only) address and column 4
            ' the invoice address when present. Empty values get a non-breaking space instead of
            ' their label, so the grid keeps its shape.
            tSender.Message &= "<table border=""0"">" & vbNewLine & _
                               "<tr>" & _
                               "<th style=""text-align:left;"">" & If(tOrder.CustomerNo.Length > 0, tTexts.CustomerNo, "&nbsp;") & "</th>" & _
                               "<th style=""width:25px;"" rowspan=""" & nRowSpanAddress & """>&nbsp;</th>" & _
                               "<th style=""text-align:left;"">" & If(tOrder.OrgNo.Length > 0, tTexts.OrgNo, "&nbsp;") & "</th>" & _
                               "<th style=""width:25px;"" rowspan=""" & nRowSpanAddress & """>&nbsp;</th>" & _
                               "<th style=""text-align:left;"">" & If(tInvoiceAddress Is Nothing, tTexts.Address, tTexts.DeliveryAddress) & "</th>" & _
                               If(tInvoiceAddress IsNot Nothing, "<th style=""width:25px;"" rowspan=""" & nRowSpanAddress & """>&nbsp;</th><th style=""text-align:left;"">" & tTexts.InvoiceAddress & "</th>", "") & _
                               "</tr>" & vbNewLine & _
                               "<tr>" & _
                               "<td>" & If(tOrder.CustomerNo.Length > 0, HtmlText(tOrder.CustomerNo), "&nbsp;") & "</td>" & _
                               "<td>" & If(tOrder.OrgNo.Length > 0, HtmlText(tOrder.OrgNo), "&nbsp;") & "</td>" & _
                               "<td>" & HtmlText(tOrder.LastName & " " & tOrder.FirstName) & "</td>" & _
                               If(tInvoiceAddress IsNot Nothing, "<td>" & HtmlText(If(tInvoiceAddress.Company.Length > 0, tInvoiceAddress.Company & ", ", "") & tInvoiceAddress.LastName & " " & tInvoiceAddress.FirstName) & "</td>", "") & _
                               "</tr>" & vbNewLine & _
                               "<tr>" & _
                               "<td>&nbsp;</td>" & _
                               "<td>&nbsp;</td>" & _
                               "<td>" & If(tOrder.Company.Length > 0, HtmlText(tOrder.Company), "&nbsp;") & "</td>" & _
                               If(tInvoiceAddress IsNot Nothing, "<td>" & If(tInvoiceAddress.OrgNo.Length > 0, HtmlText(tInvoiceAddress.OrgNo), "&nbsp;") & "</td>", "") & _
                               "</tr>" & vbNewLine & _
                               "<tr>" & _
                               "<th style=""text-align:left;"">" & If(tOrder.PhoneNo.Length > 0, tTexts.PhoneNo, "&nbsp;") & "</th>" & _
                               "<th style=""text-align:left;"">" & If(tOrder.MobileNo.Length > 0, tTexts.MobileNo, "&nbsp;") & "</th>" & _
                               "<td>" & If(tOrder.PostAdress1.Length > 0, HtmlText(tOrder.PostAdress1), "&nbsp;") & "</td>" & _
                               If(tInvoiceAddress IsNot Nothing, "<td>" & If(tInvoiceAddress.PostAdress1.Length > 0, HtmlText(tInvoiceAddress.PostAdress1), "&nbsp;") & "</td>", "") & _
                               "</tr>" & vbNewLine & _
                               "<tr>" & _
                               "<td>" & If(tOrder.PhoneNo.Length > 0, HtmlText(tOrder.PhoneNo), "&nbsp;") & "</td>" & _
                               "<td>" & If(tOrder.MobileNo.Length > 0, HtmlText(tOrder.MobileNo), "&nbsp;") & "</td>" & _
                               "<td>" & If(tOrder.PostAdress2.Length > 0, HtmlText(tOrder.PostAdress2), "&nbsp;") & "</td>" & _
                               If(tInvoiceAddress IsNot Nothing, "<td>" & If(tInvoiceAddress.PostAdress2.Length > 0, HtmlText(tInvoiceAddress.PostAdress2), "&nbsp;") & "</td>", "") & _
                               "</tr>" & vbNewLine & _
                               "<tr>" & _
                               "<td>&nbsp;</td>" & _
                               "<td>&nbsp;</td>" & _
                               "<td>" & If(tOrder.PostZip.Length > 0 Or tOrder.PostCity.Length > 0, HtmlText(tOrder.PostZip & " " & tOrder.PostCity), "&nbsp;") & "</td>" & _
                               If(tInvoiceAddress IsNot Nothing, "<td>" & If(tInvoiceAddress.PostZip.Length > 0 Or tInvoiceAddress.PostCity.Length > 0, HtmlText(tInvoiceAddress.PostZip & " " & tInvoiceAddress.PostCity), "&nbsp;") & "</td>", "") & _
                               "</tr>" & vbNewLine & _
                               "<tr>" & _
                               "<th style=""text-align:left;"">" & If(tOrder.Mail.Length > 0, tTexts.Mail, "&nbsp;") & "</th>" & _
                               "<th style=""text-align:left;"">" & If(tOrder.FaxNo.Length > 0, tTexts.FaxNo, "&nbsp;") & "</th>" & _
                               "<td>" & If(tOrder.CountryName.Length > 0, HtmlText(tOrder.CountryName), "&nbsp;") & "</td>" & _
                               If(tInvoiceAddress IsNot Nothing, "<td>" & HtmlText(tInvoiceAddress.CountryName) & "</td>", "") & _
                               "</tr>" & vbNewLine & _
                               "<tr>" & _
                               "<td>" & If(tOrder.Mail.Length > 0, HtmlText(tOrder.Mail), "&nbsp;") & "</td>" & _
                               "<td>" & If(tOrder.FaxNo.Length > 0, HtmlText(tOrder.FaxNo), "&nbsp;") & "</td>" & _
                               "<td>&nbsp;</td>" & _
                               If(tInvoiceAddress IsNot Nothing, "<td>" & If(cInvoiceMainInfo.Length > 0, cInvoiceMainInfo, "&nbsp;") & "</td>", "") & _
                               "</tr>" & vbNewLine & _
                               "</table>" & vbNewLine
            tSender.Message &= "<hr />" & vbNewLine

            cMethod = 300
            ' The customer comment appears only on order and confirmation reports; delivery notes
            ' and invoices leave it out. AndAlso keeps the length check from running when the type
            ' does not qualify.
            If (_ReportType = tReportType.Order Or _ReportType = tReportType.Confirmation Or _ReportType = tReportType.ConfirmationSend) AndAlso tOrder.Comment.Length > 0 Then
                tSender.Message &= "<table border=""0"" width=""100%"">" & vbNewLine & _
                                   "<tr><th style=""text-align:left;"">" & tTexts.Comment & "</th></tr>" & vbNewLine & _
                                   "<tr><td>" & HtmlText(tOrder.Comment) & "</td></tr>" & vbNewLine & _
                                   "</table>" & vbNewLine
                tSender.Message &= "<hr />" & vbNewLine
            End If

            cMethod = 400
            ' Each additional field becomes a small left-aligned table inside one full-width cell,
            ' so the fields flow side by side and wrap. Headlines go in as they are; values are
            ' HTML-encoded.
            If tOrder.AdditionalFieldsDataList.Count > 0 Then
                tSender.Message &= "<table width=""100%""><tr><td>"
                For Each tData As DataTypes.Webshop.AdditionalFields.AddtionalFieldsWithValues In tOrder.AdditionalFieldsDataList
                    tSender.Message &= "<table border=""0"" align=""left"" style=""margin-right:25px;"">" & vbNewLine & _
                                       "<tr><th style=""text-align:left;"">" & tData.Headline & "</th></tr>" & vbNewLine & _
                                       "<tr><td>" & HtmlText(tData.OrderValue) & "</td></tr>" & vbNewLine & _
                                       "</table>" & vbNewLine
                Next
                tSender.Message &= "</td></tr></table>" & vbNewLine
                tSender.Message &= "<hr />"
            End If

            cMethod = 500
            ' Each header is shown only when its value exists. Delivery and payment names must be
            ' non-empty, costs must be above zero, and the shipment id must be set. Costs are
            ' converted with the order's currency and rate by CurrencyPrint. Each type name is
            ' looked up twice, once for the header test and once for the value.
            tSender.Message &= "<table border=""0"">" & vbNewLine & _
                               "<tr>" & _
                               "<th style=""text-align:left;"">" & If(tTexts.DeliveryTypeName(tOrder.Delivery).Length > 0, tTexts.DeliveryTypeHead, "&nbsp;") & "</th>" & _
                               "<th style=""width:25px;"" rowspan=""2"">&nbsp;</th>" & _
                               "<th style=""text-align:left;"">" & If(tOrder.FreightCost > 0, tTexts.FreightCost, "&nbsp;") & "</th>" & _
                               "<th style=""width:25px;"" rowspan=""2"">&nbsp;</th>" & _
                               "<th style=""text-align:left;"">" & If(tTexts.PaymentTypeName(tOrder.Payment).Length > 0, tTexts.PaymentTypeHead, "&nbsp;") & "</th>" & _
                               "<th style=""width:25px;"" rowspan=""2"">&nbsp;</th>" & _
                               "<th style=""text-align:left;"">" & If(tOrder.PaymentCost > 0, tTexts.PaymentCost, "&nbsp;") & "</th>" & _
                               "<th style=""width:25px;"" rowspan=""2"">&nbsp;</th>" & _
                               "<th style=""text-align:left;"">" & If(tOrder.ShipmentId.Length > 0, tTexts.ShipmentId, "&nbsp;") & "</th>" & _
                               "</tr>" & vbNewLine & _
                               "<tr>" & _
                               "<td>" & If(tTexts.DeliveryTypeName(tOrder.Delivery).Length > 0, tTexts.DeliveryTypeName(tOrder.Delivery), "&nbsp;") & "</td>" & _
                               "<td>" & If(tOrder.FreightCost > 0, CurrencyPrint(tOrder.FreightCost, tOrder.Currency, tOrder.Rate), "&nbsp;") & "</td>" & _
                               "<td>" & If(tTexts.PaymentTypeName(tOrder.Payment).Length > 0, tTexts.PaymentTypeName(tOrder.Payment), "&nbsp;") & "</td>" & _
                               "<td>" & If(tOrder.PaymentCost > 0, CurrencyPrint(tOrder.PaymentCost, tOrder.Currency, tOrder.Rate), "&nbsp;") & "</td>" & _
                               "<td>" & If(tOrder.ShipmentId.Length > 0, tOrder.ShipmentId, "&nbsp;") & "</td>" & _
                               "</tr>" & vbNewLine & _
                               "</table>" & vbNewLine
            cMethod = 550
            ' A tracking link is added only when a shipment id exists and the delivery type is one
            ' of the listed carriers. Postnord, Bring and Instabox pass the Unknown tracking type,
            ' while the others pass their own type. For any other delivery type no link is
            ' written, but the following hr is always added.
            If tOrder.ShipmentId.Length > 0 Then
                Select Case tOrder.Delivery
                    Case DataTypes.Webshop.Order.tDeliveryType.Postnord, DataTypes.Webshop.Order.tDeliveryType.Bring, DataTypes.Webshop.Order.tDeliveryType.Instabox
                        tSender.Message &= tTexts.TrackShipment & ": <a target=""_blank"" href=""" & PackageTracking.TrackingURL(tOrder.ShipmentId, PackageTracking.tTrackingType.Unknown) & """>" & PackageTracking.TrackingURL(tOrder.ShipmentId, PackageTracking.tTrackingType.Unknown) & "</a>"
                    Case DataTypes.Webshop.Order.tDeliveryType.Schenker
                        tSender.Message &= tTexts.TrackShipment & ": <a target=""_blank"" href=""" & PackageTracking.TrackingURL(tOrder.ShipmentId, PackageTracking.tTrackingType.Schenker) & """>" & PackageTracking.TrackingURL(tOrder.ShipmentId, PackageTracking.tTrackingType.Schenker) & "</a>"
                    Case DataTypes.Webshop.Order.tDeliveryType.FedEx
                        tSender.Message &= tTexts.TrackShipment & ": <a target=""_blank"" href=""" & PackageTracking.TrackingURL(tOrder.ShipmentId, PackageTracking.tTrackingType.FedEx) & """>" & PackageTracking.TrackingURL(tOrder.ShipmentId, PackageTracking.tTrackingType.FedEx) & "</a>"
                    Case DataTypes.Webshop.Order.tDeliveryType.HTDThreeSix
                        tSender.Message &= tTexts.TrackShipment & ": <a target=""_blank"" href=""" & PackageTracking.TrackingURL(tOrder.ShipmentId, PackageTracking.tTrackingType.HTD) & """>" & PackageTracking.TrackingURL(tOrder.ShipmentId, PackageTracking.tTrackingType.HTD) & "</a>"
                End Select
            End If
            tSender.Message &= "<hr />" & vbNewLine

            cMethod = 600
            ' When prices are hidden, this totals block is skipped entirely. The price and VAT
            ' columns of the order-line table are also dropped, using the same setting.
            If tSettings.PriceHidden = False Then
                cMethod = 610
                ' The discount column and its spacer appear only for a positive discount. The
                ' including-VAT figure is PriceTotal plus VatTotal before conversion; for example,
                ' 100 + 25 gives 125 times the rate. For payment ids 5 and 13 the status header
                ' and value are both blanked.
                tSender.Message &= "<table border=""0"">" & vbNewLine & _
                                   "<tr>" & _
                                   If(tOrder.Discount > 0, "<th style=""text-align:left;"">" & tTexts.Discount & "</th><th style=""width:25px;"" rowspan=""2"">&nbsp;</th>", "") & _
                                   "<th style=""text-align:left;"">" & tTexts.PriceTotal & "</th>" & _
                                   "<th style=""width:25px;"" rowspan=""2"">&nbsp;</th>" & _
                                   "<th style=""text-align:left;"">" & tTexts.VatTotal & "</th>" & _
                                   "<th style=""width:25px;"" rowspan=""2"">&nbsp;</th>" & _
                                   "<th style=""text-align:left;"">" & tTexts.PriceInclVat & "</th>" & _
                                   "<th style=""width:25px;"" rowspan=""2"">&nbsp;</th>" & _
                                   "<th style=""text-align:left;"">" & If(tOrder.Payment = 5 Or tOrder.Payment = 13, "&nbsp;", tTexts.PaymentStatusHead) & "</th>" & _
                                   "</tr>" & vbNewLine & _
                                   "<tr>" & _
                                   If(tOrder.Discount > 0, "<td>" & CurrencyPrint(tOrder.Discount, tOrder.Currency, tOrder.Rate) & "</td>", "") & _
                                   "<td>" & CurrencyPrint(tOrder.PriceTotal, tOrder.Currency, tOrder.Rate) & "</td>" & _
                                   "<td>" & CurrencyPrint(tOrder.VatTotal, tOrder.Currency, tOrder.Rate) & "</td>" & _
                                   "<td>" & CurrencyPrint(tOrder.PriceTotal + tOrder.VatTotal, tOrder.Currency, tOrder.Rate) & "</td>" & _
                                   "<td>" & If(tOrder.Payment = 5 Or tOrder.Payment = 13, "&nbsp;", tTexts.PaymentStatusName(tOrder.PaymentStatus)) & "</td>" & _
                                   "</tr>" & vbNewLine & _
                                   "</table>" & vbNewLine
                tSender.Message &= "<hr />" & vbNewLine
            End If

            cMethod = 700
            ' Shop-defined extra text for confirmations. Exists requires an entry for the language
            ' with non-empty text, but Find returns the first entry for the language. Line breaks
            ' become br tags, and the text itself is not encoded.
            If _ReportType = tReportType.Confirmation Or _ReportType = tReportType.ConfirmationSend Then
                Dim tText As New DataTypes.Webshop.Settings.Texts
                If tText.TextsList.Exists(Function(n As QuasaDex.DataTypes.Webshop.Settings.Texts) n.LanguageId = _LanguageId And n.ConfirmationExtraInfo.Length > 0) Then
                    tSender.Message &= "<div>" & tText.TextsList.Find(Function(n As QuasaDex.DataTypes.Webshop.Settings.Texts) n.LanguageId = _LanguageId).ConfirmationExtraInfo.Replace(vbNewLine, "<br />") & "</div>" & vbNewLine
                    tSender.Message &= "<hr />" & vbNewLine
                End If
                tText = Nothing
            End If

            cMethod = 800
            ' The header columns depend on ShowArtNo and PriceHidden. The row builder below
            ' applies the same two conditions so the cells stay under their headers.
            tSender.Message &= "<table width=""100%"" cellspacing=""0"" cellpadding=""5"" border=""1"" style=""border-collapse:collapse;"">" & vbNewLine & _
                               "<tr>" & If(tSettings.ShowArtNo, "<th style=""text-align:left;"">" & tTexts.ArtNo & "</th>", "") & "<th style=""text-align:left;"">" & tTexts.Product & "</th>" & "<th style=""text-align:left;"">" & tTexts.Amount & "</th>" & If(tSettings.PriceHidden = False, "<th style=""text-align:left;"">" & tTexts.PriceTotal & "</th>", "") & If(tSettings.PriceHidden = False, "<th style=""text-align:left;"">" & tTexts.VatTotal & "</th>", "") & "</tr>"

            ' Iterates the order lines returned by the order's default indexed property for the
            ' report language.
            For Each tOrderDetail As DataTypes.Webshop.Order.OrderDetail In tOrder(_LanguageId)
                ' The VAT percentage is derived from the row amounts rather than stored. For
                ' RowPrice 200 and RowVat 50, 250/200 − 1 = 0.25, shown as 25%. Math.Round with no
                ' mode rounds halves to even, so 12.5 shows as 12. A zero row price shows 0%
                ' instead of dividing by zero.
                tSender.Message &= "<tr>" & If(tSettings.ShowArtNo, "<td>" & tOrderDetail.ArtNo & "</td>", "") & "<td>" & tOrderDetail.ProductName & If(tOrderDetail.Attribute.Length > 0, " (" & AttributePrint(tOrderDetail.Attribute) & ")", "") & "</td>" & "<td>" & tOrderDetail.Amount & "</td>" & If(tSettings.PriceHidden = False, "<td>" & CurrencyPrint(tOrderDetail.RowPrice, tOrder.Currency, tOrder.Rate) & "</td>", "") & If(tSettings.PriceHidden = False, "<td>" & CurrencyPrint(tOrderDetail.RowVat, tOrder.Currency, tOrder.Rate) & " (" & If(tOrderDetail.RowPrice <> 0, Math.Round(((tOrderDetail.RowPrice + tOrderDetail.RowVat) / tOrderDetail.RowPrice - 1) * 100), 0) & "%)</td>", "") & "</tr>"
                ' A line's MailExtra address joins the shop-copy recipients, deduplicated by
                ' AddToShopMail.
                If tOrderDetail.MailExtra.Length > 0 Then AddToShopMail(tOrderDetail.MailExtra)
            Next
            tSender.Message &= "</table>" & vbNewLine
            tSender.Message &= "<hr />" & vbNewLine

            cMethod = 900
            ' The footer shows the shop's payment details, registration, postal address and
            ' contact details in four equal columns. Each value is followed by a br only when
            ' present, and the values are taken from settings without encoding.
            tSender.Message &= "<table border=""0"" width=""100%"" style=""font-size: smaller;"">" & vbNewLine & _
                               "<tr>" & _
                               "<td width=""25%"">" & If(tSettings.ShopBankgiro.Length > 0, tTexts.BankGiro & " " & tSettings.ShopBankgiro & "<br />", "") & If(tSettings.ShopPlusgiro.Length > 0, tTexts.Plusgiro & " " & tSettings.ShopPlusgiro & "<br />", "") & If(tSettings.ShopIBAN.Length > 0, tSettings.ShopIBAN, "") & "</td>" & _
                               "<td width=""25%"">" & If(tSettings.ShopOrgno.Length > 0, tSettings.ShopOrgno & "<br />", "") & If(tSettings.ShopFtax = True, tTexts.HoldsFtax & "<br />", "") & If(tSettings.ShopVatRegistration.Length > 0, tSettings.ShopVatRegistration, "") & "</td>" & _
                               "<td width=""25%"">" & If(tSettings.ShopCompany.Length > 0, tSettings.ShopCompany & "<br />", "") & If(tSettings.ShopAddress.Length > 0, tSettings.ShopAddress & "<br />", "") & If(tSettings.ShopZipCode.Length > 0 Or tSettings.ShopCity.Length > 0, Trim(tSettings.ShopZipCode & " " & tSettings.ShopCity), "") & "</td>" & _
                               "<td width=""25%"">" & If(tSettings.ShopName.Length > 0, tSettings.ShopName & "<br />", "") & If(tSettings.ShopPhone.Length > 0, tSettings.ShopPhone & "<br />", "") & If(tSettings.ShopMail.Length > 0, tSettings.ShopMail & "<br />", "") & If(tSettings.ShopHomepage.Length > 0, tSettings.ShopHomepage, "") & "</td>" & _
                               "</tr>" & vbNewLine & _
                               "</table>" & vbNewLine
            ' The shop's own address is added after any line-level MailExtra addresses, so it is
            ' last unless it was already collected.
            If tSettings.ShopMail.Length > 0 Then AddToShopMail(tSettings.ShopMail)

            cMethod = 1000
            ' Mail errors are caught separately so the report is still returned. The failure text
            ' is put at the top of the HTML in a div with class "obs". Because the message was
            ' already complete, the customer mail may already have gone out when the shop mail
            ' fails.
            Try
                If _ReportType = tReportType.ConfirmationSend Or _ReportType = tReportType.DeliveryNoteSend Then
                    ' The customer is mailed only when the order address passes the sender's
                    ' IsEmail check, with the display name "First Last". An invalid address skips
                    ' the customer mail silently.
                    If tSender.IsEmail(tOrder.Mail) Then
                        tSender.AddAddress(tOrder.Mail, Trim(tOrder.FirstName & " " & tOrder.LastName))
                        tSender.SendMail()
                    End If

                    ' ToMail is cleared first so the customer is not included in the shop copy.
                    ' Addresses failing IsEmail are skipped, and nothing is sent if none remain.
                    ' The shop copy uses the same subject and HTML as the customer mail.
                    If (_SendToShop And _ShopMail.Count > 0) Then
                        tSender.ToMail.Clear()
                        For Each cShopMail As String In _ShopMail
                            If tSender.IsEmail(cShopMail) Then tSender.AddAddress(cShopMail)
                        Next
                        If tSender.ToMail.Count > 0 Then tSender.SendMail()
                    End If
                End If
            Catch ex As Exception
                tSender.Message = "<div class=""obs"">Unable to send mail. " & ex.Message & "</div>" & vbNewLine & tSender.Message
            End Try

            cMethod = 1100
            ' Runs after the customer report is complete and relies on _OrderId and _LanguageId
            ' having been filled in above. Its own failures are logged inside it, so they never
            ' change this method's result.
            If _ReportType = tReportType.ConfirmationSend AndAlso tSettings.IsFunctionAllowed(ekonomi.controls.webshop.Settings.tFunctions.ConfirmationSupplier) Then
                cMethod = 1110
                SupplierOrderConfirmation()
            End If

            cMethod = 1150
            tOrder = Nothing
            tTexts = Nothing
            tSettings = Nothing

            cMethod = 1200
            ' ShowReport asks for the full form, which returns the sender's TaggFixedMessage
            ' output. Otherwise only the bare message HTML built above is returned.
            If FullHtml Then
                CreateReport = tSender.TaggFixedMessage()
            Else
                CreateReport = tSender.Message
            End If

        Catch ex As Exception
            ' Callers receive this text in place of a report. The number in brackets is the last
            ' cMethod step reached; for example, [30] means the order lookup failed.
            Return "Unable to create report (Reports.Webshop.Order.CreateReport) [" & cMethod & "] " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Keeps only the part before the first semicolon of each comma-separated attribute.
    ''' "Red;4,Large;9" prints as "Red, Large". An empty input returns an empty string without
    ''' splitting.
    ''' </summary>
    Private Function AttributePrint(ByVal MyAttributes As String) As String
        If MyAttributes.Length > 0 Then
            Dim cAttributes As String = ""
            For Each cAttribute As String In MyAttributes.Split(","c)
                cAttributes &= If(cAttributes.Length > 0, ", ", "") & cAttribute.Split(";"c)(0)
            Next
            Return cAttributes
        Else
            Return ""
        End If
    End Function
    Private Function HtmlText(ByVal Value As String) As String
        Return HttpUtility.HtmlEncode(Value)
    End Function
    ''' <summary>
    ''' Converts a base amount with the order's rate and rounds to two decimals, with halves away
    ''' from zero. It then formats with "f2" in the current culture and places the currency sign
    ''' before or after with a space. For example, 125 at rate 0.1 gives "12.50" followed by the
    ''' sign when the sign is a suffix.
    ''' </summary>
    Private Function CurrencyPrint(ByVal Value As Double, ByVal Currency As String, ByVal Rate As Double) As String
        Value = Math.Round(Value * Rate, 2, MidpointRounding.AwayFromZero)
        Dim tFoundCurrency As DataTypes.Webshop.Currency = tCurrency.CurrencyList.Find(Function(n As DataTypes.Webshop.Currency) n.CurrencyShort = Currency)
        If tFoundCurrency.SignIsPrefix = False Then
            Return Value.ToString("f2") & " " & tFoundCurrency.CurrencySign
        Else
            Return tFoundCurrency.CurrencySign & " " & Value.ToString("f2")
        End If
    End Function

    ''' <summary>
    ''' Sends each supplier a mail listing only the order lines that belong to that supplier, with
    ''' no prices. All suppliers get the same customer address, comment, additional fields, delivery
    ''' type and shop footer. Nothing is sent when the order has no supplier rows. Any exception is
    ''' logged rather than thrown, so the calling report is unaffected.
    ''' </summary>
    Private Sub SupplierOrderConfirmation()
        Dim cMethod As Integer = 0

        Try
            cMethod = 10
            ' OrderDetailList is read only after both keys are set through the initializer.
            Dim tSupplierOrderConfirmationDetail As New DataTypes.Webshop.Order.SupplierOrderConfirmationDetail With {
                .LanguageId = _LanguageId,
                .OrderId = _OrderId
            }

            cMethod = 20
            If tSupplierOrderConfirmationDetail.OrderDetailList.Count > 0 Then
                cMethod = 30
                Dim tSender As New Functions3DG.Mail.Sender
                With New QuasaDex.Functions.Mail
                    tSender.AddHTML = .HasMailextras
                    tSender.Header = .MailHeader
                    tSender.CSS = .MailCSS
                    tSender.Footer = .MailFooter
                    tSender.SMTP_Account = .MailSettings
                End With
                tSender.UseSystemAddress = False
                tSender.IsHTML = True
                tSender.Priority = Net.Mail.MailPriority.Normal

                cMethod = 40
                Dim tOrder As New DataTypes.Webshop.Order
                ' Looks up by id only, so this must run after CreateReport has filled _OrderId.
                tOrder = tOrder.OrderList.Find(Function(n As DataTypes.Webshop.Order) n.OrderId = _OrderId)

                cMethod = 50
                ' Built with the plain Order type, so suppliers always get the generic order
                ' headline whatever the customer report type was.
                Dim tTexts As New Texts(_LanguageId, tReportType.Order)
                Dim tSettings As New DataTypes.Webshop.Settings(True)

                cMethod = 60
                tSender.FromName = tSettings.ShopName
                tSender.Subject = tTexts.Headline

                ' The message is assembled from three parts. cOrderMessage and cShopMessage are
                ' built once and shared. cOrderDetailMessage is rebuilt for each supplier.
                Dim cOrderMessage As String = ""
                Dim cOrderDetailMessage As String = ""
                Dim cShopMessage As String = ""
                cMethod = 100
                cOrderMessage = "<div>" & vbNewLine
                cOrderMessage &= "<h1>" & tTexts.Headline & "</h1>" & vbNewLine
                cOrderMessage &= "<table border=""0"">" & vbNewLine & _
                                 "<tr>" & _
                                 "<th style=""text-align:left;"">" & tTexts.OrderId & "</th>" & _
                                 "<th style=""width:50px;"" rowspan=""2"">&nbsp;</th>" & _
                                 "<th style=""text-align:left;"">" & tTexts.OrderDate & "</th>" & _
                                 "</tr>" & vbNewLine & _
                                 "<tr>" & _
                                 "<td>" & tOrder.OrderNo & "</td>" & _
                                 "<td>" & tOrder.OrderDate & "</td>" & _
                                 "</tr>" & vbNewLine & _
                                 "</table>" & vbNewLine
                cOrderMessage &= "</div>" & vbNewLine
                cOrderMessage &= "<hr />" & vbNewLine

                cMethod = 200
                ' The same 8-row layout as the customer report, but with only the delivery address
                ' column, so the spacer headers still span 8 rows.
                Dim cAddressColumnspan As Integer = 8
                cOrderMessage &= "<table border=""0"">" & vbNewLine & _
                                 "<tr>" & _
                                 "<th style=""text-align:left;"">" & If(tOrder.CustomerNo.Length > 0, tTexts.CustomerNo, "&nbsp;") & "</th>" & _
                                 "<th style=""width:25px;"" rowspan=""" & cAddressColumnspan & """>&nbsp;</th>" & _
                                 "<th style=""text-align:left;"">" & If(tOrder.OrgNo.Length > 0, tTexts.OrgNo, "&nbsp;") & "</th>" & _
                                 "<th style=""width:25px;"" rowspan=""" & cAddressColumnspan & """>&nbsp;</th>" & _
                                 "<th style=""text-align:left;"">" & tTexts.DeliveryAddress & "</th>" & _
                                 "</tr>" & vbNewLine & _
                                 "<tr>" & _
                                 "<td>" & If(tOrder.CustomerNo.Length > 0, HtmlText(tOrder.CustomerNo), "&nbsp;") & "</td>" & _
                                 "<td>" & If(tOrder.OrgNo.Length > 0, HtmlText(tOrder.OrgNo), "&nbsp;") & "</td>" & _
                                 "<td>" & HtmlText(tOrder.LastName & " " & tOrder.FirstName) & "</td>" & _
                                 "</tr>" & vbNewLine & _
                                 "<tr>" & _
                                 "<td>&nbsp;</td>" & _
                                 "<td>&nbsp;</td>" & _
                                 "<td>" & If(tOrder.Company.Length > 0, HtmlText(tOrder.Company), "&nbsp;") & "</td>" & _
                                 "</tr>" & vbNewLine & _
                                 "<tr>" & _
                                 "<th style=""text-align:left;"">" & If(tOrder.PhoneNo.Length > 0, tTexts.PhoneNo, "&nbsp;") & "</th>" & _
                                 "<th style=""text-align:left;"">" & If(tOrder.MobileNo.Length > 0, tTexts.MobileNo, "&nbsp;") & "</th>" & _
                                 "<td>" & If(tOrder.PostAdress1.Length > 0, HtmlText(tOrder.PostAdress1), "&nbsp;") & "</td>" & _
                                 "</tr>" & vbNewLine & _
                                 "<tr>" & _
                                 "<td>" & If(tOrder.PhoneNo.Length > 0, HtmlText(tOrder.PhoneNo), "&nbsp;") & "</td>" & _
                                 "<td>" & If(tOrder.MobileNo.Length > 0, HtmlText(tOrder.MobileNo), "&nbsp;") & "</td>" & _
                                 "<td>" & If(tOrder.PostAdress2.Length > 0, HtmlText(tOrder.PostAdress2), "&nbsp;") & "</td>" & _
                                 "</tr>" & vbNewLine & _
                                 "<tr>" & _
                                 "<td>&nbsp;</td>" & _
                                 "<td>&nbsp;</td>" & _
                                 "<td>" & If(tOrder.PostZip.Length > 0 Or tOrder.PostCity.Length > 0, HtmlText(tOrder.PostZip & " " & tOrder.PostCity), "&nbsp;") & "</td>" & _
                                 "</tr>" & vbNewLine & _
                                 "<tr>" & _
                                 "<th style=""text-align:left;"">" & If(tOrder.Mail.Length > 0, tTexts.Mail, "&nbsp;") & "</th>" & _
                                 "<th style=""text-align:left;"">" & If(tOrder.FaxNo.Length > 0, tTexts.FaxNo, "&nbsp;") & "</th>" & _
                                 "<td>" & If(tOrder.CountryName.Length > 0, HtmlText(tOrder.CountryName), "&nbsp;") & "</td>" & _
                                 "</tr>" & vbNewLine & _
                                 "<tr>" & _
                                 "<td>" & If(tOrder.Mail.Length > 0, HtmlText(tOrder.Mail), "&nbsp;") & "</td>" & _
                                 "<td>" & If(tOrder.FaxNo.Length > 0, HtmlText(tOrder.FaxNo), "&nbsp;") & "</td>" & _
                                 "<td>&nbsp;</td>" & _
                                 "</tr>" & vbNewLine & _
                                 "</table>" & vbNewLine
                cOrderMessage &= "<hr />" & vbNewLine

                cMethod = 300
                ' Unlike the customer report, the comment is included whenever it exists, with no
                ' check on report type.
                If tOrder.Comment.Length > 0 Then
                    cOrderMessage &= "<table border=""0"" width=""100%"">" & vbNewLine & _
                                     "<tr><th style=""text-align:left;"">" & tTexts.Comment & "</th></tr>" & vbNewLine & _
                                     "<tr><td>" & HtmlText(tOrder.Comment) & "</td></tr>" & vbNewLine & _
                                     "</table>" & vbNewLine
                    cOrderMessage &= "<hr />" & vbNewLine
                End If

                cMethod = 400
                If tOrder.AdditionalFieldsDataList.Count > 0 Then
                    cOrderMessage &= "<table width=""100%""><tr><td>"
                    For Each tData As DataTypes.Webshop.AdditionalFields.AddtionalFieldsWithValues In tOrder.AdditionalFieldsDataList
                        cOrderMessage &= "<table border=""0"" align=""left"" style=""margin-right:25px;"">" & vbNewLine & _
                                         "<tr><th style=""text-align:left;"">" & tData.Headline & "</th></tr>" & vbNewLine & _
                                         "<tr><td>" & HtmlText(tData.OrderValue) & "</td></tr>" & vbNewLine & _
                                         "</table>" & vbNewLine
                    Next
                    cOrderMessage &= "</td></tr></table>" & vbNewLine
                    cOrderMessage &= "<hr />"
                End If

                cMethod = 500
                ' Only the delivery type is passed on to suppliers; costs, payment and shipment
                ' details are left out.
                cOrderMessage &= "<table border=""0"">" & vbNewLine & _
                                 "<tr><th style=""text-align:left;"">" & If(tTexts.DeliveryTypeName(tOrder.Delivery).Length > 0, tTexts.DeliveryTypeHead, "&nbsp;") & "</th></tr>" & vbNewLine & _
                                 "<tr><td>" & If(tTexts.DeliveryTypeName(tOrder.Delivery).Length > 0, tTexts.DeliveryTypeName(tOrder.Delivery), "&nbsp;") & "</td></tr>" & vbNewLine & _
                                 "</table>" & vbNewLine
                cOrderMessage &= "<hr />" & vbNewLine

                cMethod = 600
                cShopMessage &= "<table border=""0"" width=""100%"" style=""font-size: smaller;"">" & vbNewLine & _
                                "<tr>" & _
                                "<td width=""25%"">" & If(tSettings.ShopBankgiro.Length > 0, tTexts.BankGiro & " " & tSettings.ShopBankgiro & "<br />", "") & If(tSettings.ShopPlusgiro.Length > 0, tTexts.Plusgiro & " " & tSettings.ShopPlusgiro & "<br />", "") & If(tSettings.ShopIBAN.Length > 0, tSettings.ShopIBAN, "") & "</td>" & _
                                "<td width=""25%"">" & If(tSettings.ShopOrgno.Length > 0, tSettings.ShopOrgno & "<br />", "") & If(tSettings.ShopFtax = True, tTexts.HoldsFtax & "<br />", "") & If(tSettings.ShopVatRegistration.Length > 0, tSettings.ShopVatRegistration, "") & "</td>" & _
                                "<td width=""25%"">" & If(tSettings.ShopCompany.Length > 0, tSettings.ShopCompany & "<br />", "") & If(tSettings.ShopAddress.Length > 0, tSettings.ShopAddress & "<br />", "") & If(tSettings.ShopZipCode.Length > 0 Or tSettings.ShopCity.Length > 0, Trim(tSettings.ShopZipCode & " " & tSettings.ShopCity), "") & "</td>" & _
                                "<td width=""25%"">" & If(tSettings.ShopName.Length > 0, tSettings.ShopName & "<br />", "") & If(tSettings.ShopPhone.Length > 0, tSettings.ShopPhone & "<br />", "") & If(tSettings.ShopMail.Length > 0, tSettings.ShopMail & "<br />", "") & If(tSettings.ShopHomepage.Length > 0, tSettings.ShopHomepage, "") & "</td>" & _
                                "</tr>" & vbNewLine & _
                                "</table>" & vbNewLine

                cMethod = 700
                ' Groups by both supplier name and mail. Rows with the same name but different
                ' addresses form separate groups and so separate mails.
                Dim tByGrouping = From det As DataTypes.Webshop.Order.SupplierOrderConfirmationDetail In tSupplierOrderConfirmationDetail.OrderDetailList Group By det.SupplierName, det.SupplierMail Into Group
                cMethod = 710
                For Each tGroup In tByGrouping
                    cMethod = 710
                    ' Assigned, not appended, so each supplier's table holds only its own rows.
                    cOrderDetailMessage = "<table width=""100%"" cellspacing=""0"" cellpadding=""5"" border=""1"" style=""border-collapse:collapse;"">" & vbNewLine & _
                                          "<tr><th style=""text-align:left;"">" & tTexts.ArtNo & "</th><th style=""text-align:left;"">" & tTexts.Product & "</th><th style=""text-align:left;"">" & tTexts.Amount & "</th></tr>"
                    cMethod = 720
                    For Each tDetail As DataTypes.Webshop.Order.SupplierOrderConfirmationDetail In tGroup.Group
                        cMethod = 800
                        ' The supplier's own article number is preferred, with the shop's article
                        ' number as the fallback when it is empty.
                        cOrderDetailMessage &= "<tr><td>" & If(tDetail.ArtNoSupplier.Length > 0, tDetail.ArtNoSupplier, tDetail.ArtNo) & "</td><td>" & tDetail.ProductName & If(tDetail.Attribute.Length > 0, " (" & AttributePrint(tDetail.Attribute) & ")", "") & "</td><td>" & tDetail.Amount & "</td></tr>"
                    Next
                    cMethod = 810
                    cOrderDetailMessage &= "</table>" & vbNewLine
                    cOrderDetailMessage &= "<hr />" & vbNewLine

                    cMethod = 900
                    ' ToMail is cleared before each supplier so earlier recipients are not mailed
                    ' again. The supplier address is not checked with IsEmail here. If SendMail
                    ' throws, the Catch logs it and the remaining suppliers in the loop are not
                    ' mailed.
                    tSender.Message = cOrderMessage & cOrderDetailMessage & cShopMessage
                    tSender.ToMail.Clear()
                    tSender.AddAddress(tGroup.SupplierMail, tGroup.SupplierName)
                    tSender.SendMail()
                Next

                cMethod = 1000
                tOrder = Nothing
                tTexts = Nothing
                tSettings = Nothing
                tByGrouping = Nothing
            End If
            tSupplierOrderConfirmationDetail = Nothing

        Catch ex As Exception
            ' The log entry carries the last cMethod step, so it shows how far the supplier
            ' mailing got.
            Call New Handlers.ErrorHandler().ErrorLog(ex, "Unable to send confirmation to supplier (Reports.Webshop.Order.SupplierOrderConfirmation) [" & cMethod & "] " & ex.Message)
        End Try
    End Sub

    <Serializable>
    Private Class Texts
        Private tTextsStandard As DataTypes.TextsStandard = Nothing
        Private _LanguageId As Integer
        Private _ReportType As tReportType

        Public Sub New(ByVal LanguageId As Integer, ByVal ReportType As tReportType)
            _LanguageId = LanguageId
            _ReportType = ReportType

            tTextsStandard = New DataTypes.TextsStandard With {
                .LanguageId = _LanguageId
            }
        End Sub
        ''' <summary>
        ''' Confirmation, delivery-note and invoice types each get their own headline whether or not
        ''' they are a Send type. Order and any other value fall back to the generic order text.
        ''' </summary>
        Public ReadOnly Property Headline As String
            Get
                Select Case _ReportType
                    Case tReportType.Confirmation, tReportType.ConfirmationSend
                        Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.OrderConfirmation)
                    Case tReportType.DeliveryNote, tReportType.DeliveryNoteSend
                        Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.DeliveryNote)
                    Case tReportType.InvoiceCreate, tReportType.InvoiceShow
                        Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.Invoice)
                    Case Else
                        Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.Order)
                End Select
            End Get
        End Property
        Public ReadOnly Property OrderId As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.Id)
            End Get
        End Property
        Public ReadOnly Property OrderDate As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.OrderDate)
            End Get
        End Property
        Public ReadOnly Property Invoicenumber As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.Invoicenumber)
            End Get
        End Property
        Public ReadOnly Property Invoicedate As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.InvoiceDate)
            End Get
        End Property
        Public ReadOnly Property IP As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.IP, TextsStandardEnum.Webshop.Unknown)
            End Get
        End Property
        Public ReadOnly Property StatusHead As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.StatusId)
            End Get
        End Property
        Private tOrderStatus As New DataTypes.Webshop.Order.OrderStatus
        ''' <summary>
        ''' Returns an empty string for an unknown status id. A found entry overwrites the
        ''' tOrderStatus field, so the next lookup reads StatusList from that entry.
        ''' </summary>
        Default Public ReadOnly Property StatusName(ByVal StatusId As Integer) As String
            Get
                If tOrderStatus.StatusList.Exists(Function(n As DataTypes.Webshop.Order.OrderStatus) n.StatusId = StatusId) Then
                    tOrderStatus = tOrderStatus.StatusList.Find(Function(n As DataTypes.Webshop.Order.OrderStatus) n.StatusId = StatusId)
                    Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, tOrderStatus.TextId)
                Else
                    Return ""
                End If
            End Get
        End Property
        Public ReadOnly Property Address As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Address, TextsStandardEnum.Webshop.Unknown)
            End Get
        End Property
        Public ReadOnly Property DeliveryAddress As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.DeliveryAddress)
            End Get
        End Property
        Public ReadOnly Property InvoiceAddress As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.InvoiceAddress_singel)
            End Get
        End Property
        Public ReadOnly Property OrgNo As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.OrgNo, TextsStandardEnum.Webshop.Unknown)
            End Get
        End Property
        Public ReadOnly Property CustomerNo As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.CustomerNo)
            End Get
        End Property
        Public ReadOnly Property PhoneNo As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.PhoneNo, TextsStandardEnum.Webshop.Unknown)
            End Get
        End Property
        Public ReadOnly Property MobileNo As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.MobileNo, TextsStandardEnum.Webshop.Unknown)
            End Get
        End Property
        Public ReadOnly Property Mail As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Mail, TextsStandardEnum.Webshop.Unknown)
            End Get
        End Property
        Public ReadOnly Property FaxNo As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.FaxNo, TextsStandardEnum.Webshop.Unknown)
            End Get
        End Property
        Public ReadOnly Property InvoiceAddress_FaxNo As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.InvoiceAddress_FaxNo)
            End Get
        End Property
        Public ReadOnly Property DeliveryTypeHead As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.Delivery)
            End Get
        End Property
        Private tDeliverytypes As New DataTypes.Webshop.Deliverytypes
        Private tDeliverytypesOwnDefinition As New DataTypes.Webshop.DeliverytypesCustomer.OwnDefinition
        ''' <summary>
        ''' Ids below 1000 are standard types, shown as their text plus company and trimmed. Ids
        ''' above 1000 are shop-defined: 1003 looks up definition 3 and returns its name in the
        ''' report language. Exactly 1000 or an unmatched id gives "", which makes CreateReport
        ''' blank the delivery header. Found entries replace the lookup fields, as in StatusName.
        ''' </summary>
        Public ReadOnly Property DeliveryTypeName(ByVal DeliveryId As Integer) As String
            Get
                If DeliveryId < 1000 AndAlso tDeliverytypes.DeliveryTypes.Exists(Function(n As DataTypes.Webshop.Deliverytypes) n.DeliveryId = DeliveryId) Then
                    tDeliverytypes = tDeliverytypes.DeliveryTypes.Find(Function(n As DataTypes.Webshop.Deliverytypes) n.DeliveryId = DeliveryId)
                    Return Trim(tTextsStandard.Text(TextsStandardEnum.Standard.Standard, tDeliverytypes.TextId) & " " & tDeliverytypes.Company)
                ElseIf DeliveryId > 1000 AndAlso tDeliverytypesOwnDefinition.OwnDefinitionList.Exists(Function(n As DataTypes.Webshop.DeliverytypesCustomer.OwnDefinition) n.DefinitionId = DeliveryId - 1000) Then
                    tDeliverytypesOwnDefinition = tDeliverytypesOwnDefinition.OwnDefinitionList.Find(Function(n As DataTypes.Webshop.DeliverytypesCustomer.OwnDefinition) n.DefinitionId = DeliveryId - 1000)
                    Return Trim(tDeliverytypesOwnDefinition.NameByLanguage(_LanguageId))
                Else
                    Return ""
                End If
            End Get
        End Property
        Public ReadOnly Property ShipmentId As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.ShipmentId)
            End Get
        End Property
        ''' <summary>
        ''' Shares the same Cost text id as PaymentCost, so both cost columns carry the same label.
        ''' </summary>
        Public ReadOnly Property FreightCost As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.Cost)
            End Get
        End Property
        Public ReadOnly Property PaymentTypeHead As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.Payment)
            End Get
        End Property
        Private tPaymenttypes As New DataTypes.Webshop.Paymenttypes
        Private tPaymenttypesOwnDefinition As New DataTypes.Webshop.PaymenttypesCustomer.OwnDefinition
        ''' <summary>
        ''' Follows the same numbering rule as DeliveryTypeName. Below 1000 is a standard payment
        ''' type and above 1000 is definition id − 1000 in the shop's own list. Anything else
        ''' returns "", which blanks the payment header in the report.
        ''' </summary>
        Public ReadOnly Property PaymentTypeName(ByVal PaymentId As Integer) As String
            Get
                If PaymentId < 1000 AndAlso tPaymenttypes.PaymentTypes.Exists(Function(n As DataTypes.Webshop.Paymenttypes) n.PaymentId = PaymentId) Then
                    tPaymenttypes = tPaymenttypes.PaymentTypes.Find(Function(n As DataTypes.Webshop.Paymenttypes) n.PaymentId = PaymentId)
                    Return Trim(tTextsStandard.Text(TextsStandardEnum.Standard.Standard, tPaymenttypes.TextId) & " " & tPaymenttypes.Company)
                ElseIf PaymentId > 1000 AndAlso tPaymenttypesOwnDefinition.OwnDefinitionList.Exists(Function(n As DataTypes.Webshop.PaymenttypesCustomer.OwnDefinition) n.DefinitionId = PaymentId - 1000) Then
                    tPaymenttypesOwnDefinition = tPaymenttypesOwnDefinition.OwnDefinitionList.Find(Function(n As DataTypes.Webshop.PaymenttypesCustomer.OwnDefinition) n.DefinitionId = PaymentId - 1000)
                    Return Trim(tPaymenttypesOwnDefinition.NameByLanguage(_LanguageId))
                Else
                    Return ""
                End If
            End Get
        End Property
        Public ReadOnly Property PaymentCost As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.Cost)
            End Get
        End Property
        Public ReadOnly Property Discount As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.Discount)
            End Get
        End Property
        Public ReadOnly Property CampainName As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.PromotionName)
            End Get
        End Property
        Public ReadOnly Property PriceTotal As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.Totalprice)
            End Get
        End Property
        Public ReadOnly Property VatTotal As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.VatTotal)
            End Get
        End Property
        Public ReadOnly Property PriceInclVat As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.TotalPriceInclVat)
            End Get
        End Property
        ''' <summary>
        ''' Uses the same StatusId text as StatusHead.
        ''' </summary>
        Public ReadOnly Property PaymentStatusHead As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.StatusId)
            End Get
        End Property
        ''' <summary>
        ''' Only Payed maps to the paid text; every other status, including any unlisted value,
        ''' shows as not paid.
        ''' </summary>
        Public ReadOnly Property PaymentStatusName(ByVal tPaymentStatus As DataTypes.Webshop.Order.tPaymentStatus) As String
            Get
                Select Case tPaymentStatus
                    Case DataTypes.Webshop.Order.tPaymentStatus.Payed
                        Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.Paid)
                    Case Else
                        Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.Notpaid)
                End Select
            End Get
        End Property
        Public ReadOnly Property Comment As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Comment, TextsStandardEnum.Webshop.Unknown)
            End Get
        End Property
        Public ReadOnly Property AdminComment As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.AdminComment, TextsStandardEnum.Webshop.Unknown)
            End Get
        End Property
        Public ReadOnly Property BankGiro As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.BankGiro)
            End Get
        End Property
        Public ReadOnly Property Plusgiro As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.PlusGiro)
            End Get
        End Property
        Public ReadOnly Property HoldsFtax As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.HoldsFtax)
            End Get
        End Property
        Public ReadOnly Property Amount As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.Amount)
            End Get
        End Property
        Public ReadOnly Property ArtNo As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.ArtNo)
            End Get
        End Property
        Public ReadOnly Property Product As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.Product)
            End Get
        End Property
        Public ReadOnly Property OrderConfirmationMailmessage As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.OrderConfirmationmailmessage)
            End Get
        End Property
        Public ReadOnly Property OrderDeliveryMailmessage As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.OrderDeliverymailmessage)
            End Get
        End Property
        Public ReadOnly Property OrderIsSentWith As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.OrderIsSent)
            End Get
        End Property
        Public ReadOnly Property TrackShipment As String
            Get
                Return tTextsStandard.Text(TextsStandardEnum.Standard.Standard, TextsStandardEnum.Webshop.TrackShipment)
            End Get
        End Property
    End Class
End Class
End Namespace
