' Builds the price text and the product-page controls for one webshop product. Price and
' PriceStafflat take a base price from the product, or from its main product when an alternative
' product takes its price from the main one. PriceCalculation then applies reseller pricing, the
' product or category discount and VAT conversion in that order, and CurrencyCalculate converts,
' rounds and formats the result with a currency sign. Which prices are shown, and with or without
' VAT, depends on _WebshopSettings and on whether LoginHandler reports a logged-in member or
' reseller. The review, ask-us, share and interest sections load user controls and set their
' properties by reflection; the share control is built once and kept in _ShareControl.
Imports System.Web.UI

Namespace Handlers.Webshop
Partial Public Class ProductHandler
    Inherits System.Web.UI.Page

#Region "Prices"
    ''' <summary>
    ''' PriceInput is the net amount and VatInput the VAT amount added to it. When
    ''' PriceIncludeVAT_ExcludeVAT is set, both prices are shown: the one chosen by PriceIncludeVAT
    ''' comes first and the other follows in parentheses. For example, 100 and 25 with
    ''' PriceIncludeVAT true give 125 "including" followed by (100 "excluding"). Otherwise a single
    ''' price is shown, chosen by VATstandard.
    ''' </summary>
    ReadOnly Property PriceDisplay(ByVal PriceInput As Double, ByVal VatInput As Double, Optional ByVal UseHTML As Boolean = True, Optional ByVal InclClass As String = "PriceInclVAT", Optional ByVal ExclClass As String = "PriceExclVAT") As String
        Get
            ' CatchLoc records the last step reached, so the wrapped exception message names the
            ' failing stage in brackets.
            Dim CatchLoc As Integer = 0
            Try
                CatchLoc = 10
                ' Hidden prices give an empty string in both HTML and plain-text mode.
                If ShowPrice = False OrElse _WebshopSettings.PriceHidden Then Return ""
                CatchLoc = 20
                Dim tsStandard As New DataTypes.TextsStandard
                tsStandard.LanguageId = _LanguageId

                Dim PriceText As String = ""
                CatchLoc = 50
                If _WebshopSettings.PriceIncludeVAT_ExcludeVAT Then
                    CatchLoc = 100
                    ' The arguments to CurrencyCalculate are expressions, so its rounding of the
                    ' ByRef parameter does not change PriceInput.
                    PriceText &= "<span class=""" & If(_WebshopSettings.PriceIncludeVAT, InclClass, ExclClass) & """><span class=""PriceText"">" & CurrencyCalculate((If(_WebshopSettings.PriceIncludeVAT, PriceInput + VatInput, PriceInput))) & "</span><span class=""PriceDesc""> " & LCase(tsStandard.Text(Functions3DG.TextsStandardEnum.Standard.Webshop, If(_WebshopSettings.PriceIncludeVAT, Functions3DG.TextsStandardEnum.Webshop.Including, Functions3DG.TextsStandardEnum.Webshop.Excluding))) & "</span></span>" &
                               " <span class=""" & If(_WebshopSettings.PriceIncludeVAT, ExclClass, InclClass) & """ > (<span class=""PriceText"">" & CurrencyCalculate((If(_WebshopSettings.PriceIncludeVAT, PriceInput, PriceInput + VatInput))) & "</span><span class=""PriceDesc""> " & LCase(tsStandard.Text(Functions3DG.TextsStandardEnum.Standard.Webshop, If(_WebshopSettings.PriceIncludeVAT, Functions3DG.TextsStandardEnum.Webshop.Excluding, Functions3DG.TextsStandardEnum.Webshop.Including))) & "</span>)</span>"
                Else
                    CatchLoc = 150
                    ' VATstandard picks the reseller setting or the ordinary visitor setting, so
                    ' resellers and visitors can see different bases.
                    PriceText &= "<span class=""" & If(VATstandard() = tVAT.Include, InclClass, ExclClass) & """><span class=""PriceText"">" & CurrencyCalculate((If(VATstandard() = tVAT.Include, PriceInput + VatInput, PriceInput))) & "</span></span>"
                End If
                tsStandard = Nothing

                ' The plain-text form is the built markup passed through
                ' Functions3DG.Security.RemoveHTML.
                If UseHTML = False Then Return Functions3DG.Security.RemoveHTML(PriceText, True, False)
                Return PriceText

            Catch ex As Exception
                ' The original exception is kept as the inner exception, and the step number is
                ' added to the message.
                Throw New Exception("Unable to create display (Handlers.Webshop.ProductHandler.PriceDisplay) [" & CatchLoc & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' NoDiscount True gives the price before the product or category discount, with reseller
    ''' pricing still applied; False gives the discounted price. Unknown types give an empty string.
    ''' </summary>
    Private Function PriceControlValues(ByVal tType As TypePriceControlValues) As String
        Select Case tType
            Case TypePriceControlValues.PriceInclVAT : Return CurrencyCalculate(Price(True, tVAT.Include))
            Case TypePriceControlValues.PriceExclVAT : Return CurrencyCalculate(Price(True, tVAT.Exclude))
            Case TypePriceControlValues.DiscountPriceInclVAT : Return CurrencyCalculate(Price(False, tVAT.Include))
            Case TypePriceControlValues.DiscountPriceExclVAT : Return CurrencyCalculate(Price(False, tVAT.Exclude))
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' _Price is ByRef and is overwritten with the converted, rounded value, so a variable passed
    ''' directly is changed in the caller. The price is converted from the standard currency, or
    ''' from OverrideCurrencyIn, into the currency chosen in CurrencySelector. It is rounded to 2
    ''' decimals or to OverrideDecimalCount, then formatted with at least PriceDecimalsMin decimals.
    ''' </summary>
    Public Function CurrencyCalculate(ByRef _Price As Double, Optional ByVal OverrideCurrencyIn As String = "", Optional ByVal OverrideDecimalCount As Integer = -1) As String
        Dim CurrencyIn As String = New Webshop.Controls.CurrencySelector().GetSelected
        Dim CurrencyList As New DataTypes.Webshop.Currency
        Dim CurrencyStandard As String = _WebshopSettings.Currency_Standard
        ' The override replaces the source currency; the target is always the selected currency.
        If OverrideCurrencyIn.Length > 0 Then CurrencyStandard = OverrideCurrencyIn

        If CurrencyIn <> CurrencyStandard Then
            Dim CurrencyRate As New DataTypes.Webshop.CurrencyRate
            _Price = CurrencyRate.ExchangeCalculation(_Price, CurrencyStandard, CurrencyIn)
            CurrencyRate = Nothing
        End If

        ' With the default count, 10.125 rounds to 10.13 under AwayFromZero, where banker's
        ' rounding would give 10.12.
        _Price = Math.Round(_Price, If(OverrideDecimalCount > -1, OverrideDecimalCount, 2), MidpointRounding.AwayFromZero)

        Dim PriceText As String = ""
        Dim DecimaFormat As String = "0."
        ' A minimum of 2 builds "0.00###…", so 12.5 becomes "12.50". A minimum of 0 builds
        ' "0.###…", so 12.5 stays "12.5" and 12 becomes "12".
        For t As Integer = 1 To If(OverrideDecimalCount > -1, OverrideDecimalCount, _WebshopSettings.PriceDecimalsMin)
            DecimaFormat &= "0"
        Next
        ' The trailing # placeholders show only the decimals that rounding left, never trailing
        ' zeros beyond the minimum.
        DecimaFormat &= "###########################################"
        PriceText = _Price.ToString(DecimaFormat)

        ' The sign comes from the entry whose short code matches the selected currency, and
        ' SignIsPrefix decides whether it goes before or after the number, with a space.
        Dim CurrencyObj As DataTypes.Webshop.Currency = CurrencyList.CurrencyList.Find(Function(n) n.CurrencyShort = CurrencyIn)
        If CurrencyObj.SignIsPrefix = False Then
            PriceText &= " " & CurrencyObj.CurrencySign
        Else
            PriceText = CurrencyObj.CurrencySign & " " & PriceText
        End If

        CurrencyList = Nothing
        CurrencyObj = Nothing
        Return PriceText

    End Function

    ''' <summary>
    ''' Prices are shown for No and YesShowPrice. For YesIfNotLoggedin they are shown only to
    ''' logged-in members or resellers, and for YesIfNotReseller only to resellers. Any other value
    ''' hides them.
    ''' </summary>
    Protected Friend ReadOnly Property ShowPrice As Boolean
        Get
            Select Case _WebshopSettings.OnlyShowProducts
                Case DataTypes.Webshop.Settings.tOnlyShowProducts.No : Return True
                Case DataTypes.Webshop.Settings.tOnlyShowProducts.YesShowPrice : Return True
                Case DataTypes.Webshop.Settings.tOnlyShowProducts.Yes : Return False
                Case DataTypes.Webshop.Settings.tOnlyShowProducts.YesIfNotLoggedin
                    ' Or does not short-circuit, so both login checks run every time.
                    If (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) Or (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) Then
                        Return True
                    Else
                        Return False
                    End If
                Case DataTypes.Webshop.Settings.tOnlyShowProducts.YesIfNotReseller
                    If (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) Then
                        Return True
                    Else
                        Return False
                    End If
                Case Else : Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' A Standard VAT argument is resolved through VATstandard before calculating. NoFixedPrices is
    ''' passed as False, so reseller price-group and fixed product prices can replace the base.
    ''' </summary>
    Protected Friend ReadOnly Property Price(Optional NoDiscount As Boolean = False, Optional VAT As tVAT = tVAT.Standard) As Double
        Get
            If VAT = tVAT.Standard Then VAT = VATstandard()
            Dim _Price As Double = If(IsAlternativeProduct AndAlso AlternativeData(DataTypes.Webshop.Product.AlternativeProducts.tDataFromMainType.Price), ThisMainProduct.PriceOut, ThisProduct.PriceOut)

            _Price = PriceCalculation(_Price, VAT, NoDiscount, False)

            Return _Price
        End Get
    End Property
    ''' <summary>
    ''' Steps run in this order: reseller pricing, then the product or category discount, then VAT
    ''' conversion based on how the database stores prices. For example, a stored net 100 with a 10%
    ''' reseller discount gives 90. A 10% product discount then gives 81, and Include at 25% VAT
    ''' gives 101.25.
    ''' </summary>
    Private Function PriceCalculation(ByVal p As Double, ByVal VAT As tVAT, ByVal NoDiscount As Boolean, ByVal NoFixedPrices As Boolean) As Double
        p = ResellerDiscount(p, NoFixedPrices)
        If NoDiscount = False Then p = DiscountPrice(p)
        If _WebshopSettings.PriceIncludeVAT_DB And VAT = tVAT.Exclude Then
            p = VATremove(p)
        ElseIf _WebshopSettings.PriceIncludeVAT_DB = False And VAT = tVAT.Include Then
            p = VATadd(p)
        End If
        Return p
    End Function
    ''' <summary>
    ''' Sets Temp on each tier in the list to its formatted price and sorts the list by ProductsNo.
    ''' NoFixedPrices True keeps each tier's own price; only reseller percentage discounts and the
    ''' product discount are applied to it.
    ''' </summary>
    Protected Friend ReadOnly Property PriceStafflat(Optional VAT As tVAT = tVAT.Standard) As List(Of DataTypes.Webshop.ProductPriceStafflade)
        Get
            If VAT = tVAT.Standard Then VAT = VATstandard()
            Dim _PriceStafflade As List(Of DataTypes.Webshop.ProductPriceStafflade) = If(IsAlternativeProduct AndAlso AlternativeData(DataTypes.Webshop.Product.AlternativeProducts.tDataFromMainType.Price), ThisMainProduct.ProductPricesStafflade, ThisProduct.ProductPricesStafflade)

            For Each _ProductPriceStafflade As DataTypes.Webshop.ProductPriceStafflade In _PriceStafflade

                Dim _Price As Double = PriceCalculation(_ProductPriceStafflade.Price, VAT, False, True)

                If _WebshopSettings.PriceIncludeVAT_ExcludeVAT Then
                    Dim tsStandard As New DataTypes.TextsStandard
                    tsStandard.LanguageId = _LanguageId
                    If VAT = tVAT.Include Then
                        ' The second amount is derived from the first, so 125 at 25% VAT shows 100
                        ' in the excluding part.
                        _ProductPriceStafflade.Temp = CurrencyCalculate((_Price)) & " " & LCase(tsStandard.Text(Functions3DG.TextsStandardEnum.Standard.Webshop, Functions3DG.TextsStandardEnum.Webshop.Including)) & " (" & CurrencyCalculate(VATremove(_Price)) & " " & LCase(tsStandard.Text(Functions3DG.TextsStandardEnum.Standard.Webshop, Functions3DG.TextsStandardEnum.Webshop.Excluding)) & ")"
                    Else
                        _ProductPriceStafflade.Temp = CurrencyCalculate((_Price)) & " " & LCase(tsStandard.Text(Functions3DG.TextsStandardEnum.Standard.Webshop, Functions3DG.TextsStandardEnum.Webshop.Excluding)) & " (" & CurrencyCalculate(VATadd(_Price)) & " " & LCase(tsStandard.Text(Functions3DG.TextsStandardEnum.Standard.Webshop, Functions3DG.TextsStandardEnum.Webshop.Including)) & ")"
                    End If
                Else
                    _ProductPriceStafflade.Temp = CurrencyCalculate(_Price)
                End If
            Next

            ' Sorting after formatting orders the tiers by ascending quantity for display.
            _PriceStafflade.Sort(Function(a, b) a.ProductsNo.CompareTo(b.ProductsNo))

            Return _PriceStafflade
        End Get
    End Property
    ''' <summary>
    ''' Applies only to logged-in resellers, found by matching their login GUID. A price-group price
    ''' above 0 replaces the base. Then, if DiscountActive, the first matching rule applies: fixed
    ''' product price, product percent, main-category percent, or the reseller-wide percent.
    ''' Percentages apply to the substituted price; for example, group price 80 with 10% gives 72.
    ''' </summary>
    Private Function ResellerDiscount(ByVal _Price As Double, Optional NoFixedPrices As Boolean = False) As Double
        Dim Login As New LoginHandler
        If Login(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) Then
            Dim Reseller As DataTypes.Webshop.Reseller = New DataTypes.Webshop.Reseller().Resellers.Find(Function(n) n.LoginGUID = Login.GetUserGUID)
            ' PriceGroupPrice returns 0 for groups outside 1 to 5, so no substitution happens for
            ' them.
            If NoFixedPrices = False AndAlso PriceGroupPrice(Reseller.PriceGroup) > 0 Then
                _Price = PriceGroupPrice(Reseller.PriceGroup)
            End If
            If Reseller.DiscountActive Then
                ' When NoFixedPrices is True the fixed-price branch is skipped and the percent
                ' rules are tried instead.
                If NoFixedPrices = False AndAlso Reseller.ProductsList.Exists(Function(n) n.ProductId = ThisProduct.ProductId) AndAlso Reseller.ProductsList.Find(Function(n) n.ProductId = ThisProduct.ProductId).PriceFixed > 0 Then
                    _Price = Reseller.ProductsList.Find(Function(n) n.ProductId = ThisProduct.ProductId).PriceFixed
                ElseIf Reseller.ProductsList.Exists(Function(n) n.ProductId = ThisProduct.ProductId) AndAlso Reseller.ProductsList.Find(Function(n) n.ProductId = ThisProduct.ProductId).DiscountPercent > 0 Then
                    _Price -= (Reseller.ProductsList.Find(Function(n) n.ProductId = ThisProduct.ProductId).DiscountPercent) / 100 * _Price
                ElseIf Reseller.CategoryList.Exists(Function(n) n.CategoryId = ThisProduct.ProductCategories.Find(Function(c) c.MainCategory).CategoryId) AndAlso Reseller.CategoryList.Find(Function(n) n.CategoryId = ThisProduct.ProductCategories.Find(Function(c) c.MainCategory).CategoryId).DiscountPercent > 0 Then
                    _Price -= Reseller.CategoryList.Find(Function(n) n.CategoryId = ThisProduct.ProductCategories.Find(Function(c) c.MainCategory).CategoryId).DiscountPercent / 100 * _Price
                ElseIf Reseller.DiscountPercent > 0 Then
                    _Price -= Reseller.DiscountPercent / 100 * _Price
                End If
            End If
        End If
        Return _Price
    End Function
    ''' <summary>
    ''' Resellers follow PriceIncludeVAT_Resellers; all other visitors follow PriceIncludeVAT.
    ''' </summary>
    Protected Friend Function VATstandard() As tVAT
        If (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) Then
            If _WebshopSettings.PriceIncludeVAT_Resellers Then Return tVAT.Include
            Return tVAT.Exclude
        ElseIf _WebshopSettings.PriceIncludeVAT Then
            Return tVAT.Include
        Else
            Return tVAT.Exclude
        End If
    End Function
    ''' <summary>
    ''' Inverse of VATadd: at 25%, 125 / 125 * 100 = 100, and VATadd turns 100 back into 125.
    ''' </summary>
    Protected Friend Function VATremove(ByVal _Price As Double) As Double
        Return (_Price / (100 + VATproduct)) * 100
    End Function
    Protected Friend Function VATadd(ByVal _Price As Double) As Double
        Return _Price * (1 + (VATproduct / 100))
    End Function
    ''' <summary>
    ''' The product's own VAT is used when above 0, otherwise its main category's StandardVAT when
    ''' above 0, otherwise 25. For alternative products the main product is always used, whatever
    ''' AlternativeData says.
    ''' </summary>
    Protected Friend ReadOnly Property VATproduct As Integer
        Get
            Try
                Dim VAT As Integer = 25
                If (If(IsAlternativeProduct, ThisMainProduct, ThisProduct).VAT > 0) Then
                    VAT = If(IsAlternativeProduct, ThisMainProduct, ThisProduct).VAT
                ElseIf New DataTypes.Webshop.Category().Categories.Find(Function(c) c.CategoryId = (If(IsAlternativeProduct, ThisMainProduct, ThisProduct)).ProductCategories.Find(Function(c2) c2.MainCategory).CategoryId).StandardVAT > 0 Then
                    VAT = New DataTypes.Webshop.Category().Categories.Find(Function(c) c.CategoryId = (If(IsAlternativeProduct, ThisMainProduct, ThisProduct)).ProductCategories.Find(Function(c2) c2.MainCategory).CategoryId).StandardVAT
                End If
                Return VAT

            Catch ex As Exception
                Throw New Exception("Unable to get VAT for product (Handlers.Webshop.ProductHandler.VATproduct) " & ex.Message, ex)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' _CountrySpecificVAT is -1 until first read and is then cached, so the lookup runs once per
    ''' instance. The value -10 marks that no country rate applies: no country, the function is not
    ''' allowed, or the country has no entry.
    ''' </summary>
    Protected Friend ReadOnly Property CountrySpecificVAT As Integer
        Get
            If _CountrySpecificVAT = -1 Then
                If CountryId > 0 AndAlso _WebshopSettings.IsFunctionAllowed(DataTypes.SiteFunctions.tFunction.OrderVatPerCountry) Then
                    Dim v As New DataTypes.Webshop.VatPerCountry
                    If v.VatList.Exists(Function(c) c.Country = CountryId) Then
                        _CountrySpecificVAT = v.VatList.Find(Function(c) c.Country = CountryId).VAT
                    Else
                        _CountrySpecificVAT = -10
                    End If
                    v = Nothing
                Else
                    _CountrySpecificVAT = -10
                End If
            End If
            Return _CountrySpecificVAT
        End Get
    End Property

    ''' <summary>
    ''' Maps groups 1 to 5 to the matching PriceGroup field, using the same main-product rule as
    ''' Price.
    ''' </summary>
    Private Function PriceGroupPrice(ByVal Group As Integer) As Double
        Select Case Group
            Case 1 : Return If(IsAlternativeProduct AndAlso AlternativeData(DataTypes.Webshop.Product.AlternativeProducts.tDataFromMainType.Price), ThisMainProduct.PriceGroup1, ThisProduct.PriceGroup1)
            Case 2 : Return If(IsAlternativeProduct AndAlso AlternativeData(DataTypes.Webshop.Product.AlternativeProducts.tDataFromMainType.Price), ThisMainProduct.PriceGroup2, ThisProduct.PriceGroup2)
            Case 3 : Return If(IsAlternativeProduct AndAlso AlternativeData(DataTypes.Webshop.Product.AlternativeProducts.tDataFromMainType.Price), ThisMainProduct.PriceGroup3, ThisProduct.PriceGroup3)
            Case 4 : Return If(IsAlternativeProduct AndAlso AlternativeData(DataTypes.Webshop.Product.AlternativeProducts.tDataFromMainType.Price), ThisMainProduct.PriceGroup4, ThisProduct.PriceGroup4)
            Case 5 : Return If(IsAlternativeProduct AndAlso AlternativeData(DataTypes.Webshop.Product.AlternativeProducts.tDataFromMainType.Price), ThisMainProduct.PriceGroup5, ThisProduct.PriceGroup5)
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' The product's discount is used first, from the main product for alternatives. The category
    ''' discount is used only when the product's discount is 0. Percent takes a share off, so 200
    ''' with 15 gives 170. Sum subtracts a flat amount unless OnlyPercent is set. Other types leave
    ''' the price unchanged.
    ''' </summary>
    Private Function DiscountPrice(ByVal _price As Double, Optional ByVal OnlyPercent As Boolean = False) As Double
        Dim Discount As Integer = If(IsAlternativeProduct, ThisMainProduct, ThisProduct).Discount
        Dim DiscountType As DataTypes.Webshop.Product.eDiscountType = If(IsAlternativeProduct, ThisMainProduct, ThisProduct).DiscountType
        If Discount = 0 AndAlso ThisCategory.Discount > 0 Then
            Discount = ThisCategory.Discount
            DiscountType = ThisCategory.DiscountType
        End If
        If Discount > 0 Then
            Select Case DiscountType
                Case DataTypes.Webshop.Product.eDiscountType.Percent : _price -= (Discount / 100) * _price
                Case DataTypes.Webshop.Product.eDiscountType.Sum : If OnlyPercent = False Then _price -= Discount
            End Select
        End If
        Return _price
    End Function
    ''' <summary>
    ''' Returns a negative percentage text such as "-15%". For a Sum discount the percentage comes
    ''' from the discounted and undiscounted prices: 80 against 100 gives (1 - 0.8) * 100 = 20,
    ''' shown as "-20%". The result is stored in an Integer, so it is a whole number.
    ''' </summary>
    ReadOnly Property DiscountPercentString As String
        Get
            Dim Discount As Integer = If(IsAlternativeProduct, ThisMainProduct, ThisProduct).Discount
            Dim DiscountType As DataTypes.Webshop.Product.eDiscountType = If(IsAlternativeProduct, ThisMainProduct, ThisProduct).DiscountType
            If Discount = 0 AndAlso ThisCategory.Discount > 0 Then
                Discount = ThisCategory.Discount
                DiscountType = ThisCategory.DiscountType
            End If
            If Discount > 0 AndAlso DiscountType = DataTypes.Webshop.Product.eDiscountType.Percent Then
                Return (Discount * -1).ToString & "%"
            ElseIf Discount > 0 AndAlso DiscountType = DataTypes.Webshop.Product.eDiscountType.Sum Then
                Discount = (1 - (Price(False, tVAT.Standard) / Price(True, tVAT.Standard))) * 100
                Return (Discount * -1).ToString & "%"
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Only percentage discounts give a number; sum discounts and no discount give 0.
    ''' </summary>
    Private ReadOnly Property DiscountPercentNumeric As Integer
        Get
            Dim Discount As Integer = If(IsAlternativeProduct, ThisMainProduct, ThisProduct).Discount
            Dim DiscountType As DataTypes.Webshop.Product.eDiscountType = If(IsAlternativeProduct, ThisMainProduct, ThisProduct).DiscountType
            If Discount = 0 AndAlso ThisCategory.Discount > 0 Then
                Discount = ThisCategory.Discount
                DiscountType = ThisCategory.DiscountType
            End If
            If Discount > 0 AndAlso DiscountType = DataTypes.Webshop.Product.eDiscountType.Percent Then
                Return Discount
            Else
                Return 0
            End If
        End Get
    End Property

#End Region
#Region "Review"
    ReadOnly Property ReviewShow As Boolean
        Get
            Return _WebshopSettings.MemberReview
        End Get
    End Property
    ''' <summary>
    ''' When reviews are off, an empty UserControl is returned. Properties are set by reflection, so
    ''' each name must exist on the loaded .ascx control, or GetProperty returns Nothing and
    ''' SetValue fails.
    ''' </summary>
    ReadOnly Property Review(ByVal ShowList As Boolean) As System.Web.UI.Control
        Get

            Dim ReviewControl As New UserControl
            If _WebshopSettings.MemberReview = True Then

                'Write Review
                Dim WriteReviewControl As New UserControl
                ' The write control is loaded only for the list view; otherwise WriteReview
                ' receives an empty UserControl.
                If ShowList Then
                    WriteReviewControl = LoadControl("~/UserControls/Webshop/Products/Review/Write1/Write1.ascx")
                    WriteReviewControl.GetType.GetProperty("LanguageId").SetValue(WriteReviewControl, _LanguageId, Nothing)

                    Dim Login As New LoginHandler
                    If Login(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) Then

                        WriteReviewControl.GetType.GetProperty("IsLoggedIn").SetValue(WriteReviewControl, True, Nothing)
                        ' A logged-in member may write a review only if none of this product's
                        ' reviews already carries their login GUID.
                        If ThisProduct.ProductReviews.Exists(Function(r) r.LoginGUID = Login.GetUserGUID) = False Then
                            WriteReviewControl.GetType.GetProperty("IsAllowed").SetValue(WriteReviewControl, True, Nothing)
                        End If
                    End If

                End If

                'Grade
                Dim _Grade As Double
                ' With no reviews the grade is set to 0 without reading ProductReviewGrade.
                If ThisProduct.ProductReviews.Count > 0 Then _Grade = ThisProduct.ProductReviewGrade Else _Grade = 0

                'Review
                ReviewControl = LoadControl("~/UserControls/Webshop/Products/Review/Review1/Review1.ascx")
                ReviewControl.GetType.GetProperty("LanguageId").SetValue(ReviewControl, _LanguageId, Nothing)
                ReviewControl.GetType.GetProperty("AverageGrade").SetValue(ReviewControl, _Grade, Nothing)
                ReviewControl.GetType.GetProperty("GradersNo").SetValue(ReviewControl, ThisProduct.ProductReviews.Count, Nothing)
                ReviewControl.GetType.GetProperty("ShowList").SetValue(ReviewControl, ShowList, Nothing)
                ReviewControl.GetType.GetProperty("Review").SetValue(ReviewControl, ThisProduct.ProductReviews, Nothing)
                ReviewControl.GetType.GetProperty("WriteReview").SetValue(ReviewControl, WriteReviewControl, Nothing)

            End If

            Return ReviewControl

        End Get
    End Property
#End Region
#Region "Besvara fråga"
    ReadOnly Property AskUs As Boolean
        Get
            Return _WebshopSettings.AskUs
        End Get
    End Property
    ''' <summary>
    ''' Returns an empty UserControl when AskUs is off; otherwise the loaded control gets the
    ''' language and product ids.
    ''' </summary>
    ReadOnly Property AskUsControl As System.Web.UI.Control
        Get
            Dim control As New UserControl
            If AskUs Then
                control = LoadControl("~/UserControls/Webshop/Products/AskUs/AskUs1/AskUs1.ascx")
                control.GetType.GetProperty("LanguageId").SetValue(control, _LanguageId, Nothing)
                control.GetType.GetProperty("ProductId").SetValue(control, _ProductId, Nothing)
            End If
            Return control
        End Get
    End Property
#End Region
#Region "Share"
    ReadOnly Property Share As Boolean
        Get
            Return _WebshopSettings.IsFunctionAllowed(DataTypes.SiteFunctions.tFunction.GeneralShare)
        End Get
    End Property
    ReadOnly Property ShareControl As System.Web.UI.Control
        Get
            ' The control is built only once per instance and then reused from _ShareControl.
            If Share AndAlso _ShareControl Is Nothing Then
                Dim ShareE As New SiteFunctions.Controls.Share(DataTypes.SiteFunctions.Share.tShareType.Product)
                ShareE.LanguageId = _LanguageId
                ShareE.GlobalData = _GlobalData
                ShareE.IsMobile = _IsMobile
                ShareE.ShareSettings.ShareTitle = Name
                ' The share image URL is the full host followed by the path of the main full-size
                ' image.
                ShareE.ShareSettings.ImageURL = Functions3DG.URL.GetFullHost(True, True) + ImageMain(tImageType.Full, 0)
                _ShareControl = ShareE.SiteControl
                ShareE = Nothing
            End If
            ' When sharing is off, an empty Control is returned so callers can add the result
            ' without checking for Nothing.
            If _ShareControl Is Nothing Then Return New System.Web.UI.Control Else Return _ShareControl
        End Get
    End Property
#End Region
#Region "Bevaka"
    ReadOnly Property InterestNotification As Boolean
        Get
            Return _WebshopSettings.InterestNotification
        End Get
    End Property
    ''' <summary>
    ''' Same pattern as AskUsControl: an empty UserControl when the feature is off, otherwise the
    ''' loaded control with the language and product ids.
    ''' </summary>
    ReadOnly Property InterestNotificationControl As System.Web.UI.Control
        Get
            Dim control As New UserControl
            If InterestNotification Then
                control = LoadControl("~/UserControls/Webshop/Products/Interest/Interest1/Interest1.ascx")
                control.GetType.GetProperty("LanguageId").SetValue(control, _LanguageId, Nothing)
                control.GetType.GetProperty("ProductId").SetValue(control, _ProductId, Nothing)
            End If
            Return control
        End Get
    End Property
#End Region

End Class
End Namespace
