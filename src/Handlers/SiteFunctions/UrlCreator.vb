' Builds a link to a page, a webshop category or a product in the requested language. When the
' target's mobile flag differs from IsMobile, it prefixes the main domain of the other site
' variant. Callers set PageId, CategoryId or ProductId and the language fields, then read GetUrl.
' Later targets overwrite earlier ones, so a product wins over a category and a category over a
' page. Only the page lookup sets the target's mobile flag; categories and products reuse it.
Imports Functions3DG
Imports System.Web

Namespace Handlers.SiteFunctions
  Public Class UrlCreator
    Private _GlobalData As DataTypes.GlobalData = Nothing
    Private _LanguageId As Integer
    Private _IsMobile As Boolean = False
    Private _PageId As Integer = 0
    Private _LanguageRequest As String = ""
    Private _CategoryId As Integer = 0
    Private _ProductId As Integer = 0

    Public WriteOnly Property GlobalData As DataTypes.GlobalData
      Set(value As DataTypes.GlobalData)
        _GlobalData = value
      End Set
    End Property

    Public Property LanguageId() As Integer
      Get
        Return _LanguageId
      End Get
      Set(value As Integer)
        _LanguageId = value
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
    Public Property PageId() As Integer
      Get
        Return _PageId
      End Get
      Set(value As Integer)
        _PageId = value
      End Set
    End Property
    Public Property LanguageRequest() As String
      Get
        Return _LanguageRequest
      End Get
      Set(value As String)
        _LanguageRequest = value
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
    Public Property ProductId() As Integer
      Get
        Return _ProductId
      End Get
      Set(value As Integer)
        _ProductId = value
      End Set
    End Property

    ''' <summary>
    ''' Returns an empty string when no target resolves in the chosen language. Reading it can
    ''' change LanguageId, because a LanguageRequest overwrites the field rather than a local copy,
    ''' so later reads use the resolved id.
    ''' </summary>
    Protected Friend ReadOnly Property GetUrl() As String
      Get
        Dim vidx As Integer = 0
        Try
          Dim sccurl As String = "", scismobile As Boolean = False
          vidx = 10
          sccurl = ""
          scismobile = False
          vidx = 20
          If _LanguageRequest.Trim.Length > 0 Then
            vidx = 50
            ' A numeric request is taken as the id itself. Otherwise the trimmed text is matched
            ' against each language's GlobalTag, and an unknown tag keeps the current LanguageId.
            If IsNumeric(_LanguageRequest.Trim) Then
              _LanguageId = CType(_LanguageRequest.Trim, Integer)
            Else
              vidx = 60
              Dim sclanguagecollection As New DataTypes.Language
              If sclanguagecollection.Languages.Exists(Function(n) n.GlobalTag = _LanguageRequest.Trim) Then
                _LanguageId = sclanguagecollection.Languages.Find(Function(n) n.GlobalTag = _LanguageRequest.Trim).LanguageId
              End If
              sclanguagecollection = Nothing
            End If
          End If
          vidx = 100
          If _PageId > 0 Then
            vidx = 110
            Dim scpagecollection As New DataTypes.Page
            ' The page counts only if it has a text in this language with a non-empty name. Its
            ' URL loses every "~" and gets "." plus the primary extension, so "~/about" with
            ' extension "aspx" becomes "/about.aspx".
            If scpagecollection.Pages.Exists(Function(n) n.PageId = _PageId AndAlso n.PageTexts.Exists(Function(x) x.Language = _LanguageId And x.Name.Length > 0)) Then
              vidx = 150
              scpagecollection = scpagecollection.Pages.Find(Function(n) n.PageId = _PageId)
              scismobile = scpagecollection.IsMobile
              sccurl = scpagecollection.PageTexts.Find(Function(n) n.Language = _LanguageId).URL.Replace("~", "") + "." + AppInfo.TopLevelExtensionPrimary
            End If
            scpagecollection = Nothing
          End If
          vidx = 200
          If _CategoryId > 0 Then
            vidx = 210
            Dim sccategorycollection As New DataTypes.Webshop.Category
            If sccategorycollection.Categories.Exists(Function(n) n.CategoryId = _CategoryId AndAlso n.CategoryTexts.Exists(Function(x) x.Language = _LanguageId And x.Name.Length > 0)) Then
              vidx = 250
              sccategorycollection = sccategorycollection.Categories.Find(Function(n) n.CategoryId = _CategoryId)
              ' The Url calls for categories and products receive the page's mobile flag, which
              ' stays False when no page was resolved.
              sccurl = sccategorycollection.CategoryTexts.Find(Function(n) n.Language = _LanguageId).Url(scismobile, False).Replace("~", "") + "." + AppInfo.TopLevelExtensionPrimary
            End If
            sccategorycollection = Nothing
          End If
          vidx = 300
          ' Products need a language above 0 because the query filters on it and returns only rows
          ' with a non-empty text name. The first row is loaded into the product object before its
          ' text URL is read.
          If _ProductId > 0 And _LanguageId > 0 Then
            vidx = 310
            Dim scproductcollection As New DataTypes.Webshop.Product
            Dim scproductdatatable As DataTable = scproductcollection.ProductsDataTable(DataTypes.Webshop.Product.tListType.ProductsWithText, False, 0, Nothing, _ProductId, Nothing, _LanguageId, "(t.Name <> '')", 0)
            vidx = 320
            If scproductdatatable.Rows.Count > 0 Then
              vidx = 330
              scproductcollection.setFromDatarow(scproductdatatable.Rows(0))
              vidx = 340
              sccurl = scproductcollection.ProductTexts.Find(Function(n) n.Language = _LanguageId).Url(scismobile).Replace("~", "") + "." + AppInfo.TopLevelExtensionPrimary
            End If
            scproductcollection = Nothing
          End If
          vidx = 1000
          ' A link across variants becomes absolute: the current request's scheme, then the main
          ' domain whose Mobile flag matches the target, then the path. When the caller is mobile
          ' and the target is not, "?mobile=false" is appended. If no such domain exists, the
          ' relative path is returned unchanged.
          If Not scismobile = _IsMobile Then
            vidx = 1010
            Dim scdomaincollection As New DataTypes.Site.Domains
            If scdomaincollection.dnl.Exists(Function(n) n.Main = True And n.Mobile = scismobile) Then
              sccurl = HttpContext.Current.Request.Url.Scheme & "://" & scdomaincollection.dnl.Find(Function(n) n.Main = True And n.Mobile = scismobile).Domain & sccurl & If(_IsMobile = True, "?mobile=false", "")
            End If
            scdomaincollection = Nothing
          End If
          Return sccurl
        Catch ex As Exception
          Throw New Exception("Unable to build URL (Handlers.SiteFunctions.GetUrl) [" & vidx & "] " & ex.Message, ex)
        End Try
      End Get
    End Property
  End Class
End Namespace
