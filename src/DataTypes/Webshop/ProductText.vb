' Holds a product's text in one language (name, description, search and SEO fields) and builds the
' product's page URL from it. ProductTexts and ProductTextsDatatable query the customer database
' on every call, without caching, and filter by Product when it is set; rows become objects
' through setListFromDatatable and the DataRow constructor. URL depends on MainCategoryId, which
' asks ProductCategory.ProductMainCategory and keeps a nonzero answer, and then on the category
' texts for that category and language. Product and Language must be set before URL is read.
Imports System.Web.HttpContext
Imports System.Data.SqlClient
Imports Functions3DG.URL

Namespace DataTypes.Webshop
    <Serializable()> _
    Public Class ProductText
        Private tData As New QuasaDex.Provider.DataProvider
        Private _id As Integer
        Private _Product As Integer
        Private _Language As Integer
        ''' <summary>
        ''' String fields start as empty strings, so an instance not filled from a row returns ""
        ''' rather than Nothing.
        ''' </summary>
        Private _Name As String = ""
        Private _Description As String = ""
        Private _Searchwords As String = ""
        Private _Title As String = ""
        Private _MetaKeywords As String = ""
        Private _MetaDescription As String = ""
        ''' <summary>
        ''' 0 means the main category has not been looked up yet; MainCategoryId fills it on first
        ''' use.
        ''' </summary>
        Private _MainCategoryId As Integer = 0

        ''' <summary>
        ''' The default constructor runs CheckCache; the DataRow constructor does not.
        ''' </summary>
        Sub New()
            Dim tFunc As Functions.Control
            tFunc = New Functions.Control
            tFunc.CheckCache()
        End Sub

        ''' <summary>
        ''' Fills every field except _MainCategoryId from the row; see setFromDatarow for the column
        ''' names it expects.
        ''' </summary>
        Sub New(ByVal objRow As DataRow)
            setFromDatarow(objRow)
        End Sub

        ''' <summary>
        ''' The ID of the ProductText
        ''' </summary>
        Public Property Id() As Integer
            Get
                Return _id
            End Get
            Set(ByVal value As Integer)
                _id = value
            End Set
        End Property

        ''' <summary>
        ''' The Product
        ''' </summary>
        Public Property Product() As Integer
            Get
                Return _Product
            End Get
            Set(ByVal value As Integer)
                _Product = value
            End Set
        End Property

        ''' <summary>
        ''' The Language
        ''' </summary>
        Public Property Language() As Integer
            Get
                Return _Language
            End Get
            Set(ByVal value As Integer)
                _Language = value
            End Set
        End Property

        ''' <summary>
        ''' The name of the product
        ''' </summary>
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        ''' <summary>
        ''' The description of the product
        ''' </summary>
        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal value As String)
                _Description = value
            End Set
        End Property

        ''' <summary>
        ''' Optional searchwords for the product
        ''' </summary>
        Public Property Searchwords() As String
            Get
                Return _Searchwords
            End Get
            Set(ByVal value As String)
                _Searchwords = value
            End Set
        End Property

        ''' <summary>
        ''' Product title for SEO
        ''' </summary>
        Public Property Title() As String
            Get
                Return _Title
            End Get
            Set(ByVal value As String)
                _Title = value
            End Set
        End Property

        ''' <summary>
        ''' Product keywords for SEO
        ''' </summary>
        Public Property MetaKeywords() As String
            Get
                Return _MetaKeywords
            End Get
            Set(ByVal value As String)
                _MetaKeywords = value
            End Set
        End Property

        ''' <summary>
        ''' Product description for SEO
        ''' </summary>
        Public Property MetaDescription() As String
            Get
                Return _MetaDescription
            End Get
            Set(ByVal value As String)
                _MetaDescription = value
            End Set
        End Property

        ''' <summary>
        ''' Built from the category URL, a slash, UrlFix of the name, "-pid" and the product id, so
        ''' product 42 ends in "-pid42". Returns "" instead when IsFunctionAllowed(19) is true and
        ''' the product is listed as an alternative of a different main product, or when no category
        ''' text exists for the main category in this language.
        ''' </summary>
        Public ReadOnly Property URL(Optional ByVal IsMobile As Boolean = False) As String
            Get
                Try
                    Dim objSettings As New Webshop.Settings(True)
                    If objSettings.IsFunctionAllowed(19) Then
                        Dim tAlt As New Product.AlternativeProducts
                        ' A product counts as an alternative here only when its main product is a
                        ' different product.
                        If tAlt.AlternativeList.Exists(Function(n As Product.AlternativeProducts) n.AlternativeProductId = _Product And n.MainProductId <> _Product) Then
                            Return ""
                        End If
                    End If

                    Dim oCategory As New Category.CategoryText()
                    ' Both MainCategoryId and _Language must match; a missing pair gives an empty
                    ' URL instead of failing on the Find below.
                    If Not oCategory.CategoryTexts.Exists(Function(n As Category.CategoryText) n.CategoryId = MainCategoryId And n.Language = _Language) Then
                        Return ""
                    End If

                    ' URL(IsMobile, True) on the matching category text supplies the category
                    ' part; the name goes through UrlFix before it is appended.
                    Return New Category.CategoryText().CategoryTexts.Find(Function(n As Category.CategoryText) n.CategoryId = MainCategoryId And n.Language = _Language).URL(IsMobile, True) & "/" & UrlFix(_Name) & "-pid" & _Product
                Catch ex As Exception
                    Throw New Exception("Unable to calculate URL (DataTypes.Webshop.ProductText.URL) " & ex.Message, ex)
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Default indexer, so text(True) gives the mobile URL and text(False) the normal one.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal IsMobile As Boolean) As String
            Get
                Return URL(IsMobile)
            End Get
        End Property


        Protected Friend ReadOnly Property MainCategoryId() As Integer
            Get
                Try
                    ' Because 0 marks not-yet-loaded, a product whose main category resolves to 0
                    ' triggers the lookup again on every read.
                    If _MainCategoryId = 0 Then
                        Dim objCat As New DataTypes.Webshop.ProductCategory
                        objCat.ProductId = _Product
                        ' Needs _Product; the lookup prefers the parent product's main category,
                        ' then the product's own.
                        _MainCategoryId = objCat.ProductMainCategory.CategoryId
                    End If

                    Return _MainCategoryId
                Catch ex As Exception
                    ' Any failure, such as an inactive or unknown product, gives 0 instead of an
                    ' exception, and nothing is stored.
                    Return 0
                End Try
            End Get
        End Property

        ''' <summary>
        ''' List with product texts
        ''' </summary>
        ''' <returns>List(Of ProductText)</returns>
        Public ReadOnly Property ProductTexts() As List(Of ProductText)
            Get
                Dim iStep As Integer = 0
                Try
                    iStep = 1
                    ' Passes no language filter and no name requirement, but the product filter
                    ' still applies when Product is set, so a blank instance lists the texts of
                    ' every active product.
                    Dim tblTexts As DataTable = ProductTextsDatatable(0, False)
                    iStep = 3
                    Return setListFromDatatable(tblTexts)
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.ProductText.ProductTexts) [" & iStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Datatable with product text data
        ''' </summary>
        ''' <returns>DataTable</returns>
        Public ReadOnly Property ProductTextsDatatable(Optional ByVal filterLanguage As Integer = 0, Optional ByVal filterNameRequired As Boolean = False) As DataTable
            Get
                ' Step numbers: 10 open, 20 build query, 30 fill, 40 return.
                Dim iStep As Integer = 0
                Try
                    iStep = 10
                    tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()

                    iStep = 20
                    ' Filters are appended only when set. Example: Product 42, filterLanguage 2
                    ' and filterNameRequired True give WHERE (p.Active = 1) AND (t.Product = 42)
                    ' AND (t.Language = 2) AND (t.Name <> ''); with the defaults and Product 0
                    ' only the Active test remains.
                    Dim strSQL As String = "SELECT t.id, t.Product, t.Language, t.Name, t.Description, t.Searchwords, t.Title, t.MetaKeywords, t.MetaDescription " & _
                    "FROM tbl_Webshop_Products_Text AS t LEFT OUTER JOIN tbl_Webshop_Products AS p ON t.Product = p.id " & _
                    "WHERE (p.Active = 1)" & _
                    If(_Product > 0, " AND (t.Product = " & _Product & ")", "") & _
                    If(filterLanguage > 0, " AND (t.Language = " & filterLanguage & ")", "") & _
                    If(filterNameRequired, " AND (t.Name <> '')", "")

                    iStep = 30
                    Dim tAdapter As New SqlDataAdapter(strSQL, tData.objConn)
                    Dim tDataset As New DataSet()
                    tAdapter.Fill(tDataset, "tblResult")
                    tAdapter.Dispose()
                    tData.objConn.Close()

                    iStep = 40
                    ' Returns the table named tblResult; nothing is cached, so each read is a new
                    ' query.
                    Return tDataset.Tables(0)
                Catch ex As Exception
                    Throw New Exception("Unable to get data from database (DataTypes.Webshop.ProductText.ProductTextsDatatable) [" & iStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Create a list from a datatable
        ''' </summary>
        ''' <param name="tblProductsText">DataTable</param>
        ''' <returns>List(Of ProductText)</returns>
        Protected Friend Shared Function setListFromDatatable(ByVal tblProductsText As DataTable) As List(Of ProductText)
            Dim iStep As Integer = 0
            Try
                iStep = 10
                Dim oCollection As New List(Of ProductText)
                ' An empty table gives an empty list; each row goes through the DataRow
                ' constructor.
                For Each objRow As DataRow In tblProductsText.Rows
                    oCollection.Add(New ProductText(objRow))
                Next objRow

                Return oCollection
            Catch ex As Exception
                Throw New Exception("Unable to create list (DataTypes.Webshop.ProductText.setListFromDatatable) [" & iStep & "] " & ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Set the class properties from row data
        ''' </summary>
        ''' <param name="objRow">DataRow with data</param>
        Protected Friend Function setFromDatarow(ByVal objRow As DataRow) As Boolean
            Dim iStep As Integer = 0
            Try
                iStep = 10
                ' Columns are read by name and cast directly; a missing column or a NULL value
                ' throws and is rethrown wrapped. _MainCategoryId is not touched.
                _id = CType(objRow("id"), Integer)
                _Product = CType(objRow("Product"), Integer)
                _Language = CType(objRow("Language"), Integer)
                _Name = CType(objRow("Name"), String)
                _Description = CType(objRow("Description"), String)
                _Searchwords = CType(objRow("Searchwords"), String)
                _Title = CType(objRow("Title"), String)
                _MetaKeywords = CType(objRow("MetaKeywords"), String)
                _MetaDescription = CType(objRow("MetaDescription"), String)
            Catch ex As Exception
                Throw New Exception("Unable to set data (DataTypes.Webshop.Product.setFromDatarow) [" & iStep & "] " & ex.Message, ex)
            End Try
        End Function
    End Class
End Namespace
