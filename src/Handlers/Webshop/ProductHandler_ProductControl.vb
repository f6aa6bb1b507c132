' Builds the webshop product page and its side parts, then handles the visitor actions posted from
' that page. GetProductControl sets the page title, meta data and script flags on _GlobalData,
' then loads a numbered product user control and hands it this handler. OthersHavePurchased ranks
' other products by how much was bought in the same orders, and WeRecommend lists recommended
' products and can fill the list up with other products. Both return an empty Control when there
' is nothing to show. SaveReview and SaveWishlist store data and then redirect, and the two
' SendMail methods send the shop an HTML mail and return a localized reply text through ByRef.
Imports System.Xml.XPath
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Functions3DG
Namespace Handlers.Webshop
Partial Public Class ProductHandler
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Visitors who fail IsAllowed get LoginControl, and none of the page flags below are set.
    ''' Otherwise the _GlobalData flags are set first, so the loaded control and the page can see
    ''' them.
    ''' </summary>
    Public Function GetProductControl() As Control
        If Not IsAllowed Then
            Return LoginControl
        End If

        ' The title defaults to the product Name. Each of the three texts below replaces its
        ' default only when it is non-empty.
        _GlobalData.Title = Name
        If ThisMainProductText.Title.Length > 0 Then
            _GlobalData.Title = ThisMainProductText.Title
        End If
        If ThisMainProductText.MetaKeywords.Length > 0 Then
            _GlobalData.Meta_Keywords = ThisMainProductText.MetaKeywords
        End If
        If ThisMainProductText.MetaDescription.Length > 0 Then
            _GlobalData.Meta_Description = ThisMainProductText.MetaDescription
        End If
        _GlobalData.jQuery = True
        _GlobalData.PopoutScript = True
        _GlobalData.Meta_Image = ImageMain(tImageType.Full, 0)
        _ProductDescription = CType(Description, Control)

        Dim eProductImage As DataTypes.Webshop.Settings.tProductImage = _WebshopSettings.ProductImage
        ' On mobile the setting is forced to ModalPopup, whatever the shop setting is. That also
        ' keeps ElevateZoom off.
        If IsMobile Then
            eProductImage = DataTypes.Webshop.Settings.tProductImage.ModalPopup
        End If
        If eProductImage = DataTypes.Webshop.Settings.tProductImage.ModalPopupZOOM Or eProductImage = DataTypes.Webshop.Settings.tProductImage.ModalPopupThumbsHeightZOOM Then
            _GlobalData.ElevateZoom = True
        End If
        ' Each image mode turns on the script libraries its gallery needs. Modes that are not
        ' listed add no gallery scripts.
        Select Case eProductImage
            Case DataTypes.Webshop.Settings.tProductImage.ModalPopup, DataTypes.Webshop.Settings.tProductImage.ModalPopupZOOM
                _GlobalData.jQuery = True
                _GlobalData.Fluidbar = True
                _GlobalData.FancyBox = True
                _GlobalData.FancyBoxGalleryName = "product_gallery"
            Case DataTypes.Webshop.Settings.tProductImage.ModalPopupThumbsHeight, DataTypes.Webshop.Settings.tProductImage.ModalPopupThumbsHeightZOOM
                _GlobalData.jQuery = True
                _GlobalData.FluidbarVertical = True
                _GlobalData.FancyBox = True
                _GlobalData.FancyBoxGalleryName = "product_gallery"
            Case DataTypes.Webshop.Settings.tProductImage.ModalPopupResponsive
                _GlobalData.jQuery = True
                _GlobalData.jQuerypImage = True
                _GlobalData.jQuerypImageObject = "#productGallery"
                _GlobalData.FancyBox = True
                _GlobalData.FancyBoxGalleryName = "product_gallery"
            Case DataTypes.Webshop.Settings.tProductImage.SwipeResponsive
                _GlobalData.jQuery = True
                _GlobalData.Swipe = True
        End Select

        ' Each enabled feature below writes FancyBoxSingleItemName. When several are enabled, the
        ' value from the last enabled block is the one left.
        If ReviewShow Then
            _GlobalData.jQuery = True
            _GlobalData.FancyBox = True
            _GlobalData.FancyBoxSingleItemName = "rewiew1"
        End If
        If AskUs Then
            _GlobalData.jQuery = True
            _GlobalData.FancyBox = True
            _GlobalData.FancyBoxSingleItemName = "askus1"
        End If
        Dim oShareControl As Control = ShareControl
        If InterestNotification Then
            _GlobalData.jQuery = True
            _GlobalData.FancyBox = True
            _GlobalData.FancyBoxSingleItemName = "interestnotification1"
        End If
        If Wishlist Then
            _GlobalData.jQuery = True
            _GlobalData.FancyBox = True
            _GlobalData.FancyBoxSingleItemName = "wishlist1"
        End If
        If HasAlternativeProducts Then
            _GlobalData.jQuery = True
            _GlobalData.jQueryHistory = True
        End If

        Dim oKlarna As New Payment.Klarna With {.IsMobile = _IsMobile, .LanguageId = _LanguageId}
        If oKlarna(True) Then
            _GlobalData.jQuery = True
            _GlobalData.FancyBox = True
            _GlobalData.FancyBoxSingleItemName = "linkKlarnaTerms"
        End If
        Dim oHandelsbanken As New Payment.Handelsbanken With {.IsMobile = _IsMobile, .LanguageId = _LanguageId}
        If oHandelsbanken(True) Then
            _GlobalData.jQuery = True
            _GlobalData.FancyBox = True
            _GlobalData.FancyBoxSingleItemName = "linkHandelsbankenTerms"
        End If
        ' The Klarna Checkout script is requested only when IsInUse reports the checkout as active
        ' for this language.
        Dim oKlarnaCheckout As New Payment.KlarnaCheckout With {.LanguageId = _LanguageId}
        If oKlarnaCheckout.IsInUse Then
            _GlobalData.KlarnaScript = True
        End If

        Dim c As New UserControl
        ' The control path comes from the numeric ProductShow setting. For example, 2 gives
        ' "~/UserControls/Webshop/Products/ShowProduct/Product2/Product2.ascx".
        c = CType(Me.LoadControl("~/UserControls/Webshop/Products/ShowProduct/Product" & CInt(_WebshopSettings.ProductShow) & "/Product" & CInt(_WebshopSettings.ProductShow) & ".ascx"), UserControl)
        ' Reflection sets this handler on the loaded control. Every Product*.ascx must expose a
        ' public settable property named ProductHandler, or GetProperty returns Nothing and this
        ' line throws.
        c.GetType().GetProperty("ProductHandler").SetValue(c, Me, Nothing)
        Return c
    End Function

    Public ReadOnly Property OthersHavePurchased As Control
        Get
            ' iStep records how far the getter got. The Catch puts it into the rethrown message.
            Dim iStep As Integer = 0
            Try
                ' A zero or negative OthersAlsoBought setting turns the list off and yields an
                ' empty Control.
                If _WebshopSettings.OthersAlsoBought > 0 Then
                    iStep = 10
                    Dim c As New Webshop.Controls.ProductLists
                    c.Type = Webshop.Controls.ProductLists.tType.Specific
                    c.LanguageId = _LanguageId
                    c.IsMobile = _IsMobile
                    ' List and Detailed layouts are shown as Box1 here. Every other category
                    ' layout is passed through unchanged.
                    c.ListType = If(ThisCategory.ListType = Webshop.Controls.ProductLists.tListType.List Or ThisCategory.ListType = Webshop.Controls.ProductLists.tListType.Detailed, Webshop.Controls.ProductLists.tListType.Box1, ThisCategory.ListType)
                    c.ButtonType = ThisCategory.ButtonType
                    c.ItemsPerSite = _WebshopSettings.OthersAlsoBought
                    c.AllowNavigation = False
                    iStep = 20
                    Dim o As New DataTypes.Webshop.Order.OrderDetail
                    Dim md1 = o.OrderDetailList.FindAll(Function(n) n.ProductId = _ProductId) 'same product
                    Dim md2 = o.OrderDetailList.FindAll(Function(n) n.ProductId <> _ProductId) 'other products
                    ' Order lines of this product are joined with lines of other products in the
                    ' same order, then summed per other product by Amount and ranked highest
                    ' first. Example: order 1 has product 7 with amount 2, and order 2 has product
                    ' 7 with amount 1 and product 9 with amount 5. That gives 9 (5) and then 7
                    ' (3).
                    Dim md3 = From ord In md1 Join prod In md2 On ord.OrderId Equals prod.OrderId
                              Group By prod.ProductId Into myX = Group, ps = Sum(prod.Amount)
                              Order By ps Descending
                    o = Nothing
                    iStep = 50
                    Dim lsProductIds As New List(Of Integer)
                    For Each row In md3
                        lsProductIds.Add(row.ProductId)
                    Next
                    iStep = 70
                    Dim oProducts As New DataTypes.Webshop.Product
                    ' The product table is fetched once for all ranked ids. The loop below then
                    ' looks rows up in it by id.
                    Dim dtProduct As DataTable = oProducts.ProductsDataTable(DataTypes.Webshop.Product.tListType.Products, True, 0, Nothing, 0, lsProductIds, 0, "", 0)
                    iStep = 100
                    Dim iCount As Integer
                    ' The ranked ids are consumed from the front until the list reaches
                    ' OthersAlsoBought. Ids with no row in the table, or whose product fails
                    ' IsAllowed, are skipped. This keeps the ranking order.
                    Do While lsProductIds.Count > 0 AndAlso c.ProductsList.Count < _WebshopSettings.OthersAlsoBought
                        iCount = dtProduct.Select("ProductId = " & lsProductIds.Item(0)).Count
                        If iCount > 0 Then
                            Dim p = New ProductHandler(dtProduct.Select("ProductId = " & lsProductIds.Item(0)).First)
                            p.LanguageId = _LanguageId
                            p.ProductId = lsProductIds.Item(0)
                            If p.IsAllowed Then
                                c.ProductsList.Add(New DataTypes.Webshop.Product(dtProduct.Select("ProductId = " & lsProductIds.Item(0)).First))
                            End If
                        End If
                        lsProductIds.RemoveAt(0)
                    Loop
                    iStep = 200

                    Dim ControlContainer = New Control 'Container for all contol

                    If c.ProductsList.Count > 0 Then
                        iStep = 300
                        ' A non-empty display setting overrides the list type chosen from the
                        ' category.
                        If _WebshopSettings.DisplaySettings_OthersHavePurchased.Length > 0 Then
                            iStep = 310
                            c.ListType = _WebshopSettings.DisplaySettings_OthersHavePurchased

                        End If

                        iStep = 400
                        Dim oTextsStandard As New DataTypes.TextsStandard
                        oTextsStandard.LanguageId = _LanguageId

                        ' The headline is standard text 95, then the product name, then standard
                        ' text 96 in lower case.
                        ControlContainer.Controls.Add(New Literal With {.Text = $"<div id=""divOthersHavePurchased_headline"">{oTextsStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.tText95)} {ThisText.Name} {LCase(oTextsStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.tText96))}</div>"})

                        ControlContainer.Controls.Add(c.GetControl)
                    End If
                    Return ControlContainer
                Else
                    Return New Control
                End If
            Catch ex As Exception
                Throw New Exception("Unable to set control (Handlers.Webshop.ProductHandler.OthersHavePurchased) [" & iStep & "] " & ex.Message, ex)
            End Try
        End Get
    End Property
    Public ReadOnly Property WeRecommend As Control
        Get
            Dim iStep As Integer = 0
            Try
                iStep = 10
                ' The getter goes on when either explicit recommendations are enabled and present,
                ' or random filling is enabled.
                If (_WebshopSettings.WeRecommend AndAlso ThisProduct.ProductRecommendation.Count > 0) Or _WebshopSettings.WeRecommendRandom Then
                    Dim c As New Webshop.Controls.ProductLists
                    c.LanguageId = _LanguageId
                    c.IsMobile = _IsMobile
                    c.Type = Webshop.Controls.ProductLists.tType.Specific
                    c.ListType = If(ThisCategory.ListType = Webshop.Controls.ProductLists.tListType.List Or ThisCategory.ListType = Webshop.Controls.ProductLists.tListType.Detailed, Webshop.Controls.ProductLists.tListType.Box1, ThisCategory.ListType)
                    c.ButtonType = ThisCategory.ButtonType
                    ' 999 is set so that paging does not cut the list, since navigation is off
                    ' too.
                    c.ItemsPerSite = 999
                    c.AllowNavigation = False
                    Dim oProducts As New DataTypes.Webshop.Product
                    iStep = 100
                    If _WebshopSettings.WeRecommend AndAlso ThisProduct.ProductRecommendation.Count > 0 Then
                        iStep = 110
                        Dim lsProductIds As New List(Of Integer)
                        For Each row In ThisProduct.ProductRecommendation
                            lsProductIds.Add(row.RecommendId)
                        Next
                        iStep = 120
                        Dim dtProduct As DataTable = oProducts.ProductsDataTable(DataTypes.Webshop.Product.tListType.Products, True, 0, Nothing, 0, lsProductIds, 0, "", 0)
                        iStep = 130
                        ' Recommended products are added in the order the table returns them. Only
                        ' products passing IsAllowed for the current language are added.
                        For Each row As DataRow In dtProduct.Rows
                            Dim p = New ProductHandler(row)
                            p.LanguageId = _LanguageId
                            If p.IsAllowed Then
                                c.ProductsList.Add(New DataTypes.Webshop.Product(row))
                            End If
                        Next
                        dtProduct = Nothing
                    End If
                    iStep = 200
                    ' Random filling is capped by ShowNews. Example: with ShowNews 4 and one
                    ' allowed recommendation, at most three more rows are added.
                    If _WebshopSettings.WeRecommendRandom AndAlso c.ProductsList.Count < _WebshopSettings.ShowNews Then
                        iStep = 210
                        For Each row As DataRow In oProducts.ProductsDataTable(DataTypes.Webshop.Product.tListType.Products, False, 0, Nothing, 0, Nothing, 0, "", 100).Rows
                            iStep = 220
                            ' The product being shown is never added to its own list.
                            If row("ProductId") <> _ProductId Then
                                Dim p = New ProductHandler(row)
                                p.LanguageId = _LanguageId
                                If p.IsAllowed Then
                                    c.ProductsList.Add(New DataTypes.Webshop.Product(row))
                                End If
                            End If
                            If c.ProductsList.Count >= _WebshopSettings.ShowNews Then
                                Exit For
                            End If
                        Next
                    End If
                    iStep = 300

                    Dim ControlContainer = New Control 'Container for all contol

                    If c.ProductsList.Count > 0 Then
                        iStep = 310
                        ' Only entries with FromCount 0 are considered here. When there are
                        ' several, the last one wins.
                        If _WebshopSettings.DisplaySettings_WeRecommend.Length > 0 AndAlso _WebshopSettings.DisplaySettings_WeRecommendList.Exists(Function(n) n.FromCount = 0) Then
                            iStep = 320

                            Dim typeId As String = _WebshopSettings.DisplaySettings_WeRecommendList.FindAll(Function(n) n.FromCount = 0).Last.TypeId 'WebshopSettings.tDisplaySettings_WeRecommend
                            ' TypeId is a string and is applied only when it is numeric. Otherwise
                            ' the list type from the category stays.
                            If typeId.Length > 0 AndAlso IsNumeric(typeId) Then
                                c.ListType = typeId
                            End If
                        End If

                        iStep = 400
                        Dim oTextsStandard As New DataTypes.TextsStandard
                        oTextsStandard.LanguageId = _LanguageId

                        ControlContainer.Controls.Add(New Literal With {.Text = $"<div id=""divWeRecommend_headline"">{oTextsStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.tText97)}</div>"})

                        ControlContainer.Controls.Add(c.GetControl)
                    End If
                    oProducts = Nothing
                    Return ControlContainer
                Else
                    Return New Control
                End If
            Catch ex As Exception
                Throw New Exception("Unable to set control (Handlers.Webshop.ProductHandler.WeRecommend) [" & iStep & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Saves a review with the given grade and text for the current product. It then redirects to
    ''' the URL that GetFullRawURL returns, which ends the current response.
    ''' </summary>
    Public Function SaveReview(Grade As Double, ReviewText As String) As Boolean
        Dim oReview As New DataTypes.Webshop.ProductReview
        oReview.ProductId = _ProductId
        oReview.Grade = Grade
        oReview.Review = ReviewText
        oReview.Save()
        System.Web.HttpContext.Current.Response.Redirect(Functions3DG.URL.GetFullRawURL(True, True))
    End Function
    ''' <summary>
    ''' Adds the current product to the wishlist and then redirects the same way as SaveReview.
    ''' </summary>
    Public Sub SaveWishlist()
        Dim oWishlist As New DataTypes.Webshop.MemberWishlist
        oWishlist.ProductId = _ProductId
        oWishlist.Add()
        System.Web.HttpContext.Current.Response.Redirect(Functions3DG.URL.GetFullRawURL(True, True))
    End Sub

    ''' <summary>
    ''' Reply always gets a text. It is the localized sent message on success, the send error when
    ''' sending fails, or the invalid-address error when MailFromAdress fails IsEmail. Exceptions
    ''' are rethrown with the iStep marker.
    ''' </summary>
    Public Function SendMail_AskUs(MailFromName As String, MailFromAdress As String, Message As String, ByRef Reply As String) As Boolean
        Dim iStep As Integer = 0
        Try
            iStep = 10
            Dim o As New Functions3DG.Mail.Sender
            Dim oErrorHandler As New ErrorHandler
            If o.IsEmail(MailFromAdress) Then

                Dim oText As New QuasaDex.DataTypes.TextsStandard
                oText.LanguageId = _LanguageId
                iStep = 30
                ' The body holds standard texts with the article number, product name, sender name
                ' and address, the message, and the client IP and server time, in that order.
                Dim strMailText As String = oText.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.tText22) & "<br />" &
                                        oText.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.tText8) & ": " & ArtNoAlways & "<br />" &
                                        oText.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.tText9) & ": " & Name & "<br />" &
                                        oText.Text(TextsStandardEnum.Standard.Mail, TextsStandardEnum.Webshop.None) & ": " & MailFromName & " " & MailFromAdress & "<br /><br /><hr /><br />" &
                                        Message & "<br /><br /><hr /><br />" &
                                        System.Web.HttpContext.Current.Request.UserHostAddress & "<br />" & Date.Now.ToString
                o.UseSystemAddress = False
                iStep = 50
                o.IsHTML = True
                o.Priority = System.Net.Mail.MailPriority.Normal
                o.FromName = MailFromName
                ' The shop address goes in as BCC and the visitor as Reply-To, so the shop can
                ' answer the visitor directly.
                o.AddAddress(_WebshopSettings.ShopMail, _WebshopSettings.ShopName, Functions3DG.Mail.Sender.tAddressType.BCC) 'Kopia til butik
                iStep = 70
                o.AddAddress(MailFromAdress, MailFromName, Functions3DG.Mail.Sender.tAddressType.ReplyTo)
                o.Subject = oText.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.tText21)
                iStep = 80
                ' The whole body, including the visitor's message, is passed through SafeHTML
                ' before sending.
                o.Message = Functions3DG.Security.SafeHTML(strMailText, True, False)
                Dim oMail As New Functions.Mail
                ' Header, CSS, footer, extras flag and SMTP account all come from Functions.Mail.
                o.AddHTML = oMail.HasMailextras : o.Header = oMail.MailHeader : o.CSS = oMail.MailCSS : o.Footer = oMail.MailFooter : o.SMTP_Account = oMail.MailSettings : oMail = Nothing
                'Send Confirmation Mail
                If o.SendMail Then
                    Reply = oText.Text(TextsStandardEnum.Standard.MailSent, TextsStandardEnum.Webshop.None)
                    Return True
                Else
                    Reply = oErrorHandler.MailSendError

                    Return False
                End If
            End If

            ' This line is reached only when the address is invalid, because both branches above
            ' return.
            Reply = oErrorHandler.MailInvalid(MailFromAdress)
            Return False
        Catch ex As Exception
            Throw New Exception("Unable to send mail AskUs (Handlers.Webshop.ProductHandler.SendMail_AskUs) [" & iStep & "] " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Works like SendMail_AskUs, but the body gives a phone number instead of a free message and
    ''' uses different standard texts for the heading and subject.
    ''' </summary>
    Public Function SendMail_InterestNotification(MailFromName As String, MailFromAdress As String, MailFromTel As String, ByRef Reply As String) As Boolean
        Dim iStep As Integer = 0
        Try
            iStep = 10
            Dim o As New Functions3DG.Mail.Sender
            Dim oErrorHandler As New ErrorHandler
            If o.IsEmail(MailFromAdress) Then
                Dim oText As New DataTypes.TextsStandard
                oText.LanguageId = _LanguageId
                iStep = 20

                Dim strMailText As String = oText.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.tText35) & " " & Name & "<br />" &
                            oText.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.tText8) & ": " & ArtNoAlways & "<br />" &
                            oText.Text(TextsStandardEnum.Standard.Mail, TextsStandardEnum.Webshop.None) & ": " & MailFromName & " " & MailFromAdress & " " & MailFromTel & " <br /><br /><hr /><br />" &
                            System.Web.HttpContext.Current.Request.UserHostAddress & "<br />" & Date.Now.ToString
                iStep = 30
                o.UseSystemAddress = False
                o.IsHTML = True
                o.Priority = System.Net.Mail.MailPriority.Normal
                o.FromName = MailFromName
                o.AddAddress(_WebshopSettings.ShopMail, _WebshopSettings.ShopName, Functions3DG.Mail.Sender.tAddressType.BCC) 'Kopia til butik
                iStep = 70
                o.AddAddress(MailFromAdress, MailFromName, Functions3DG.Mail.Sender.tAddressType.ReplyTo)
                o.Subject = oText.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.tText31)
                iStep = 80
                o.Message = Functions3DG.Security.SafeHTML(strMailText, True, False)
                Dim oMail As New Functions.Mail
                o.AddHTML = oMail.HasMailextras : o.Header = oMail.MailHeader : o.CSS = oMail.MailCSS : o.Footer = oMail.MailFooter : o.SMTP_Account = oMail.MailSettings : oMail = Nothing
                'Send Confirmation Mail
                If o.SendMail Then
                    Reply = oText.Text(TextsStandardEnum.Standard.MailSent, TextsStandardEnum.Webshop.None)
                    Return True
                Else
                    Reply = oErrorHandler.MailSendError
                    Return False
                End If
            End If

            ' This line is reached only when IsEmail rejects MailFromAdress.
            Reply = oErrorHandler.MailInvalid(MailFromAdress)
            Return False
        Catch ex As Exception
            Throw New Exception("Unable to send mail InterestNotification (Handlers.Webshop.ProductHandler.SendMail_InterestNotification) [" & iStep & "] " & ex.Message, ex)
        End Try
    End Function

End Class
End Namespace
