' Holds one shopping cart row (product, amount, attribute and prices tied to a cart GUID) and
' moves it between the object and the Customer database connection. Save writes the row through
' the spWebshop_ShoppingCart_Save stored procedure. ShoppingCartList reads every row of
' tbl_Webshop_ShoppingCart into new ShoppingCart objects and puts the list in the ASP.NET cache
' under the _Cache key. Each construction runs Control.CheckCache first, so cache keys listed as
' changed in the database are dropped before the object is used. ClearCache removes the cached
' list so that it is rebuilt on the next read.
Imports QuasaDex.DataTypes.Logging
Imports QuasaDex.Provider
Imports System.Data.SqlClient
Imports System.Web
Imports Functions3DG

Namespace DataTypes.Webshop
    <Serializable()> Public Class ShoppingCart

        ''' <summary>
        ''' Per-instance provider shared by Save and ShoppingCartList: SetConnection selects the
        ''' Customer connection before each Open, and objConn is the connection both methods use and
        ''' close.
        ''' </summary>
        Private tData As New DataProvider
#Region " Declarations "
        ' #############################################################

        Protected Friend Const _Cache As String = "DataTypes.Webshop.ShoppingCart"
#Region " Local value "
        Private _CartId As Integer
        Private _CartDate As Date
        Private _CartGuid As String
        Private _ProductId As Integer
        Private _Amount As Integer
        Private _Attribute As String
        ''' <summary>
        ''' The price fields start at 0, so a new row sends PriceOut 0 unless it is set. RowPrice
        ''' and RowVat are only filled from the database, because Save does not send them.
        ''' </summary>
        Private _PriceOut As Double = 0
        Private _RowPrice As Double = 0
        Private _RowVat As Double = 0
        ' Used for local info (not stored in database)
        Private _Product As Product = Nothing
#End Region

        ' #############################################################
#End Region

#Region " Constructors "
        ' #############################################################
        Public Sub New()

            ' Runs the cache check on every construction, including once per row inside
            ' ShoppingCartList; CheckCache itself skips the database when it ran within the last
            ' second.
            Dim tControl As New QuasaDex.Functions.Control()
            tControl.CheckCache()
        End Sub
        ' #############################################################
#End Region

#Region " Public Properties "
        ' #############################################################
        Public Property CartId() As Integer
            Get
                Return _CartId
            End Get
            Set(ByVal Value As Integer)
                _CartId = Value
            End Set
        End Property

        Public Property CartDate() As Date
            Get
                Return _CartDate
            End Get
            Set(ByVal Value As Date)
                _CartDate = Value
            End Set
        End Property

        Public Property CartGuid() As String
            Get
                Return _CartGuid
            End Get
            Set(ByVal Value As String)
                _CartGuid = Value
            End Set
        End Property

        Public Property ProductId() As Integer
            Get
                Return _ProductId
            End Get
            Set(ByVal Value As Integer)
                _ProductId = Value
            End Set
        End Property

        Public Property Amount() As Integer
            Get
                Return _Amount
            End Get
            Set(ByVal Value As Integer)
                _Amount = Value
            End Set
        End Property

        Public Property Attribute() As String
            Get
                Return _Attribute
            End Get
            Set(ByVal Value As String)
                _Attribute = Value
            End Set
        End Property

        ''' <summary>
        ''' PriceOut, RowPrice and RowVat are visible only inside this assembly and derived classes,
        ''' so outside code cannot read or set the prices directly.
        ''' </summary>
        Protected Friend Property PriceOut() As Double
            Get
                Return _PriceOut
            End Get
            Set(ByVal Value As Double)
                _PriceOut = Value
            End Set
        End Property
        Protected Friend Property RowPrice() As Double
            Get
                Return _RowPrice
            End Get
            Set(ByVal Value As Double)
                _RowPrice = Value
            End Set
        End Property
        Protected Friend Property RowVat() As Double
            Get
                Return _RowVat
            End Get
            Set(ByVal Value As Double)
                _RowVat = Value
            End Set
        End Property

        Protected Friend ReadOnly Property Product() As Product
            Get
                ' Loaded lazily from _ProductId on first access and then kept; changing ProductId
                ' afterwards leaves the earlier Product in place.
                If _Product Is Nothing Then
                    _Product = New Product(_ProductId)
                End If
                Return _Product
            End Get
        End Property
        ' #############################################################
#End Region

#Region " Public Methods "
        ' #############################################################
        Public Sub Save()
            Try

                ' Create Instance of Connection and Command Object
                Dim objCmd As New SqlCommand

                ' Open connection
                tData.SetConnection(DataProvider.ConnectionType.Customer)
                tData.objConn.Open()

                ' Attach the Connection to the Command
                objCmd.Connection = tData.objConn

                ' Mark the Command as a SPROC
                objCmd.CommandType = CommandType.StoredProcedure

                ' Use Stored Procedure
                objCmd.CommandText = "spWebshop_ShoppingCart_Save"

                ' Add Parameters to SPROC
                objCmd.Parameters.Add("@iId", SqlDbType.Int).Value = _CartId
                ' A missing or empty GUID gets a new one, which is stored back in the field so
                ' later saves of this same object reuse that cart GUID instead of creating
                ' another.
                If _CartGuid Is Nothing OrElse _CartGuid.Length < 1 Then
                    _CartGuid = Guid.NewGuid.ToString
                End If
                objCmd.Parameters.Add("@GUID", SqlDbType.NVarChar).Value = _CartGuid
                objCmd.Parameters.Add("@ProductId", SqlDbType.Int).Value = _ProductId
                objCmd.Parameters.Add("@Amount", SqlDbType.Int).Value = _Amount
                ' Attribute is passed through Security.SafeHTML before it reaches the database;
                ' the other values are sent as held.
                objCmd.Parameters.Add("@Attribute", SqlDbType.NVarChar).Value = Security.SafeHTML(_Attribute)
                objCmd.Parameters.Add("@PriceOut", SqlDbType.Money).Value = _PriceOut
                objCmd.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue

                ' Execute the command
                objCmd.ExecuteNonQuery()

                ' Close Connection
                tData.objConn.Close()

            Catch ex As Exception
                ' Any failure, including a failed Open, is rethrown with the method name and the
                ' original message, keeping the original exception as InnerException.
                Throw New Exception("Unable to save data to database (DataTypes.Webshop.ShoppingCart.Save) " & ex.Message, ex)
            Finally
                ' Closing again in Finally covers the path where Open or the command threw before
                ' the Close inside Try.
                tData.objConn.Close()
                CleanUp()
            End Try
        End Sub

        Private Sub CleanUp()
        End Sub

#End Region

#Region " Internal/Protected Methods "
        ' #############################################################
        Protected Friend Sub ClearCache()
            ' Only the list key is removed, so the next ShoppingCartList call rebuilds the list
            ' from the database.
            If HttpContext.Current.Cache.Item(_Cache) IsNot Nothing Then
                HttpContext.Current.Cache.Remove(_Cache)
            End If
        End Sub

        ' #############################################################
#End Region

#Region " Lists "
        ' #############################################################
        Public ReadOnly Property ShoppingCartList() As List(Of ShoppingCart)
            Get

                ' iStep records the last stage reached (1 open, 2 query, 3 mapping, 4 caching) and
                ' appears in brackets in the error message.
                Dim iStep As Integer = 0
                Try

                    iStep = 1
                    tData.SetConnection(DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()
                    iStep = 2
                    ' Reads every row with no filter on GUID, ordered by ascending id.
                    Dim strSQL As String = "SELECT id, Date, GUID, ProductId, Amount, Attribute, PriceOut, RowPrice, RowVat FROM tbl_Webshop_ShoppingCart ORDER BY id"
                    Dim da As New SqlDataAdapter(strSQL, tData.objConn)
                    Dim dsList As New DataSet()
                    da.Fill(dsList, "tblResult")
                    da.Dispose()
                    tData.objConn.Close()


                    iStep = 3
                    Dim tList As New List(Of ShoppingCart)
                    ' Each column is assigned through implicit conversion, and each row becomes a
                    ' new ShoppingCart whose constructor runs the cache check.
                    For Each dRow As DataRow In dsList.Tables(0).Rows
                        Dim tBasket As New ShoppingCart()

                        tBasket.CartId = dRow.Item("id")
                        tBasket.CartDate = dRow.Item("Date")
                        tBasket.CartGuid = dRow.Item("GUID")
                        tBasket.ProductId = dRow.Item("ProductId")
                        tBasket.Amount = dRow.Item("Amount")
                        tBasket.Attribute = dRow.Item("Attribute")
                        tBasket.PriceOut = dRow.Item("PriceOut")
                        tBasket.RowPrice = dRow.Item("RowPrice")
                        tBasket.RowVat = dRow.Item("RowVat")
                        tList.Add(tBasket)
                    Next

                    iStep = 4
                    ' Each access queries the database and replaces the cached list; the cache is
                    ' not read first. The list is stored with no absolute expiry and a sliding
                    ' expiry of CacheExpire (ten minutes), then read back from the cache for the
                    ' return value.
                    HttpContext.Current.Cache.Insert(_Cache, tList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                    Return HttpContext.Current.Cache(_Cache)

                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.ShoppingCart.ShoppingCartList) [" & iStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try

            End Get
        End Property
#End Region

    End Class
End Namespace
