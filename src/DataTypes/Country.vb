' Holds one country row and loads the full country list from the Admin connection, joined with
' continent names and ordered by country name. Countries caches the list under "CountryList" and
' returns the cached list on later calls from any instance. ClearCache removes that entry so the
' next Countries call reads the database again.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Collections.Generic
Imports QuasaDex.Provider

Namespace DataTypes

    <Serializable()> _
    Public Class Country

#Region "Variables"

        ''' <summary>
        ''' Used only by Countries, which opens it on a cache miss.
        ''' </summary>
        Dim tData As New DataProvider

        Private _CountryId As Integer
        Private _Name As String
        ''' <summary>
        ''' Typed with this class's tContinent, which starts at Europe = 1 and has no Sweden member,
        ''' unlike Booking.Settings.tContinent.
        ''' </summary>
        Private _ContinentId As tContinent
        Private _ContinentName As String
        Private _EU As Boolean
        Private _CountryCode As String
        Private _Active As Boolean

#End Region

#Region "Enums"

        Public Enum tContinent
            Europe = 1
            Africa = 2
            Asia = 3
            NorthAmerica = 4
            SouthAmerica = 5
            Oceania = 6
        End Enum

#End Region

#Region "Object"

        ''' <summary>
        ''' ContinentId is not set and stays 0, which no tContinent member names; EU and Active
        ''' start as True.
        ''' </summary>
        Sub New()
            CountryId = 0
            Name = ""

            ContinentName = ""

            EU = True
            CountryCode = ""
            Active = True
        End Sub

#End Region

#Region "Property"

        Public Property CountryId() As Integer
            Get
                Return Me._CountryId
            End Get
            Set(ByVal value As Integer)
                Me._CountryId = value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return Me._Name
            End Get
            Set(ByVal value As String)
                Me._Name = value
            End Set
        End Property
        Public Property ContinentId() As tContinent
            Get
                Return Me._ContinentId
            End Get
            Set(ByVal value As tContinent)
                Me._ContinentId = value
            End Set
        End Property
        Public Property ContinentName() As String
            Get
                Return Me._ContinentName
            End Get
            Set(ByVal value As String)
                Me._ContinentName = value
            End Set
        End Property
        Public Property EU() As Boolean
            Get
                Return Me._EU
            End Get
            Set(ByVal value As Boolean)
                Me._EU = value
            End Set
        End Property
        Public Property CountryCode() As String
            Get
                Return Me._CountryCode
            End Get
            Set(ByVal value As String)
                Me._CountryCode = value
            End Set
        End Property
        Public Property Active() As Boolean
            Get
                Return Me._Active
            End Get
            Set(ByVal value As Boolean)
                Me._Active = value
            End Set
        End Property


#End Region


        ''' <summary>
        ''' The list is shared through the application cache, so clearing it affects every caller,
        ''' not only this instance.
        ''' </summary>
        Sub ClearCache()
            Current.Cache.Remove("CountryList")
        End Sub


        ''' <summary>
        ''' On a cache miss, reads every country into a new list and stores it, then returns
        ''' whatever the cache holds. The list object is shared, so a change to it is seen by later
        ''' callers until ClearCache removes it.
        ''' </summary>
        Public ReadOnly Property Countries As List(Of Country)

            Get

                Try

                    If Current.Cache("CountryList") Is Nothing Then

                        tData.SetConnection(DataProvider.ConnectionType.Admin)
                        tData.objConn.Open()

                        Dim sSQL As String = "SELECT tbl_Continent_Country.id, " & _
                                                   "tbl_Continent_Country.Country, " & _
                                                   "tbl_Continent_Country.Active, " & _
                                                   "tbl_Continent_Country.EU, " & _
                                                   "tbl_Continent_Country.CountryCode, " & _
                                                   "tbl_Continent_Country.Continent AS ContinentId, " & _
                                                   "tbl_Continent.Continent AS ContinentName " & _
                                             "FROM tbl_Continent_Country " & _
                                                  "LEFT OUTER JOIN tbl_Continent ON tbl_Continent_Country.Continent = tbl_Continent.id " & _
                                             "ORDER BY tbl_Continent_Country.Country"

                        Dim tAdapater As System.Data.SqlClient.SqlDataAdapter = _
                                New System.Data.SqlClient.SqlDataAdapter(sSQL, tData.objConn)

                        Dim tDs As New DataSet

                        tAdapater.Fill(tDs, "tblResult")

                        tAdapater.Dispose()


                        Dim oList As New List(Of Country)
                        For Each Row As DataRow In tDs.Tables("tblResult").Rows
                            Dim tSingle As New Country

                            tSingle.CountryId = Row.Item("id")
                            tSingle.Name = Row.Item("Country")
                            tSingle.ContinentId = Row.Item("ContinentId")
                            ' Only ContinentName is checked for DBNull, because the LEFT OUTER
                            ' JOIN yields NULL when a country's continent id has no row in
                            ' tbl_Continent; the other columns are assigned directly.
                            tSingle.ContinentName = If(IsDBNull(Row.Item("ContinentName")), "", Row.Item("ContinentName").ToString())
                            tSingle.EU = Row.Item("EU")
                            tSingle.CountryCode = Row.Item("CountryCode")
                            tSingle.Active = Row.Item("Active")

                            oList.Add(tSingle)
                        Next

                        ' Setting an item through the Cache indexer adds no expiration, so the
                        ' list stays until ClearCache removes it or the cache evicts it.
                        Current.Cache("CountryList") = oList

                    End If

                    Return CType(Current.Cache("CountryList"), List(Of Country))

                Catch ex As Exception
                    Throw New Exception("Unable to get data from database (Datatypes.Country.Countries) " & ex.Message, ex)
                Finally
                    ' Closes the connection whether the load succeeded or threw.
                    tData.objConn.Close()
                End Try

            End Get


        End Property

    End Class

End Namespace
