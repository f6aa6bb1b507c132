' Models webshop categories, their per-language texts and their extra fields. Each whole table is
' loaded once into the ASP.NET application cache, and lookups are answered by filtering those
' cached lists. Category.Categories, CategoryText.CategoryTexts, Extrafields.ExtrafieldsList and
' ExtrafieldsText.ExtrafieldsTextList each query the customer database on a cache miss and store
' the full list with a sliding expiry from Control.CacheExpire. Per-object properties such as
' Category.CategoryTexts reach those lists through a throwaway instance and filter by id, while
' CategoryText.URL climbs the cached category tree to build a path under the webshop page.
' FilterData runs its own queries to gather manufacturers, global extra fields and their distinct
' values for a set of categories, and everything here needs a current HttpContext.
Imports QuasaDex.DataTypes.SiteFunctions
Imports QuasaDex.Functions
Imports QuasaDex.Handlers
Imports QuasaDex.Handlers.Webshop.Controls
Imports QuasaDex.Provider
Imports System.Web
Imports Functions3DG

Namespace DataTypes.Webshop
  ''' <summary>
  ''' Holds one row of tbl_Webshop_Category; an instance made with New also serves as a handle for
  ''' reading the shared cached list through Categories.
  ''' </summary>
  <Serializable()>
  Public Class Category
#Region " Variables "

    ''' <summary>
    ''' Each instance gets its own DataProvider; it is opened only when this instance's Categories
    ''' read misses the cache.
    ''' </summary>
    Private tData As New DataProvider
    Private _CategoryId As Integer
    ''' <summary>
    ''' URL stops climbing when it reaches a parent id of 0, and MainParent treats both 0 and no
    ''' value as top level.
    ''' </summary>
    Private _ParentId As Integer?
    Private _NodeLevel As Integer
    Private _NodePosition As Integer
    Private _TypeID As tTypeID
    ''' <summary>
    ''' Kept as Integer but exposed through ListType as ProductLists.tListType.
    ''' </summary>
    Private _ListType As Integer
    Private _Blocked As Boolean
    Private _OnlyResellers As Boolean
    Private _AlfabetChoice As Boolean
    Private _AvailabilityType As Integer
    ''' <summary>
    ''' The default of 6 applies only to instances not filled from the database; Categories
    ''' overwrites it from the ProductPerPage column.
    ''' </summary>
    Private _ProductPerPage As Integer = 6
    Private _StandardWeight As Integer
    Private _StandardVAT As Integer
    Private _StandardUnit As String
    Private _Hidden As Boolean = False
    Private _ButtonType As tButtonType = tButtonType.None
    Private _Discount As Integer = 0
    Private _DiscountType As Product.eDiscountType = Product.eDiscountType.Percent
    Private _SubcategoriesInContent As Boolean = False
    ''' <summary>
    ''' 0 means MainParent has not been computed yet; the first read stores the result here.
    ''' </summary>
    Private _MainParent As Integer = 0
    ''' <summary>
    ''' Starts empty, not Nothing, so the first ExtrafieldsList read sees Count = 0 and loads from
    ''' the cache.
    ''' </summary>
    Private _ExtrafieldsList As List(Of Extrafields) = New List(Of Extrafields)

#End Region

    '---------------------------------------------------------------------------------
    ' Nested types
    '---------------------------------------------------------------------------------
#Region " Nested types "

    ''' <summary>
    ''' Holds one language's name, description and SEO texts for a category and derives that
    ''' category's page URL; like Category, a bare instance is also used to reach the cached list in
    ''' CategoryTexts.
    ''' </summary>
    <Serializable()>
    Public Class CategoryText
#Region " Variables "

      Private tData As New DataProvider
      Private _TextId As Integer
      Private _CategoryId As Integer
      Private _Language As Integer = 0
      Private _Name As String
      Private _Description As String
      Private _Title As String = ""
      Private _MetaKeywords As String = ""
      Private _MetaDescription As String = ""

      ''' <summary>
      ''' _Url and _UrlMobile stay Nothing until URL first runs; URL then sets both to at least an
      ''' empty string, and resets them to Nothing when it fails so the next read tries again.
      ''' </summary>
      Private _Url As String = Nothing
      Private _UrlMobile As String = Nothing
      ''' <summary>
      ''' Set by URL for internal or external link categories, which makes URL return the address
      ''' without the -cid suffix.
      ''' </summary>
      Private _UrlIsLink As Boolean = False

#End Region

      ''' <summary>
      ''' Runs CheckCache on every construction, including the temporary instances made only to read
      ''' the cached lists.
      ''' </summary>
      Sub New()
        Dim CheckCache As New Functions.Control
        CheckCache.CheckCache()
      End Sub

      '---------------------------------------------------------------------------------
      ' Properties
      '---------------------------------------------------------------------------------
#Region " Properties "
      Public Property TextId() As Integer
        Get
          Return _TextId
        End Get
        Set(value As Integer)
          _TextId = value
        End Set
      End Property
      Public Property CategoryId() As Integer
        Get
          Return _CategoryId
        End Get
        Set(value As Integer)
          _CategoryId = value
        End Set
      End Property
      Public Property Language() As Integer
        Get
          Return _Language
        End Get
        Set(value As Integer)
          _Language = value
        End Set
      End Property
      Public Property Name() As String
        Get
          Return _Name
        End Get
        Set(value As String)
          _Name = value
        End Set
      End Property
      Public Property Description() As String
        Get
          Return _Description
        End Get
        Set(value As String)
          _Description = value
        End Set
      End Property
      Public Property Title() As String
        Get
          Return _Title
        End Get
        Set(value As String)
          _Title = value
        End Set
      End Property
      Public Property MetaKeywords() As String
        Get
          Return _MetaKeywords
        End Get
        Set(value As String)
          _MetaKeywords = value
        End Set
      End Property
      Public Property MetaDescription() As String
        Get
          Return _MetaDescription
        End Get
        Set(value As String)
          _MetaDescription = value
        End Set
      End Property

      ''' <summary>
      ''' Builds the address once per instance and reuses it. Link categories take it from
      ''' Description; other categories get this language's webshop page URL followed by one
      ''' lowercase, UrlCharFix-converted name segment per ancestor, root first. Example: category
      ''' 12 named Shoes under category 3 named Clothing whose ParentId is 0, with webshop page URL
      ''' /shop and names converting to clothing and shoes, stores /shop/clothing/shoes and returns
      ''' /shop/clothing/shoes-cid12, or /shop/clothing/shoes when NoIdInString is True.
      ''' </summary>
      ReadOnly Property URL(Optional IsMobile As Boolean = False, Optional NoIdInString As Boolean = False) As String
        Get
          ' DebugNo records the last step reached and is put into the exception message, so a
          ' failure can be placed within the getter.
          Dim DebugNo As Integer = 0

          Try
            DebugNo = 10
            ' The lock on this instance keeps two requests from building the stored URL fields at
            ' the same time when the instance comes from the shared cached list.
            SyncLock Me
            ' Either field being Nothing triggers a rebuild of both, since the code sets and
            ' clears them together.
            If _Url Is Nothing Or _UrlMobile Is Nothing Then
              DebugNo = 20
              Dim PageTexts As New PageText
              ' Both start empty so that a language without a webshop page still yields a path,
              ' just with no page prefix.
              _Url = ""
              _UrlMobile = ""
              DebugNo = 30
              ' Desktop and mobile webshop pages for this language are looked up separately; a
              ' missing one leaves only that prefix empty.
              If PageTexts.PageTexts.Exists(Function(n) (n.PageType = Page.tType.Webshop And n.IsMobile = False And n.Language = _Language)) Then
                _Url = PageTexts.PageTexts.Find(Function(n) (n.PageType = Page.tType.Webshop And n.IsMobile = False And n.Language = _Language)).URL
              End If
              DebugNo = 40
              If PageTexts.PageTexts.Exists(Function(n) (n.PageType = Page.tType.Webshop And n.IsMobile = True And n.Language = _Language)) Then
                _UrlMobile = PageTexts.PageTexts.Find(Function(n) (n.PageType = Page.tType.Webshop And n.IsMobile = True And n.Language = _Language)).URL
              End If
              DebugNo = 50
              PageTexts = Nothing

              DebugNo = 100
              Dim Categorys As New Category
              DebugNo = 110
              ' A category typed LinkInternal or LinkExternal points elsewhere, so its address
              ' comes from this text's Description instead of the tree path.
              If Categorys.Categories.Exists(Function(n) (n.CategoryId = _CategoryId And (n.TypeID = Category.tTypeID.LinkInternal Or n.TypeID = Category.tTypeID.LinkExternal))) Then
                DebugNo = 120
                ' Description is cleaned in place, first by RemoveHTML with True and then again
                ' with spaces and line breaks stripped, so this instance's Description stays
                ' changed after the first URL read.
                _Description = Functions3DG.Security.RemoveHTML(_Description, True)
                _Description = Functions3DG.Security.RemoveHTML(_Description).Replace(" ", "").Replace(vbCrLf, "")
                ' A |pagelink or |nomobile marker, in any letter case, sends the text without its
                ' pipe characters to TextHandler.tcPageLink, whose Literal text becomes the
                ' address; IsMobile matters only on this first build, because the result is stored
                ' for both variants.
                If _Description.ToLower.IndexOf("|pagelink") >= 0 OrElse _Description.ToLower.IndexOf("|nomobile") >= 0 Then
                  With New TextHandler
                    .IsMobile = IsMobile
                    _Url = CType(.tcPageLink(_Description.Replace("|", "")), System.Web.UI.WebControls.Literal).Text
                  End With
                Else
                  _Url = _Description
                End If
                ' Links use the same address for desktop and mobile.
                _UrlMobile = _Url
                _UrlIsLink = True
              Else
                DebugNo = 200
                Dim UrlAddOn As String = ""

                ' Climbs from this category through ParentId until the id is 0, prepending one
                ' segment per level so the root-most name ends up first.
                Dim LocalCategoryId As Integer = _CategoryId
                While LocalCategoryId <> 0
                  DebugNo = 210
                  Dim LocalCategory As Category = Categorys.Categories.Find(Function(n) n.CategoryId = LocalCategoryId)
                  DebugNo = 220
                  ' An ancestor missing from the cached list, which holds only active categories,
                  ' empties the whole URL; the empty strings are kept, so later reads return empty
                  ' without walking again.
                  If LocalCategory Is Nothing Then
                    DebugNo = 230
                    _Url = ""
                    _UrlMobile = ""
                    Return ""
                  End If

                  DebugNo = 240
                  ' Takes the ancestor's name in this text's language, lowercased before
                  ' UrlCharFix converts it for use in a path.
                  Dim LocalCategoryUrl As String = Functions3DG.Conversion.UrlCharFix(LocalCategory.CategoryTexts.Find(Function(n) n.Language = _Language).Name.ToLower)
                  DebugNo = 250
                  LocalCategoryId = LocalCategory.ParentId
                  DebugNo = 260
                  UrlAddOn = "/" & LocalCategoryUrl & UrlAddOn
                  DebugNo = 270
                End While

                DebugNo = 280
                ' The segments are appended to whichever page prefixes were found; with no webshop
                ' page the address starts with the category segments alone.
                _Url += UrlAddOn
                _UrlMobile += UrlAddOn

              End If

              DebugNo = 400
              Categorys = Nothing
            End If
            End SyncLock

            DebugNo = 500
            ' Only this choice of variant and the suffix below depend on the arguments; the stored
            ' addresses are reused as they are.
            Dim RowUrl As String = If(IsMobile, _UrlMobile, _Url)
            ' An empty address is returned as is, without the -cid suffix.
            If RowUrl.Length = 0 Then
              Return ""
            ElseIf NoIdInString Or _UrlIsLink Then
              Return RowUrl
            Else
              ' Ordinary categories get -cid and the id appended, for example -cid12.
              Return RowUrl & "-cid" & _CategoryId
            End If
          Catch ex As Exception
            ' Clearing both fields makes the next read rebuild instead of keeping a half-built
            ' address.
            _Url = Nothing
            _UrlMobile = Nothing
            Throw New Exception("Unable to calculate URL (DataTypes.Webshop.CategoryText.URL) [" & DebugNo & "] " & ex.Message, ex)
          End Try
        End Get
      End Property
      ''' <summary>
      ''' Default property, so text(True) is shorthand for text.URL(True).
      ''' </summary>
      Default ReadOnly Property Item(IsMobile As Boolean, Optional NoIdInString As Boolean = False) As String
        Get
          Return URL(IsMobile, NoIdInString)
        End Get
      End Property


      ''' <summary>
      ''' Returns every text row of active categories, loaded once into the application cache under
      ''' DataTypes.Webshop.CategoryText and ordered by category, language and id. The same list and
      ''' the same objects come back on every read, so addresses computed by URL persist on them
      ''' until the cache entry expires, and callers that change the list change it for everyone.
      ''' </summary>
      Public ReadOnly Property CategoryTexts() As List(Of CategoryText)
        Get
          Dim DebugNo As Integer = 0
          Try
            If HttpContext.Current.Cache("DataTypes.Webshop.CategoryText") Is Nothing Then
              DebugNo = 1
              tData.SetConnection(DataProvider.ConnectionType.Customer)
              tData.objConn.Open()

              DebugNo = 2
              ' The WHERE on tbl_Webshop_Category.Active rejects rows where the outer join found
              ' no category, so texts of missing or inactive categories are left out.
              Dim SqlQuery As String = "SELECT tbl_Webshop_Category_Text.id, tbl_Webshop_Category_Text.Category, tbl_Webshop_Category_Text.Language, tbl_Webshop_Category_Text.Name, tbl_Webshop_Category_Text.Description, tbl_Webshop_Category_Text.Title, tbl_Webshop_Category_Text.MetaKeywords, tbl_Webshop_Category_Text.MetaDescription FROM tbl_Webshop_Category_Text LEFT OUTER JOIN tbl_Webshop_Category ON tbl_Webshop_Category_Text.Category = tbl_Webshop_Category.id WHERE (tbl_Webshop_Category.Active = 1) ORDER BY tbl_Webshop_Category_Text.Category, tbl_Webshop_Category_Text.Language, tbl_Webshop_Category_Text.id"
              Dim Adap As New SqlClient.SqlDataAdapter(SqlQuery, tData.objConn)
              Dim DS As New DataSet
              Adap.Fill(DS, "tblResult")
              Adap.Dispose()
              ' Closed as soon as the data is filled; the Finally below closes it again on the
              ' failure paths.
              tData.objConn.Close()

              DebugNo = 3
              Dim Ret As New List(Of CategoryText)
              For Each DRow As DataRow In DS.Tables(0).Rows
                Dim cText As New CategoryText
                cText.TextId = DRow("id")
                cText.CategoryId = DRow("Category")
                cText.Language = DRow("Language")
                cText.Name = DRow("Name")
                cText.Description = DRow("Description")
                cText.Title = DRow("Title")
                cText.MetaKeywords = DRow("MetaKeywords")
                cText.MetaDescription = DRow("MetaDescription")

                Ret.Add(cText)
              Next

              DebugNo = 4
              ' Stored with no absolute expiry and Control.CacheExpire as sliding expiry, so the
              ' list stays as long as it keeps being read within that span.
              HttpContext.Current.Cache.Insert("DataTypes.Webshop.CategoryText", Ret, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
            End If
            Return HttpContext.Current.Cache("DataTypes.Webshop.CategoryText")
          Catch ex As Exception
            Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.CategoryText.CategoryTexts) [" & DebugNo & "] " & ex.Message, ex)
          Finally
            ' Closing an already closed SqlConnection has no effect, so this is fine on the
            ' success path too.
            tData.objConn.Close()
          End Try
        End Get
      End Property
#End Region
    End Class
    ''' <summary>
    ''' Describes an extra field defined for a category, with per-language labels in
    ''' ExtrafieldsText; ShowType and OkToShow decide whether the current visitor may see it.
    ''' </summary>
    <Serializable()>
    Public Class Extrafields
#Region " Variables "

      Private tData As New DataProvider
      Private _ExtrafieldsId As Integer = 0
      Private _CategoryId As Integer
      Private _GlobalValue As Boolean = False
      Private _Sort As Integer = 1
      Private _ShowType As tShowType = tShowType.All
      Private _SearchType As tSearchType = tSearchType.None
      Private _ExtrafieldsTextList As New List(Of ExtrafieldsText)

#End Region

      '---------------------------------------------------------------------------------
      ' Nested types
      '---------------------------------------------------------------------------------
#Region " Nested types "

      ''' <summary>
      ''' One language's label for an extra field; a bare instance also gives access to the cached
      ''' list of all labels.
      ''' </summary>
      <Serializable()>
      Public Class ExtrafieldsText
#Region " Variables "

        Private tData As New DataProvider
        Private _ExtrafieldsId As Integer
        ''' <summary>
        ''' LanguageId defaults to 1 for instances not filled from the database.
        ''' </summary>
        Private _LanguageId As Integer = 1
        Private _Text As String = ""

#End Region

#Region " Properties "

        Public Property ExtrafieldsId() As Integer
          Get
            Return _ExtrafieldsId
          End Get
          Set(ByVal value As Integer)
            _ExtrafieldsId = value
          End Set
        End Property
        Public Property LanguageId() As Integer
          Get
            Return _LanguageId
          End Get
          Set(ByVal value As Integer)
            _LanguageId = value
          End Set
        End Property
        Public Property Text() As String
          Get
            Return _Text
          End Get
          Set(ByVal value As String)
            _Text = value
          End Set
        End Property

#End Region

        ''' <summary>
        ''' Loads all rows of tbl_Webshop_Category_Extrafields_Text into the application cache once,
        ''' ordered by field, language and id, and returns that shared list on later reads.
        ''' </summary>
        Public ReadOnly Property ExtrafieldsTextList() As List(Of ExtrafieldsText)
          Get
            Dim DebugNo As Integer = 0
            Try
              If HttpContext.Current.Cache("DataTypes.Webshop.Category.Extrafields.ExtrafieldsText") Is Nothing Then
                DebugNo = 1
                tData.SetConnection(DataProvider.ConnectionType.Customer)
                tData.objConn.Open()

                DebugNo = 2
                Dim SqlQuery As String = "SELECT id, ExtrafieldsId, LanguageId, Text FROM tbl_Webshop_Category_Extrafields_Text ORDER BY ExtrafieldsId, LanguageId, id"
                Dim Adap As New SqlClient.SqlDataAdapter(SqlQuery, tData.objConn)
                Dim DS As New DataSet
                Adap.Fill(DS, "tblResult")
                Adap.Dispose()
                tData.objConn.Close()

                DebugNo = 3
                Dim Ret As New List(Of ExtrafieldsText)
                For Each DRow As DataRow In DS.Tables(0).Rows
                  Dim ExtrafieldsText As New ExtrafieldsText
                  ExtrafieldsText.ExtrafieldsId = DRow("ExtrafieldsId")
                  ExtrafieldsText.LanguageId = DRow("LanguageId")
                  ExtrafieldsText.Text = DRow("Text")
                  Ret.Add(ExtrafieldsText)
                Next

                DebugNo = 4
                HttpContext.Current.Cache.Insert("DataTypes.Webshop.Category.Extrafields.ExtrafieldsText", Ret, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
              End If
              Return HttpContext.Current.Cache("DataTypes.Webshop.Category.Extrafields.ExtrafieldsText")
            Catch ex As Exception
              Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Category.Extrafields.ExtrafieldsText.ExtrafieldsTextList) [" & DebugNo & "] " & ex.Message, ex)
            Finally
              tData.objConn.Close()
            End Try
          End Get
        End Property

      End Class

#End Region

#Region " Enums "

      ''' <summary>
      ''' Values come from the ShowType column; All needs no login check, while the other two depend
      ''' on whether the visitor is logged in as a webshop reseller.
      ''' </summary>
      Public Enum tShowType
        All = 0
        NotReseller = 1
        IsReseller = 2
      End Enum
      Public Enum tSearchType
        None = 0
        Dropdown = 1
      End Enum

#End Region

      Public Property ExtrafieldsId() As Integer
        Get
          Return _ExtrafieldsId
        End Get
        Set(ByVal value As Integer)
          _ExtrafieldsId = value
        End Set
      End Property
      Public Property CategoryId() As Integer
        Get
          Return _CategoryId
        End Get
        Set(ByVal value As Integer)
          _CategoryId = value
        End Set
      End Property
      Public Property GlobalValue() As Boolean
        Get
          Return _GlobalValue
        End Get
        Set(ByVal value As Boolean)
          _GlobalValue = value
        End Set
      End Property
      Public Property Sort() As Integer
        Get
          Return _Sort
        End Get
        Set(ByVal value As Integer)
          _Sort = value
        End Set
      End Property
      Public Property ShowType() As tShowType
        Get
          Return _ShowType
        End Get
        Set(ByVal value As tShowType)
          _ShowType = value
        End Set
      End Property
      ''' <summary>
      ''' Returns True for All, the inverse of the reseller login state for NotReseller, the login
      ''' state itself for IsReseller, and True for any other value. FilterData builds a temporary
      ''' instance with only ShowType set so that it can reuse this check.
      ''' </summary>
      Public ReadOnly Property OkToShow() As Boolean
        Get
          Dim DebugNo As Integer = 0
          Try
            DebugNo = 10
            If _ShowType = tShowType.All Then
              Return True
            End If

            Dim LoginHandle As New LoginHandler()
            Select Case _ShowType
              Case tShowType.NotReseller
                Return Functions3DG.Conversion.BooleanReverse(LoginHandle.IsLogedIn(PasswordProtection.tFromFunction.WebshopReseller))
              Case tShowType.IsReseller
                Return LoginHandle.IsLogedIn(PasswordProtection.tFromFunction.WebshopReseller)
            End Select
            LoginHandle = Nothing

            Return True
          Catch ex As Exception
            Throw New Exception("Unable to determine state (DataTypes.Webshop.Category.Extrafields.OkToShow) [" & DebugNo & "] " & ex.Message, ex)
          End Try
        End Get
      End Property
      Public Property SearchType() As tSearchType
        Get
          Return _SearchType
        End Get
        Set(ByVal value As tSearchType)
          _SearchType = value
        End Set
      End Property

      Public ReadOnly Property ExtrafieldsTextList() As List(Of ExtrafieldsText)
        Get
          ' Filled lazily from the shared label list by this field's id; an empty result is not
          ' remembered, so a field without labels filters the cached list again on each read.
          If _ExtrafieldsTextList Is Nothing OrElse _ExtrafieldsTextList.Count = 0 Then
            _ExtrafieldsTextList = (New ExtrafieldsText).ExtrafieldsTextList.FindAll(Function(n) n.ExtrafieldsId = _ExtrafieldsId)
          End If
          Return _ExtrafieldsTextList
        End Get
      End Property
      ''' <summary>
      ''' Returns all extra field definitions from tbl_Webshop_Category_Extrafields, cached once and
      ''' ordered by category, sort and id; Category.ExtrafieldsList filters this list per category.
      ''' </summary>
      Public ReadOnly Property ExtrafieldsList() As List(Of Extrafields)
        Get
          Dim DebugNo As Integer = 0
          Try
            If HttpContext.Current.Cache("DataTypes.Webshop.Category.Extrafields") Is Nothing Then
              DebugNo = 1

              tData.SetConnection(DataProvider.ConnectionType.Customer)
              tData.objConn.Open()

              DebugNo = 2
              Dim SqlQuery As String = "SELECT id, CategoryId, GlobalValue, Sort, ShowType, SearchType FROM tbl_Webshop_Category_Extrafields ORDER BY CategoryId, Sort, id"
              Dim Adap As New SqlClient.SqlDataAdapter(SqlQuery, tData.objConn)
              Dim DS As New DataSet
              Adap.Fill(DS, "tblResult")
              Adap.Dispose()
              tData.objConn.Close()

              DebugNo = 3
              Dim Ret As New List(Of Extrafields)
              For Each DRow As DataRow In DS.Tables(0).Rows
                Dim Extrafields As New Extrafields
                Extrafields.ExtrafieldsId = DRow("id")
                Extrafields.CategoryId = DRow("CategoryId")
                Extrafields.GlobalValue = DRow("GlobalValue")
                Extrafields.Sort = DRow("Sort")
                Extrafields.ShowType = DRow("ShowType")
                Extrafields.SearchType = DRow("SearchType")
                Ret.Add(Extrafields)
              Next

              DebugNo = 4
              HttpContext.Current.Cache.Insert("DataTypes.Webshop.Category.Extrafields", Ret, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
            End If
            Return HttpContext.Current.Cache("DataTypes.Webshop.Category.Extrafields")
          Catch ex As Exception
            Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Category.Extrafields.ExtrafieldsList) [" & DebugNo & "] " & ex.Message, ex)
          Finally
            tData.objConn.Close()
          End Try
        End Get
      End Property
    End Class

    ''' <summary>
    ''' Gathers filter choices for a product list over one or more categories: distinct
    ''' manufacturers, global extra fields the current visitor may see, and the distinct values
    ''' products hold for those fields. All work happens in the constructor, and each result list is
    ''' either Nothing or non-empty, never an empty list.
    ''' </summary>
    Protected Friend Class FilterData
#Region " Variables "

      Dim tData As New DataProvider

#End Region

#Region " Nested types "

      ''' <summary>
      ''' Used both for a field (id, sort, label) and for a field value (id and value text, with
      ''' Sort left at 0).
      ''' </summary>
      Public Structure StructuredExtrafield
#Region " Properties "

        Public Property ExtrafieldsId As Integer
        Public Property Sort As Integer
        Public Property Text As String

#End Region

      End Structure

#End Region


      ''' <summary>
      ''' With an empty category list getData is skipped and all three result lists stay Nothing;
      ''' Categories itself must not be Nothing, since its Count is read here.
      ''' </summary>
      Public Sub New(Categories As List(Of Integer), Language As Integer)
        CategoriesId = Categories
        LanguageId = Language
        If CategoriesId.Count > 0 Then
          getData()
        End If
      End Sub

      '------------------------------------------------------------------------------------
      ' Properties
      '------------------------------------------------------------------------------------
#Region " Properties "

      Private Property CategoriesId As List(Of Integer) = Nothing
      Private Property LanguageId As Integer = 0
      Private _Manufacturer As List(Of String) = Nothing
      Private _Extrafields As List(Of StructuredExtrafield) = Nothing
      Private _ExtrafieldsValues As List(Of StructuredExtrafield) = Nothing
      Public ReadOnly Property Manufacturer() As List(Of String)
        Get
          Return _Manufacturer
        End Get
      End Property
      Public ReadOnly Property Extrafields() As List(Of StructuredExtrafield)
        Get
          Return _Extrafields
        End Get
      End Property
      Public ReadOnly Property ExtrafieldsValues() As List(Of StructuredExtrafield)
        Get
          Return _ExtrafieldsValues
        End Get
      End Property
#End Region

      ''' <summary>
      ''' Runs three queries in order on one connection: manufacturers, then extra fields, then the
      ''' values of those fields. The third query depends on the second and is skipped when no field
      ''' survives the visibility check. Category ids and LanguageId are integers formatted directly
      ''' into the SQL text.
      ''' </summary>
      Private Function getData() As Boolean
        Dim DebugNo As Integer = 0
        Try
          '------------------------------------------------------------------------------------
          ' Open database connection
          '------------------------------------------------------------------------------------
          DebugNo = 10
          tData.SetConnection(DataProvider.ConnectionType.Customer)
          tData.objConn.Open()

          '------------------------------------------------------------------------------------
          ' Get Manufacturer
          '------------------------------------------------------------------------------------
          DebugNo = 20
          ' Builds one OR condition per category; for categories 4 and 7 it becomes
          ' (tbl_Webshop_Products_Category.CategoryId = 4) OR
          ' (tbl_Webshop_Products_Category.CategoryId = 7).
          Dim FilterDataWhere As String = ""
          For Each CID As Integer In CategoriesId
            FilterDataWhere += If(FilterDataWhere.Length > 0, " OR ", "") & String.Format("(tbl_Webshop_Products_Category.CategoryId = {0})", CID)
          Next
          DebugNo = 30
          ' GROUP BY Manufacturer yields each manufacturer once, even when many active, non-hidden
          ' products in these categories share it.
          Dim SqlQuery As String = String.Format("SELECT tbl_Webshop_Products.Manufacturer FROM tbl_Webshop_Products INNER JOIN tbl_Webshop_Products_Category ON tbl_Webshop_Products.id = tbl_Webshop_Products_Category.ProductId WHERE (tbl_Webshop_Products.Active = 1) AND (tbl_Webshop_Products.Hidden = 0) AND ({0}) GROUP BY tbl_Webshop_Products.Manufacturer ORDER BY tbl_Webshop_Products.Manufacturer", FilterDataWhere)
          Dim Adap As New SqlClient.SqlDataAdapter(SqlQuery, tData.objConn)
          Dim DS As New DataSet
          Adap.Fill(DS, "tblResult")
          Adap.Dispose()

          '------------------------------------------------------------------------------------
          ' Insert in to list
          '------------------------------------------------------------------------------------
          DebugNo = 40
          If DS.Tables(0).Rows.Count > 0 Then
            DebugNo = 50
            _Manufacturer = New List(Of String)
            For Each DRow As DataRow In DS.Tables(0).Rows
              ' Blank or whitespace-only names are dropped; if none remain, the list is set back
              ' to Nothing.
              If DRow("Manufacturer").ToString.Trim.Length > 0 Then
                _Manufacturer.Add(DRow("Manufacturer"))
              End If
            Next
            If _Manufacturer.Count = 0 Then
              _Manufacturer = Nothing
            End If
          End If

          '------------------------------------------------------------------------------------
          ' Get Extrafields
          '------------------------------------------------------------------------------------
          DebugNo = 100
          FilterDataWhere = ""
          For Each CID As Integer In CategoriesId
            FilterDataWhere += If(FilterDataWhere.Length > 0, " OR ", "") & String.Format("(tbl_Webshop_Category_Extrafields.CategoryId = {0})", CID)
          Next
          DebugNo = 110
          ' Takes only fields with GlobalValue = 1 and a label in the requested language; the
          ' INNER JOIN drops fields without such a label.
          SqlQuery = String.Format("SELECT tbl_Webshop_Category_Extrafields.id, tbl_Webshop_Category_Extrafields.CategoryId, tbl_Webshop_Category_Extrafields.GlobalValue, tbl_Webshop_Category_Extrafields.Sort, tbl_Webshop_Category_Extrafields.ShowType, tbl_Webshop_Category_Extrafields.SearchType, tbl_Webshop_Category_Extrafields_Text.Text FROM tbl_Webshop_Category_Extrafields INNER JOIN tbl_Webshop_Category_Extrafields_Text ON tbl_Webshop_Category_Extrafields.id = tbl_Webshop_Category_Extrafields_Text.ExtrafieldsId WHERE (tbl_Webshop_Category_Extrafields_Text.LanguageId = {1}) AND (tbl_Webshop_Category_Extrafields.GlobalValue = 1) AND ({0})", FilterDataWhere, LanguageId)
          Adap = New SqlClient.SqlDataAdapter(SqlQuery, tData.objConn)
          DS = New DataSet
          Adap.Fill(DS, "tblResult")
          Adap.Dispose()

          '------------------------------------------------------------------------------------
          ' Insert in to list
          '------------------------------------------------------------------------------------
          DebugNo = 120
          If DS.Tables(0).Rows.Count > 0 Then
            DebugNo = 130
            For Each DRow As DataRow In DS.Tables(0).Rows
              ' ShowType 0 (All) is kept without a check, so the login lookup runs only for the
              ' reseller-dependent types.
              If DRow("ShowType") <> 0 Then
                Dim ShowType As Category.Extrafields.tShowType = DRow("ShowType")
                ' A throwaway Extrafields with only ShowType set reuses OkToShow to test the
                ' current visitor's reseller login.
                Dim Show As Boolean = (New Category.Extrafields() With {.ShowType = ShowType}).OkToShow
                If Not Show Then
                  Continue For
                End If
              End If

              If _Extrafields Is Nothing Then
                _Extrafields = New List(Of StructuredExtrafield)
              End If
              _Extrafields.Add(New StructuredExtrafield With {.ExtrafieldsId = DRow("id"), .Sort = DRow("Sort"), .Text = DRow("Text")})
            Next
          End If

          '------------------------------------------------------------------------------------
          ' Get Extrafields values
          '------------------------------------------------------------------------------------
          DebugNo = 200
          If _Extrafields IsNot Nothing Then
            DebugNo = 210
            FilterDataWhere = ""
            ' The OR list now holds the kept field ids, for example (ExtrafieldsId = 5) OR
            ' (ExtrafieldsId = 9).
            For Each Extrafield As StructuredExtrafield In Extrafields
              FilterDataWhere += If(FilterDataWhere.Length > 0, " OR ", "") & String.Format("(ExtrafieldsId = {0})", Extrafield.ExtrafieldsId)
            Next

            DebugNo = 220
            ' GROUP BY ExtrafieldsId, Text gives each distinct value once per field; HAVING then
            ' keeps only the chosen fields, and rows are ordered by field and value.
            SqlQuery = String.Format("SELECT ExtrafieldsId, Text FROM tbl_Webshop_Products_Extrafields WHERE (LanguageId = {1}) GROUP BY ExtrafieldsId, Text HAVING {0} ORDER BY ExtrafieldsId, Text", FilterDataWhere, LanguageId)
            Adap = New SqlClient.SqlDataAdapter(SqlQuery, tData.objConn)
            DS = New DataSet
            Adap.Fill(DS, "tblResult")
            Adap.Dispose()

            DebugNo = 230
            If DS.Tables(0).Rows.Count > 0 Then
              DebugNo = 240
              _ExtrafieldsValues = New List(Of StructuredExtrafield)
              For Each DRow As DataRow In DS.Tables(0).Rows
                If DRow("Text").ToString.Trim.Length > 0 Then
                  ' Sort = Nothing gives 0 for an Integer; empty values are skipped, and if none
                  ' remain the list goes back to Nothing.
                  _ExtrafieldsValues.Add(New StructuredExtrafield With {.ExtrafieldsId = DRow("ExtrafieldsId"), .Sort = Nothing, .Text = DRow("Text")})
                End If
              Next
              If _ExtrafieldsValues.Count = 0 Then
                _ExtrafieldsValues = Nothing
              End If
            End If

          End If

          '------------------------------------------------------------------------------------
          ' Close database connection
          '------------------------------------------------------------------------------------
          DebugNo = 300
          tData.objConn.Close()

          Return True
        Catch ex As Exception
          Throw New Exception(String.Format("Unable to get data (DataTypes.Webshop.Category.FilterData) [{0}] {1}", DebugNo, ex.Message), ex)
        Finally
          tData.objConn.Close()
        End Try
      End Function
    End Class

#Region " Enums "

    Public Enum tButtonType
      None = 0
      BuyButton = 1
      BuyButtonWithAmount = 2
      BuyButtonMoreInfo = 3
      BuyButtonMoreInfoWithAmount = 4
      MoreInfo = 5
      BothBuyButtonMoreInfo = 6
      BothBuyButtonMoreInfoWithAmount = 7
    End Enum
    ''' <summary>
    ''' Category kinds from the TypeID column; LinkInternal and LinkExternal make CategoryText.URL
    ''' use the text's Description as the address, and LinkExternal also makes OpenInNewWindow True.
    ''' </summary>
    Public Enum tTypeID
      Ordinary = 1
      News_LastThreeWeeks = 2
      News_NewProductsLabledAsNew = 3
      News_AllLabledAsNew = 4
      Offers = 5
      BestSellers = 6
      AllProducts = 7
      OnlyShow = 8
      AllProductsInSubcategories = 9
      LinkInternal = 10
      LinkExternal = 11
      OnlyShowForNonResellers = 12
    End Enum

#End Region

#End Region


    ''' <summary>
    ''' Runs CheckCache on every construction, including the bare instances created only to reach
    ''' Categories and once per row while Categories loads.
    ''' </summary>
    Public Sub New()
      Dim CheckCache As New Functions.Control
      CheckCache.CheckCache()
    End Sub

    '---------------------------------------------------------------------------------
    ' Properties
    '---------------------------------------------------------------------------------
#Region " Properties "

    Public Property CategoryId() As Integer
      Get
        Return _CategoryId
      End Get
      Set(value As Integer)
        _CategoryId = value
      End Set
    End Property

    Public Property ParentId() As Integer?
      Get
        Return _ParentId
      End Get
      Set(value As Integer?)
        _ParentId = value
      End Set
    End Property

    Public Property NodeLevel() As Integer
      Get
        Return _NodeLevel
      End Get
      Set(value As Integer)
        _NodeLevel = value
      End Set
    End Property

    Public Property NodePosition() As Integer
      Get
        Return _NodePosition
      End Get
      Set(value As Integer)
        _NodePosition = value
      End Set
    End Property

    Public Property TypeID() As tTypeID
      Get
        Return _TypeID
      End Get
      Set(value As tTypeID)
        _TypeID = value
      End Set
    End Property

    ''' <summary>
    ''' Stored in an Integer field and converted to and from ProductLists.tListType here.
    ''' </summary>
    Public Property ListType() As ProductLists.tListType
      Get
        Return _ListType
      End Get
      Set(value As ProductLists.tListType)
        _ListType = value
      End Set
    End Property

    Public Property Blocked() As Boolean
      Get
        Return _Blocked
      End Get
      Set(value As Boolean)
        _Blocked = value
      End Set
    End Property

    Public Property OnlyResellers() As Boolean
      Get
        Return _OnlyResellers
      End Get
      Set(value As Boolean)
        _OnlyResellers = value
      End Set
    End Property

    Public Property AlfabetChoice() As Boolean
      Get
        Return _AlfabetChoice
      End Get
      Set(value As Boolean)
        _AlfabetChoice = value
      End Set
    End Property

    Public Property AvailabilityType As Integer
      Get
        Return _AvailabilityType
      End Get
      Set(value As Integer)
        _AvailabilityType = value
      End Set
    End Property

    Public Property ProductPerPage() As Integer
      Get
        Return _ProductPerPage
      End Get
      Set(value As Integer)
        _ProductPerPage = value
      End Set
    End Property

    Public Property StandardWeight() As Integer
      Get
        Return _StandardWeight
      End Get
      Set(value As Integer)
        _StandardWeight = value
      End Set
    End Property

    Public Property StandardVAT() As Integer
      Get
        Return _StandardVAT
      End Get
      Set(value As Integer)
        _StandardVAT = value
      End Set
    End Property

    Public Property StandardUnit() As String
      Get
        Return _StandardUnit
      End Get
      Set(value As String)
        _StandardUnit = value
      End Set
    End Property

    Public Property Hidden() As Boolean
      Get
        Return _Hidden
      End Get
      Set(value As Boolean)
        _Hidden = value
      End Set
    End Property

    Public Property ButtonType() As tButtonType
      Get
        Return _ButtonType
      End Get
      Set(value As tButtonType)
        _ButtonType = value
      End Set
    End Property

    Public Property Discount() As Integer
      Get
        Return _Discount
      End Get
      Set(value As Integer)
        _Discount = value
      End Set
    End Property
    Public Property DiscountType() As Product.eDiscountType
      Get
        Return _DiscountType
      End Get
      Set(value As Product.eDiscountType)
        _DiscountType = value
      End Set
    End Property

    Public Property SubcategoriesInContent() As Boolean
      Get
        Return _SubcategoriesInContent
      End Get
      Set(value As Boolean)
        _SubcategoriesInContent = value
      End Set
    End Property

    ''' <summary>
    ''' True only for external link categories.
    ''' </summary>
    Public ReadOnly Property OpenInNewWindow() As Boolean
      Get
        Return If(TypeID = tTypeID.LinkExternal, True, False)
      End Get
    End Property

    ''' <summary>
    ''' Id of the topmost ancestor that can be reached, computed once and kept in _MainParent.
    ''' Example: for category 12 with ParentId 3, whose own ParentId is 0, the first pass sets
    ''' LocalMainParent to 3, the next id is 0, and 3 is returned. A top-level category returns its
    ''' own id, and an ancestor missing from the cached active list stops the climb at the last one
    ''' found.
    ''' </summary>
    Protected Friend ReadOnly Property MainParent() As Integer
      Get
        If _MainParent = 0 Then
          Dim LocalMainParent As Integer = _CategoryId

          ' Comparing a Nullable with no value gives Nothing, which If treats as False, so such
          ' categories skip the loop.
          If _ParentId > 0 Then
            Dim LocalCategoryId As Integer = _ParentId
            While LocalCategoryId <> 0
              Dim LocalCategory As Category = Categories.Find(Function(n) n.CategoryId = LocalCategoryId)
              If LocalCategory Is Nothing Then
                Exit While
              End If
              LocalMainParent = LocalCategory.CategoryId
              LocalCategoryId = LocalCategory.ParentId
              LocalCategory = Nothing
            End While
          End If
          _MainParent = LocalMainParent
        End If
        Return _MainParent
      End Get
    End Property

    ''' <summary>
    ''' Every text row of this category, normally one per language, taken from the shared cached
    ''' list; Nothing when the id is 0 or less, as on a fresh instance.
    ''' </summary>
    Public ReadOnly Property CategoryTexts() As List(Of CategoryText)
      Get
        If _CategoryId > 0 Then
          Dim CategoryText As New CategoryText
          Return CategoryText.CategoryTexts.FindAll(Function(n) n.CategoryId = _CategoryId)
        Else
          Return Nothing
        End If
      End Get
    End Property

    ''' <summary>
    ''' Lazily filters the cached definitions by this category's id; an empty result is not
    ''' remembered, so a category without extra fields filters again on each read.
    ''' </summary>
    Public ReadOnly Property ExtrafieldsList() As List(Of Extrafields)
      Get
        If _ExtrafieldsList Is Nothing OrElse _ExtrafieldsList.Count = 0 Then
          _ExtrafieldsList = (New Extrafields).ExtrafieldsList.FindAll(Function(n) n.CategoryId = _CategoryId)
        End If
        Return _ExtrafieldsList
      End Get
    End Property

    ''' <summary>
    ''' Loads every active category once into the application cache under DataTypes.Webshop.Category
    ''' and returns that shared list on later reads. Rows are ordered by level, then parent, then
    ''' position, so top-level categories come first and siblings follow their NodePosition. The
    ''' objects are shared across requests, so values stored on them, such as MainParent, persist
    ''' for the life of the cache entry.
    ''' </summary>
    Public ReadOnly Property Categories() As List(Of Category)
      Get
        Dim DebugNo As Integer = 0
        Try
          If HttpContext.Current.Cache("DataTypes.Webshop.Category") Is Nothing Then
            DebugNo = 1

            tData.SetConnection(DataProvider.ConnectionType.Customer)
            tData.objConn.Open()

            DebugNo = 2
            Dim SqlQuery As String = "SELECT id, ParentId, NodeLevel, NodePosition, TypeID, ListType, Blocked, OnlyResellers, AlfabetChoice, AvailabilityType, ProductPerPage, StandardWeight, StandardVAT, StandardUnit, Hidden, ButtonType, Discount, DiscountType, SubcategoriesInContent FROM tbl_Webshop_Category WHERE Active = 1 ORDER BY NodeLevel ASC, ParentId ASC, NodePosition ASC"
            Dim Adap As New SqlClient.SqlDataAdapter(SqlQuery, tData.objConn)
            Dim DS As New DataSet
            Adap.Fill(DS, "tblResult")
            Adap.Dispose()
            tData.objConn.Close()

            DebugNo = 3
            Dim Ret As New List(Of Category)
            For Each DRow As DataRow In DS.Tables(0).Rows
              Dim Category As New Category
              Category.CategoryId = DRow("id")
              Category.ParentId = DRow("ParentId")
              Category.NodeLevel = DRow("NodeLevel")
              Category.NodePosition = DRow("NodePosition")
              Category.TypeID = DRow("TypeID")
              Category.ListType = DRow("ListType")
              Category.Blocked = DRow("Blocked")
              Category.OnlyResellers = DRow("OnlyResellers")
              Category.AlfabetChoice = DRow("AlfabetChoice")
              Category.AvailabilityType = DRow("AvailabilityType")
              Category.ProductPerPage = DRow("ProductPerPage")
              Category.StandardWeight = DRow("StandardWeight")
              Category.StandardVAT = DRow("StandardVAT")
              Category.StandardUnit = DRow("StandardUnit")
              Category.Hidden = DRow("Hidden")
              Category.ButtonType = DRow("ButtonType")
              Category.Discount = DRow("Discount")
              Category.DiscountType = DRow("DiscountType")
              Category.SubcategoriesInContent = DRow("SubcategoriesInContent")
              Ret.Add(Category)
            Next

            DebugNo = 4
            ' Same sliding expiry as the other lists here, but each list has its own cache key, so
            ' the category list can be reloaded while the text list is still cached.
            HttpContext.Current.Cache.Insert("DataTypes.Webshop.Category", Ret, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
          End If
          Return HttpContext.Current.Cache("DataTypes.Webshop.Category")
        Catch ex As Exception
          Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Category.Categories) [" & DebugNo & "] " & ex.Message, ex)
        Finally
          tData.objConn.Close()
        End Try
      End Get
    End Property
#End Region

  End Class
End Namespace
