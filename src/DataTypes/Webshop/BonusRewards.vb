Imports QuasaDex.Functions
Imports QuasaDex.Provider
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Caching

Namespace DataTypes.Webshop
    ''' <summary>
    ''' Reward from tbl_Webshop_Bonus_Reward: a points amount paired with a discount, both whole
    ''' numbers.
    ''' </summary>
    <Serializable()> Public Class BonusRewards

        ''' <summary>
        ''' Each instance owns its own provider, and only the Bonus getter uses it; every item built
        ''' in that getter's loop also gets one.
        ''' </summary>
        Dim tData As New DataProvider

        ''' <summary>
        ''' The cache check runs once per construction, so loading a table of three rows runs it
        ''' four times: once for the caller's instance and once per row item.
        ''' </summary>
        Sub New()
            Dim tCtrl As New Functions.Control
            tCtrl.CheckCache()
        End Sub

#Region "Properties"

        Private _Id As Integer
        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal Value As Integer)
                _Id = Value
            End Set
        End Property

        Private _Points As Integer
        Public Property Points() As Integer
            Get
                Return _Points
            End Get
            Set(ByVal Value As Integer)
                _Points = Value
            End Set
        End Property

        Private _Discount As Integer
        Public Property Discount() As Integer
            Get
                Return _Discount
            End Get
            Set(ByVal Value As Integer)
                _Discount = Value
            End Set
        End Property

        'Publika
        Public ReadOnly Property Bonus As List(Of DataTypes.Webshop.BonusRewards)
            Get
                ' Loads all rewards, sorted by Points ascending, then Discount, then id, into the
                ' shared application cache with sliding expiration. Nothing in this class removes
                ' the entry, so table edits appear only after it expires.
                Try
                    ' A missing or expired key casts to Nothing and triggers a reload; any other
                    ' kind of object stored under this key makes CType throw, and the Catch below
                    ' wraps that exception.
                    Dim myCached As List(Of DataTypes.Webshop.BonusRewards) = CType(HttpContext.Current.Cache("DataTypes.Webshop.BonusRewards"), List(Of DataTypes.Webshop.BonusRewards))
                    If myCached Is Nothing Then
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()
                        Dim strSQL As String = "SELECT id, Points, Discount FROM tbl_Webshop_Bonus_Reward ORDER BY Points, Discount, id"
                        Dim adpt As New SqlDataAdapter(strSQL, tData.objConn)
                        Dim myData As New DataSet
                        ' The DataSet is new and holds only this one result table, so Tables(0)
                        ' below reads the same rows that were filled under "tblResult".
                        adpt.Fill(myData, "tblResult")
                        adpt.Dispose()
                        tData.objConn.Close()

                        Dim myList As New List(Of DataTypes.Webshop.BonusRewards)
                        For Each dRow As DataRow In myData.Tables(0).Rows
                            Dim mItem As New DataTypes.Webshop.BonusRewards
                            mItem.Id = CInt(dRow.Item("id"))
                            ' A NULL in Points or Discount makes CInt throw, and no list is
                            ' cached.
                            mItem.Points = CInt(dRow.Item("Points"))
                            mItem.Discount = CInt(dRow.Item("Discount"))

                            myList.Add(mItem)
                        Next

                        ' There is no dependency and no absolute expiry, only a sliding window
                        ' from CacheExpire, so each read restarts the timer. Two requests that
                        ' both miss will each query the database, and the later Insert replaces
                        ' the earlier entry.
                        HttpContext.Current.Cache.Insert("DataTypes.Webshop.BonusRewards", myList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        ' The caller gets the same list object that is cached, so any change made
                        ' to it or its items is seen by every later reader until the entry
                        ' expires.
                        myCached = myList
                    End If

                    Return myCached
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.BonusRewards.Bonus) " & ex.Message, ex)
                Finally
                    ' This also runs on cache hits and after the close above, so the connection is
                    ' closed on every exit path, including when Open or Fill throws.
                    tData.objConn.Close()
                End Try
            End Get
        End Property

#End Region

    End Class
End Namespace
