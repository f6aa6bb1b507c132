' Produces language-specific URL path segments by looking up standard texts, lowercasing them and
' passing them through Functions3DG.Conversion.UrlCharFix. It keeps one TextsStandard for its
' lifetime and pushes its LanguageId into it, both when LanguageId is set and again in most
' getters before the lookup. ShopCatalog is the one segment that is fixed text for every language.
Imports Functions3DG

Namespace DataTypes
    Public Class UrlStandard

#Region " Class Variables "
        ''' <summary>
        ''' Built together with the UrlStandard, so creating one also runs the TextsStandard
        ''' constructor, which loads the shared text table if the cache has none.
        ''' </summary>
        Private tText As New TextsStandard
#End Region

        Private _LanguageId As Integer
        Public Property LanguageId() As Integer
            Get
                Return _LanguageId
            End Get
            Set(ByVal value As Integer)
                ' Copying the id here keeps the TextsStandard in step even for a getter that does
                ' not copy it again.
                _LanguageId = value
                tText.LanguageId = _LanguageId
            End Set
        End Property

        Public ReadOnly Property ShopCatalog() As String
            Get
                Return "shop"
            End Get
        End Property
        Public ReadOnly Property ShoppingCart() As String
            Get
                tText.LanguageId = _LanguageId
                ' Webshop texts go in as the second argument with Nothing first, so the Standard
                ' id is 0 and Text falls through to the Webshop id.
                Return Functions3DG.Conversion.UrlCharFix(LCase(tText.Text(Nothing, TextsStandardEnum.Webshop.ShoppingCart)))
            End Get
        End Property
        Public ReadOnly Property ShopManufacturer() As String
            Get
                tText.LanguageId = _LanguageId
                Return Functions3DG.Conversion.UrlCharFix(LCase(tText.Text(TextsStandardEnum.Standard.ShopManufacturer)))
            End Get
        End Property
        Public ReadOnly Property CheckOut() As String
            Get
                tText.LanguageId = _LanguageId
                Return Functions3DG.Conversion.UrlCharFix(LCase(tText.Text(Nothing, TextsStandardEnum.Webshop.CheckOut)))
            End Get
        End Property
        Public ReadOnly Property SearchProduct() As String
            Get
                tText.LanguageId = _LanguageId
                Return Functions3DG.Conversion.UrlCharFix(LCase(tText.Text(Nothing, TextsStandardEnum.Webshop.SearchProduct)))
            End Get
        End Property

        Public ReadOnly Property PageSearch() As String
            Get
                tText.LanguageId = _LanguageId
                Return Functions3DG.Conversion.UrlCharFix(LCase(tText.Text(Nothing, TextsStandardEnum.Webshop.SearchPage)))
            End Get
        End Property

        Public ReadOnly Property AccountCatalog() As String
            Get
                tText.LanguageId = _LanguageId
                Return Functions3DG.Conversion.UrlCharFix(LCase(tText.Text(TextsStandardEnum.Standard.AccountCatalog)))
            End Get
        End Property
        Public ReadOnly Property Settings() As String
            Get
                tText.LanguageId = _LanguageId
                Return Functions3DG.Conversion.UrlCharFix(LCase(tText.Text(TextsStandardEnum.Standard.Settings_Menu)))
            End Get
        End Property
        Public ReadOnly Property MyBookings() As String
            Get
                tText.LanguageId = _LanguageId
                Return Functions3DG.Conversion.UrlCharFix(LCase(tText.Text(TextsStandardEnum.Standard.MyBookings)))
            End Get
        End Property
        Public ReadOnly Property Wishlist() As String
            Get
                tText.LanguageId = _LanguageId
                Return Functions3DG.Conversion.UrlCharFix(LCase(tText.Text(Nothing, TextsStandardEnum.Webshop.Wishlist)))
            End Get
        End Property
        Public ReadOnly Property Order() As String
            Get
                tText.LanguageId = _LanguageId
                Return Functions3DG.Conversion.UrlCharFix(LCase(tText.Text(Nothing, TextsStandardEnum.Webshop.Order)))
            End Get
        End Property
        Public ReadOnly Property Bonus() As String
            Get
                tText.LanguageId = _LanguageId
                Return Functions3DG.Conversion.UrlCharFix(LCase(tText.Text(Nothing, TextsStandardEnum.Webshop.Bonus)))
            End Get
        End Property
        ''' <summary>
        ''' Unlike the other getters it does not copy LanguageId again and relies on the setter
        ''' having already passed it to tText; the result matches the others as long as LanguageId
        ''' is only changed through the property.
        ''' </summary>
        Public ReadOnly Property Register() As String
            Get
                Return Functions3DG.Conversion.UrlCharFix(LCase(tText.Text(TextsStandardEnum.Standard.Register)))
            End Get
        End Property
    End Class
End Namespace
