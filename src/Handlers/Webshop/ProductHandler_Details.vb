' Read-only properties on the product page that turn the loaded product, its category and the
' webshop settings into display values and purchase rules: short and tabbed descriptions, the link
' URL, availability markup, retail-package checks, purchase eligibility, minimum order, unit,
' extra fields, and shipping data such as freight, weight and volume. Most properties choose
' between the main product's data (ThisMainProduct, ThisMainProductText) and the product's own
' data (ThisProduct, ThisText), depending on IsAlternativeProduct. Several also check
' _WebshopSettings and whether the visitor is a logged-in reseller, tested through the
' LoginHandler default property. Url and Unit keep their result in _URL and _Unit, so only the
' first non-empty result is computed. The product and category fields must be loaded before any of
' these properties are read.
Imports Functions3DG
Imports QuasaDex.DataTypes
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports QuasaDex.DataTypes.Webshop
Imports QuasaDex.DataTypes.Webshop.Product
Imports QuasaDex.DataTypes.Webshop.Product.ProductTabs
Imports QuasaDex.DataTypes.SiteFunctions
Imports QuasaDex.DataTypes.Office
Imports QuasaDex.Handlers.Exchange
Imports AjaxControlToolkit

Namespace Handlers.Webshop
  Partial Public Class ProductHandler
    Inherits System.Web.UI.Page

#Region " Public Properties "


    ''' <summary>  Short description</summary>
    Public ReadOnly Property DescriptionShort
      Get
        ' ErrLoc records the last step reached, so the error label shows where the failure
        ' happened. For example, a failure inside the loop reports [30].
        Dim ErrLoc As Integer = 0
        Try
          ErrLoc = 10
          Dim TextHandlers As New TextHandler With {.IsMobile = _IsMobile, .GlobalData = _GlobalData}

          Dim LiteralDescription As New Literal With {.Text = ""}
          ErrLoc = 20
          ' The TextHandler default property is called with True here, unlike Description, which
          ' passes False. Only controls whose exact type is Literal add to the text. Other
          ' controls, including subclasses of Literal, are dropped.
          For Each C As Control In TextHandlers(If(IsAlternativeProduct, ThisMainProductText.Description, ThisText.Description), True).Controls
            ErrLoc = 30
            If C.GetType Is LiteralDescription.GetType Then LiteralDescription.Text &= DirectCast(C, Literal).Text
          Next
          ErrLoc = 40
          ' Cuts the merged text to the 150 limit, using the helper's own shortening rules.
          LiteralDescription.Text = Functions3DG.Conversion.ShortenText(LiteralDescription.Text, 150)
          ErrLoc = 50
          ' Inside a VB property Get, assigning to the property name sets the value returned at
          ' End Get.
          DescriptionShort = LiteralDescription

        Catch Ex As Exception
          ' On any exception the page still renders and shows a Label with CSS class "obs"
          ' instead. This works because the property has no As clause and so returns Object.
          DescriptionShort = New Label With {.CssClass = "obs", .Text = "Unable to shorten description (Handlers.Webshop.ProductHandler.DescriptionShort) [" & ErrLoc & "] " & Ex.Message}
        End Try

      End Get
    End Property

    ''' <summary> Product description </summary>
    Private ReadOnly Property Description As Object
      Get
        Dim TextHandlers As New TextHandler With {.IsMobile = _IsMobile, .GlobalData = _GlobalData}
        ' LiteralDescription is kept as Object because it is either added to the first tab or
        ' returned as it is.
        Dim LiteralDescription As Object = TextHandlers(If(IsAlternativeProduct, ThisMainProductText.Description, ThisText.Description), False)
        Dim ProductTabs As New DataTypes.Webshop.Product.ProductTabs

        ' Tabs are used only when at least one tab exists for the current language and is linked
        ' to all products, to this category or to this product. The ThisCategory check must stay
        ' first, because the lambdas read ThisCategory.CategoryId.
        If ThisCategory IsNot Nothing AndAlso ThisProduct IsNot Nothing _
            AndAlso ProductTabs.TabsList.Exists(Function(N) N.LanguageId = _LanguageId AndAlso (N.ConnectionList.Exists(Function(C) C.Type = ConnectionType.All) OrElse N.ConnectionList.Exists(Function(C) C.Type = ConnectionType.Category AndAlso C.Id = ThisCategory.CategoryId) OrElse N.ConnectionList.Exists(Function(C) C.Type = ConnectionType.Product AndAlso C.Id = _ProductId))) Then

          Dim TextStandard As New TextsStandard With {.LanguageId = _LanguageId}
          ' The first tab always holds the main description and takes its header from standard
          ' text 318.
          Dim Tab0 As New TabPanel With {.HeaderText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text318)}

          Tab0.Controls.Add(LiteralDescription)
          ' Injects a jQuery ready handler that scrolls the window to the top, so the page needs
          ' jQuery to be loaded.
          Tab0.Controls.Add(New Literal With {.Text = "<script>$(document).ready(function(){window.scrollTo(0,0);});</script>"})

          Dim Container As New TabContainer

          Container.Tabs.Add(Tab0)

          ' This predicate must stay the same as the Exists test above. Otherwise the container
          ' could be built with only the description tab. Extra tabs follow the order of TabsList.
          For Each P As DataTypes.Webshop.Product.ProductTabs In ProductTabs.TabsList.FindAll(Function(N) N.LanguageId = _LanguageId AndAlso (N.ConnectionList.Exists(Function(C) C.Type = ConnectionType.All) OrElse N.ConnectionList.Exists(Function(C) C.Type = ConnectionType.Category AndAlso C.Id = ThisCategory.CategoryId) OrElse N.ConnectionList.Exists(Function(C) C.Type = ConnectionType.Product AndAlso C.Id = _ProductId)))
            Dim T As New TabPanel With {.HeaderText = P.Subject}
            ' Each tab body goes through the same TextHandler, with False, as the main
            ' description.
            T.Controls.Add(TextHandlers(P.Description, False)) : Container.Tabs.Add(T)
          Next : TextStandard = Nothing : TextHandlers = Nothing

          Return Container

        Else : TextHandlers = Nothing : Return LiteralDescription
        End If

      End Get

    End Property


    ''' <summary>
    ''' Url for linking
    ''' </summary>
    Public ReadOnly Property Url As String
      Get
        ' An empty _URL means the value has not been built yet. After the first build the cached
        ' value is returned.
        If _URL.Length = 0 Then

          _URL = If(IsAlternativeProduct, ThisMainProductText.Url(IsMobile), ThisText.Url(IsMobile))
          ' Removes every "~" character, so an application-relative path such as "~/shop/item"
          ' becomes "/shop/item".
          _URL = _URL.Replace("~", "")
          ' Adds a dot, the primary extension and, for alternative products, a fragment with the
          ' product id. For example, "/shop/item" with id 42 becomes "/shop/item.<extension>#/42".
          _URL &= String.Format(".{0}{1}", AppInfo.TopLevelExtensionPrimary, If(IsAlternativeProduct, String.Format("#/{0}", _ProductId), ""))

        End If

        Return _URL

      End Get
    End Property

    ''' <summary>
    ''' Availability status (Image and Text)
    ''' </summary>
    Public ReadOnly Property Availability As Literal
      Get
        ' Settings are compared by enum order, so any value above DoNotShow counts as showing
        ' availability.
        If _WebshopSettings.AvailabilityShow > DataTypes.Webshop.Settings.tAvailabilityShow.DoNotShow Then
          ' Uses the display type chosen in the settings and leaves the override off.
          Return AvailabilityOverride(_WebshopSettings.AvailabilityType)
        Else : Return New Literal With {.Text = ""}
        End If

      End Get
    End Property

    ''' <summary> Availability status (Image and Text) for the given type of availability </summary>
    ''' <param name="AvailabilityType">Type of availability to show</param>
    ''' <param name="OverrideAvailabilityShow">Show the availability even when it is turned off in the settings</param>
    Public ReadOnly Property AvailabilityOverride(AvailabilityType As DataTypes.Webshop.Settings.tAvailabilityType, Optional OverrideAvailabilityShow As Boolean = False) As Literal
      Get
        Dim LiteralAvailability As New Literal With {.Text = ""}
        Dim TextStandard As New TextsStandard With {.LanguageId = _LanguageId}

        ' OverrideAvailabilityShow lets callers render availability even when the settings hide
        ' it.
        If OverrideAvailabilityShow OrElse _WebshopSettings.AvailabilityShow > DataTypes.Webshop.Settings.tAvailabilityShow.DoNotShow Then

          ' This changes ThisProduct.StockStatus itself, and later reads see the change. If stock
          ' is above 0 while the product is OutOfStock, or the main product is
          ' OutOfStockUntilFurtherNotice or Expired, the status is reset to None, so the stock
          ' count is shown instead.
          If (ThisProduct.StockStatus = eStockStatus.OutOfStock Or ThisMainProduct.StockStatus = eStockStatus.OutOfStockUntilFurtherNotice Or ThisMainProduct.StockStatus = eStockStatus.Expired) AndAlso ThisProduct.Stock > 0 Then ThisProduct.StockStatus = eStockStatus.None

          Select Case AvailabilityType
            Case DataTypes.Webshop.Settings.tAvailabilityType.Text
              Dim StatusText As String = ""

              ' Any status not listed leaves StatusText empty. An empty span is still written
              ' below.
              Select Case ThisProduct.StockStatus
                Case eStockStatus.None
                  ' For None with stock 5 and unit "pcs", the output is three spans: "5", " pcs"
                  ' and the lower-cased text 67. With stock 0, nothing is shown.
                  If ThisProduct.Stock < 1 Then
                    StatusText = ""
                  Else : StatusText = "<span class=""StockCount"">" & ThisProduct.Stock & "</span><span class=""StockUnit""> " & ThisProduct.Unit & "</span><span class=""StockText""> " & LCase(TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text67) & "</span>")
                  End If
                Case eStockStatus.OutOfStock : StatusText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text68)
                Case eStockStatus.OutOfStockUntilFurtherNotice : StatusText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text330)
                Case eStockStatus.OrderProduct : StatusText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text69)
                Case eStockStatus.DeliveryOneToThreeDays : StatusText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text70)
                Case eStockStatus.DeliveryTwoToFourDays : StatusText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text71)
                Case eStockStatus.DeliverySevenDays : StatusText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text72)
                Case eStockStatus.AdvanceBooking : StatusText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text73)
                Case eStockStatus.Expired : StatusText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text74)
              End Select

              ' The span is always added, even when StatusText is empty.
              LiteralAvailability.Text &= "<span class=""ShopStatusText"">" & StatusText & "</span>"

            Case DataTypes.Webshop.Settings.tAvailabilityType.Images
              ' Status images live under the base folder and the shop-status folder. The file name
              ' is added per status below.
              Dim ImagePath As String = "/" & Files.BaseFolderName & "/" & Files.ShopStatus & "/"
              Dim ImageText As String = ""

              ' Unlike text mode, None with no stock shows the out-of-stock image and text. A
              ' status not listed leaves ImagePath pointing at the folder only.
              Select Case ThisProduct.StockStatus
                Case eStockStatus.None
                  If ThisProduct.Stock < 1 Then
                    ImageText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text68)
                    ImagePath &= "OutOfStock.png"
                  Else
                    ImageText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text67)
                    ImagePath &= "InStock.png"
                  End If
                Case eStockStatus.OutOfStock
                  ImageText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text68)
                  ImagePath &= "OutOfStock.png"
                Case eStockStatus.OutOfStockUntilFurtherNotice
                  ImageText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text330)
                  ImagePath &= "OutOfStockUntilFurtherNotice.png"
                Case eStockStatus.OrderProduct
                  ImageText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text69)
                  ImagePath &= "OrderItem.png"
                Case eStockStatus.DeliveryOneToThreeDays
                  ImageText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text70)
                  ImagePath &= "DeliveryIn1-3Days.png"
                Case eStockStatus.DeliveryTwoToFourDays
                  ImageText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text71)
                  ImagePath &= "DeliveryIn2-4Days.png"
                Case eStockStatus.DeliverySevenDays
                  ImageText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text72)
                  ImagePath &= "DeliveryIn1Week.png"
                Case eStockStatus.AdvanceBooking
                  ImageText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text73)
                  ImagePath &= "AdvanceBooking.png"
                Case eStockStatus.Expired
                  ImageText = TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text74)
                  ImagePath &= "Discontinued.png"
              End Select

              ' Writes the label text 98, then the image, with the status text used as both alt
              ' and title.
              LiteralAvailability.Text &= "<span class=""ShopStatusText"">" & TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text98) & "</span> <img class=""ShopStatusImage"" style=""border-width:0px;"" alt=""" & ImageText & """ title=""" & ImageText & """ src=""" & ImagePath & """ />"
          End Select

          ' A back-in-stock date in the future is added in both display modes. ToShortDateString
          ' formats it with the current culture.
          If ThisProduct.BackInStock > Now Then
            LiteralAvailability.Text &= " <span class=""productSubheader"">" & TextStandard.Text(TextsStandardEnum.Standard.None, TextsStandardEnum.Webshop.Text217) & "</span> <span class=""BackInStockText"">" & ThisProduct.BackInStock.ToShortDateString & "</span>"
          End If

        End If

        Return LiteralAvailability

      End Get
    End Property

    ''' <summary> Controls whether the Availability (stock status) should be shown for product</summary>
    Public ReadOnly Property AvailabilityShow As Boolean
      Get
        ' Uses the same threshold as Availability: anything above DoNotShow is true.
        If _WebshopSettings.AvailabilityShow > DataTypes.Webshop.Settings.tAvailabilityShow.DoNotShow Then Return True Else Return False
      End Get
    End Property

    ''' <summary> Size of the Retailpackage. </summary>
    Public ReadOnly Property SizeRetailPackage As Integer
      Get
        ' Alternative products take their package size from the main product.
        If Not IsAlternativeProduct Then
          Return ThisProduct.SizeRetailPackage
        Else : Return ThisMainProduct.SizeRetailPackage
        End If
      End Get
    End Property

    ''' <summary> Controls whether the Size of the Retailpackage should be shown for product</summary>
    Public ReadOnly Property ShowSizeRetailPackage As Boolean
      Get
        ' All three conditions must hold: the function is allowed in settings, the product's own
        ' package size is above 1, and the visitor is a logged-in reseller.
        If _WebshopSettings.IsFunctionAllowed(tFunction.SizeRetailPackage) AndAlso ThisProduct.SizeRetailPackage > 1 AndAlso (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller) Then
          Return True
        Else : Return False
        End If
      End Get
    End Property

    ''' <summary> Checks whether the amount fits the size of the Retailpackage </summary>
    Protected Friend ReadOnly Property SizeRetailPackageOk(Amount As Integer) As Boolean
      Get

        ' A package size of 0 or 1 accepts any amount.
        If SizeRetailPackage < 2 Then Return True
        ' When availability is exactly Show, ordering the whole remaining stock is accepted even
        ' if it is not a multiple of the package size.
        If _WebshopSettings.AvailabilityShow = DataTypes.Webshop.Settings.tAvailabilityShow.Show AndAlso Amount = ThisProduct.Stock Then Return True
        ' This is floating-point division compared with its rounded value. Amount 10 with size 5
        ' gives 2 and passes. Amount 12 gives 2.4 against 2 and fails.
        If Amount / SizeRetailPackage <> CInt(Math.Round(Amount / SizeRetailPackage, 0)) Then Return False
        Return True

      End Get
    End Property


    ''' <summary> Controls if the product is new or not </summary>
    Public ReadOnly Property ProductNew As Boolean
      Get
        ' A product counts as new if it is flagged new itself or any of its focus entries is.
        If Not ThisProduct.NewProduct AndAlso Not ThisProduct.ProductsInFocus.Exists(Function(N) N.NewProduct) Then Return False Else Return True
      End Get
    End Property

    ''' <summary> Controls if the product is on offer or on not </summary>
    Public ReadOnly Property ProductOffer As Boolean
      Get
        ' Alternative products take the offer flag from the main product and its focus entries.
        If IsAlternativeProduct Then
          If Not ThisMainProduct.Offer AndAlso Not ThisMainProduct.ProductsInFocus.Exists(Function(N) N.Offer) Then Return False Else Return True
        Else : If Not ThisProduct.Offer AndAlso Not ThisProduct.ProductsInFocus.Exists(Function(N) N.Offer) Then Return False Else Return True
        End If
      End Get
    End Property

    ''' <summary> Controls whether product is available or not for sale </summary>
    ''' <param name="Amount">Amount to check for</param>
    Public ReadOnly Property AvailableForPurchase(Optional ByVal Amount As Integer = 1) As Boolean
      Get
        ' Any single condition blocks purchase, and the null checks come first so the later
        ' conditions can read the product and category. Amount only matters in the stock test. For
        ' example, with Show, stock 3, Amount 5 and status None, the result is False.
        ' AdvanceBooking and OrderProduct are exempt from that test. A zero standard-VAT price
        ' also blocks purchase.
        If ThisProduct Is Nothing OrElse ThisCategory Is Nothing _
            OrElse Not ShowPrice OrElse Price(True, tVAT.Standard) = 0 _
            OrElse (HasAlternativeProducts AndAlso Not AlternativeData.AllowPurchaseMain) _
            OrElse _WebshopSettings.OnlyShowProducts = DataTypes.Webshop.Settings.tOnlyShowProducts.YesShowPrice _
            OrElse (_WebshopSettings.AvailabilityShow = DataTypes.Webshop.Settings.tAvailabilityShow.Show And ThisProduct.Stock < Amount And Not ThisProduct.StockStatus = eStockStatus.AdvanceBooking And Not ThisProduct.StockStatus = eStockStatus.OrderProduct) _
            OrElse ThisCategory.TypeID = Category.tTypeID.OnlyShow _
            OrElse (ThisCategory.TypeID = Category.tTypeID.OnlyShowForNonResellers AndAlso Not (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller)) Then
          Return False
        Else : Return True
        End If

      End Get

    End Property

    ''' <summary> Controls whether a product should only be shown on webshop </summary>
    Public ReadOnly Property OnlyShow As Boolean
      Get
        ' Returns False when the product or category is missing. A zero price only forces
        ' only-show if the discount is below 100%, so a fully discounted product can still be
        ' sold. In OnlyShowForNonResellers categories, the result is true for everyone except
        ' logged-in resellers.
        If ThisProduct Is Nothing OrElse ThisCategory Is Nothing Then Return False _
            Else If Not ShowPrice OrElse (Price(True) = 0 AndAlso DiscountPercentNumeric < 100) _
            OrElse _WebshopSettings.OnlyShowProducts = DataTypes.Webshop.Settings.tOnlyShowProducts.YesShowPrice _
            OrElse ThisCategory.TypeID = Category.tTypeID.OnlyShow Then Return True _
            Else If ThisCategory.TypeID = Category.tTypeID.OnlyShowForNonResellers Then Return Not (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller) _
            Else Return False

      End Get
    End Property

    ''' <summary> Minimum order value, returns 1 if nothing is specified </summary>
    Public ReadOnly Property MinOrder As Integer
      Get
        ' MinReseller stays 0 for visitors who are not resellers, so only the normal minimum
        ' applies to them.
        Dim Min As Integer = 0, MinReseller As Integer = 0
        If (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller) Then MinReseller = If(IsAlternativeProduct, If(ThisMainProduct.MinOrderReseller < 1, 1, ThisMainProduct.MinOrderReseller), If(ThisProduct.MinOrderReseller < 1, 1, ThisProduct.MinOrderReseller))
        ' A minimum below 1 is raised to 1.
        Min = If(IsAlternativeProduct, If(ThisMainProduct.MinOrder < 1, 1, ThisMainProduct.MinOrder), If(ThisProduct.MinOrder < 1, 1, ThisProduct.MinOrder))
        ' The larger value wins. With MinOrder 0 and MinOrderReseller 6, a reseller gets 6 and any
        ' other visitor gets 1.
        Return If(Min >= MinReseller, Min, MinReseller)

      End Get
    End Property

    ''' <summary> Unit for selected products or category </summary>
    Public ReadOnly Property Unit As String
      Get
        ' Cached in _Unit. If the product has no unit, the standard unit of its main category is
        ' used.
        If _Unit.Length = 0 Then

          _Unit = If(IsAlternativeProduct, ThisMainProduct.Unit, ThisProduct.Unit) : If _Unit.Length = 0 Then _Unit = If(IsAlternativeProduct, ThisMainProduct.MainCategory.CategoryData.StandardUnit, ThisProduct.MainCategory.CategoryData.StandardUnit)

        End If

        Return _Unit

      End Get
    End Property

    ''' <summary> Returns the the Extrafields Control</summary>
    Public ReadOnly Property ExtraFieldsControl As Control
      Get
        ' A plain Control renders only its children, so the extra-field divs appear without a
        ' wrapper element.
        Dim Control As New Control

        ' Loads the category list and uses the category the product marks as MainCategory. The
        ' product must have such a category in the list. Only extra fields flagged OkToShow are
        ' considered.
        For Each ExtraField As Category.Extrafields In (New Category().Categories.Find(Function(N) N.CategoryId = ThisProduct.ProductCategories.Find(Function(C) C.MainCategory).CategoryId).ExtrafieldsList.FindAll(Function(N) N.OkToShow))
          ' A field is rendered only if it has a non-empty title in the current language and the
          ' product has a value for it.
          If ExtraField.ExtrafieldsTextList.Exists(Function(N) N.LanguageId = _LanguageId And N.Text.Length > 0) AndAlso ThisProduct.ExtrafieldsList.Exists(Function(N) N.ExtrafieldsId = ExtraField.ExtrafieldsId) Then
            Dim ExtrafieldDiv As New HtmlGenericControl("div")
            ' The id is part of the class, for example piExtrafield7, so each field can be styled
            ' separately.
            ExtrafieldDiv.Attributes.Add("class", $"ProductInfo piExtrafield piExtrafield{ExtraField.ExtrafieldsId}")
            Dim ExtraFieldHeader As New HtmlGenericControl("div")
            ExtraFieldHeader.Attributes.Add("class", "productSubheader")

            ' The header uses the first text entry found for the current language.
            ExtraFieldHeader.Controls.Add(New Label With {.Text = ExtraField.ExtrafieldsTextList.Find(Function(N) N.LanguageId = _LanguageId).Text})
            ExtrafieldDiv.Controls.Add(ExtraFieldHeader)
            ' The value comes from ExtraFieldsText, which gives an empty string when the product
            ' has no value.
            ExtrafieldDiv.Controls.Add(New Label With {.Text = ExtraFieldsText(ExtraField.ExtrafieldsId)})
            Control.Controls.Add(ExtrafieldDiv)

          End If
        Next

        Return Control

      End Get
    End Property

    ''' <summary> Text of an extrafield for the product </summary>
    ''' <param name="ExtrafieldsId">Extrafield id</param>
    Public ReadOnly Property ExtraFieldsText(ExtrafieldsId As Integer) As String
      Get
        ' Returns an empty string when the product has no entry for the id.
        Return If(ThisProduct.ExtrafieldsList.Exists(Function(N) N.ExtrafieldsId = ExtrafieldsId), ThisProduct.ExtrafieldsList.Find(Function(N) N.ExtrafieldsId = ExtrafieldsId).Text, "")

      End Get
    End Property


    ''' <summary> Manufacturer for a product </summary>
    Public ReadOnly Property Manufacturer As String
      Get
        ' Always read from ThisProduct, even for alternative products.
        Return ThisProduct.Manufacturer

      End Get
    End Property

    ''' <summary> Mailextra for a product </summary>
    Protected Friend ReadOnly Property MailExtra As String
      Get
        ' Alternative products use the main product's mail extra.
        Return If(IsAlternativeProduct, ThisMainProduct.MailExtra, ThisProduct.MailExtra)

      End Get
    End Property

    ''' <summary> Freight for a product </summary>
    Protected Friend ReadOnly Property Freight As Double
      Get
        ' Alternative products use the main product's freight.
        Return If(IsAlternativeProduct, ThisMainProduct.Freight, ThisProduct.Freight)

      End Get
    End Property

    ''' <summary> Weight in grams </summary>
    Protected Friend ReadOnly Property Weight As Integer
      Get
        ' For alternative products, the main product's weight is used only when AlternativeData
        ' marks weight as taken from the main product.
        Return If(IsAlternativeProduct AndAlso AlternativeData.DataFromMain(DataTypes.Webshop.Product.AlternativeProducts.tDataFromMainType.Weight), ThisMainProduct.Weight, ThisProduct.Weight)

      End Get
    End Property

    ''' <summary>
    ''' Alternative products always use the main product's volume.
    ''' </summary>
    Protected Friend ReadOnly Property Volume As Double
      Get
        Return If(IsAlternativeProduct, ThisMainProduct.Volume, ThisProduct.Volume)

      End Get
    End Property

    ''' <summary>
    ''' Alternative products always take the bulky flag from the main product.
    ''' </summary>
    Protected Friend ReadOnly Property Bulky As Boolean
      Get
        Return If(IsAlternativeProduct, ThisMainProduct.Bulky, ThisProduct.Bulky)

      End Get
    End Property

    ''' <summary> Checks if the product has attributes to show </summary>
    Public ReadOnly Property HasAttributes As Boolean
      Get
        ' Only attributes in the current language count.
        Return (ThisProduct.ProductAttributes.Exists(Function(N) N.LanguageId = _LanguageId))

      End Get

    End Property

    ''' <summary> Checks if attribute is required for category </summary>
    Public ReadOnly Property AttributeRequired As Boolean
      Get
        ' True when any attribute in the current language is marked Required.
        Return (ThisProduct.ProductAttributes.Exists(Function(N) N.LanguageId = _LanguageId And N.Required))

      End Get

    End Property

#End Region

  End Class
End Namespace
