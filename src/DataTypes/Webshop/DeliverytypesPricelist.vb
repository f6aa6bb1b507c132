' Loads delivery price rows by querying the same table through two connections, admin first and
' then customer, and keeps the merged result in the ASP.NET application cache. Each instance is
' one price row and also exposes the full list through PriceList, so a caller reads the list from
' an empty instance. Rows from the admin connection carry MasterPrice True and rows from the
' customer connection carry False. All instances share the cached list until its sliding
' expiration lapses.
Imports QuasaDex.Provider.DataProvider

Namespace DataTypes.Webshop
    <Serializable()> _
    Public Class DeliverytypesPricelist

#Region "Declarations"

        ''' <summary>
        ''' Provider whose connection SetConnection switches; PriceList reuses it for both passes,
        ''' so each pass opens and closes it before the next switch.
        ''' </summary>
        Dim tData As New QuasaDex.Provider.DataProvider

        Public Enum eArea
            Domestic = 1
            Europe = 2
            World = 3
        End Enum

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Runs CheckCache on every construction, including for each row object that PriceList
        ''' builds.
        ''' </summary>
        Public Sub New()
            Call New QuasaDex.Functions.Control().CheckCache()
        End Sub

#End Region

#Region "Properties"

        Property MasterPrice As Boolean
        Property PriceId As Integer
        Property DeliveryId As Integer
        Property Area As eArea
        Property MaxWeight As Integer
        Property MaxVolume As Double = 0
        Property Price As Double = 0

#End Region

#Region "ReadOnly Properties"

        ReadOnly Property PriceList() As List(Of DeliverytypesPricelist)
            Get
                Try

                    ' Nothing here means the list is not loaded yet or has expired; without a
                    ' current HttpContext this line throws and the Catch wraps the error.
                    Dim cCached As List(Of DeliverytypesPricelist) = CType(System.Web.HttpContext.Current.Cache("DataTypes.Webshop.DeliverytypesPricelist"), List(Of DeliverytypesPricelist))
                    If cCached Is Nothing Then
                        Dim cList As New List(Of DeliverytypesPricelist)

                        ' Pass 1 reads through the admin connection and pass 2 through the
                        ' customer one, so with 3 admin rows and 2 customer rows the list holds 5
                        ' entries, the first 3 with MasterPrice True.
                        For n As Integer = 1 To 2
                            Dim MasterPrice As Boolean
                            If n = 1 Then
                                tData.SetConnection(ConnectionType.Admin)
                                MasterPrice = True
                            Else
                                tData.SetConnection(ConnectionType.Customer)
                                MasterPrice = False
                            End If

                            Dim strSelect As String = "SELECT id, DeliveryId, Area, MaxWeight, MaxVolume, Price FROM tbl_Webshop_DeliveryPricelist "
                            tData.objConn.Open()
                            Dim objRead As New SqlClient.SqlDataAdapter(strSelect, tData.objConn)
                            Dim tblResult As New DataSet
                            objRead.Fill(tblResult, "tblResult")
                            objRead.Dispose()
                            tData.objConn.Close()

                            For Each row As DataRow In tblResult.Tables(0).Rows
                                Dim n1 As New DeliverytypesPricelist
                                n1.MasterPrice = MasterPrice
                                ' Values are converted implicitly from the row; a DBNull in any
                                ' column fails conversion and surfaces as the wrapped exception.
                                n1.PriceId = row("id")
                                n1.DeliveryId = row("DeliveryId")
                                n1.Area = row("Area")
                                n1.MaxWeight = row("MaxWeight")
                                n1.MaxVolume = row("MaxVolume")
                                n1.Price = row("Price")
                                cList.Add(n1)
                            Next
                        Next

                        ' Sliding expiration only: the entry stays while it keeps being read
                        ' within CacheExpire.
                        System.Web.HttpContext.Current.Cache.Insert("DataTypes.Webshop.DeliverytypesPricelist", cList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                        cCached = cList
                    End If

                    Return cCached
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.DeliveryPrice.PriceList) " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

#End Region

    End Class
End Namespace
