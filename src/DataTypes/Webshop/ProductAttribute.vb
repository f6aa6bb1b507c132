' Loads the shop's active product attributes from the customer database and keeps them in the
' ASP.NET application cache. Each instance holds one attribute row. Calling Attributes on any
' instance returns the list shared by the whole application. On a cache miss, it opens a
' DataProvider connection, fills a DataSet with every row where Active = 1, copies each row into a
' new ProductAttribute, and stores the list under a fixed key. Later calls return that cached list
' until the entry expires.
Imports System.ComponentModel
Imports System.Web
Imports QuasaDex.Provider
Imports QuasaDex.Functions
Imports QuasaDex.Handlers
Imports System.Web.Caching
Imports Functions3DG


Namespace DataTypes.Webshop

    <Serializable> _
    Public Class ProductAttribute
        ''' <summary>
        ''' Each instance, including every row object built in Attributes, creates its own
        ''' DataProvider, but only the instance whose Attributes getter runs uses it.
        ''' </summary>
        Private tData As DataProvider = New DataProvider

        Private _Id As Integer
        Private _AttributeDate As Date
        Private _CategoryId As Integer
        Private _ProductId As Integer
        Private _Name As String
        Private _Attribute As String
        Private _Required As Boolean
        Private _LanguageId As Integer
        ''' <summary>
        ''' These defaults apply only to instances built in code; rows loaded in Attributes
        ''' overwrite them with database values.
        ''' </summary>
        Private _MultipleSelection As Boolean = False
        Private _PriceDisplay As tPriceDisplay = tPriceDisplay.Change
        Private _Search As tSearchType

        ''' <summary>
        ''' Stored as 0 or 1 in the PriceDisplay column; the integer read from the row is converted
        ''' straight to this enum.
        ''' </summary>
        Public Enum tPriceDisplay
            Change = 0
            Total = 1
        End Enum
        ''' <summary>
        ''' Mapped from the Search column by value, so 0 gives None and 1 gives Grouped.
        ''' </summary>
        Public Enum tSearchType
            None = 0
            Grouped = 1
        End Enum

        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Public Property AttributeDate() As Date
            Get
                Return _AttributeDate
            End Get
            Set(ByVal value As Date)
                _AttributeDate = value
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

        Public Property ProductId() As Integer
            Get
                Return _ProductId
            End Get
            Set(ByVal value As Integer)
                _ProductId = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        Public Property Attribute() As String
            Get
                Return _Attribute
            End Get
            Set(ByVal value As String)
                _Attribute = value
            End Set
        End Property

        Public Property Required() As Boolean
            Get
                Return _Required
            End Get
            Set(ByVal value As Boolean)
                _Required = value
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

        Public Property MultipleSelection() As Boolean
            Get
                Return _MultipleSelection
            End Get
            Set(ByVal value As Boolean)
                _MultipleSelection = value
            End Set
        End Property

        Public Property PriceDisplay() As tPriceDisplay
            Get
                Return _PriceDisplay
            End Get
            Set(ByVal value As tPriceDisplay)
                _PriceDisplay = value
            End Set
        End Property

        Public Property Search() As tSearchType
            Get
                Return _Search
            End Get
            Set(ByVal value As tSearchType)
                _Search = value
            End Set
        End Property

        ''' <summary>
        ''' Instance property that returns application-wide data, so callers create a throwaway
        ''' ProductAttribute just to read it. The cache holds the list object itself, so every
        ''' caller gets the same List instance, and changes to it show up for later callers until
        ''' the entry expires.
        ''' </summary>
        Public ReadOnly Property Attributes() As List(Of ProductAttribute)
            Get
                Dim iProcessStep As Integer = 0
                Try
                    ' Read the cache once into a local so the value tested for Nothing is the same
                    ' one returned, even if the entry expires during the call.
                    Dim oCached As List(Of ProductAttribute) = CType(HttpContext.Current.Cache("DataTypes.Webshop.ProductAttribute"), List(Of ProductAttribute))
                    If oCached Is Nothing Then
                        iProcessStep = 1
                        ' SetConnection must come before objConn is used, because it prepares the
                        ' customer-database connection that Open and the adapter rely on.
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        iProcessStep = 2
                        ' Only rows with Active = 1 are loaded; the Date column feeds
                        ' AttributeDate.
                        Dim sSQL As String = "SELECT id, Date, CategoryId, ProductId, Name, Attribute, Required, LanguageId, MultipleSelection, PriceDisplay, Search FROM tbl_Webshop_Attribute WHERE (Active = 1)"
                        Dim tAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(sSQL, tData.objConn)
                        Dim tDS As DataSet = New DataSet
                        ' The adapter fills a single table named tblResult, which is why the loop
                        ' below can read Tables(0).
                        tAdapter.Fill(tDS, "tblResult")
                        tAdapter.Dispose()
                        ' The connection is closed as soon as the data is in memory. The Finally
                        ' block closes it again, which does nothing on an already closed
                        ' connection.
                        tData.objConn.Close()
                        iProcessStep = 3

                        Dim oList As New List(Of ProductAttribute)
                        For Each oRow As DataRow In tDS.Tables(0).Rows
                            Dim oData As New ProductAttribute
                            ' Assignments rely on implicit conversion, so a DBNull in any column
                            ' raises a cast error that is reported with step 3.
                            oData.Id = oRow("id")
                            oData.AttributeDate = oRow("Date")
                            oData.CategoryId = oRow("CategoryId")
                            oData.ProductId = oRow("ProductId")
                            oData.Name = oRow("Name")
                            oData.Attribute = oRow("Attribute")
                            oData.Required = oRow("Required")
                            oData.LanguageId = oRow("LanguageId")
                            oData.MultipleSelection = oRow("MultipleSelection")
                            oData.PriceDisplay = oRow("PriceDisplay")
                            oData.Search = oRow("Search")

                            oList.Add(oData)
                        Next
                        iProcessStep = 4

                        ' The list is inserted with no absolute expiry and Control.CacheExpire as
                        ' the sliding expiration, so the entry lasts as long as it keeps being
                        ' read within that window.
                        HttpContext.Current.Cache.Insert("DataTypes.Webshop.ProductAttribute", oList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
                        oCached = oList
                    End If

                    Return oCached
                Catch ex As Exception
                    ' The step number shows where the failure happened: 1 means connecting, 2
                    ' means querying or filling, 3 means converting rows, and 4 means caching. The
                    ' original exception is kept as InnerException.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.ProductAttribute.Attributes) [" & iProcessStep & "] " & ex.Message, ex)
                Finally
                    ' Runs on both success and failure, so the connection opened at step 1 is
                    ' never left open.
                    tData.objConn.Close()
                End Try

            End Get
        End Property
    End Class

End Namespace
