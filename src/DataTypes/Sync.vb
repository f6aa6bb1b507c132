' Describes sync mappings between this database and another one, each row pairing local and remote
' ids with a sync kind. SyncList reads all of tbl_Sync from the customer database once and
' converts the stored integer kind into tSyncType. It keeps the list in the application-wide
' HttpContext cache under a fixed key with a sliding expiry. The list is visible only to derived
' classes and the same assembly.
Namespace DataTypes
    <Serializable()> _
    Public Class Sync
#Region " Class Variables "
        Private tData As New Provider.DataProvider
#End Region

        ''' <summary>
        ''' Every instance, including one per row in SyncList, runs CheckCache on a new
        ''' Functions.Control.
        ''' </summary>
        Public Sub New()
            Dim oControl As New Functions.Control
            oControl.CheckCache()
        End Sub

#Region " Public Properties "
        Private _ThisDbId As Integer = 0
        Public Property ThisDbId() As Integer
            Get
                Return _ThisDbId
            End Get
            Set(ByVal value As Integer)
                _ThisDbId = value
            End Set
        End Property
        Private _SyncDbId As Integer = 0
        Public Property SyncDbId() As Integer
            Get
                Return _SyncDbId
            End Get
            Set(ByVal value As Integer)
                _SyncDbId = value
            End Set
        End Property
        Private _SyncDbFID As Integer = 0
        Public Property SyncDbFID() As Integer
            Get
                Return _SyncDbFID
            End Get
            Set(ByVal value As Integer)
                _SyncDbFID = value
            End Set
        End Property
        Private _SyncDbHID As Integer = 0
        Public Property SyncDbHID() As Integer
            Get
                Return _SyncDbHID
            End Get
            Set(ByVal value As Integer)
                _SyncDbHID = value
            End Set
        End Property
        ''' <summary>
        ''' Has no initializer, so a new Sync starts with the enum value 0, which is
        ''' Import_Gismo_Webshop_Category.
        ''' </summary>
        Private _SyncType As tSyncType
        Public Property SyncType() As tSyncType
            Get
                Return _SyncType
            End Get
            Set(ByVal value As tSyncType)
                _SyncType = value
            End Set
        End Property

        ''' <summary>
        ''' Members without a value continue from the previous one: the first eight are 0 to 7,
        ''' Import_Gismo_Page is 10, and Mirror_Category_Extrafield, Mirror_Product and
        ''' Mirror_Product_Image are 21, 22 and 23, so Mirror_Attribute's explicit 24 follows
        ''' without a gap. These numbers are what the SyncType column holds, so renumbering any
        ''' member changes how existing rows are read.
        ''' </summary>
        Public Enum tSyncType As Integer
            Import_Gismo_Webshop_Category
            Import_Gismo_Webshop_Product
            Import_Gismo_Webshop_Category_Extrafield_1
            Import_Gismo_Webshop_Category_Extrafield_2
            Import_Gismo_Webshop_Category_Extrafield_3
            Import_Gismo_Webshop_Category_Extrafield_4
            Import_Gismo_Webshop_Category_Extrafield_5
            Import_Gismo_Webshop_Attribute

            Import_Gismo_Page = 10

            Mirror_Category = 20
            Mirror_Category_Extrafield
            Mirror_Product
            Mirror_Product_Image

            Mirror_Attribute = 24
            Mirror_AlternativeProducts = 25
            Mirror_Product_Subcategory = 26
            Mirror_Product_Price_Stafflat = 27  ' Används ej längre
            Mirror_Product_Recommend = 28
        End Enum

        Protected Friend ReadOnly Property SyncList() As Generic.List(Of Sync)
            Get
                Dim iStep As Integer = 0
                Try
                    Dim uCached As Generic.List(Of Sync) = DirectCast(System.Web.HttpContext.Current.Cache.Item("DataTypes.Sync"), Generic.List(Of Sync))
                    If uCached Is Nothing Then
                        iStep = 10

                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()
                        iStep = 20

                        Dim uList As New Generic.List(Of Sync)
                        iStep = 30

                        Dim sql As String = "SELECT ThisDbId, SyncDbId, SyncDbFID, SyncDbHID, SyncType FROM tbl_Sync"
                        Dim ad As New SqlClient.SqlDataAdapter(sql, tData.objConn)
                        Dim ds As New DataSet
                        ad.Fill(ds, "tblResult")
                        ad.Dispose()
                        tData.objConn.Close()
                        iStep = 40

                        For Each r As DataRow In ds.Tables(0).Rows
                            iStep = 50

                            Dim s As New Sync
                            s.ThisDbId = CInt(r("ThisDbId"))
                            s.SyncDbId = CInt(r("SyncDbId"))
                            s.SyncDbFID = CInt(r("SyncDbFID"))
                            s.SyncDbHID = CInt(r("SyncDbHID"))

                            ' CType from an integer does not check membership, so a stored value
                            ' with no matching member, such as 15, still loads as a tSyncType
                            ' holding 15.
                            s.SyncType = CType(CInt(r("SyncType")), tSyncType)

                            uList.Add(s)
                            ' Clearing the local only drops this variable's reference; the list
                            ' still holds the object.
                            s = Nothing
                        Next

                        iStep = 100

                        ' All callers share this list instance until the cache entry expires, so
                        ' edits to it are seen application-wide and database changes are not seen
                        ' before expiry.
                        System.Web.HttpContext.Current.Cache.Insert("DataTypes.Sync", uList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        uCached = uList
                    End If
                    Return uCached

                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Sync.SyncList) [" & iStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property
#End Region
    End Class
End Namespace
