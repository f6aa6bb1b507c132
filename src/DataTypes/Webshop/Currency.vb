' Supplies webshop currency data from two sources and keeps each in the ASP.NET application cache.
' Currency reads currency definitions from tbl_Currency, and CurrencyRate downloads daily rates as
' XML from the feed whose address is in the Currency.EcbRatesUrl app setting. Both list properties
' are instance getters that return one shared cached list, building it on a cache miss and
' inserting it with the sliding expiration Functions.Control.CacheExpire. ExchangeCalculation
' converts amounts through the EUR entry that every freshly built rate list contains. Load errors
' are rethrown with the step counter Index in the message, showing how far the load got.
Imports System.Net
Imports System.Xml
Imports System.Web.HttpContext
Imports System.Data.SqlClient

Namespace DataTypes.Webshop
<Serializable()> Public Class Currency


    ''' <summary>
    ''' Per-instance data provider; its connection is opened only when CurrencyList misses the
    ''' cache.
    ''' </summary>
    Private tData As New Provider.DataProvider

    Public Sub New()
        Call New Functions.Control().CheckCache()
    End Sub
    Public Sub New(ByVal CurrencyShort As String)
        Call New Functions.Control().CheckCache()
        _CurrencyShort = CurrencyShort
    End Sub

    Private _CurrencyShort As String
    Public Property CurrencyShort() As String
        Get
            Return _CurrencyShort
        End Get
        Set(ByVal value As String)
            _CurrencyShort = value
        End Set
    End Property

    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Private _Land As String
    Public Property Land() As String
        Get
            Return _Land
        End Get
        Set(ByVal value As String)
            _Land = value
        End Set
    End Property

    Private _CurrencySign As String
    Public Property CurrencySign() As String
        Get
            Return _CurrencySign
        End Get
        Set(ByVal value As String)
            _CurrencySign = value
        End Set
    End Property

    Private _SignIsPrefix As Boolean
    Public Property SignIsPrefix() As Boolean
        Get
            Return _SignIsPrefix
        End Get
        Set(ByVal value As Boolean)
            _SignIsPrefix = value
        End Set
    End Property

    Private _ISO4217Number As Integer = 0
    Public Property ISO4217Number() As Integer
        Get
            Return _ISO4217Number
        End Get
        Set(ByVal value As Integer)
            _ISO4217Number = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the cached list when present; otherwise it queries all currencies ordered by Short,
    ''' maps each row to a new Currency, and caches the result. Every instance shares the same cache
    ''' key, so all callers get the same list object, and changes made to it are seen by all of
    ''' them.
    ''' </summary>
    Public ReadOnly Property CurrencyList() As List(Of Currency)
        Get
            Dim Index As Integer = 0
            Try
                Dim CachedList As List(Of Currency) = CType(Current.Cache("DataTypes.Webshop.Currency"), List(Of Currency))
                If CachedList Is Nothing Then
                    ' Index records the last step reached so the rethrown message shows where a
                    ' failure happened, for example [2] for a failed query or [3] for a bad row
                    ' value.
                    Index = 1
                    tData.SetConnection(Provider.DataProvider.ConnectionType.Admin)
                    tData.objConn.Open()

                    Index = 2
                    Dim strSQL As String = "SELECT Short, Name, Land, CurrencySign, SignIsPrefix, ISO4217Number FROM tbl_Currency ORDER BY Short"
                    Dim objDataSet As New DataSet
                    Dim objAdapter As New SqlDataAdapter(strSQL, tData.objConn)
                    objAdapter.Fill(objDataSet, "tblResult")
                    objAdapter.Dispose()

                    ' The connection is closed as soon as the DataSet is filled. The Finally block
                    ' closes it again so that it is also closed after an exception; closing an
                    ' already closed SqlConnection has no effect.
                    tData.objConn.Close()

                    Index = 3
                    Dim MyReturn As New List(Of Currency)
                    For Each tblRow As DataRow In objDataSet.Tables(0).Rows
                        Dim ListItem As New Currency
                        ListItem.CurrencyShort = CStr(tblRow("Short"))
                        ListItem.Name = CStr(tblRow("Name"))
                        ListItem.Land = CStr(tblRow("Land"))
                        ListItem.CurrencySign = CStr(tblRow("CurrencySign"))
                        ListItem.SignIsPrefix = CBool(tblRow("SignIsPrefix"))
                        ' CStr, CBool and CInt throw on a DBNull column, so any row with a null
                        ' field makes the whole load fail with step 3.
                        ListItem.ISO4217Number = CInt(tblRow("ISO4217Number"))
                        MyReturn.Add(ListItem)
                    Next

                    Index = 4
                    ' Arguments are key, value, no dependency, no absolute expiry and a sliding
                    ' expiry, so the list stays cached until it goes unused for the CacheExpire
                    ' span.
                    Current.Cache.Insert("DataTypes.Webshop.Currency", MyReturn, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                    CachedList = MyReturn
                End If

                Return CachedList
            Catch ex As Exception
                Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Currency.CurrencyList) [" & Index & "] " & ex.Message, ex)
            Finally
                tData.objConn.Close()
            End Try
        End Get
    End Property

End Class

''' <summary>
''' Holds the rate of one currency relative to EUR, along with Update (the date of the rates in the
''' feed) and Check (when they were downloaded).
''' </summary>
<Serializable()> Public Class CurrencyRate

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Used for the EUR base entry; Check keeps its default value, Date.MinValue.
    ''' </summary>
    Public Sub New(ByVal Currency As String, ByVal Rate As Double, ByVal Update As Date)
        _Currency = Currency
        _Rate = Rate
        _Update = Update
    End Sub

    Private _Currency As String
    Public Property Currency() As String
        Get
            Return _Currency
        End Get
        Set(ByVal value As String)
            _Currency = value
        End Set
    End Property

    Private _Rate As Double
    Public Property Rate() As Double
        Get
            Return _Rate
        End Get
        Set(ByVal value As Double)
            _Rate = value
        End Set
    End Property

    Private _Update As Date
    Public Property Update() As Date
        Get
            Return _Update
        End Get
        Set(ByVal value As Date)
            _Update = value
        End Set
    End Property

    Private _Check As Date
    Public Property Check() As Date
        Get
            Return _Check
        End Get
        Set(ByVal value As Date)
            _Check = value
        End Set
    End Property

    ''' <summary>
    ''' Drops a stale cache entry, then returns the cached list or rebuilds it from the XML feed.
    ''' </summary>
    Public ReadOnly Property Rates() As List(Of CurrencyRate)
        Get
            Dim Index As Integer = 0
            Try
                ' Staleness test on the first item only: if its rate date is before today's
                ' midnight and it was fetched more than an hour ago, the entry is removed. A feed
                ' that has not yet published today's rates is therefore re-downloaded at most once
                ' an hour.
                If Current.Cache("DataTypes.Webshop.CurrencyRate") IsNot Nothing Then
                    If CType(Current.Cache("DataTypes.Webshop.CurrencyRate"), List(Of CurrencyRate))(0).Update < CDate(Date.Now.ToShortDateString) Then
                        If CType(Current.Cache("DataTypes.Webshop.CurrencyRate"), List(Of CurrencyRate))(0).Check < DateTime.Now.AddHours(-1) Then
                            Current.Cache.Remove("DataTypes.Webshop.CurrencyRate")
                        End If
                    End If
                End If

                Index = 1
                Dim CachedList As List(Of CurrencyRate) = CType(Current.Cache("DataTypes.Webshop.CurrencyRate"), List(Of CurrencyRate))
                If CachedList Is Nothing Then
                    Index = 2
                    Dim stream As IO.Stream = System.Net.WebRequest.Create(System.Configuration.ConfigurationManager.AppSettings("Currency.EcbRatesUrl")).GetResponse().GetResponseStream()

                    Index = 3
                    Dim xmlDoc As New XmlDocument
                    xmlDoc.Load(stream)

                    Index = 4
                    Dim nsmanager As New XmlNamespaceManager(xmlDoc.NameTable)
                    nsmanager.AddNamespace("gesmes", "http://www.gesmes.org/xml/2002-08-01")
                    nsmanager.AddNamespace("def", "http://www.ecb.int/vocabulary/2002-08-01/eurofxref")

                    Index = 5
                    Dim Value As New List(Of CurrencyRate)

                    ' The time attribute of the dated Cube becomes Update for every rate in this
                    ' download, including EUR.
                    Dim ValueDate As DateTime = CDate(xmlDoc.SelectSingleNode("/gesmes:Envelope/def:Cube/def:Cube", nsmanager).Attributes("time").Value)
                    Index = 6
                    For Each node As XmlNode In xmlDoc.SelectNodes("/gesmes:Envelope/def:Cube/def:Cube/def:Cube", nsmanager)
                        Index = 7
                        Dim rateItem As New CurrencyRate
                        rateItem.Currency = node.Attributes("currency").Value
                        ' The decimal point is turned into a comma before CDbl, which parses using
                        ' the current culture's decimal separator.
                        rateItem.Rate = CDbl(node.Attributes("rate").Value.Replace(".", ","))
                        rateItem.Update = ValueDate
                        rateItem.Check = DateTime.Now
                        Value.Add(rateItem)
                    Next

                    Index = 8
                    ' EUR is added last with rate 1, so item 0 is a feed rate unless the feed held
                    ' none. In that case item 0 is this entry, whose Check is Date.MinValue, and
                    ' it passes the hourly test on every call once its date is past.
                    Value.Add(New CurrencyRate("EUR", 1, ValueDate))

                    Index = 9
                    Current.Cache.Insert("DataTypes.Webshop.CurrencyRate", Value, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                    CachedList = Value
                End If

                Return CachedList
            Catch ex As Exception
                Throw New Exception("Unable to fill list with data from ECB (DataTypes.Webshop.CurrencyRate.Rates) [" & Index & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    Public Function ExchangeCalculation(ByVal Exchange As Double, ByVal CurrencyFrom As String, ByVal CurrencyTo As String) As Double
        Dim Index As Integer = 0
        Try
            Dim RateList As List(Of CurrencyRate) = Rates
            ' Divides by the source rate to get EUR, then multiplies by the target rate. Example:
            ' 100 with a source rate of 1.25 and a target rate of 10 gives 100 / 1.25 = 80 EUR,
            ' then 80 * 10 = 800. An unknown code makes Find return Nothing, and the resulting
            ' exception is rethrown below with [0].
            Return Exchange / RateList.Find(Function(p) p.Currency = CurrencyFrom).Rate * RateList.Find(Function(p) p.Currency = CurrencyTo).Rate
        Catch ex As Exception
            Throw New Exception("Unable to calculate the exchange (DataTypes.Webshop.CurrencyRate.ExchangeCalculation) [" & Index & "] " & ex.Message, ex)
        End Try
    End Function

End Class

End Namespace
