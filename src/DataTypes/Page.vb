' Represents one site page row and also serves as the entry point to the full page list. Pages
' loads active, unblocked rows from tbl_Sites into the ASP.NET cache under "DataTypes.Page" and
' returns the cached list afterwards. While loading, it decodes a signed PageProtect column into a
' positive protection value plus an in-menu flag. PageTexts links a page to its PageText entries
' by PageId. Every constructor call runs Control.CheckCache first.
Imports System.ComponentModel
Imports System.Web.HttpServerUtility

Namespace DataTypes
<Serializable()>
Public Class Page

    Private tData As New QuasaDex.Provider.DataProvider

    Public Sub New()
        MyBase.New()
        Dim Control As New QuasaDex.Functions.Control
        Control.CheckCache()
    End Sub

    Private _PageId As Integer = 0
    ''' <summary>
    ''' Defaults to the time the object is created. Pages overwrites it with the row's Date, and
    ''' outside code can only read it.
    ''' </summary>
    Private _DateChange As DateTime = DateTime.Now
    ''' <summary>
    ''' Empty for pages with no parent; Pages maps a DBNull ParentId to an empty Nullable.
    ''' </summary>
    Private _ParentId As Nullable(Of Integer)
    Private _NodeLevel As Integer
    Private _NodePosition As Integer
    Private _TypeID As Integer
    Private _Hidden As Boolean
    ''' <summary>
    ''' Always stored as zero or positive when loaded, because Pages strips the database sign into
    ''' _PageProtectInMenu.
    ''' </summary>
    Private _PageProtect As Integer
    Private _PageProtectInMenu As Boolean = False 'Viss meny istället?
    Private _CSS As String = ""
    Private _HeadContents As String = ""
    Private _IsMobile As Boolean = False

    Public Property PageId() As Integer
        Get
            Return _PageId
        End Get
        Set(value As Integer)
            _PageId = value
        End Set
    End Property
    Protected Friend ReadOnly Property DateChange() As DateTime
        Get
            Return _DateChange
        End Get
    End Property
    Public Property ParentId() As Nullable(Of Integer)
        Get
            Return _ParentId
        End Get
        Set(value As Nullable(Of Integer))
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

    ''' <summary>
    ''' Numeric values match the TypeID column, which is stored into the Integer field _TypeID and
    ''' converted back through this enum.
    ''' </summary>
    Public Enum tType
        Vanlig = 1
        Webshop = 2
        NewsBlog = 3
        LinkInternal = 4
        LinkExternal = 5
    End Enum

    Public Property TypeID() As tType
        Get
            Return _TypeID
        End Get
        Set(value As tType)
            _TypeID = value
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
    Public Property PageProtect() As Integer
        Get
            Return _PageProtect
        End Get
        Set(value As Integer)
            _PageProtect = value
        End Set
    End Property
    Protected Friend ReadOnly Property PageProtectInMenu() As Boolean
        Get
            Return _PageProtectInMenu
        End Get
    End Property
    Public Property CSS() As String
        Get
            Return _CSS
        End Get
        Set(value As String)
            _CSS = value
        End Set
    End Property
    Public Property HeadContents() As String
        Get
            Return _HeadContents
        End Get
        Set(value As String)
            _HeadContents = value
        End Set
    End Property

    ''' <summary>
    ''' True only for LinkExternal; every other type, including LinkInternal, opens in the same
    ''' window.
    ''' </summary>
    Public ReadOnly Property OpenInNewWindow() As Boolean
        Get
            If Me.TypeID = tType.LinkExternal Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public Property IsMobile() As Boolean
        Get
            Return _IsMobile
        End Get
        Set(value As Boolean)
            _IsMobile = value
        End Set
    End Property

    ''' <summary>
    ''' Filters the shared PageText list down to this page's entries. For a PageId of 0 or below it
    ''' returns Nothing rather than an empty list, so callers must check for Nothing.
    ''' </summary>
    Public ReadOnly Property PageTexts() As List(Of PageText)
        Get
            If Me._PageId > 0 Then
                Dim oPageText As New PageText
                Return oPageText.PageTexts.FindAll(Function(n) n.PageId = Me._PageId)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same load-and-cache pattern as the language list, but on the customer connection. The rows
    ''' are ordered by NodeLevel, then ParentId, then NodePosition, so shallower levels come first
    ''' and siblings sit together in position order.
    ''' </summary>
    Public ReadOnly Property Pages() As List(Of Page)
        Get
            Dim I As Integer = 0
            Try
                If System.Web.HttpContext.Current.Cache("DataTypes.Page") Is Nothing Then
                    I = 1
                    tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()
                    I = 2
                    Dim SQL As String = "SELECT id, Date, ParentId, NodeLevel, NodePosition, TypeID, Hidden, PageProtect, CSS, HeadContents, IsMobile FROM tbl_Sites WHERE (Active = 1) AND (Blocked = 0) ORDER BY NodeLevel, ParentId, NodePosition"

                    Dim da As New SqlClient.SqlDataAdapter(SQL, tData.objConn)
                    Dim ds As New DataSet()
                    da.Fill(ds, "tblResult")
                    da.Dispose()
                    tData.objConn.Close()
                    I = 3
                    Dim tList As New List(Of Page)
                    For Each dr As DataRow In ds.Tables(0).Rows
                        ' The object initializer can set the private fields _DateChange and
                        ' _PageProtectInMenu because it runs inside the class.
                        Dim oPage As New Page() With {
                            .PageId = dr("id"),
                            ._DateChange = dr("Date"),
                            .ParentId = If(IsDBNull(dr("ParentId")), New Nullable(Of Integer), CType(dr("ParentId"), Nullable(Of Integer))),
                            .NodeLevel = dr("NodeLevel"),
                            .NodePosition = dr("NodePosition"),
                            .TypeID = dr("TypeID"),
                            .Hidden = dr("Hidden"),
                            .PageProtect = If(dr("PageProtect") < 0, dr("PageProtect") * -1, dr("PageProtect")),
                            ._PageProtectInMenu = If(dr("PageProtect") < 0, True, False),
                            .CSS = dr("CSS"),
                            .HeadContents = dr("HeadContents"),
                            .IsMobile = dr("IsMobile")
                        }

                        tList.Add(oPage)
                    Next
                    I = 4
                    ' Sliding expiration with the same CacheExpire window as the other cached
                    ' lists, so every caller shares this list until it expires.
                    System.Web.HttpContext.Current.Cache.Insert("DataTypes.Page", tList, Nothing, Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                End If

                ' Reads the cache again instead of returning tList, so a fresh load and a cache
                ' hit follow the same path.
                Return System.Web.HttpContext.Current.Cache("DataTypes.Page")
            Catch ex As Exception
                Throw New Exception("Unable to fill list with data from database (DataTypes.Page.Pages) [" & I & "] " & ex.Message, ex)
            Finally
                tData.objConn.Close()
            End Try
        End Get
    End Property

End Class
End Namespace
