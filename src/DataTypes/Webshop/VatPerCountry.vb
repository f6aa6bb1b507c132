' Maps rows of tbl_Webshop_VAT to Country/VAT integer pairs and serves them as a list kept in the
' ASP.NET cache under the key "DataTypes.Webshop.VatPerCountry". VatList checks the cache first
' and queries the Customer database only on a miss. It stores the new list with a ten-minute
' sliding expiry. If Control.CheckCache later gets that key from spCacheChange_Get, it removes the
' entry, and the next call reloads the list.
Imports QuasaDex.DataTypes
Imports QuasaDex.Provider
Imports System.Data.SqlClient
Imports System.Web
Imports Functions3DG

Namespace DataTypes.Webshop
    <Serializable()> Public Class VatPerCountry

        Private tData As New DataProvider

#Region " Declarations "
        ' #############################################################
        Private _Country As Integer
        Private _VAT As Integer
        ' #############################################################
#End Region

#Region " Constructors "
        ' #############################################################
        Public Sub New()
            ' Both values start at 0, so an instance that has not been loaded reports country 0
            ' with VAT 0.
            MyBase.New()
            Country = 0
            VAT = 0
        End Sub
        ' #############################################################
#End Region

#Region " Public Properties "
        ' #############################################################
        Public Property Country() As Integer
            Get
                Return _Country
            End Get
            Set(ByVal Value As Integer)
                _Country = Value
            End Set
        End Property
        Public Property VAT() As Integer
            Get
                Return _VAT
            End Get
            Set(ByVal Value As Integer)
                _VAT = Value
            End Set
        End Property
        ' #############################################################
#End Region

#Region " Lists "
        ' #############################################################
        Public ReadOnly Property VatList() As List(Of VatPerCountry)
            Get

                Dim iStep As Integer = 0
                Try

                    ' iStep is 10 during the cache lookup and 100 during the database load; it
                    ' shows in brackets in the error message so the failing stage can be told
                    ' apart.
                    iStep = 10
                    Dim tCached As Object = HttpContext.Current.Cache.Item("DataTypes.Webshop.VatPerCountry")
                    ' On a cache miss the whole table is loaded once and cached. A hit returns the
                    ' stored list without opening a connection.
                    If tCached Is Nothing Then
                        iStep = 100
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()
                        Dim strSQL As String = "SELECT Country, VAT from tbl_Webshop_VAT"
                        Dim da As New SqlDataAdapter(strSQL, tData.objConn)
                        Dim dsList As New DataSet()
                        da.Fill(dsList, "tblResult")
                        da.Dispose()
                        tData.objConn.Close()
                        Dim tList As New List(Of VatPerCountry)
                        For Each dRow As DataRow In dsList.Tables(0).Rows
                            Dim tVat As New VatPerCountry
                            tVat.Country = dRow.Item("Country")
                            tVat.VAT = dRow.Item("VAT")
                            tList.Add(tVat)
                        Next
                        ' Uses the same literal key as the lookup above; the two strings must stay
                        ' identical or every call becomes a miss.
                        HttpContext.Current.Cache.Insert("DataTypes.Webshop.VatPerCountry", tList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                        tCached = tList
                    End If
                    ' Every caller within the expiry window gets the same cached list instance, so
                    ' changes made to it are seen by later callers until it is removed or expires.
                    Return tCached
                Catch ex As Exception
                    Throw New Exception("Unable to get data from database (DataTypes.Webshop.VatPerCountry.VatList) [" & iStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try

            End Get
        End Property
        ' #############################################################
#End Region

    End Class
End Namespace
