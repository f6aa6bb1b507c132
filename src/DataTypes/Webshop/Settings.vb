Imports System.Web
Imports System.Web.Caching
Imports System.Data.SqlClient
Imports Functions3DG

Namespace DataTypes.Webshop
''' <summary>
''' Fill copies from the cached instance and never hands that object out, so setting a property on
''' any Settings object changes only that object. The cached copy changes only when the cache entry
''' is replaced.
''' </summary>
<Serializable()> Public Class Settings
    ''' <summary>
    ''' Provider whose connection Fill opens with the customer connection type; each instance
    ''' creates its own provider, and Fill's finally block closes its connection.
    ''' </summary>
    Private tData As New QuasaDex.Provider.DataProvider

    ''' <summary>
    ''' Fields typed Integer that back enum properties let database values be assigned directly; the
    ''' matching properties cast to and from the enum types declared below. Every default here
    ''' survives only when Fill finds no row, because a loaded row overwrites each field Fill
    ''' copies.
    ''' </summary>
    Private _Type As Integer = 0
    Private _MemberRegOnSite As Boolean = True
    Private _OnlyShowProducts As Integer = 0
    Private _MenuWithoutLogon As Boolean = True '2022-08-26
    Private _ShowArtNo As Boolean = True '2014-04-22
    Private _ShopingcartPosition As Integer = 0
    Private _ShopingcartPositionMobile As Integer = 0 '2022-06-14
    Private _ShoppingCartLayout As Integer = 0 '2022-08-12
    Private _ShowNews As Integer = 0
    Private _OthersAlsoBought As Integer = 0
    Private _ShowShoppingCart As Integer = 100 '2006-03-27
    ''' <summary>
    ''' Height and width limits for the full, thumbnail, mobile, base and tiny image sizes, each
    ''' pair followed by its SizeFixed flag where one exists.
    ''' </summary>
    Private _ImageMaxHeight As Integer = 800
    Private _ImageMaxWidth As Integer = 1000
    Private _ThumbsMaxHeight As Integer = 150
    Private _ThumbsMaxWidth As Integer = 150
    Private _ThumbsSizeFixed As Boolean = False '2012-08-28
    Private _MobileMaxHeight As Integer = 0
    Private _MobileMaxWidth As Integer = 0
    Private _ImageBaseMaxHeight As Integer = 300 '2013-10-14
    Private _ImageBaseMaxWidth As Integer = 300 '2013-10-14
    Private _ImageBaseSizeFixed As Boolean = False '2012-08-28
    Private _TinyMaxHeight As Integer = 75 '2014-02-11
    Private _TinyMaxWidth As Integer = 75 '2014-02-11
    Private _TinySizeFixed As Boolean = False '2014-02-11

    ''' <summary>
    ''' Initialised from enum members, so the defaults are the numbers 1 (Standard) and 1
    ''' (ModalPopup).
    ''' </summary>
    Private _ProductShow As Integer = tProductShow.Standard
    Private _ProductImage As Integer = tProductImage.ModalPopup

    ''' <summary>
    ''' Either empty, a single numeric function id, or ids separated by ';'. IsFunctionAllowed
    ''' parses it on every call, so a non-numeric piece makes that call throw once the loop reaches
    ''' it.
    ''' </summary>
    Private _FunctionsAllowed As String = ""
    Private _PriceIncludeVAT_DB As Boolean = True
    Private _PriceIncludeVAT_Resellers As Boolean = True
    Private _PriceIncludeVAT_ExcludeVAT As Boolean = False
    Private _PriceDecimalsMin As Integer = 0
    Private _Currency_Standard As String = "SEK"
    Private _Currency_Types As String = ""
    Private _OrdervalueMin As Integer = 100
    Private _OrdervalueMinReseller As Integer = 100 '2021-02-04
    Private _CountryDefault As Integer = 43
    ''' <summary>
    ''' Holds tContinent numbers as text; the default "0" makes IsSellToContinent true only for
    ''' Sweden when no row is loaded.
    ''' </summary>
    Private _AllowedContinents As String = "0"
    ''' <summary>
    ''' Holds a tValidatePno value as its integer.
    ''' </summary>
    Private _ValidatePno As Integer = 0
    Private _PhoneMandatory As Boolean = False 'Standard false '2012.11.19

    Private _NewsletteraddAtCheckout As Boolean = False '2022-02-06

    Private _ShopName As String = ""
    Private _ShopMail As String = ""
    Private _ShopPhone As String = ""
    Private _ShopBankgiro As String = ""
    Private _ShopPlusgiro As String = ""
    Private _ShopIBAN As String = ""
    Private _ShopOrgno As String = ""
    Private _ShopFtax As Boolean = False
    Private _ShopVatRegistration As String = ""
    Private _ShopCompany As String = ""
    Private _ShopAddress As String = ""
    Private _ShopZipCode As String = ""
    Private _ShopCity As String = ""
    Private _ShopHomepage As String = ""

    Private _PriceIncludeVAT As Boolean = True

    ''' <summary>
    ''' AvailabilityShow is exposed as a plain Integer while AvailabilityType is exposed through
    ''' tAvailabilityType; both store the raw number.
    ''' </summary>
    Private _AvailabilityShow As Integer = 0 '2013-02-26
    Private _AvailabilityType As Integer = 0 '2013-02-26

    ''' <summary>
    ''' tSortingType numbers written as text, searched by IsSortingType.
    ''' </summary>
    Private _SortingTypes As String = "" '2016-03-22

    ''' <summary>
    ''' Delimited strings parsed on demand: DisplaySettings_WeRecommend by
    ''' DisplaySettings_WeRecommendList and SearchSettings by getSearchSettings;
    ''' DisplaySettings_OthersHavePurchased is only stored and returned in this class.
    ''' </summary>
    Private _DisplaySettings_OthersHavePurchased As String = "" '2018-08-29
    Private _DisplaySettings_WeRecommend As String = ""
    Private _Responsive As Boolean = False '2018-09-20
    Private _SearchSettings As String = "" '2019-04-26
    Private _PriceHidden As Boolean = False '2019-12-08

    ''' <summary>
    ''' One tier parsed from DisplaySettings_WeRecommend: FromCount from the part before ';' and
    ''' TypeId from the part after, each kept only when numeric. Being a structure, an item read
    ''' from the list is a copy, so changing it leaves the list unchanged.
    ''' </summary>
    Public Structure tDisplaySettings_WeRecommend
        Private _FromCount As Integer
        Private _TypeId As String
        Public Property FromCount() As Integer
            Get
                Return _FromCount
            End Get
            Set(ByVal value As Integer)
                _FromCount = value
            End Set
        End Property
        Public Property TypeId() As String
            Get
                Return _TypeId
            End Get
            Set(ByVal value As String)
                _TypeId = value
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' Typed view of the ';'-separated SearchSettings string, produced by getSearchSettings with a
    ''' default for each missing position.
    ''' </summary>
    Public Structure structSearchSettings
        Private _ListType As Handlers.Webshop.Controls.ProductLists.tListType
        Private _ButtonType As DataTypes.Webshop.Category.tButtonType
        Private _AvailabilityType As Integer
        Private _ProductPerPage As Integer
        Public Property ListType() As Handlers.Webshop.Controls.ProductLists.tListType
            Get
                Return _ListType
            End Get
            Set(ByVal value As Handlers.Webshop.Controls.ProductLists.tListType)
                _ListType = value
            End Set
        End Property
        Public Property ButtonType() As Category.tButtonType
            Get
                Return _ButtonType
            End Get
            Set(ByVal value As Category.tButtonType)
                _ButtonType = value
            End Set
        End Property
        Public Property AvailabilityType() As Integer
            Get
                Return _AvailabilityType
            End Get
            Set(ByVal value As Integer)
                _AvailabilityType = value
            End Set
        End Property
        Public Property ProductPerPage() As Integer
            Get
                Return _ProductPerPage
            End Get
            Set(ByVal value As Integer)
                _ProductPerPage = value
            End Set
        End Property
    End Structure


    ''' <summary>
    ''' Shop type, stored as its integer in the Type column. The values are explicit and not in
    ''' member order (MixShop is 6), so compare against members, never positions. IsFunctionAllowed
    ''' treats Member and MixShop alike for id -1 and gives Reseller the reseller function.
    ''' </summary>
    Public Enum tType
        Normal = 0
        MixShop = 6
        Member = 1
        Reseller = 2

    End Enum
    ''' <summary>
    ''' Values as stored in the OnlyShowProducts column; this class only converts between the number
    ''' and the enum.
    ''' </summary>
    Public Enum tOnlyShowProducts
        No = 0
        Yes = 1 '2022-12-29
        YesIfNotLoggedin = 2
        YesIfNotReseller = 3
        YesShowPrice = 4 '2006-11-09
    End Enum
    ''' <summary>
    ''' Shared by ShopingcartPosition and ShopingcartPositionMobile, which are stored in separate
    ''' columns.
    ''' </summary>
    Public Enum tShopingcartPosition
        MenuTop = 0
        MenuBottom = 1
        FloatingTopLeft = 2
        FloatingTopRight = 3
        FloatingBottomLeft = 4
        FloatingBottomRight = 5
        Tagg = 6
        FloatingTopMiddle = 7
        FloatingBottomMiddle = 8 '2021-04-22

    End Enum
    ''' <summary>
    ''' Stored as its integer in the ShoppingCartLayout column.
    ''' </summary>
    Public Enum eShoppingCartLayout
        LinksBottom = 0
        LinksTop = 1
    End Enum

    Public Enum tProductShow
        Standard = 1
    End Enum
    ''' <summary>
    ''' Values as stored in the ProductImage column; the field defaults to ModalPopup (1).
    ''' </summary>
    Public Enum tProductImage
        ModalPopup = 1
        ModalPopupThumbsHeight = 2 '2016-08-15
        ModalPopupZOOM = 3
        ModalPopupThumbsHeightZOOM = 4 '2022-06-17
        ModalPopupResponsive = 5 '2020-02-18
        OneImage = 6 '2014-06-26
        SwipeResponsive = 7 '2016-05-30
    End Enum
    ''' <summary>
    ''' Values as stored in the ValidatePno column and returned by the ValidatePno property.
    ''' </summary>
    Public Enum tValidatePno
        No = 0
        Yes = 1 '2010-10-10
        Yes18 = 2 '2016-07-06
        CheckFilled = 3 '2016-07-06
        Yes_PnoAndOrg = 4
        Yes_Pno18AndOrg = 5 '2019-01-18
        Yes_Org = 6
    End Enum
    ''' <summary>
    ''' Each value is a single digit, and IsSellToContinent looks for that digit anywhere in
    ''' AllowedContinents.
    ''' </summary>
    Public Enum tContinent
        Sweden = 0
        Europe = 1
        Africa = 2
        Asia = 3
        NorthAmerica = 4
        SouthAmerica = 5
        Oceania = 6
    End Enum

    ''' <summary>
    ''' The AvailabilityShow property is typed Integer, so callers compare it against these members
    ''' by their numeric value.
    ''' </summary>
    Public Enum tAvailabilityShow
        DoNotShow = 0
        Show = 1
        ShowCanOrderAtZero = 2 '2016-06-02 
    End Enum


    Public Enum tAvailabilityType
        Text = 0
        Images = 1
    End Enum

    ''' <summary>
    ''' Each value is a single digit, and IsSortingType looks for that digit anywhere in
    ''' SortingTypes.
    ''' </summary>
    Public Enum tSortingType
        Price = 0
        ArtNo = 1
        Name = 2
        Rating = 3
    End Enum


    ''' <summary>
    ''' Runs CheckCache on a new control object first, then loads values through Fill unless Update
    ''' is False. Fill builds Settings(False) objects so that constructing the cached copy does not
    ''' re-enter Fill. Passing False elsewhere yields an object holding only the field defaults.
    ''' </summary>
    Public Sub New(Optional ByVal Update As Boolean = True)
        Dim mControl As New Functions.Control
        mControl.CheckCache()

        If Update = True Then
            Me.Fill()
        End If
    End Sub

    ''' <summary>
    ''' Get casts the stored integer to tType. A number with no matching member (for example 5)
    ''' still comes back as that number and fails every type test in IsFunctionAllowed.
    ''' </summary>
    Public Property Type() As tType
        Get
            Return CType(_Type, tType)
        End Get
        Set(ByVal Value As tType)
            _Type = CType(Value, tType)
        End Set
    End Property
    Public Property MemberRegOnSite() As Boolean
        Get
            Return _MemberRegOnSite
        End Get
        Set(ByVal Value As Boolean)
            _MemberRegOnSite = Value
        End Set
    End Property
    ''' <summary>
    ''' Same Integer-to-enum pattern as Type; a stored number outside the enum is passed through
    ''' unchanged.
    ''' </summary>
    Public Property OnlyShowProducts() As tOnlyShowProducts
        Get
            Return CType(_OnlyShowProducts, tOnlyShowProducts)
        End Get
        Set(ByVal Value As tOnlyShowProducts)
            _OnlyShowProducts = CType(Value, tOnlyShowProducts)
        End Set
    End Property
    Public Property MenuWithoutLogon() As Boolean '2022-08-26
        Get
            Return _MenuWithoutLogon
        End Get
        Set(ByVal Value As Boolean)
            _MenuWithoutLogon = Value
        End Set
    End Property
    Public Property ShowArtNo() As Boolean '2014-04-22
        Get
            Return _ShowArtNo
        End Get
        Set(ByVal Value As Boolean)
            _ShowArtNo = Value
        End Set
    End Property

    Public Property ShopingcartPosition() As tShopingcartPosition
        Get
            Return CType(_ShopingcartPosition, tShopingcartPosition)
        End Get
        Set(ByVal Value As tShopingcartPosition)
            _ShopingcartPosition = CType(Value, tShopingcartPosition)
        End Set
    End Property
    Public Property ShopingcartPositionMobile() As tShopingcartPosition '2022-06-14
        Get
            Return CType(_ShopingcartPositionMobile, tShopingcartPosition)
        End Get
        Set(ByVal Value As tShopingcartPosition)
            _ShopingcartPositionMobile = CType(Value, tShopingcartPosition)
        End Set
    End Property

    Public Property ShoppingCartLayout() As eShoppingCartLayout '2022-08-12
        Get
            Return CType(_ShoppingCartLayout, eShoppingCartLayout)
        End Get
        Set(ByVal Value As eShoppingCartLayout)
            _ShoppingCartLayout = CType(Value, eShoppingCartLayout)
        End Set
    End Property


    Public Property ShowNews() As Integer
        Get
            Return _ShowNews
        End Get
        Set(ByVal Value As Integer)
            _ShowNews = Value
        End Set
    End Property
    Public Property OthersAlsoBought() As Integer
        Get
            Return _OthersAlsoBought
        End Get
        Set(ByVal Value As Integer)
            _OthersAlsoBought = Value
        End Set
    End Property

    Public Property ShowShoppingCart() As Integer
        Get
            Return _ShowShoppingCart
        End Get
        Set(ByVal Value As Integer)
            _ShowShoppingCart = Value
        End Set
    End Property

    Public Property ImageMaxHeight() As Integer
        Get
            Return _ImageMaxHeight
        End Get
        Set(ByVal Value As Integer)
            _ImageMaxHeight = Value
        End Set
    End Property
    Public Property ImageMaxWidth() As Integer
        Get
            Return _ImageMaxWidth
        End Get
        Set(ByVal Value As Integer)
            _ImageMaxWidth = Value
        End Set
    End Property


    Public Property ThumbsMaxHeight() As Integer
        Get
            Return _ThumbsMaxHeight
        End Get
        Set(ByVal Value As Integer)
            _ThumbsMaxHeight = Value
        End Set
    End Property
    Public Property ThumbsMaxWidth() As Integer
        Get
            Return _ThumbsMaxWidth
        End Get
        Set(ByVal Value As Integer)
            _ThumbsMaxWidth = Value
        End Set
    End Property
    Public Property ThumbsSizeFixed() As Boolean '2012-08-28
        Get
            Return _ThumbsSizeFixed
        End Get
        Set(ByVal Value As Boolean)
            _ThumbsSizeFixed = Value
        End Set
    End Property
    Public Property MobileMaxHeight() As Integer
        Get
            Return _MobileMaxHeight
        End Get
        Set(ByVal Value As Integer)
            _MobileMaxHeight = Value
        End Set
    End Property
    Public Property MobileMaxWidth() As Integer
        Get
            Return _MobileMaxWidth
        End Get
        Set(ByVal Value As Integer)
            _MobileMaxWidth = Value
        End Set
    End Property

    Public Property ImageBaseMaxHeight() As Integer '2013-10-14
        Get
            Return _ImageBaseMaxHeight
        End Get
        Set(ByVal Value As Integer)
            _ImageBaseMaxHeight = Value
        End Set
    End Property
    Public Property ImageBaseMaxWidth() As Integer '2013-10-14
        Get
            Return _ImageBaseMaxWidth
        End Get
        Set(ByVal Value As Integer)
            _ImageBaseMaxWidth = Value
        End Set
    End Property
    Public Property ImageBaseSizeFixed() As Boolean '2012-08-28
        Get
            Return _ImageBaseSizeFixed
        End Get
        Set(ByVal Value As Boolean)
            _ImageBaseSizeFixed = Value
        End Set
    End Property

    Public Property TinyMaxHeight() As Integer '2014-02-11
        Get
            Return _TinyMaxHeight
        End Get
        Set(ByVal Value As Integer)
            _TinyMaxHeight = Value
        End Set
    End Property
    Public Property TinyMaxWidth() As Integer '2014-02-11
        Get
            Return _TinyMaxWidth
        End Get
        Set(ByVal Value As Integer)
            _TinyMaxWidth = Value
        End Set
    End Property
    Public Property TinySizeFixed() As Boolean '2014-02-11
        Get
            Return _TinySizeFixed
        End Get
        Set(ByVal Value As Boolean)
            _TinySizeFixed = Value
        End Set
    End Property

    Public Property ProductShow() As tProductShow
        Get
            Return CType(_ProductShow, tProductShow)
        End Get
        Set(ByVal Value As tProductShow)
            _ProductShow = CType(Value, tProductShow)
        End Set
    End Property
    Public Property ProductImage() As tProductImage
        Get
            Return CType(_ProductImage, tProductImage)
        End Get
        Set(ByVal Value As tProductImage)
            _ProductImage = CType(Value, tProductImage)
        End Set
    End Property

    Public Property FunctionsAllowed() As String
        Get
            Return _FunctionsAllowed
        End Get
        Set(ByVal Value As String)
            _FunctionsAllowed = Value
        End Set
    End Property
    Public Property PriceIncludeVAT_DB() As Boolean
        Get
            Return _PriceIncludeVAT_DB
        End Get
        Set(ByVal Value As Boolean)
            _PriceIncludeVAT_DB = Value
        End Set
    End Property
    Public Property PriceIncludeVAT_Resellers() As Boolean
        Get
            Return _PriceIncludeVAT_Resellers
        End Get
        Set(ByVal Value As Boolean)
            _PriceIncludeVAT_Resellers = Value
        End Set
    End Property
    Public Property PriceIncludeVAT_ExcludeVAT() As Boolean
        Get
            Return _PriceIncludeVAT_ExcludeVAT
        End Get
        Set(ByVal Value As Boolean)
            _PriceIncludeVAT_ExcludeVAT = Value
        End Set
    End Property
    Public Property PriceDecimalsMin() As Integer
        Get
            Return _PriceDecimalsMin
        End Get
        Set(ByVal Value As Integer)
            _PriceDecimalsMin = Value
        End Set
    End Property
    Public Property Currency_Standard() As String
        Get
            Return _Currency_Standard
        End Get
        Set(ByVal Value As String)
            _Currency_Standard = Value
        End Set
    End Property
    Public Property Currency_Types() As String
        Get
            Return _Currency_Types
        End Get
        Set(ByVal Value As String)
            _Currency_Types = Value
        End Set
    End Property
    Public Property OrdervalueMin() As Integer
        Get
            Return _OrdervalueMin
        End Get
        Set(ByVal Value As Integer)
            _OrdervalueMin = Value
        End Set
    End Property
    Public Property OrdervalueMinReseller() As Integer '2021-02-04
        Get
            Return _OrdervalueMinReseller
        End Get
        Set(ByVal Value As Integer)
            _OrdervalueMinReseller = Value
        End Set
    End Property
    ''' <summary>
    ''' Creates a login handler on every read and asks it for the reseller password-protection entry
    ''' with id 0. When that reports True, the reseller minimum applies; otherwise the normal one
    ''' does. With the defaults both are 100, so the branch only makes a difference once a loaded
    ''' row sets them apart.
    ''' </summary>
    Public ReadOnly Property OrdervalueMinCurrent() As Integer '2021-02-04
        Get
            Dim LoginHandler As New QuasaDex.Handlers.LoginHandler
            If (LoginHandler.Item(SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) = True) Then
                Return OrdervalueMinReseller
            Else
                Return OrdervalueMin
            End If
        End Get
    End Property
    Public Property CountryDefault() As Integer
        Get
            Return _CountryDefault
        End Get
        Set(ByVal Value As Integer)
            _CountryDefault = Value
        End Set
    End Property
    Public Property AllowedContinents() As String
        Get
            Return _AllowedContinents
        End Get
        Set(ByVal Value As String)
            _AllowedContinents = Value
        End Set
    End Property
    Public Property ValidatePno() As tValidatePno
        Get
            Return CType(_ValidatePno, tValidatePno)
        End Get
        Set(ByVal Value As tValidatePno)
            _ValidatePno = CType(Value, tValidatePno)
        End Set
    End Property
    Public Property PhoneMandatory() As Boolean
        Get
            Return _PhoneMandatory
        End Get
        Set(ByVal Value As Boolean)
            _PhoneMandatory = Value
        End Set
    End Property
    Public Property NewsletteraddAtCheckout() As Boolean '2022-02-06
        Get
            Return _NewsletteraddAtCheckout
        End Get
        Set(ByVal Value As Boolean)
            _NewsletteraddAtCheckout = Value
        End Set
    End Property

    Public Property ShopName() As String
        Get
            Return _ShopName
        End Get
        Set(ByVal Value As String)
            _ShopName = Value
        End Set
    End Property
    Public Property ShopMail() As String
        Get
            Return _ShopMail
        End Get
        Set(ByVal Value As String)
            _ShopMail = Value
        End Set
    End Property
    Public Property ShopPhone() As String
        Get
            Return _ShopPhone
        End Get
        Set(ByVal Value As String)
            _ShopPhone = Value
        End Set
    End Property
    Public Property ShopBankgiro() As String
        Get
            Return _ShopBankgiro
        End Get
        Set(ByVal Value As String)
            _ShopBankgiro = Value
        End Set
    End Property
    Public Property ShopPlusgiro() As String
        Get
            Return _ShopPlusgiro
        End Get
        Set(ByVal Value As String)
            _ShopPlusgiro = Value
        End Set
    End Property
    Public Property ShopIBAN() As String
        Get
            Return _ShopIBAN
        End Get
        Set(ByVal Value As String)
            _ShopIBAN = Value
        End Set
    End Property
    Public Property ShopOrgno() As String
        Get
            Return _ShopOrgno
        End Get
        Set(ByVal Value As String)
            _ShopOrgno = Value
        End Set
    End Property
    Public Property ShopFtax() As Boolean
        Get
            Return _ShopFtax
        End Get
        Set(ByVal Value As Boolean)
            _ShopFtax = Value
        End Set
    End Property
    Public Property ShopVatRegistration() As String
        Get
            Return _ShopVatRegistration
        End Get
        Set(ByVal Value As String)
            _ShopVatRegistration = Value
        End Set
    End Property
    Public Property ShopCompany() As String
        Get
            Return _ShopCompany
        End Get
        Set(ByVal Value As String)
            _ShopCompany = Value
        End Set
    End Property
    Public Property ShopAddress() As String
        Get
            Return _ShopAddress
        End Get
        Set(ByVal Value As String)
            _ShopAddress = Value
        End Set
    End Property
    Public Property ShopZipCode() As String
        Get
            Return _ShopZipCode
        End Get
        Set(ByVal Value As String)
            _ShopZipCode = Value
        End Set
    End Property
    Public Property ShopCity() As String
        Get
            Return _ShopCity
        End Get
        Set(ByVal Value As String)
            _ShopCity = Value
        End Set
    End Property
    Public Property ShopHomepage() As String
        Get
            Return _ShopHomepage
        End Get
        Set(ByVal Value As String)
            _ShopHomepage = Value
        End Set
    End Property


    Public Property PriceIncludeVAT() As Boolean
        Get
            Return _PriceIncludeVAT
        End Get
        Set(ByVal Value As Boolean)
            _PriceIncludeVAT = Value
        End Set
    End Property


    Public Property AvailabilityShow() As Integer
        Get
            Return _AvailabilityShow
        End Get
        Set(ByVal Value As Integer)
            _AvailabilityShow = Value
        End Set
    End Property
    Public Property AvailabilityType() As tAvailabilityType
        Get
            Return CType(_AvailabilityType, tAvailabilityType)
        End Get
        Set(ByVal Value As tAvailabilityType)
            _AvailabilityType = CType(Value, tAvailabilityType)
        End Set
    End Property

    Public Property SortingTypes() As String
        Get
            Return _SortingTypes
        End Get
        Set(ByVal Value As String)
            _SortingTypes = Value
        End Set
    End Property
    ''' <summary>
    ''' Default indexed property, so settings(tSortingType.Name) works. CType turns the enum into
    ''' its number as text, for example Name into "2", which is then looked for as a substring. With
    ''' SortingTypes "0;2", Name gives True; with "0;1" it gives False.
    ''' </summary>
    Default Public ReadOnly Property IsSortingType(ByVal Check As tSortingType) As Boolean
        Get
            ' An empty SortingTypes means no sorting type is offered, so every check returns
            ' False.
            If _SortingTypes.Length > 0 Then
                If _SortingTypes.IndexOf(CType(Check, String)) >= 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same substring test as IsSortingType. With AllowedContinents "0;1", Europe (1) finds "1" and
    ''' returns True, while Asia (3) returns False. An empty string allows no continent.
    ''' </summary>
    Public ReadOnly Property IsSellToContinent(ByVal Continent As tContinent) As Boolean
        Get
            If _AllowedContinents.Length > 0 Then
                If _AllowedContinents.IndexOf(CType(Continent, String)) >= 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    Public Property DisplaySettings_OthersHavePurchased() As String '2018-08-29
        Get
            Return _DisplaySettings_OthersHavePurchased
        End Get
        Set(ByVal Value As String)
            _DisplaySettings_OthersHavePurchased = Value
        End Set
    End Property
    Public Property DisplaySettings_WeRecommend() As String
        Get
            Return _DisplaySettings_WeRecommend
        End Get
        Set(ByVal Value As String)
            _DisplaySettings_WeRecommend = Value
        End Set
    End Property
    ''' <summary>
    ''' Parses the string on every read, so each caller gets a new list. Entries split on '|' and
    ''' each entry on ';'. A non-numeric count becomes 0 and a non-numeric id becomes an empty
    ''' string. Each entry needs at least one ';', since part (1) is read unconditionally. Example:
    ''' "10;4|2;7|x;9" yields (0,"9"), (2,"7"), (10,"4") after sorting.
    ''' </summary>
    Public ReadOnly Property DisplaySettings_WeRecommendList() As List(Of tDisplaySettings_WeRecommend)
        Get
            Dim mList As New List(Of tDisplaySettings_WeRecommend)

            If _DisplaySettings_WeRecommend.Length > 0 Then
                For Each tS As String In _DisplaySettings_WeRecommend.Split("|")
                    mList.Add(New tDisplaySettings_WeRecommend With {.FromCount = If(IsNumeric(tS.Split(";")(0).ToString.Trim), CType(tS.Split(";")(0).ToString.Trim, Integer), 0), .TypeId = If(IsNumeric(tS.Split(";")(1).ToString.Trim), tS.Split(";")(1).ToString.Trim, "")})
                Next
                ' Orders tiers by FromCount ascending. List.Sort is not stable, so tiers with
                ' equal FromCount may come out in either order.
                mList.Sort(Function(x, y) x.FromCount.CompareTo(y.FromCount))
            End If

            Return mList
        End Get
    End Property
    Public Property Responsive() As Boolean
        Get
            Return _Responsive
        End Get
        Set(ByVal Value As Boolean)
            _Responsive = Value
        End Set
    End Property

    Public Property SearchSettings() As String
        Get
            Return _SearchSettings
        End Get
        Set(ByVal Value As String)
            _SearchSettings = Value
        End Set
    End Property
    ''' <summary>
    ''' Splits SearchSettings on ';' and assigns positions 0 to 3 to ListType, ButtonType,
    ''' AvailabilityType and ProductPerPage by implicit conversion from text. Missing positions take
    ''' defaults: List, None, 0 and 50 per page. Example: "1;0" sets ListType 1 and ButtonType 0 and
    ''' defaults the other two. An empty string gives all four defaults, and a non-numeric part
    ''' makes the conversion throw.
    ''' </summary>
    Public ReadOnly Property getSearchSettings() As structSearchSettings
        Get
            Dim tSearchSettings As New structSearchSettings

            With tSearchSettings
                ' A non-empty string always splits into at least one part, so the Count >= 1 test
                ' adds nothing beyond the Length check.
                .ListType = If(Me.SearchSettings.Length > 0 AndAlso Me.SearchSettings.Split(";").Count >= 1, Me.SearchSettings.Split(";")(0), Handlers.Webshop.Controls.ProductLists.tListType.List)
                .ButtonType = If(Me.SearchSettings.Length > 0 AndAlso Me.SearchSettings.Split(";").Count >= 2, Me.SearchSettings.Split(";")(1), Category.tButtonType.None)
                .AvailabilityType = If(Me.SearchSettings.Length > 0 AndAlso Me.SearchSettings.Split(";").Count >= 3, Me.SearchSettings.Split(";")(2), 0)
                ' Position 3 is the page size; without a fourth part the page size is 50.
                .ProductPerPage = If(Me.SearchSettings.Length > 0 AndAlso Me.SearchSettings.Split(";").Count >= 4, Me.SearchSettings.Split(";")(3), 50)
            End With

            Return tSearchSettings
        End Get
    End Property

    Public Property PriceHidden() As Boolean '2019-12-08
        Get
            Return _PriceHidden
        End Get
        Set(ByVal Value As Boolean)
            _PriceHidden = Value
        End Set
    End Property

    ''' <summary>
    ''' True when MemberReseller is listed in FunctionsAllowed, or when Type is Reseller even if the
    ''' list lacks it, through the second branch of IsFunctionAllowed.
    ''' </summary>
    Public ReadOnly Property Reseller() As Boolean
        Get
            Return Me.IsFunctionAllowed(SiteFunctions.tFunction.MemberReseller)
        End Get
    End Property

    ''' <summary>
    ''' This and the following read-only flags each pass one site function id to IsFunctionAllowed,
    ''' so every read parses FunctionsAllowed again and can throw if it holds a non-numeric piece.
    ''' </summary>
    Public ReadOnly Property MemberBonus() As Boolean
        Get
            Return Me.IsFunctionAllowed(SiteFunctions.tFunction.MemberBonus)
        End Get
    End Property
    Public ReadOnly Property MemberReview() As Boolean
        Get
            Return Me.IsFunctionAllowed(SiteFunctions.tFunction.MemberReview)
        End Get
    End Property
    Public ReadOnly Property AutoStorage() As Boolean
        Get
            Return Me.IsFunctionAllowed(SiteFunctions.tFunction.MemberAutoStorage)
        End Get
    End Property
    Public ReadOnly Property CampaignCode() As Boolean
        Get
            Return Me.IsFunctionAllowed(SiteFunctions.tFunction.WebshopCampaignCode)
        End Get
    End Property
    Public ReadOnly Property AskUs() As Boolean
        Get
            Return Me.IsFunctionAllowed(SiteFunctions.tFunction.WebshopAskUs)
        End Get
    End Property
    Public ReadOnly Property Wishlist() As Boolean
        Get
            Return Me.IsFunctionAllowed(SiteFunctions.tFunction.WebshopWishlist)
        End Get
    End Property
    Public ReadOnly Property WeRecommend() As Boolean
        Get
            Return Me.IsFunctionAllowed(SiteFunctions.tFunction.WebshopWeRecommend)
        End Get
    End Property
    Public ReadOnly Property WeRecommendRandom() As Boolean
        Get
            Return Me.IsFunctionAllowed(SiteFunctions.tFunction.WebshopWeRecommendRandom)
        End Get
    End Property
    Public ReadOnly Property PricesStafflade() As Boolean
        Get
            Return Me.IsFunctionAllowed(SiteFunctions.tFunction.PricesStafflade)
        End Get
    End Property
    Public ReadOnly Property InterestNotification() As Boolean
        Get
            Return Me.IsFunctionAllowed(SiteFunctions.tFunction.WebshopProductInterestNotification) '2020-04-21
        End Get
    End Property
    ''' <summary>
    ''' Loads lazily. The backing list starts empty, so the first read asks a new Texts object for
    ''' the cached per-language list and keeps that reference. The list is the same object held in
    ''' the application cache, so changes made through it reach every other reader. If the table has
    ''' no rows, the list stays empty and every read asks again, getting the same cached empty list
    ''' until it expires.
    ''' </summary>
    Public ReadOnly Property TextsList() As List(Of Texts)
        Get
            If Me._TextsList Is Nothing OrElse Me._TextsList.Count = 0 Then
                Me._TextsList = New Texts().TextsList
            End If
            Return Me._TextsList
        End Get
    End Property
    ''' <summary>
    ''' Initialised to an empty list rather than Nothing; TextsList treats both the same.
    ''' </summary>
    Private _TextsList As New List(Of Texts)
    ''' <summary>
    ''' With several rows, each row is cached in turn, so the last row read is the one copied. With
    ''' zero rows nothing is cached, the defaults stay, and the next construction queries again.
    ''' mCount records the stage reached (10 connect, 20 query, 30 mapping) and goes into the
    ''' wrapped exception message.
    ''' </summary>
    Private Sub Fill()
        Dim mCount As Integer = 0

        Try
            ' Nothing here means the entry was never loaded or has expired. The lookup needs
            ' HttpContext.Current, so outside a request it fails and is reported through the
            ' wrapped exception with stage 0.
            Dim tCached As Settings = CType(HttpContext.Current.Cache("DataTypes.Webshop.Settings"), Settings)
            If tCached Is Nothing Then
                mCount = 10
                ' SetConnection must come before Open, because it prepares the connection object
                ' that Open and the adapter use.
                tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                tData.objConn.Open()

                mCount = 20
                ' Reads every row with no WHERE clause. Each column mapped below must appear in
                ' this list, because objRow with a name missing from the result throws during
                ' mapping (stage 30).
                Dim tS = "SELECT id, Type, MemberRegOnSite, OnlyShowProducts, MenuWithoutLogon, ShowArtNo, ShopingcartPosition, ShopingcartPositionMobile, ShoppingCartLayout, ShowNews, OthersAlsoBought, ShowShoppingCart, ImageMaxHeight, ImageMaxWidth, ThumbsMaxHeight, ThumbsMaxWidth, ThumbsSizeFixed, MobileMaxHeight, MobileMaxWidth, ImageBaseMaxHeight, ImageBaseMaxWidth, ImageBaseSizeFixed, TinyMaxHeight, TinyMaxWidth, TinySizeFixed, WatermarkTypeId, WatermarkSource, WatermarkPosX, WatermarkPosY, WatermarkFont, WatermarkFontSize, WatermarkFontColor, WatermarkFontBG, ProductShow, ProductImage, FunctionsAllowed, PriceIncludeVAT_DB, PriceIncludeVAT_Resellers, PriceIncludeVAT_ExcludeVAT, PriceDecimalsMin, Currency_Standard, Currency_Types, OrdervalueMin, CountryDefault, AllowedContinents, ValidatePno, PhoneMandatory, NewsletteraddAtCheckout, ShopName, ShopMail, ShopPhone, ShopBankgiro, ShopPlusgiro, ShopIBAN, ShopOrgno, ShopFtax, ShopVatRegistration, ShopCompany, ShopAddress, ShopZipCode, ShopCity, ShopHomepage, PriceIncludeVAT, AvailabilityShow, AvailabilityType, SortingTypes, DisplaySettings_OthersHavePurchased, DisplaySettings_WeRecommend, OrdervalueMinReseller, Responsive, SearchSettings, PriceHidden FROM tbl_Webshop_Settings"
                Dim objCommand As New SqlDataAdapter(tS, tData.objConn)
                Dim objDS As New DataSet()
                ' SqlDataAdapter leaves an already open connection open, so it is closed
                ' explicitly right after the read and before mapping starts.
                objCommand.Fill(objDS, "tblResult")
                objCommand.Dispose()
                tData.objConn.Close()

                mCount = 30
                For Each objRow As DataRow In objDS.Tables(0).Rows
                    ' False skips Fill in the new object; otherwise it would look up the cache and
                    ' query again while this one is being built.
                    Dim tObj As New Settings(False)
                    ' Each assignment converts the row's Object value implicitly. A DBNull in any
                    ' column fails the conversion and surfaces as the wrapped exception with stage
                    ' 30.
                    tObj.Type = objRow("Type")
                    tObj.MemberRegOnSite = objRow("MemberRegOnSite")
                    tObj.OnlyShowProducts = objRow("OnlyShowProducts")
                    tObj.MenuWithoutLogon = objRow("MenuWithoutLogon")
                    tObj.ShowArtNo = objRow("ShowArtNo")
                    tObj.ShopingcartPosition = objRow("ShopingcartPosition")
                    tObj.ShopingcartPositionMobile = objRow("ShopingcartPositionMobile")
                    tObj.ShoppingCartLayout = objRow("ShoppingCartLayout")
                    tObj.ShowNews = objRow("ShowNews")
                    tObj.OthersAlsoBought = objRow("OthersAlsoBought")
                    tObj.ShowShoppingCart = objRow("ShowShoppingCart")
                    tObj.ImageMaxHeight = objRow("ImageMaxHeight")
                    tObj.ImageMaxWidth = objRow("ImageMaxWidth")
                    tObj.ThumbsMaxHeight = objRow("ThumbsMaxHeight")
                    tObj.ThumbsMaxWidth = objRow("ThumbsMaxWidth")
                    tObj.ThumbsSizeFixed = objRow("ThumbsSizeFixed")
                    tObj.MobileMaxHeight = objRow("MobileMaxHeight")
                    tObj.MobileMaxWidth = objRow("MobileMaxWidth")
                    tObj.ImageBaseMaxHeight = objRow("ImageBaseMaxHeight")
                    tObj.ImageBaseMaxWidth = objRow("ImageBaseMaxWidth")
                    tObj.ImageBaseSizeFixed = objRow("ImageBaseSizeFixed")
                    tObj.TinyMaxHeight = objRow("TinyMaxHeight")
                    tObj.TinyMaxWidth = objRow("TinyMaxWidth")
                    tObj.TinySizeFixed = objRow("TinySizeFixed")
                    tObj.ProductShow = objRow("ProductShow")
                    tObj.ProductImage = objRow("ProductImage")
                    tObj.FunctionsAllowed = objRow("FunctionsAllowed")
                    tObj.PriceIncludeVAT_DB = objRow("PriceIncludeVAT_DB")
                    tObj.PriceIncludeVAT_Resellers = objRow("PriceIncludeVAT_Resellers")
                    tObj.PriceIncludeVAT_ExcludeVAT = objRow("PriceIncludeVAT_ExcludeVAT")
                    tObj.PriceDecimalsMin = objRow("PriceDecimalsMin")
                    tObj.Currency_Standard = objRow("Currency_Standard")
                    tObj.Currency_Types = objRow("Currency_Types")
                    tObj.OrdervalueMin = objRow("OrdervalueMin")
                    tObj.CountryDefault = objRow("CountryDefault")
                    tObj.AllowedContinents = objRow("AllowedContinents")
                    tObj.ValidatePno = objRow("ValidatePno")
                    tObj.PhoneMandatory = objRow("PhoneMandatory")
                    tObj.NewsletteraddAtCheckout = objRow("NewsletteraddAtCheckout")
                    tObj.ShopName = objRow("ShopName")
                    tObj.ShopMail = objRow("ShopMail")
                    tObj.ShopPhone = objRow("ShopPhone")
                    tObj.ShopBankgiro = objRow("ShopBankgiro")
                    tObj.ShopPlusgiro = objRow("ShopPlusgiro")
                    tObj.ShopIBAN = objRow("ShopIBAN")
                    tObj.ShopOrgno = objRow("ShopOrgno")
                    tObj.ShopFtax = objRow("ShopFtax")
                    tObj.ShopVatRegistration = objRow("ShopVatRegistration")
                    tObj.ShopCompany = objRow("ShopCompany")
                    tObj.ShopAddress = objRow("ShopAddress")
                    tObj.ShopZipCode = objRow("ShopZipCode")
                    tObj.ShopCity = objRow("ShopCity")
                    tObj.ShopHomepage = objRow("ShopHomepage")
                    tObj.PriceIncludeVAT = objRow("PriceIncludeVAT")
                    tObj.AvailabilityShow = objRow("AvailabilityShow")
                    tObj.AvailabilityType = objRow("AvailabilityType")
                    tObj.SortingTypes = objRow("SortingTypes")
                    tObj.DisplaySettings_OthersHavePurchased = objRow("DisplaySettings_OthersHavePurchased")
                    tObj.DisplaySettings_WeRecommend = objRow("DisplaySettings_WeRecommend")
                    tObj.OrdervalueMinReseller = objRow("OrdervalueMinReseller")
                    tObj.Responsive = objRow("Responsive")
                    tObj.SearchSettings = objRow("SearchSettings")
                    tObj.PriceHidden = objRow("PriceHidden")

                    ' Insert replaces any entry with this key. NoAbsoluteExpiration combined with
                    ' CacheExpire makes it a sliding entry that expires after that span without
                    ' access. Because the insert sits inside the loop, each later row overwrites
                    ' the earlier one.
                    HttpContext.Current.Cache.Insert("DataTypes.Webshop.Settings", tObj, Nothing, Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                    tCached = tObj
                Next

                objDS.Dispose()
            End If

            ' Copies into this instance rather than returning the cached object, so later property
            ' sets here never reach the shared copy. Every field mapped above must also be copied
            ' here; a field left out keeps its default even though the cache holds the loaded
            ' value.
            If tCached Is Nothing = False Then
                Dim objInfo As Settings = tCached

                ' Values come through the properties of objInfo, so enum-typed ones are converted
                ' back to Integer for the fields.
                _Type = objInfo.Type
                _MemberRegOnSite = objInfo.MemberRegOnSite
                _OnlyShowProducts = objInfo.OnlyShowProducts
                _MenuWithoutLogon = objInfo.MenuWithoutLogon
                _ShowArtNo = objInfo.ShowArtNo
                _ShopingcartPosition = objInfo.ShopingcartPosition
                _ShopingcartPositionMobile = objInfo.ShopingcartPositionMobile
                _ShoppingCartLayout = objInfo.ShoppingCartLayout
                _ShowNews = objInfo.ShowNews
                _OthersAlsoBought = objInfo.OthersAlsoBought
                _ShowShoppingCart = objInfo.ShowShoppingCart
                _ImageMaxHeight = objInfo.ImageMaxHeight
                _ImageMaxWidth = objInfo.ImageMaxWidth
                _ThumbsMaxHeight = objInfo.ThumbsMaxHeight
                _ThumbsMaxWidth = objInfo.ThumbsMaxWidth
                _ThumbsSizeFixed = objInfo.ThumbsSizeFixed
                _MobileMaxHeight = objInfo.MobileMaxHeight
                _MobileMaxWidth = objInfo.MobileMaxWidth
                _ImageBaseMaxHeight = objInfo.ImageBaseMaxHeight
                _ImageBaseMaxWidth = objInfo.ImageBaseMaxWidth
                _ImageBaseSizeFixed = objInfo.ImageBaseSizeFixed
                _TinyMaxHeight = objInfo.TinyMaxHeight
                _TinyMaxWidth = objInfo.TinyMaxWidth
                _TinySizeFixed = objInfo.TinySizeFixed
                _ProductShow = objInfo.ProductShow
                _ProductImage = objInfo.ProductImage
                _FunctionsAllowed = objInfo.FunctionsAllowed
                _PriceIncludeVAT_DB = objInfo.PriceIncludeVAT_DB
                _PriceIncludeVAT_Resellers = objInfo.PriceIncludeVAT_Resellers
                _PriceIncludeVAT_ExcludeVAT = objInfo.PriceIncludeVAT_ExcludeVAT
                _PriceDecimalsMin = objInfo.PriceDecimalsMin
                _Currency_Standard = objInfo.Currency_Standard
                _Currency_Types = objInfo.Currency_Types
                _OrdervalueMin = objInfo.OrdervalueMin
                _CountryDefault = objInfo.CountryDefault
                _AllowedContinents = objInfo.AllowedContinents
                _ValidatePno = objInfo.ValidatePno
                _PhoneMandatory = objInfo.PhoneMandatory
                _NewsletteraddAtCheckout = objInfo.NewsletteraddAtCheckout
                _ShopName = objInfo.ShopName
                _ShopMail = objInfo.ShopMail
                _ShopPhone = objInfo.ShopPhone
                _ShopBankgiro = objInfo.ShopBankgiro
                _ShopPlusgiro = objInfo.ShopPlusgiro
                _ShopIBAN = objInfo.ShopIBAN
                _ShopOrgno = objInfo.ShopOrgno
                _ShopFtax = objInfo.ShopFtax
                _ShopVatRegistration = objInfo.ShopVatRegistration
                _ShopCompany = objInfo.ShopCompany
                _ShopAddress = objInfo.ShopAddress
                _ShopZipCode = objInfo.ShopZipCode
                _ShopCity = objInfo.ShopCity
                _ShopHomepage = objInfo.ShopHomepage
                _PriceIncludeVAT = objInfo.PriceIncludeVAT
                _AvailabilityShow = objInfo.AvailabilityShow
                _AvailabilityType = objInfo.AvailabilityType
                _SortingTypes = objInfo.SortingTypes
                _DisplaySettings_OthersHavePurchased = objInfo.DisplaySettings_OthersHavePurchased
                _DisplaySettings_WeRecommend = objInfo.DisplaySettings_WeRecommend
                _OrdervalueMinReseller = objInfo.OrdervalueMinReseller
                _Responsive = objInfo.Responsive
                _SearchSettings = objInfo.SearchSettings
                _PriceHidden = objInfo.PriceHidden
            End If
        Catch ex As Exception
            ' Wraps the failure with the stage number so the message shows whether connecting,
            ' querying or mapping failed; the original exception is kept as InnerException.
            Throw New Exception("Unable to fill with data from database (DataTypes.Webshop.Settings.Fill) [" & mCount & "] " & ex.Message, ex)
        Finally
            ' Closes the connection on every path, including when an exception is thrown between
            ' Open and the explicit Close.
            tData.objConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Checks in order. Id -1 is allowed for Member and MixShop shops without consulting the list.
    ''' MemberReseller is allowed for Reseller shops. An empty list allows nothing. A single number
    ''' must equal the id; otherwise the ';'-separated ids are compared one by one. Example:
    ''' "3;7;12" gives True for 7 and False for 1.
    ''' </summary>
    Public Function IsFunctionAllowed(ByVal FunctionId As Integer) As Boolean
        ' Or evaluates both comparisons; either shop type is enough for id -1.
        If FunctionId = -1 AndAlso (Me.Type = tType.Member Or Me.Type = tType.MixShop) Then
            Return True
        ElseIf FunctionId = SiteFunctions.tFunction.MemberReseller AndAlso Me.Type = tType.Reseller Then
            Return True '2023-09-22
        ElseIf _FunctionsAllowed.Length = 0 Then
            Return False
        ElseIf IsNumeric(_FunctionsAllowed) Then
            If CType(_FunctionsAllowed, Integer) = FunctionId Then
                Return True
            Else
                Return False
            End If
        Else
            ' Returns on the first match. An empty piece, such as one left by a trailing ';',
            ' throws InvalidCastException only if the loop reaches it before a match.
            For Each tS As String In _FunctionsAllowed.Split(";")
                If CType(tS, Integer) = FunctionId Then
                    Return True
                End If
            Next

            Return False
        End If
    End Function

    ''' <summary>
    ''' One language's texts. The list of all languages lives in the application cache under its own
    ''' key, separate from the Settings entry.
    ''' </summary>
    <Serializable()> Public Class Texts
        Private tData As New QuasaDex.Provider.DataProvider

        Private _LanguageId As Integer = 0
        Private _ConfirmationExtraInfo As String = ""
        Private _TermsAndConditions As String = ""

        ''' <summary>
        ''' Only runs CheckCache and loads nothing, so a new Texts has LanguageId 0 and empty texts
        ''' until a caller sets them.
        ''' </summary>
        Public Sub New()
            Dim mControl As New Functions.Control
            mControl.CheckCache()
        End Sub

        Public Property LanguageId() As Integer
            Get
                Return _LanguageId
            End Get
            Set(ByVal Value As Integer)
                _LanguageId = Value
            End Set
        End Property
        Public Property ConfirmationExtraInfo() As String
            Get
                Return _ConfirmationExtraInfo
            End Get
            Set(ByVal Value As String)
                _ConfirmationExtraInfo = Value
            End Set
        End Property
        Public Property TermsAndConditions() As String
            Get
                Return _TermsAndConditions
            End Get
            Set(ByVal Value As String)
                _TermsAndConditions = Value
            End Set
        End Property

        ''' <summary>
        ''' Ignores this instance's own values and returns the list for all languages, loading it on
        ''' a cache miss. An empty table yields and caches an empty list, which is not Nothing, so
        ''' later reads return it without querying. Callers receive the cached list itself, shared
        ''' with every other reader. mCount marks stages 1 to 4 for the error message.
        ''' </summary>
        Public ReadOnly Property TextsList() As List(Of Texts)
            Get
                Dim mCount As Integer = 0

                Try
                    Dim mCached As List(Of Texts) = CType(HttpContext.Current.Cache("DataTypes.Webshop.Settings.Texts"), List(Of Texts))
                    If mCached Is Nothing Then
                        mCount = 1
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        mCount = 2
                        Dim tS = "SELECT LanguageId, ConfirmationExtraInfo, TermsAndConditions FROM tbl_Webshop_Settings_Texts"
                        Dim objCommand As New SqlDataAdapter(tS, tData.objConn)
                        Dim objDS As New DataSet()
                        objCommand.Fill(objDS, "tblResult")
                        objCommand.Dispose()
                        tData.objConn.Close()

                        mCount = 3
                        Dim mList As New List(Of Texts)
                        ' One Texts per row, in the order the query returns them; nothing here
                        ' enforces one row per LanguageId.
                        For Each objRow As DataRow In objDS.Tables(0).Rows
                            Dim tObj As New Texts
                            tObj.LanguageId = objRow("LanguageId")
                            ' Only ConfirmationExtraInfo passes through RemoveHTML;
                            ' TermsAndConditions is stored exactly as read.
                            tObj.ConfirmationExtraInfo = Functions3DG.Security.RemoveHTML(objRow("ConfirmationExtraInfo"), False, False)
                            tObj.TermsAndConditions = objRow("TermsAndConditions")
                            mList.Add(tObj)
                        Next

                        ' Same sliding expiry as Settings but a separate key, so the two cache
                        ' entries can expire at different times.
                        HttpContext.Current.Cache.Insert("DataTypes.Webshop.Settings.Texts", mList, Nothing, Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        mCached = mList
                        mCount = 4
                    End If

                    Return mCached
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Settings.Texts.TextsList) [" & mCount & "] " & ex.Message, ex)
                Finally
                    ' Also runs after a cache hit or a completed load, since Finally executes
                    ' after the Return value has been chosen.
                    tData.objConn.Close()
                End Try
            End Get
        End Property
    End Class

End Class
End Namespace
