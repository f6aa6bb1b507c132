' Calculates and renders the prices of one webshop product. It loads the product, its main product
' and its category lazily and caches each in a field. PriceActual combines the product price,
' quantity tiers and attribute surcharges into a total for an order amount. The currency
' properties and PriceControl turn those prices into text and HTML, including VAT variants, a tier
' table and instalment offers from Klarna, Handelsbanken and Klarna Checkout. Set ProductId, or
' pass a row or Product to a constructor, and set LanguageId before reading any price or text,
' because the lookups key on those fields.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QuasaDex.DataTypes
Imports Functions3DG.WebFunctions
Imports QuasaDex.DataTypes.Webshop
Imports QuasaDex.Handlers.Webshop.Payment
Imports Functions3DG

Namespace Handlers.Webshop
#Region "Product Handler"
    <System.Serializable()> Partial Public Class ProductHandler
        Inherits System.Web.UI.Page

        ' Data
        Dim _WebshopSettings As New QuasaDex.DataTypes.Webshop.Settings(True)
        Dim tSettings As New QuasaDex.DataTypes.Settings(True)
        ''' <summary>
        ''' Starts as an empty Category rather than Nothing, so ThisCategory treats a CategoryId of
        ''' 0 as "not loaded yet" as well as Nothing.
        ''' </summary>
        Private _ThisCategory As New Category
        ''' <summary>
        ''' Nothing means not loaded; ThisProduct fills it from the database on first use unless a
        ''' constructor already supplied it.
        ''' </summary>
        Private _ThisProduct As Product = Nothing
        Private _ThisMainProduct As Product = Nothing
        ''' <summary>
        ''' Key for loading ThisProduct and for selecting alternatives by ParentProduct and
        ''' MainProductId in PriceWithCurrencySign.
        ''' </summary>
        Private _ProductId As Integer
        Private _Filter As String
        Private _Sort As String
        ''' <summary>
        ''' Selects the ProductText entry and the TextsStandard language; it stays 0 unless the
        ''' LanguageId property is set.
        ''' </summary>
        Private _LanguageId As Integer
        Private _ProductDescription As New Control

        ''' <summary>
        ''' When this constructor is used, ProductId must be set before any price or text member
        ''' runs, because ThisProduct loads by _ProductId.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' ProductId is copied from the built product so that later lookups by id, such as the
        ''' alternative filter, match the row passed in.
        ''' </summary>
        Public Sub New(ByVal objRow As DataRow)
            _ThisProduct = New Product(objRow)
            _ProductId = _ThisProduct.ProductId
        End Sub

        ''' <summary>
        ''' Wraps an existing Product without a database load; PriceWithCurrencySign uses this to
        ''' price the cheapest alternative.
        ''' </summary>
        Public Sub New(ByVal tProduct As Product)
            _ThisProduct = tProduct
            _ProductId = _ThisProduct.ProductId
        End Sub

        ''' <summary>
        ''' Resolves the category from the product's MainCategory id against the full Categories
        ''' list. If Find returns Nothing, the next call searches again because the Nothing check
        ''' fires.
        ''' </summary>
        Private Function ThisCategory() As Category
            If _ThisCategory Is Nothing OrElse _ThisCategory.CategoryId = 0 Then
                ' Copying the id to a local keeps the Find lambda from calling ThisProduct again
                ' for every category compared.
                Dim tMainCategoryId = ThisProduct.MainCategory.CategoryId
                _ThisCategory = (New Category).Categories.Find(Function(cat) cat.CategoryId = tMainCategoryId)
            End If
            Return _ThisCategory
        End Function

        ''' <summary>
        ''' On first call, queries the product table filtered by _ProductId and takes the first row.
        ''' If no row matches, Rows(0) throws, so an unknown id fails here rather than returning
        ''' Nothing.
        ''' </summary>
        Private Function ThisProduct() As Product
            If _ThisProduct Is Nothing Then
                _ThisProduct = New Product

                With _ThisProduct
                    .setFromDatarow(.ProductsDataTable(Product.tListType.Products, True, , , _ProductId).Rows(0))
                End With
            End If

            Return _ThisProduct
        End Function

        ''' <summary>
        ''' For an alternative product, loads the product named by AlternativeData.MainProductId.
        ''' Otherwise it returns the same instance as ThisProduct, so both caches share one object.
        ''' </summary>
        Protected Friend Function ThisMainProduct() As Product
            If _ThisMainProduct Is Nothing Then
                If IsAlternativeProduct Then
                    _ThisMainProduct = New Product

                    With _ThisMainProduct
                        .setFromDatarow(.ProductsDataTable(Product.tListType.Products, True, , , AlternativeData.MainProductId).Rows(0))
                    End With
                Else
                    _ThisMainProduct = ThisProduct()
                End If
            End If

            Return _ThisMainProduct
        End Function

        ''' <summary>
        ''' Find returns Nothing when the product has no text for _LanguageId, so callers get
        ''' Nothing rather than a fallback language.
        ''' </summary>
        Private Function ThisText() As ProductText
            Return ThisProduct.ProductTexts.Find(Function(n) n.Language = _LanguageId)
        End Function

        ''' <summary>
        ''' Same lookup as ThisText but on the main product, so an alternative shows its parent's
        ''' texts.
        ''' </summary>
        Private Function ThisMainProductText() As ProductText
            Return ThisMainProduct.ProductTexts.Find(Function(n) n.Language = _LanguageId)
        End Function
#Region "Properties"
        Public Property ProductId As Integer
            Get
                Return _ProductId
            End Get
            Set(value As Integer)
                _ProductId = value
            End Set
        End Property
        Public Property Filter As String
            Get
                Return _Filter
            End Get
            Set(value As String)
                _Filter = value
            End Set
        End Property
        Public Property Sort As String
            Get
                Return _Sort
            End Get
            Set(value As String)
                _Sort = value
            End Set
        End Property
        Public Property LanguageId As Integer
            Get
                Return _LanguageId
            End Get
            Set(value As Integer)
                _LanguageId = value
            End Set
        End Property
        Public ReadOnly Property ProductDescription As Control
            Get
                Return _ProductDescription
            End Get
        End Property
        Public Property GlobalData() As GlobalData
            Get
                Return _GlobalData
            End Get
            Set(Value As GlobalData)
                _GlobalData = Value
            End Set
        End Property
        Public Property IsMobile() As Boolean
            Get
                Return _IsMobile
            End Get
            Set(value As Boolean)
                _IsMobile = value
            End Set
        End Property
        Public Property Extradiv7 As Control
            Get
                Return _Extradiv7
            End Get
            Set(value As Control)
                _Extradiv7 = value
            End Set
        End Property
        ''' <summary>
        ''' Auto-property with a default of 0 when no country has been set.
        ''' </summary>
        Public Property CountryId As Integer = 0
#End Region

#Region "Data"
        Private _GlobalData As GlobalData
        Private _IsMobile As Boolean = False
        Private _Extradiv7 As New Control

        Private _CountrySpecificVAT As Integer = -1
        Private _ShareControl As Control = Nothing
        Private _URL As String = ""
        Private _Unit As String = ""
        Private _AttributeJavascript As String
        Private _AlternativeData As Product.AlternativeProducts = Nothing
#End Region
#Region "Price"
        ''' <summary>
        ''' Total price for Amount units. The result is the lowest per-unit price among the base
        ''' price and the applicable tiers, plus the per-unit attribute surcharges, all multiplied
        ''' by Amount. Example: base 100, tiers 5→90 and 10→80, Amount 7, attribute "Size;10" with
        ''' discount helpers leaving 10 unchanged: only the 5-unit tier applies, so the result is
        ''' (90 + 10) × 7 = 700.
        ''' </summary>
        Public ReadOnly Property [PriceActual](Optional ByVal Amount As Integer = 1, Optional ByVal Attribute As String = "", Optional ByVal UseDBvat As Boolean = False) As Double
            Get
                Dim _VAT As tVAT = VATstandard()
                Dim _Price As Double
                Dim _PriceAttribute As Double = 0

                ' Attribute is a comma-separated list of "name;price" entries. Entries without a
                ' second field, or whose second field is not numeric, add nothing.
                If Attribute.Length > 0 Then
                    For Each tAttribute As String In Attribute.Split(",")
                        If tAttribute.Split(";").Length > 1 AndAlso IsNumeric(tAttribute.Split(";")(1)) Then
                            ' The decimal point is replaced by a comma before the surcharge goes
                            ' through DiscountPrice and ResellerDiscount, so surcharges get the
                            ' same discounts as the product price.
                            _PriceAttribute += ResellerDiscount(DiscountPrice(tAttribute.Split(";")(1).Replace(".", ","), True), True)
                        End If
                    Next

                    ' Surcharges are converted only when the display VAT mode differs from how
                    ' prices are stored and UseDBvat is False. With UseDBvat True they stay in
                    ' stored form, matching the base price below.
                    If _VAT = tVAT.Include And _WebshopSettings.PriceIncludeVAT_DB = False And UseDBvat = False Then
                        _PriceAttribute = VATadd(_PriceAttribute)
                    ElseIf _VAT = tVAT.Exclude And _WebshopSettings.PriceIncludeVAT_DB = True And UseDBvat = False Then
                        _PriceAttribute = VATremove(_PriceAttribute)
                    End If
                End If

                ' The VAT mode is the standard display mode, or with UseDBvat the mode the
                ' database stores prices in: Include when PriceIncludeVAT_DB is set, otherwise
                ' Exclude.
                _Price = [Price](False, If(UseDBvat = False, CType(_VAT, tVAT), If(_WebshopSettings.PriceIncludeVAT_DB = True, CType(tVAT.Include, tVAT), CType(tVAT.Exclude, tVAT))))

                ' Tiers are fetched in standard form and recomputed in the same VAT mode as the
                ' base price. Only tiers whose ProductsNo is at most Amount are considered, and a
                ' tier can only lower the price, never raise it.
                For Each tStafflade As ProductPriceStafflade In PriceStafflat(tVAT.Standard).FindAll(Function(n) Amount >= n.ProductsNo)
                    Dim tPrice As Double = PriceCalculation(tStafflade.Price, If(UseDBvat = False, CType(_VAT, tVAT), If(_WebshopSettings.PriceIncludeVAT_DB = True, CType(tVAT.Include, tVAT), CType(tVAT.Exclude, tVAT))), False, True)

                    If tPrice < _Price Then _Price = tPrice
                Next

                ' Surcharges are per unit, so they are added before the multiplication by Amount.
                Return (_Price + _PriceAttribute) * Amount
            End Get
        End Property
        ''' <summary>
        ''' Default property: handler(amount, attribute) is shorthand for PriceActual with the same
        ''' arguments.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Amount As Integer, Optional ByVal Attribute As String = "", Optional ByVal UseDBvat As Boolean = False) As Double
            Get
                Return PriceActual(Amount, Attribute, UseDBvat)
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty string when prices are hidden. A product with a zero price and
        ''' alternatives shows "from" plus the cheapest alternative's price. Otherwise it shows its
        ''' own positive price, or an empty string.
        ''' </summary>
        Public ReadOnly Property PriceWithCurrencySign() As String
            Get
                If _WebshopSettings.PriceHidden = True Then Return ""
                Dim tPrice As Double = [Price](False, tVAT.Standard)

                If tPrice = 0 AndAlso ShowPrice AndAlso HasAlternativeProducts Then
                    Dim tAlternativeProductsListObject As New Product.AlternativeProducts
                    Dim tAlternativeProductListObject As New Product

                    ' The mapping entries for this main product are joined to the product rows
                    ' whose ParentProduct is this id. Only alternatives present in both lists and
                    ' priced above zero count.
                    Dim tAlternativeProductsList = tAlternativeProductsListObject.AlternativeList.FindAll(Function(tAlt) tAlt.MainProductId = _ProductId)
                    Dim tAlternativeProductList = Product.setListFromDatatable(tAlternativeProductListObject.ProductsDataTable(Product.tListType.Products, True, , , , , , "(p.ParentProduct = " & _ProductId & ")"))

                    ' Ordering ascending by PriceOut makes First the cheapest alternative. That
                    ' alternative is then formatted by a new handler through this same property.
                    Dim tSortedList = From tAlt In tAlternativeProductsList Join tProduct In tAlternativeProductList On tAlt.AlternativeProductId Equals tProduct.ProductId Where tProduct.PriceOut > 0.0 Order By tProduct.PriceOut

                    tAlternativeProductListObject = Nothing

                    If tSortedList.Count > 0 Then
                        Return (New TextsStandard() With {.LanguageId = _LanguageId}).Text(TextsStandardEnum.Standard.PriceFromAmount, Nothing) & " " & New ProductHandler(tSortedList.First.tProduct).PriceWithCurrencySign
                    End If
                End If

                If ShowPrice AndAlso tPrice > 0 Then
                    Return CurrencyCalculate(tPrice)
                End If

                Return ""
            End Get
        End Property
        ''' <summary>
        ''' The old price appears only when a discount percent text exists. Price is called with
        ''' True here, unlike the False used for the current price.
        ''' </summary>
        Public ReadOnly Property PriceOldWithCurrencySign() As String
            Get
                If _WebshopSettings.PriceHidden = True Then Return ""
                Dim tPrice As Double

                If ShowPrice AndAlso DiscountPercentString.Length > 0 Then
                    tPrice = [Price](True, tVAT.Standard)
                    If ShowPrice AndAlso tPrice > 0 Then Return CurrencyCalculate(tPrice)
                End If

                Return ""
            End Get
        End Property
        ''' <summary>
        ''' tStep records how far the build got, so the exception raised in the Catch names the
        ''' stage that failed.
        ''' </summary>
        Public ReadOnly Property PriceControl() As Literal
            Get
                Dim tStep As Integer = 0

                Try
                    tStep = 10
                    ' An empty Literal, not Nothing, is returned when prices must not show, so
                    ' callers can add the result to the page without a check.
                    If Not ShowPrice OrElse _WebshopSettings.PriceHidden = True Then Return New Literal

                    tStep = 20
                    Dim tTextsStandard As New TextsStandard With {.LanguageId = _LanguageId}
                    Dim cssPriceIncludeVAT = "PriceInclVAT"
                    Dim cssPriceExcludeVAT = "PriceExclVAT"
                    Dim tVATNormal As String = ""
                    Dim tVATDiscount As String = ""

                    tStep = 50
                    ' Two layouts. Either both VAT variants are shown, the one chosen by
                    ' PriceIncludeVAT first and the other in parentheses, or only the variant
                    ' matching VATstandard is shown.
                    If _WebshopSettings.PriceIncludeVAT_ExcludeVAT Then
                        tStep = 100
                        tVATNormal = "<span class=""" & If(_WebshopSettings.PriceIncludeVAT, cssPriceIncludeVAT, cssPriceExcludeVAT) & """><span class=""PriceText"">" & PriceControlValues(If(_WebshopSettings.PriceIncludeVAT, TypePriceControlValues.PriceInclVAT, TypePriceControlValues.PriceExclVAT)) & "</span><span class=""PriceDesc""> " & LCase(tTextsStandard.Text(Nothing, If(_WebshopSettings.PriceIncludeVAT, TextsStandardEnum.Webshop.IncludesVAT, TextsStandardEnum.Webshop.ExcludesVAT))) & "</span></span> <span class=""" & If(_WebshopSettings.PriceIncludeVAT, cssPriceExcludeVAT, cssPriceIncludeVAT) & """ > (<span class=""PriceText"">" & PriceControlValues(If(_WebshopSettings.PriceIncludeVAT, TypePriceControlValues.PriceExclVAT, TypePriceControlValues.PriceInclVAT)) & "</span><span class=""PriceDesc""> " & LCase(tTextsStandard.Text(Nothing, If(_WebshopSettings.PriceIncludeVAT, TextsStandardEnum.Webshop.ExcludesVAT, TextsStandardEnum.Webshop.IncludesVAT))) & "</span>)</span>"

                        ' The discount block is built only when the discounted incl-VAT value
                        ' differs from the normal one. The same comparison later adds the PriceOld
                        ' class to the normal price.
                        If PriceControlValues(TypePriceControlValues.PriceInclVAT) <> PriceControlValues(TypePriceControlValues.DiscountPriceInclVAT) Then
                            tVATDiscount = "<span class=""" & If(_WebshopSettings.PriceIncludeVAT, cssPriceIncludeVAT, cssPriceExcludeVAT) & """><span class=""PriceText"">" & PriceControlValues(If(_WebshopSettings.PriceIncludeVAT, TypePriceControlValues.DiscountPriceInclVAT, TypePriceControlValues.DiscountPriceExclVAT)) & "</span><span class=""PriceDesc""> " & LCase(tTextsStandard.Text(Nothing, If(_WebshopSettings.PriceIncludeVAT, TextsStandardEnum.Webshop.IncludesVAT, TextsStandardEnum.Webshop.ExcludesVAT))) & "</span></span> <span class=""" & If(_WebshopSettings.PriceIncludeVAT, cssPriceExcludeVAT, cssPriceIncludeVAT) & """>(<span class=""PriceText"">" & PriceControlValues(If(_WebshopSettings.PriceIncludeVAT, TypePriceControlValues.DiscountPriceExclVAT, TypePriceControlValues.DiscountPriceInclVAT)) & "</span><span class=""PriceDesc""> " & LCase(tTextsStandard.Text(Nothing, If(_WebshopSettings.PriceIncludeVAT, TextsStandardEnum.Webshop.ExcludesVAT, TextsStandardEnum.Webshop.IncludesVAT))) & "</span>)</span>"
                        End If
                    Else
                        tStep = 150
                        tVATNormal = "<span class=""" & If(VATstandard() = tVAT.Include, cssPriceIncludeVAT, cssPriceExcludeVAT) & """><span class=""PriceText"">" & PriceControlValues(If(VATstandard() = tVAT.Include, TypePriceControlValues.PriceInclVAT, TypePriceControlValues.PriceExclVAT)) & "</span><span class=""PriceDesc""> " & LCase(tTextsStandard.Text(Nothing, If(VATstandard() = tVAT.Include, TextsStandardEnum.Webshop.IncludesVAT, TextsStandardEnum.Webshop.ExcludesVAT))) & "</span></span>"

                        If PriceControlValues(TypePriceControlValues.PriceInclVAT) <> PriceControlValues(TypePriceControlValues.DiscountPriceInclVAT) Then
                            tVATDiscount = "<span class=""" & If(VATstandard() = tVAT.Include, cssPriceIncludeVAT, cssPriceExcludeVAT) & """><span class=""PriceText"">" & PriceControlValues(If(VATstandard() = tVAT.Include, TypePriceControlValues.DiscountPriceInclVAT, TypePriceControlValues.DiscountPriceExclVAT)) & "</span><span class=""PriceDesc""> " & LCase(tTextsStandard.Text(Nothing, If(VATstandard() = tVAT.Include, TextsStandardEnum.Webshop.IncludesVAT, TextsStandardEnum.Webshop.ExcludesVAT))) & "</span></span>"
                        End If
                    End If

                    tStep = 200
                    Dim tLiteral As New Literal With {.Text = ""}

                    ' Pris
                    tLiteral.Text &= "<div id=""PriceMain""><div id=""PriceMain1""><span class=""PriceMain" & If(PriceControlValues(TypePriceControlValues.PriceInclVAT) <> PriceControlValues(TypePriceControlValues.DiscountPriceInclVAT), " PriceOld", "") & """>" & tVATNormal & "</span></div>" &
                                     If(tVATDiscount.Length > 0, "<div id=""PriceMain1""><span class=""PriceDiscount"">" & tVATDiscount & "</span></div>", "") &
                                     "</div>"

                    ' Pris stafflat
                    If PriceStafflat(tVAT.Standard).Count > 0 OrElse HasAlternativeProducts Then
                        ' The tier container is still written, hidden with display:none, when
                        ' there are no tiers but the product has alternatives.
                        tLiteral.Text &= "<div id=""PriceStafflat"" " & If(PriceStafflat(tVAT.Standard).Count = 0, "style=""display:none;""", "") & ">"
                        tLiteral.Text &= "<div id=""PriceStafflat_Head"">" & tTextsStandard.Text(Nothing, TextsStandardEnum.Webshop.PriceStafflade) & "</div>"

                        For Each tStafflade As ProductPriceStafflade In PriceStafflat(tVAT.Standard)
                            ' Each tier row shows its quantity and unit, then the tier's Temp
                            ' value per unit. The tier Id keeps the element ids distinct.
                            tLiteral.Text &= "<div id=""PriceStafflat_" & tStafflade.Id & """ class=""price-tier-row"">" & tStafflade.ProductsNo & Unit & ", " & tStafflade.Temp & "/" & Unit & "</div>"
                        Next

                        tLiteral.Text &= "</div>"
                    End If

                    ' Klarna
                    Dim tKlarna As Payment.Klarna

                    tStep = 300
                    tKlarna = New Payment.Klarna With {.IsMobile = _IsMobile, .LanguageId = _LanguageId}

                    tStep = 310
                    ' The Klarna block is added only when the Klarna object reports True here and
                    ' the lowest monthly amount it returns is positive.
                    If tKlarna(True) Then
                        Dim tParameter As Payment.Klarna.DataGetMonthlyLowest
                        tStep = 320
                        ' The monthly amount is based on the same Price(False, tVAT.Standard)
                        ' value as the main price, in the standard currency.
                        tParameter = tKlarna.GetMonthlyLowest(New Payment.Klarna.DataGetMonthlyLowest() With {.Currency = _WebshopSettings.Currency_Standard, .Price = [Price](False, tVAT.Standard)})

                        If tParameter.Price > 0 Then
                            tStep = 330
                            tLiteral.Text &= "<div id=""PriceKlarna"">"
                            tLiteral.Text &= "<div id=""KlarnaLogo""><img src=""" & tKlarna.GetLogoLink(Payment.Klarna.tLogo.ProductBlue) & """ alt=""Klarna"" /></div>"
                            ' The %%PRICE%% placeholder in the standard text is replaced with the
                            ' monthly amount formatted in the currency Klarna returned.
                            tLiteral.Text &= "<div id=""KlarnaText""><span id=""KlarnaTextInfo"">" & tTextsStandard.Text(Nothing, TextsStandardEnum.Webshop.KlarnaText).Replace("%%PRICE%%", CurrencyCalculate(tParameter.Price, tParameter.Currency)) & "</span> <span id=""KlarnaTextReadmore""><a id=""linkKlarnaTerms"" class=""iframe"" href=""" & tKlarna.GetTermsLink(Payment.Klarna.tTerms.Account) & """>" & tTextsStandard.Text(TextsStandardEnum.Standard.ReadMore, Nothing) & "</a></span></div>"
                            tLiteral.Text &= "</div>"
                        End If

                        tParameter = Nothing
                    End If

                    tKlarna = Nothing

                    tStep = 400
                    Dim tHandelsbanken = New Payment.Handelsbanken With {.IsMobile = _IsMobile, .LanguageId = _LanguageId}

                    tStep = 410
                    If tHandelsbanken(True) Then
                        tStep = 420
                        ' The lowest monthly amount is computed from the standard price and
                        ' currency, and a zero result suppresses the block.
                        Dim tPrice = tHandelsbanken.GetMonthlyLowest([Price](False, tVAT.Standard), _WebshopSettings.Currency_Standard)

                        If tPrice > 0 Then
                            tStep = 430
                            tLiteral.Text &= "<div id=""PriceHandelsbanken"">"
                            tLiteral.Text &= "<div id=""HandelsbankenLogo""><img src=""" & tHandelsbanken.GetLogoLink(Payment.Handelsbanken.tLogo.PartPayment) & """ alt=""Handelsbanken"" /></div>"
                            ' The Klarna text template and its %%PRICE%% placeholder are reused
                            ' here, with the amount formatted as SEK. The read-more link points to
                            ' the hidden HandelsbankenTerms div written on the next line.
                            tLiteral.Text &= "<div id=""HandelsbankenText""><span id=""HandelsbankenTextInfo"">" & tTextsStandard.Text(Nothing, TextsStandardEnum.Webshop.KlarnaText).Replace("%%PRICE%%", CurrencyCalculate(tPrice, "SEK")) & "</span> <span id=""HandelsbankenTextReadmore""><a id=""linkHandelsbankenTerms"" href=""#HandelsbankenTerms"">" & tTextsStandard.Text(TextsStandardEnum.Standard.ReadMore, Nothing) & "</a></span></div>"
                            tLiteral.Text &= "<div style=""display:none;""><div id=""HandelsbankenTerms"">" & tTextsStandard.Text(Nothing, TextsStandardEnum.Webshop.HandelsbankenDelbetalaTermsText) & "</div></div>"
                            tLiteral.Text &= "</div>"
                        End If
                    End If

                    tHandelsbanken = Nothing

                    tStep = 500
                    Dim tCheckout As New KlarnaCheckout With {.LanguageId = LanguageId}

                    tStep = 510
                    ' Checkout markup is appended only when Klarna Checkout is in use, and its
                    ' content comes from the checkout object's indexer given the standard price.
                    If tCheckout.IsInUse Then
                        tStep = 520
                        tLiteral.Text &= String.Format("<div id=""price-klarna-co"">{0}</div>", tCheckout([Price](False, tVAT.Standard)))
                    End If

                    tTextsStandard = Nothing
                    Return tLiteral
                Catch ex As Exception
                    ' The original exception is kept as the inner exception. The message adds the
                    ' stage: for example, a failure inside GetMonthlyLowest for Klarna reports
                    ' [320].
                    Throw New Exception("Unable to create control (Handlers.Webshop.ProductHandler.PriceControl) [" & tStep & "] " & ex.Message, ex)
                End Try
            End Get
        End Property

#End Region


    End Class

#End Region
End Namespace
