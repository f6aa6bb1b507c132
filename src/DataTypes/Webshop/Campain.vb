' Models a webshop discount campaign and serves every campaign row from the customer database
' through the ASP.NET cache. CampainList reads the cache first; on a miss it queries the table,
' builds one Campain per row, and caches the list under a fixed key with sliding expiration from
' Control.CacheExpire. Each new Campain, including each one built from a row, runs
' Functions.Control.CheckCache. The nested CampainLimits pairs a campaign id with a category id
' and a product id, and its list accessor shares the same cache.
Imports QuasaDex.Enums
Imports System.ComponentModel
Imports QuasaDex.Enums.Webshop

Namespace DataTypes.Webshop
<Serializable> _
Public Class Campain

#Region "Variables"

    ''' <summary>
    ''' Connection holder used by CampainList, which opens its objConn on a cache miss and closes it
    ''' again in the Finally block.
    ''' </summary>
    Private tData As New Provider.DataProvider

#End Region

#Region "Enums"

    ''' <summary>
    ''' The database Type column is converted straight to these values, so stored values 0 and 1 map
    ''' to the two members.
    ''' </summary>
    Public Enum CampainType
        Procent = 0
        Kronor = 1
    End Enum

#End Region

#Region "Constructor"

    Public Sub New()
        Dim oControl As New Functions.Control
        ' Runs on every construction, so filling the list from N rows also makes N CheckCache
        ' calls.
        oControl.CheckCache()
    End Sub

#End Region

#Region "Properties"

    Public Property CampainId As Integer
    Public Property Name As String
    Public Property Code As String
    Public Property Discount As Integer
    Public Property MinSum As Integer
    Private _Type As Integer
    ''' <summary>
    ''' Stored as an Integer, so the setter widens the enum and the getter converts it back.
    ''' </summary>
    Public Property Type As CampainType
        Get
            Return _Type
        End Get
        Set(value As CampainType)
            _Type = value
        End Set
    End Property
    Public Property DateStart As Date
    Public Property DateEnd As Date

#End Region

#Region "Functions"

    ''' <summary>
    ''' True while today lies between the campaign's DateStart and DateEnd (both inclusive).
    ''' </summary>
    Public Function CampainIsValid(ByVal c As Campain) As Boolean
        ' Checks the campaign passed in, not Me. The start is compared with the current time, but
        ' the end with today's midnight. A DateStart later today fails until that hour passes, and
        ' a DateEnd with no time part stays valid for the whole of that day.
        Return c.DateStart <= Date.Now AndAlso Date.Today <= c.DateEnd
    End Function
#End Region

#Region "Shared Functions"

    <Serializable> _
    Public Class CampainLimits


#Region "Constructor"

#End Region

#Region "Properties"

        Private tData As New Provider.DataProvider

        Private _LimitId As Integer
        Public Property LimitId As Integer
            Get
                Return _LimitId
            End Get
            Set(value As Integer)
                _LimitId = value
            End Set
        End Property
        Private _CampainId As Integer
        Public Property CampainId As Integer
            Get
                Return _CampainId
            End Get
            Set(value As Integer)
                _CampainId = value
            End Set

        End Property
        Private _CategoryId As Integer
        Public Property CategoryId As Integer
            Get
                Return _CategoryId
            End Get
            Set(value As Integer)
                _CategoryId = value
            End Set
        End Property
        Private _ProductId As Integer
        Public Property ProductId As Integer
            Get
                Return _ProductId
            End Get
            Set(value As Integer)
                _ProductId = value
            End Set
        End Property
        ''' <summary>
        ''' Sets every id to zero, the same values the fields already hold by default.
        ''' </summary>
        Sub New()

            LimitId = 0
            CampainId = 0
            CategoryId = 0
            ProductId = 0


        End Sub

#End Region
        ''' <summary>
        ''' Returns the cached list. On a miss it caches and returns a new empty list without
        ''' reading the database. The value i records the step reached (10 for the read, 20 for the
        ''' insert) for the error message.
        ''' </summary>
        Public Function CampainLimitsList() As List(Of Campain.CampainLimits)

            Dim i As Integer = 0
            Try
                i = 10
                Dim tCached As Object = System.Web.HttpContext.Current.Cache("DataTypes.Webshop.Campain.CampainLimits")
                If tCached Is Nothing Then
                    i = 20


                    Dim tmpList As New List(Of Campain.CampainLimits)
                    System.Web.HttpContext.Current.Cache.Insert("DataTypes.Webshop.Campain.CampainLimits", tmpList, Nothing,
                                                    System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                    tCached = tmpList
                End If
                Return tCached

            Catch ex As Exception
                Throw New Exception(String.Format("Unable to get data from database (DataTypes.Webshop.Campain.CampainLimits.CampainLimitsList) [{0}] {1}", i, ex.Message), ex)
            Finally
                tData.objConn.Close()
            End Try

        End Function

    End Class

#End Region

#Region "List"

    ''' <summary>
    ''' Gets a list containing the Campain-object.
    ''' </summary>
    Public ReadOnly Property CampainList() As List(Of DataTypes.Webshop.Campain)
        Get
            Try
                ' CType yields Nothing when the key is absent. Because the cache stores a
                ' reference, every caller gets the same List instance.
                Dim tCached As List(Of DataTypes.Webshop.Campain) = CType(System.Web.HttpContext.Current.Cache("DataTypes.Webshop.Campain"), List(Of DataTypes.Webshop.Campain))
                If tCached Is Nothing Then
                    tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()
                    ' Newest start date comes first, and id breaks ties between campaigns that
                    ' start together.
                    Dim strSQL As String = "SELECT id, Name, Code, Discount, MinSum, Type, DateStart, DateEnd FROM tbl_Webshop_Campain ORDER BY DateStart DESC, id"

                    Dim oDataAdapter As New SqlClient.SqlDataAdapter(strSQL, tData.objConn)

                    Dim oDS As New DataSet
                    oDataAdapter.Fill(oDS, "tblResult")
                    oDataAdapter.Dispose()

                    tData.objConn.Close()

                    Dim tmpList As New List(Of Campain)

                    For Each oRow As DataRow In oDS.Tables(0).Rows
                        Dim tmp As New Campain
                        ' Columns are assigned by implicit conversion, so a DBNull in any column
                        ' throws and is wrapped by the Catch below.
                        tmp.CampainId = oRow.Item("id")
                        tmp.Name = oRow.Item("Name")
                        tmp.Code = oRow.Item("Code")
                        tmp.Discount = oRow.Item("Discount")
                        tmp.MinSum = oRow.Item("MinSum")
                        tmp.Type = oRow.Item("Type")
                        tmp.DateStart = oRow.Item("DateStart")
                        tmp.DateEnd = oRow.Item("DateEnd")
                        tmpList.Add(tmp)
                    Next

                    ' Sliding expiration keeps the list alive while it is read, so database
                    ' changes appear only after it expires or is removed.
                    System.Web.HttpContext.Current.Cache.Insert("DataTypes.Webshop.Campain", tmpList, Nothing,
                                                            System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                    tCached = tmpList

                End If
                Return tCached

            Catch ex As Exception
                Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Campain.CampainList) " & ex.Message, ex)
            Finally
                ' Runs on failure paths as well, so an exception during the fill still closes the
                ' connection.
                Me.tData.objConn.Close()
            End Try

        End Get
    End Property

#End Region

End Class
End Namespace
