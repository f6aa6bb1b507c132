' Loads the bonus point rule table into one list kept in the ASP.NET application cache; each row
' holds PriceFrom, PriceTo and PointsPerSEK integers. Bonus is the only entry point. The first
' read in an expiration window queries the database, and later reads get the cached list until it
' expires. Nothing in this class writes or removes the entry.
Imports QuasaDex.Functions
Imports QuasaDex.Provider
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Caching

Namespace DataTypes.Webshop
    ''' <summary>
    ''' One rule row. Any instance, including a fresh one, gives access to the full cached list
    ''' through Bonus.
    ''' </summary>
    <Serializable()> Public Class BonusPoints

        Dim tData As New DataProvider

        Sub New()
            Dim tCtrl As New Functions.Control
            tCtrl.CheckCache()
        End Sub

#Region "Properties"

        ''' <summary>
        ''' None of the four fields has an initializer, so a hand-built instance starts with every
        ''' value at 0.
        ''' </summary>
        Private _Id As Integer
        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal Value As Integer)
                _Id = Value
            End Set
        End Property

        Private _PriceFrom As Integer

        Public Property PriceFrom() As Integer
            Get
                Return _PriceFrom
            End Get
            Set(ByVal Value As Integer)
                _PriceFrom = Value
            End Set
        End Property


        Private _PriceTo As Integer
        Public Property PriceTo() As Integer
            Get
                Return _PriceTo
            End Get
            Set(ByVal Value As Integer)
                _PriceTo = Value
            End Set
        End Property

        Private _PointsPerSEK As Integer
        Public Property PointsPerSEK() As Integer
            Get
                Return _PointsPerSEK
            End Get
            Set(ByVal Value As Integer)
                _PointsPerSEK = Value
            End Set
        End Property

        'Publika
        Public ReadOnly Property Bonus As List(Of DataTypes.Webshop.BonusPoints)
            Get
                Try
                    Dim myCached As List(Of DataTypes.Webshop.BonusPoints) = CType(HttpContext.Current.Cache("DataTypes.Webshop.BonusPoints"), List(Of DataTypes.Webshop.BonusPoints))
                    If myCached Is Nothing Then
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()
                        ' Sorted by PriceFrom first, so rows come back ascending by range start.
                        ' For example, rows (500, 999, 2) and (0, 499, 1) are returned as the 0
                        ' row and then the 500 row, whatever their ids; id only breaks full ties.
                        Dim strSQL As String = "SELECT id, PriceFrom, PriceTo, PointsPerSEK FROM tbl_Webshop_Bonus_Points ORDER BY PriceFrom, PriceTo, PointsPerSEK, id"
                        Dim adpt As New SqlDataAdapter(strSQL, tData.objConn)
                        Dim myData As New DataSet
                        adpt.Fill(myData, "tblResult")
                        adpt.Dispose()
                        tData.objConn.Close()

                        Dim myList As New List(Of DataTypes.Webshop.BonusPoints)
                        ' Every column goes through CInt, so a NULL in any of them throws and
                        ' fails the load.
                        For Each dRow As DataRow In myData.Tables(0).Rows
                            Dim mItem As New DataTypes.Webshop.BonusPoints
                            mItem.Id = CInt(dRow.Item("id"))
                            mItem.PriceFrom = CInt(dRow.Item("PriceFrom"))
                            mItem.PriceTo = CInt(dRow.Item("PriceTo"))
                            mItem.PointsPerSEK = CInt(dRow.Item("PointsPerSEK"))

                            myList.Add(mItem)
                        Next

                        ' Uses a sliding expiration of Functions.Control.CacheExpire with no
                        ' absolute limit, so regular reads keep the same list cached.
                        HttpContext.Current.Cache.Insert("DataTypes.Webshop.BonusPoints", myList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        myCached = myList
                    End If

                    Return myCached
                Catch ex As Exception
                    ' Wraps any failure, including a missing HttpContext, and keeps the original
                    ' exception as InnerException.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.BonusPoints.Bonus) " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

#End Region

    End Class
End Namespace
