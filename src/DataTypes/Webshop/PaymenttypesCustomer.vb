' Loads the webshop's payment options, their per-provider settings and the customer-defined
' payment definitions from the customer database, and exposes them as typed objects. PaymentList
' and Settings.SettingsList each read tbl_Webshop_DeliveryPayment on a cache miss and store every
' row in the ASP.NET cache under a fixed key. After that, every call returns a fresh list filtered
' by tUseFor. The lazy properties of Settings pick the Webshop row for one tPaymentType from
' SettingsList and pass its pipe-delimited Settings text to a nested provider class. That class's
' SetValuesFromString splits the text into fields by position, and SetStringFromValues writes the
' fields back in the same order. OwnDefinition keeps its list on the instance rather than in the
' shared cache, while the cached lists and FullName reach the request through HttpContext.Current.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Namespace DataTypes.Webshop
    ''' <summary>
    ''' Each instance is one payment-option row. The same type is also the way into the cached list,
    ''' through PaymentList and its default Item property, so a caller builds a throwaway instance
    ''' just to read the list.
    ''' </summary>
    <Serializable()> Public Class PaymenttypesCustomer
        ''' <summary>
        ''' Runs for every instance, including each row object that PaymentList creates. A cache
        ''' miss that loads N rows therefore calls CheckCache N+1 times, counting the instance whose
        ''' PaymentList was read.
        ''' </summary>
        Sub New()
            Dim tControl As New QuasaDex.Functions.Control
            tControl.CheckCache()
        End Sub

#Region "Props"
        ''' <summary>
        ''' Every instance creates its own DataProvider, even row objects that never touch the
        ''' database. Only PaymentList uses it, and only on a cache miss.
        ''' </summary>
        Private tData As New QuasaDex.Provider.DataProvider

        Private _PaymentId As Integer
        ''' <summary>
        ''' Filled from the PaymentId column. The loading query keeps only PaymentId above zero, so
        ''' list items always hold positive ids. This is the same number that Settings compares with
        ''' tPaymentType values.
        ''' </summary>
        Public Property PaymentId() As Integer
            Get
                Return _PaymentId
            End Get
            Set(ByVal Value As Integer)
                _PaymentId = Value
            End Set
        End Property

        Private _ExtraInfo As String
        Public Property ExtraInfo() As String
            Get
                Return _ExtraInfo
            End Get
            Set(ByVal Value As String)
                _ExtraInfo = Value
            End Set
        End Property

        Private _Fee As Integer
        ''' <summary>
        ''' Whole-number value copied straight from the Fee column. No unit, rounding or scaling is
        ''' applied anywhere in this class.
        ''' </summary>
        Public Property Fee() As Integer
            Get
                Return _Fee
            End Get
            Set(ByVal Value As Integer)
                _Fee = Value
            End Set
        End Property

        Private _MinAmount As Integer
        ''' <summary>
        ''' MinAmount and MaxAmount are whole numbers copied from the table. Nothing in this class
        ''' compares an order amount against them; that is left to callers.
        ''' </summary>
        Public Property MinAmount() As Integer
            Get
                Return _MinAmount
            End Get
            Set(ByVal Value As Integer)
                _MinAmount = Value
            End Set
        End Property

        Private _MaxAmount As Integer
        Public Property MaxAmount() As Integer
            Get
                Return _MaxAmount
            End Get
            Set(ByVal Value As Integer)
                _MaxAmount = Value
            End Set
        End Property

        Private _OnlyDomestic As Boolean
        ''' <summary>
        ''' Copied from the OnlyDomestic column. Like every column read by PaymentList, a NULL here
        ''' makes the cast, and with it the whole load, fail.
        ''' </summary>
        Public Property OnlyDomestic() As Boolean
            Get
                Return _OnlyDomestic
            End Get
            Set(ByVal Value As Boolean)
                _OnlyDomestic = Value
            End Set
        End Property

        Private _HasSettings As Boolean
        ''' <summary>
        ''' Not part of PaymentList's query, so every list item keeps the default False unless a
        ''' caller sets it afterwards.
        ''' </summary>
        Public Property HasSettings() As Boolean
            Get
                Return _HasSettings
            End Get
            Set(ByVal Value As Boolean)
                _HasSettings = Value
            End Set
        End Property

        ''' <summary>
        ''' Member values match the integers stored in the UserType column. PaymentList casts the
        ''' stored integer directly, so a value outside 0 to 2 still loads, as an unnamed enum
        ''' value.
        ''' </summary>
        Public Enum tUserType As Integer
            All = 0
            NotReseller = 1
            IsReseller = 2
        End Enum

        ''' <summary>
        ''' All (0) applies only to instances not built from a table row; loaded rows always take
        ''' the stored value.
        ''' </summary>
        Private _UserType As tUserType = tUserType.All
        Public Property UserType() As tUserType
            Get
                Return _UserType
            End Get
            Set(ByVal Value As tUserType)
                _UserType = Value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 1 for hand-built instances. The loading query orders by Sort and then
        ''' PaymentId, so list order follows this value, with the id breaking ties.
        ''' </summary>
        Private _Sort As Integer = 1
        Public Property Sort() As Integer
            Get
                Return _Sort
            End Get
            Set(ByVal Value As Integer)
                _Sort = Value
            End Set
        End Property

        Private _Selected As Boolean = False
        ''' <summary>
        ''' Copied from the Selected column for each row. It is not changed anywhere else in this
        ''' class.
        ''' </summary>
        Public Property Selected() As Boolean
            Get
                Return _Selected
            End Get
            Set(ByVal value As Boolean)
                _Selected = value
            End Set
        End Property

        ''' <summary>
        ''' Separates webshop rows from booking rows. PaymentList and SettingsList both cache all
        ''' rows regardless of this value and filter by it on each call.
        ''' </summary>
        Public Enum tUseFor As Integer
            Webshop = 0
            Booking = 1
        End Enum

        ''' <summary>
        ''' Webshop is both the default here and the default filter value of PaymentList and
        ''' SettingsList.
        ''' </summary>
        Private _UseFor As tUseFor = tUseFor.Webshop

        Public Property UseFor() As tUseFor
            Get
                Return _UseFor
            End Get
            Set(value As tUseFor)
                _UseFor = value
            End Set
        End Property
#End Region

#Region "List Procedures"
        ''' <summary>
        ''' Returns the payment options whose UseFor equals ListFor, or Webshop when it is omitted.
        ''' On a cache miss it opens the customer connection and reads every row with PaymentId
        ''' above zero, in Sort then PaymentId order. It builds one object per row and caches the
        ''' full, unfiltered list. Later calls skip the database until the entry expires. Example:
        ''' rows with UseFor 0, 1, 0 are cached as three items, and PaymentList(Booking) returns
        ''' only the second.
        ''' </summary>
        Protected Friend ReadOnly Property PaymentList(Optional ByVal ListFor As tUseFor = tUseFor.Webshop) As List(Of PaymenttypesCustomer)
            Get
                Try
                    ' CType on a missing cache entry gives Nothing rather than throwing, which is
                    ' how a miss is detected. Holding the list in a local keeps it available for
                    ' the filter below, even if the cache drops the entry in between.
                    Dim cachedList As List(Of PaymenttypesCustomer) = CType(HttpContext.Current.Cache("DataTypes.Webshop.PaymenttypesCustomer"), List(Of PaymenttypesCustomer))
                    If cachedList Is Nothing Then
                        ' SetConnection selects the customer database before objConn is opened.
                        ' The connection is closed right after the fill and again in Finally.
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        ' The PaymentId > 0 condition means rows at zero or below are never
                        ' loaded. ORDER BY fixes the order of the cached list, and therefore of
                        ' every filtered copy taken from it.
                        Dim strSQL As String = "SELECT PaymentId, ExtraInfo, Fee, MinAmount, MaxAmount, OnlyDomestic, UserType, Sort, " & _
                            "Selected, UseFor FROM tbl_Webshop_DeliveryPayment WHERE " & _
                            "(PaymentId > 0) " & _
                            "ORDER BY Sort, PaymentId"
                        Dim objDa As New System.Data.SqlClient.SqlDataAdapter(strSQL, tData.objConn)
                        Dim tDs As New DataSet
                        ' Fill pulls all rows into memory in one pass. The loop below reaches the
                        ' result through Tables(0), not through the table name given here.
                        objDa.Fill(tDs, "tblResult")

                        ' The adapter and connection are released as soon as the rows are in
                        ' memory, so the object-building loop runs without holding a connection.
                        objDa.Dispose()
                        tData.objConn.Close()

                        Dim newList As New List(Of PaymenttypesCustomer)
                        ' One new PaymenttypesCustomer per row. Each constructor runs CheckCache
                        ' and creates its own DataProvider.
                        For Each tDr As DataRow In tDs.Tables(0).Rows
                            Dim tPayment As New PaymenttypesCustomer
                            tPayment.PaymentId = CType(tDr("PaymentId"), Integer)
                            ' A NULL in this or any other selected column arrives as DBNull, which
                            ' CType cannot turn into a String or number. One such row makes the
                            ' whole load throw, and nothing is cached.
                            tPayment.ExtraInfo = CType(tDr("ExtraInfo"), String)
                            tPayment.Fee = CType(tDr("Fee"), Integer)
                            tPayment.MinAmount = CType(tDr("MinAmount"), Integer)
                            tPayment.MaxAmount = CType(tDr("MaxAmount"), Integer)
                            tPayment.OnlyDomestic = CType(tDr("OnlyDomestic"), Boolean)
                            ' Integer-to-enum casts accept any stored number, so unknown UserType
                            ' and UseFor values pass through unchanged instead of failing.
                            tPayment.UserType = CType(tDr("UserType"), tUserType)
                            tPayment.Sort = CType(tDr("Sort"), Integer)
                            tPayment.Selected = CType(tDr("Selected"), Boolean)
                            tPayment.UseFor = CType(tDr("UseFor"), tUseFor)
                            newList.Add(tPayment)
                        Next
                        ' Sliding expiration only: every read restarts the
                        ' QuasaDex.Functions.Control.CacheExpire period, so a site that keeps
                        ' reading the list keeps the same entry.
                        HttpContext.Current.Cache.Insert("DataTypes.Webshop.PaymenttypesCustomer", newList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                        ' Gives the miss path the same list variable as the hit path, so both
                        ' share the single filter step below.
                        cachedList = newList
                    End If
                    ' FindAll returns a new list on every call, but its items are the very objects
                    ' held in the cache. Changing a property on a returned item changes it for
                    ' every later reader until the entry expires. Adding or removing items in the
                    ' result does not affect the cache.
                    Return cachedList.FindAll(Function(p) p.UseFor = ListFor)
                Catch ex As Exception
                    ' Any failure, whether connection, query, cast or cache, is rethrown with this
                    ' message prefix, and the original exception is kept as InnerException.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.CustomerPayment.PaymentList) " & ex.Message, ex)
                Finally
                    ' Runs on success, failure and cache hits alike, so a connection left open by
                    ' an exception during the fill is still closed.
                    tData.objConn.Close()
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Default property, so instance(tUseFor.Booking) is shorthand for
        ''' instance.PaymentList(tUseFor.Booking). Unlike on PaymentList, the argument is required
        ''' here.
        ''' </summary>
        Default Protected Friend ReadOnly Property Item(ByVal ListFor As tUseFor) As List(Of PaymenttypesCustomer)
            Get
                Return PaymentList(ListFor)
            End Get
        End Property
#End Region

#Region "OwnDefinitionList"
        ''' <summary>
        ''' A customer-defined payment type with a per-language name, picture, sort order and
        ''' delivery-type text. An instance also acts as the loader for the list of all active
        ''' definitions.
        ''' </summary>
        <Serializable()> Public Class OwnDefinition
            ''' <summary>
            ''' Like the outer constructor, this runs for every row object that OwnDefinitionList
            ''' creates, not only for the instance used to load the list.
            ''' </summary>
            Sub New()
                Dim tControl As New QuasaDex.Functions.Control
                tControl.CheckCache()
            End Sub

            ''' <summary>
            ''' Used only by OwnDefinitionList; row objects create one but never open it.
            ''' </summary>
            Private tData As New QuasaDex.Provider.DataProvider

            ''' <summary>
            ''' Filled from the id column. A value of 0 marks an instance that was not loaded from
            ''' the table.
            ''' </summary>
            Private _DefinitionId As Integer = 0
            Public Property DefinitionId() As Integer
                Get
                    Return _DefinitionId
                End Get
                Set(ByVal value As Integer)
                    _DefinitionId = value
                End Set
            End Property


            '------------------[Name]---------------------
            '------------------[Name]---------------------
            Private _Name As String = ""
            ''' <summary>
            ''' Holds every language's name in one pipe-separated string, where position n belongs
            ''' to LanguageId n. It is Protected, so outside code reads and writes single languages
            ''' through NameByLanguage, while OwnDefinitionList, inside the class, assigns the raw
            ''' column text.
            ''' </summary>
            Protected Property Name() As String
                Get
                    Return _Name
                End Get
                Set(ByVal value As String)
                    _Name = value
                End Set
            End Property

            ''' <summary>
            ''' Default property, so definition(2) reads or writes the name for LanguageId 2.
            ''' LanguageId counts from 1, which is why the split array is indexed at LanguageId - 1;
            ''' callers are expected to pass 1 or more.
            ''' </summary>
            Default Public Property NameByLanguage(ByVal LanguageId As Integer) As String
                Get
                    ' An empty store yields an empty name for every language, without splitting.
                    If _Name.Length = 0 Then Return ""
                    ' Languages past the stored segments read as empty rather than failing. With
                    ' _Name 'A|B', LanguageId 2 returns 'B' and LanguageId 3 returns ''.
                    If _Name.Split("|").Length < LanguageId Then Return ""
                    Return _Name.Split("|")(LanguageId - 1)
                End Get
                Set(ByVal value As String)
                    ' Pipes are removed from the incoming text because a pipe inside one name
                    ' would shift every later language to the wrong position.
                    value = value.Replace("|", "")
                    Dim newString As String = ""
                    ' Rebuilds the whole string for positions 1 up to the LanguageId of the last
                    ' entry in Language.Languages. The result has exactly one segment per position
                    ' in that range, and stored segments beyond it are dropped. A LanguageId above
                    ' that last value never matches tCounter, so its text is discarded.
                    For tCounter As Integer = 1 To (New Language).Languages.Last.LanguageId
                        ' Other positions are read back through the getter while _Name still holds
                        ' the old text, which is why the new text is built in a local. Example:
                        ' _Name 'A|B', setting LanguageId 2 to 'C' with a last LanguageId of 3,
                        ' gives 'A', then 'A|C', then 'A|C|'.
                        newString &= If(newString.Length > 0, "|", "") & If(tCounter = LanguageId, value, Me.NameByLanguage(tCounter))
                    Next
                    ' Assigned only after the loop finishes, so every getter call inside the loop
                    ' read the unchanged old string.
                    _Name = newString
                End Set
            End Property

            ''' <summary>
            ''' Returns the first non-empty language segment, so a definition with no name in
            ''' language 1 still lists under another language. '|B' gives 'B', and '||' gives ''.
            ''' </summary>
            Public ReadOnly Property ListName() As String
                Get
                    If _Name.Length = 0 Then Return ""
                    For Each strName As String In _Name.Split("|")
                        If strName.Length > 0 Then Return strName
                    Next
                    Return ""

                End Get
            End Property
            '------------------[Name]ends----------------

            Private _Pic As String = ""
            ''' <summary>
            ''' Copied from the Pic column. No path or URL handling is done in this class.
            ''' </summary>
            Public Property Pic() As String
                Get
                    Return _Pic
                End Get
                Set(ByVal value As String)
                    _Pic = value
                End Set
            End Property


            Private _Sort As Integer = 1
            Public Property Sort() As Integer
                Get
                    Return _Sort
                End Get
                Set(ByVal value As Integer)
                    _Sort = value
                End Set
            End Property

            Private _DeliveryTypes As String = ""
            ''' <summary>
            ''' Kept as the raw column text. Nothing in this class splits, parses or checks it
            ''' against delivery data.
            ''' </summary>
            Public Property DeliveryTypes() As String
                Get
                    Return _DeliveryTypes
                End Get
                Set(ByVal value As String)
                    _DeliveryTypes = value
                End Set
            End Property


            ''' <summary>
            ''' Defaults to True. OwnDefinitionList only loads rows with Active = 1, so every loaded
            ''' item holds True as well.
            ''' </summary>
            Private _Active As Boolean = True
            Public Property Active() As Boolean
                Get
                    Return _Active
                End Get
                Set(ByVal value As Boolean)
                    _Active = value
                End Set
            End Property


            ''' <summary>
            ''' The name in the language given by the current request's lang query-string parameter,
            ''' or empty when that parameter is absent.
            ''' </summary>
            Public ReadOnly Property FullName As String
                Get
                    ' A missing parameter comes back as Nothing, and VB's <> treats Nothing as
                    ' equal to an empty string. Both an absent and an empty lang therefore take
                    ' the Else branch.
                    If HttpContext.Current.Request.QueryString("lang") <> "" Then
                        ' CInt throws on non-numeric text. A number past the stored segments
                        ' returns '' through NameByLanguage.
                        Return Me.NameByLanguage(CInt(HttpContext.Current.Request.QueryString("lang")))
                    Else
                        Return ""
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Cached on this instance only, not in the ASP.NET cache. Each new OwnDefinition
            ''' queries the table again on its first read, and later reads on the same instance
            ''' reuse the list.
            ''' </summary>
            Private _OwnDefinitionList As List(Of OwnDefinition) = Nothing
            Public ReadOnly Property OwnDefinitionList() As List(Of OwnDefinition)
                Get
                    Try
                        ' The table is queried only while the field is still Nothing.
                        If _OwnDefinitionList Is Nothing Then
                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            ' Only active definitions are loaded, ordered by Sort and then id.
                            Dim strSQL As String = "SELECT id, Name, Pic, Sort, DeliveryTypes, Active FROM tbl_Webshop_PaymentTypes_OwnDefinition WHERE (Active = 1) ORDER BY Sort, id "
                            Dim objDa As New System.Data.SqlClient.SqlDataAdapter(strSQL, tData.objConn)
                            Dim tDs As New DataSet
                            objDa.Fill(tDs, "tblResult")

                            objDa.Dispose()
                            tData.objConn.Close()

                            ' The field is assigned before the rows are added. If a cast in the
                            ' loop throws, the field keeps the partly filled list, and later reads
                            ' on this instance return that list without querying again.
                            _OwnDefinitionList = New List(Of OwnDefinition)
                            For Each tDr As DataRow In tDs.Tables(0).Rows
                                Dim tOwnDefinition As New OwnDefinition
                                tOwnDefinition.DefinitionId = CType(tDr("id"), Integer)
                                ' Assigned to the raw Name store, so the column must already be in
                                ' the pipe-separated per-language layout that NameByLanguage
                                ' reads.
                                tOwnDefinition.Name = CType(tDr("Name"), String)
                                tOwnDefinition.Pic = CType(tDr("Pic"), String)
                                tOwnDefinition.Sort = CType(tDr("Sort"), Integer)
                                tOwnDefinition.DeliveryTypes = CType(tDr("DeliveryTypes"), String)
                                tOwnDefinition.Active = CType(tDr("Active"), Boolean)
                                _OwnDefinitionList.Add(tOwnDefinition)
                            Next
                        End If
                        Return _OwnDefinitionList
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.PaymenttypesCustomer.OwnDefinition.OwnDefinitionList) " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

        End Class
#End Region

#Region "Settings"
        ''' <summary>
        ''' Holds each payment option's stored settings text and builds typed per-provider settings
        ''' objects from it. It inherits System.Web.UI.Page, and several nested provider classes
        ''' construct one just to reach SettingsList.
        ''' </summary>
        <Serializable()> Public Class Settings
            Inherits System.Web.UI.Page

            ''' <summary>
            ''' Every provider constructor that loads itself creates a Settings instance, so this
            ''' also runs once per such provider object.
            ''' </summary>
            Sub New()
                Dim tControl As New QuasaDex.Functions.Control
                tControl.CheckCache()
            End Sub

            ''' <summary>
            ''' Member values are compared with the PaymentId column when a row is picked from
            ''' SettingsList. The members are not declared in numeric order, which does not change
            ''' their values.
            ''' </summary>
            Public Enum tPaymentType As Integer
                Invoice = 4
                Klarna = 5
                Dibs = 7
                Payson = 8
                Payer = 9
                Nets = 10
                Handelsbanken = 11
                PayPal = 14
                PaysonCheckout2 = 16
                KlarnaCheckout = 17
                NetsEasyCheckout = 18
                KlarnaPayments = 19
                KlarnaPaymentsPartPayment = 20
                HandelsbankenAccount = 12
                KlarnaAccount = 13
                MemberCredit = 15
                ' Ids that the code names but never uses as numbers; numbered here.
                Internetbank = 22
                Klarna_Gateway = 23
                SwishGateway = 24
                iZettle_Checkout = 25
                iZettle_Gateway = 26
                iZettle_SaljFinans = 27
            End Enum

            ''' <summary>
            ''' A separate DataProvider from the outer class's field; only SettingsList uses it.
            ''' </summary>
            Private tData As New QuasaDex.Provider.DataProvider

            ''' <summary>
            ''' Filled from the PaymentId column and matched against tPaymentType values by the
            ''' properties below.
            ''' </summary>
            Private _PaymentId As Integer = 0
            Protected Friend Property PaymentId() As Integer
                Get
                    Return _PaymentId
                End Get
                Set(ByVal value As Integer)
                    _PaymentId = value
                End Set
            End Property

            ''' <summary>
            ''' The raw Settings column text for one row, pipe-delimited in the layout of the
            ''' matching provider class below.
            ''' </summary>
            Private _Settings As String = ""
            Protected Friend Property SettingsString() As String
                Get
                    Return _Settings
                End Get
                Set(ByVal Value As String)
                    _Settings = Value
                End Set
            End Property

            ''' <summary>
            ''' Filled from the UseFor column so that SettingsList can filter the cached rows per
            ''' call.
            ''' </summary>
            Private _UseFor As PaymenttypesCustomer.tUseFor = PaymenttypesCustomer.tUseFor.Webshop
            Protected Friend Property UseFor() As PaymenttypesCustomer.tUseFor
                Get
                    Return _UseFor
                End Get
                Set(ByVal value As PaymenttypesCustomer.tUseFor)
                    _UseFor = value
                End Set
            End Property


            ''' <summary>
            ''' Returns the settings rows for ListFor, or Webshop when it is omitted. When the cache
            ''' entry is missing, it reads PaymentId, Settings and UseFor for every row with
            ''' PaymentId above zero and caches them under a key separate from PaymentList's. Every
            ''' call then filters that cached list. It reads the same table as PaymentList, but the
            ''' two entries load and expire independently.
            ''' </summary>
            Protected Friend ReadOnly Property SettingsList(Optional ByVal ListFor As PaymenttypesCustomer.tUseFor = PaymenttypesCustomer.tUseFor.Webshop) As List(Of PaymenttypesCustomer.Settings)
                Get
                    Try
                        ' Whether the entry is present decides whether to query; a hit goes
                        ' straight to the filter below.
                        If HttpContext.Current.Cache("DataTypes.Webshop.CustomerPayment.Settings") Is Nothing Then
                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            ' No ORDER BY, so the cached order is whatever the database returns.
                            ' The properties below look rows up with Find, which takes the first
                            ' match in that order.
                            Dim strSQL As String = "SELECT PaymentId, Settings, UseFor FROM tbl_Webshop_DeliveryPayment WHERE (PaymentId > 0)"
                            Dim objDa As New System.Data.SqlClient.SqlDataAdapter(strSQL, tData.objConn)
                            Dim tDs As New DataSet
                            objDa.Fill(tDs, "tblResult")

                            objDa.Dispose()
                            tData.objConn.Close()

                            Dim newList As New List(Of PaymenttypesCustomer.Settings)
                            For Each tDr As DataRow In tDs.Tables(0).Rows
                                Dim tPayment As New PaymenttypesCustomer.Settings
                                tPayment.PaymentId = CType(tDr("PaymentId"), Integer)
                                ' A NULL Settings column cannot be cast to String, so the whole
                                ' load fails and nothing is cached.
                                tPayment.SettingsString = CType(tDr("Settings"), String)
                                tPayment.UseFor = CType(tDr("UseFor"), PaymenttypesCustomer.tUseFor)
                                newList.Add(tPayment)
                            Next
                            ' Sliding expiration, as with PaymentList's entry, so steady reads
                            ' keep this list cached too.
                            HttpContext.Current.Cache.Insert("DataTypes.Webshop.CustomerPayment.Settings", newList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                        End If
                        ' Each call yields a fresh list of the cached Settings objects. If two
                        ' rows share a PaymentId and UseFor, the Find calls below always get the
                        ' one that comes first.
                        Return CType(HttpContext.Current.Cache("DataTypes.Webshop.CustomerPayment.Settings"), List(Of PaymenttypesCustomer.Settings)).FindAll(Function(p) p.UseFor = ListFor)
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.PaymenttypesCustomer.Settings.SettingsList) " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

#Region "Specific Paymenttypes Settings"
            ''' <summary>
            ''' Each provider property below follows one pattern. On first read it creates the
            ''' provider object and looks for the Webshop row whose PaymentId equals that provider's
            ''' tPaymentType value. If the row exists, it copies the Settings text in and parses it.
            ''' The object is then kept on this Settings instance, so later reads return the same
            ''' object, including any changes a caller made to it.
            ''' </summary>
            Private _InvoiceSettings As Invoice = Nothing
            Public ReadOnly Property InvoiceSettings As Invoice
                Get
                    If _InvoiceSettings Is Nothing Then
                        ' Invoice has no loading constructor, so without a matching row it keeps
                        ' its defaults.
                        _InvoiceSettings = New Invoice
                        ' Fyll
                        If Me.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.Invoice) = True Then
                            ' SettingsList is called a second time here and builds another
                            ' filtered copy. Find cannot return Nothing, because Exists has just
                            ' confirmed a match in the same cached list.
                            _InvoiceSettings.StringValues = Me.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.Invoice).SettingsString
                            ' Parsing must come after the assignment, since SetValuesFromString
                            ' reads StringValues.
                            _InvoiceSettings.SetValuesFromString()
                        End If
                    End If
                    Return _InvoiceSettings
                End Get
            End Property

            Private _KlarnaSettings As Klarna = Nothing
            Public ReadOnly Property KlarnaSettings As Klarna
                Get
                    If _KlarnaSettings Is Nothing Then
                        ' The Klarna constructor already loads and parses this same Webshop row.
                        ' When the row exists, the lines below set the same text and values again.
                        _KlarnaSettings = New Klarna
                        ' Fyll
                        If Me.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.Klarna) = True Then
                            ' Only the row for tPaymentType.Klarna is used. The KlarnaPayments and
                            ' KlarnaCheckout rows have their own ids and their own properties.
                            _KlarnaSettings.StringValues = Me.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.Klarna).SettingsString
                            _KlarnaSettings.SetValuesFromString()
                        End If
                    End If
                    Return _KlarnaSettings
                End Get
            End Property

            Private _DibsSettings As Dibs = Nothing
            Public ReadOnly Property DibsSettings As Dibs
                Get
                    If _DibsSettings Is Nothing Then
                        ' Webshop is passed explicitly. The Dibs constructor also accepts Booking,
                        ' but this property only ever loads the Webshop row.
                        _DibsSettings = New Dibs(tUseFor.Webshop)
                        ' Fyll
                        If Me.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.Dibs) = True Then
                            _DibsSettings.StringValues = Me.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.Dibs).SettingsString
                            _DibsSettings.SetValuesFromString()
                        End If
                    End If
                    Return _DibsSettings
                End Get
            End Property

            Private _HandelsbankenSettings As Handelsbanken = Nothing
            Public ReadOnly Property HandelsbankenSettings As Handelsbanken
                Get
                    If _HandelsbankenSettings Is Nothing Then
                        ' The Handelsbanken constructor loads this same Webshop row too, so the
                        ' steps below repeat that load when the row exists.
                        _HandelsbankenSettings = New Handelsbanken
                        ' Fyll
                        If Me.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.Handelsbanken) = True Then
                            _HandelsbankenSettings.StringValues = Me.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.Handelsbanken).SettingsString
                            _HandelsbankenSettings.SetValuesFromString()
                        End If
                    End If
                    Return _HandelsbankenSettings
                End Get
            End Property

            Private _PaysonSettings As Payson = Nothing
            Public ReadOnly Property PaysonSettings As Payson
                Get
                    If _PaysonSettings Is Nothing Then
                        ' The Payson constructor already reads this Webshop row; the steps below
                        ' apply the same text again.
                        _PaysonSettings = New Payson
                        ' Fyll
                        If Me.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.Payson) = True Then
                            _PaysonSettings.StringValues = Me.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.Payson).SettingsString
                            _PaysonSettings.SetValuesFromString()
                        End If
                    End If
                    Return _PaysonSettings
                End Get
            End Property

            Private _PayPalSettings As PayPal = Nothing
            Public ReadOnly Property PayPalSettings As PayPal
                Get
                    If _PayPalSettings Is Nothing Then
                        ' The PayPal constructor already reads this Webshop row; the steps below
                        ' apply the same text again.
                        _PayPalSettings = New PayPal
                        ' Fyll
                        If Me.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.PayPal) = True Then
                            _PayPalSettings.StringValues = Me.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.PayPal).SettingsString
                            _PayPalSettings.SetValuesFromString()
                        End If
                    End If
                    Return _PayPalSettings
                End Get
            End Property

            Private _PayerSettings As Payer = Nothing
            Public ReadOnly Property PayerSettings As Payer
                Get
                    If _PayerSettings Is Nothing Then
                        ' Payer has no loading constructor, so this property is the only shown
                        ' place where its fields are filled from the table.
                        _PayerSettings = New Payer
                        ' Fyll
                        If Me.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.Payer) = True Then
                            _PayerSettings.StringValues = Me.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.Payer).SettingsString
                            _PayerSettings.SetValuesFromString()
                        End If
                    End If
                    Return _PayerSettings
                End Get
            End Property

            Private _NetsSettings As Nets = Nothing
            Public ReadOnly Property NetsSettings As Nets
                Get
                    If _NetsSettings Is Nothing Then
                        ' Like Payer, Nets has no loading constructor and depends on this property
                        ' for its stored values.
                        _NetsSettings = New Nets
                        ' Fyll
                        If Me.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.Nets) = True Then
                            _NetsSettings.StringValues = Me.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.Nets).SettingsString
                            _NetsSettings.SetValuesFromString()
                        End If
                    End If
                    Return _NetsSettings
                End Get
            End Property

            Private _PaysonCheckout2Settings As PaysonCheckout2 = Nothing
            Public ReadOnly Property PaysonCheckout2Settings As PaysonCheckout2
                Get
                    If _PaysonCheckout2Settings Is Nothing Then
                        ' The PaysonCheckout2 constructor already loads this Webshop row, so the
                        ' steps below repeat that load when it exists.
                        _PaysonCheckout2Settings = New PaysonCheckout2
                        ' Fyll
                        If Me.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.PaysonCheckout2) = True Then
                            _PaysonCheckout2Settings.StringValues = Me.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.PaysonCheckout2).SettingsString
                            _PaysonCheckout2Settings.SetValuesFromString()
                        End If
                    End If
                    Return _PaysonCheckout2Settings
                End Get
            End Property
            Private _KlarnaCheckoutSettings As KlarnaCheckout = Nothing
            Public ReadOnly Property KlarnaCheckoutSettings As KlarnaCheckout
                Get
                    If _KlarnaCheckoutSettings Is Nothing Then
                        ' The KlarnaCheckout constructor already loads this Webshop row; the steps
                        ' below repeat the same parse.
                        _KlarnaCheckoutSettings = New KlarnaCheckout
                        ' Fyll
                        If Me.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.KlarnaCheckout) = True Then
                            _KlarnaCheckoutSettings.StringValues = Me.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.KlarnaCheckout).SettingsString
                            _KlarnaCheckoutSettings.SetValuesFromString()
                        End If
                    End If
                    Return _KlarnaCheckoutSettings
                End Get
            End Property

            Private _NetsEasyCheckoutSettings As NetsEasyCheckout = Nothing
            Public ReadOnly Property NetsEasyCheckoutSettings As NetsEasyCheckout
                Get
                    If _NetsEasyCheckoutSettings Is Nothing Then
                        ' The NetsEasyCheckout constructor already loads this Webshop row; the
                        ' steps below repeat the same parse.
                        _NetsEasyCheckoutSettings = New NetsEasyCheckout
                        ' Fyll
                        If Me.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.NetsEasyCheckout) = True Then
                            _NetsEasyCheckoutSettings.StringValues = Me.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.NetsEasyCheckout).SettingsString
                            _NetsEasyCheckoutSettings.SetValuesFromString()
                        End If
                    End If
                    Return _NetsEasyCheckoutSettings
                End Get
            End Property

            Private _KlarnaPaymetnsSettings As KlarnaPayments = Nothing
            ''' <summary>
            ''' Uses tPaymentType.KlarnaPayments, so it reads a different row from KlarnaSettings
            ''' even though the two classes share one field layout.
            ''' </summary>
            Public ReadOnly Property KlarnaPaymentsSettings As KlarnaPayments
                Get
                    If _KlarnaPaymetnsSettings Is Nothing Then
                        ' The KlarnaPayments constructor already loads this Webshop row; the steps
                        ' below repeat the same parse.
                        _KlarnaPaymetnsSettings = New KlarnaPayments
                        ' Fyll
                        If Me.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.KlarnaPayments) = True Then
                            _KlarnaPaymetnsSettings.StringValues = Me.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.KlarnaPayments).SettingsString
                            _KlarnaPaymetnsSettings.SetValuesFromString()
                        End If
                    End If
                    Return _KlarnaPaymetnsSettings
                End Get
            End Property
#End Region

#Region "Settings Classes"
#Region "Invoice"
            ''' <summary>
            ''' The Invoice settings are a single value. The whole Settings text is the prefix, with
            ''' no splitting, so a pipe in it stays as ordinary text.
            ''' </summary>
            Public Class Invoice

                Private _StringValues As String = ""
                Public Property StringValues() As String
                    Get
                        Return Me._StringValues
                    End Get
                    Set(ByVal Value As String)
                        Me._StringValues = Value
                    End Set
                End Property

                Private _Prefix As String = ""
                Public Property Prefix() As String
                    Get
                        Return Me._Prefix
                    End Get
                    Set(ByVal Value As String)
                        Me._Prefix = Value
                    End Set
                End Property

                ' Convert values from string
                Protected Friend Sub SetValuesFromString()
                    ' Empty text leaves Prefix at its current value instead of clearing it.
                    If Me.StringValues.Length > 0 Then
                        Me._Prefix = Me._StringValues
                    End If
                End Sub
                ' Convert values to string
                Protected Friend Sub SetStringFromValues()
                    ' The reverse of SetValuesFromString: StringValues becomes exactly the prefix,
                    ' ready to be stored as the row's Settings text.
                    Me._StringValues = Me._Prefix
                End Sub

            End Class
#End Region
#Region "Klarna"
            ''' <summary>
            ''' Settings for tPaymentType.Klarna, stored as five pipe-separated fields in this
            ''' order: Eid, Key, Countries, the beta-server flag, and PClassUpdated.
            ''' </summary>
            Public Class Klarna
                ''' <summary>
                ''' Loads itself on construction by creating a Settings instance and reading its
                ''' cached Webshop list. This goes through HttpContext.Current, so the class cannot
                ''' be constructed outside a web request.
                ''' </summary>
                Sub New()
                    ' Läs in
                    Dim tSettings As New PaymenttypesCustomer.Settings
                    ' Exists and Find each call SettingsList, so two filtered copies are built for
                    ' one lookup.
                    If tSettings.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.Klarna) = True Then
                        Me._StringValues = tSettings.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.Klarna).SettingsString
                        Me.SetValuesFromString()
                    End If
                    ' Dropping the reference only lets the helper object be collected; the list it
                    ' read stays in the ASP.NET cache.
                    tSettings = Nothing
                End Sub

                Private _StringValues As String = ""
                Public Property StringValues() As String
                    Get
                        Return Me._StringValues
                    End Get
                    Set(ByVal Value As String)
                        Me._StringValues = Value
                    End Set
                End Property

                Private _Eid As String = ""
                Public Property Eid() As String
                    Get
                        Return Me._Eid
                    End Get
                    Set(ByVal Value As String)
                        Me._Eid = Value
                    End Set
                End Property

                Private _Key As String = ""
                Public Property Key() As String
                    Get
                        Return Me._Key
                    End Get
                    Set(ByVal Value As String)
                        Me._Key = Value
                    End Set
                End Property

                ''' <summary>
                ''' Kept as the literal shown when the stored text has fewer than three fields.
                ''' </summary>
                Private _Countries As String = "43"
                Public Property Countries() As String
                    Get
                        Return Me._Countries
                    End Get
                    Set(ByVal Value As String)
                        Me._Countries = Value
                    End Set
                End Property

                ''' <summary>
                ''' Stays False unless a fourth field is present.
                ''' </summary>
                Private _UseBetaTestServer As Boolean = False
                Public Property UseBetaTestServer() As Boolean
                    Get
                        Return Me._UseBetaTestServer
                    End Get
                    Set(ByVal Value As Boolean)
                        Me._UseBetaTestServer = Value
                    End Set
                End Property

                ''' <summary>
                ''' Used as is when the stored text has fewer than five fields.
                ''' </summary>
                Private _PClassUpdated As Date = CDate("2000-01-01")
                Public Property PClassUpdated() As Date
                    Get
                        Return Me._PClassUpdated
                    End Get
                    Set(ByVal Value As Date)
                        Me._PClassUpdated = Value
                    End Set
                End Property

                ' Convert values from string
                Protected Friend Sub SetValuesFromString()
                    ' Empty text leaves every field at its current value.
                    If Me.StringValues.Length > 0 Then
                        ' Fields are positional, and each is overwritten only when the split
                        ' produced enough segments. A short string fills the leading fields and
                        ' leaves the rest alone. Example: 'E1|K1' sets Eid to 'E1' and Key to
                        ' 'K1', while Countries, UseBetaTestServer and PClassUpdated stay
                        ' unchanged.
                        Dim strArr() As String = Me._StringValues.Split("|")

                        If strArr.Length >= 1 Then Me._Eid = strArr(0)
                        If strArr.Length >= 2 Then Me._Key = strArr(1)
                        If strArr.Length >= 3 Then Me._Countries = strArr(2)
                        ' CInt throws on a non-numeric fourth segment. That exception leaves this
                        ' method and the constructor or property that called it.
                        If strArr.Length >= 4 Then Me._UseBetaTestServer = Functions3DG.Conversion.IntToBoolean(CInt(strArr(3)))
                        ' CDate parses with the current culture's rules. The stored text must
                        ' therefore match what ToShortDateString below produced under the culture
                        ' in effect at that time.
                        If strArr.Length >= 5 Then Me._PClassUpdated = CDate(strArr(4))

                    End If
                End Sub
                ' Convert values to string
                Protected Friend Sub SetStringFromValues()
                    ' Writes all five fields in the order SetValuesFromString reads them. A pipe
                    ' inside Eid, Key or Countries would shift the later fields on the next read.
                    Me._StringValues = Me._Eid & "|" & Me._Key & "|" & Me._Countries & "|" & Functions3DG.Conversion.BooleanToInt(Me._UseBetaTestServer) & "|" & Me._PClassUpdated.ToShortDateString
                End Sub

            End Class
#End Region

#Region "KlarnaPayments"
            ''' <summary>
            ''' Same five-field layout and parsing as Klarna, but loaded from the row for
            ''' tPaymentType.KlarnaPayments.
            ''' </summary>
            Public Class KlarnaPayments
                ''' <summary>
                ''' Loads on construction exactly as Klarna does, including the need for a current
                ''' web request, but with the KlarnaPayments id.
                ''' </summary>
                Sub New()
                    ' Läs in
                    Dim tSettings As New PaymenttypesCustomer.Settings
                    If tSettings.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.KlarnaPayments) = True Then
                        Me._StringValues = tSettings.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.KlarnaPayments).SettingsString
                        Me.SetValuesFromString()
                    End If
                    tSettings = Nothing
                End Sub

                Private _StringValues As String = ""
                Public Property StringValues() As String
                    Get
                        Return Me._StringValues
                    End Get
                    Set(ByVal Value As String)
                        Me._StringValues = Value
                    End Set
                End Property

                Private _Eid As String = ""
                Public Property Eid() As String
                    Get
                        Return Me._Eid
                    End Get
                    Set(ByVal Value As String)
                        Me._Eid = Value
                    End Set
                End Property

                Private _Key As String = ""
                Public Property Key() As String
                    Get
                        Return Me._Key
                    End Get
                    Set(ByVal Value As String)
                        Me._Key = Value
                    End Set
                End Property

                Private _Countries As String = "43"
                Public Property Countries() As String
                    Get
                        Return Me._Countries
                    End Get
                    Set(ByVal Value As String)
                        Me._Countries = Value
                    End Set
                End Property

                Private _UseBetaTestServer As Boolean = False
                Public Property UseBetaTestServer() As Boolean
                    Get
                        Return Me._UseBetaTestServer
                    End Get
                    Set(ByVal Value As Boolean)
                        Me._UseBetaTestServer = Value
                    End Set
                End Property

                Private _PClassUpdated As Date = CDate("2000-01-01")
                Public Property PClassUpdated() As Date
                    Get
                        Return Me._PClassUpdated
                    End Get
                    Set(ByVal Value As Date)
                        Me._PClassUpdated = Value
                    End Set
                End Property

                ' Convert values from string
                Protected Friend Sub SetValuesFromString()
                    ' Same positional rules as Klarna: fields beyond the split count keep their
                    ' current values.
                    If Me.StringValues.Length > 0 Then
                        Dim strArr() As String = Me._StringValues.Split("|")

                        If strArr.Length >= 1 Then Me._Eid = strArr(0)
                        If strArr.Length >= 2 Then Me._Key = strArr(1)
                        If strArr.Length >= 3 Then Me._Countries = strArr(2)
                        ' A non-numeric fourth segment makes CInt throw out of this method.
                        If strArr.Length >= 4 Then Me._UseBetaTestServer = Functions3DG.Conversion.IntToBoolean(CInt(strArr(3)))
                        If strArr.Length >= 5 Then Me._PClassUpdated = CDate(strArr(4))

                    End If
                End Sub
                ' Convert values to string
                Protected Friend Sub SetStringFromValues()
                    ' Field order matches the reads above, so text written here parses back into
                    ' the same fields.
                    Me._StringValues = Me._Eid & "|" & Me._Key & "|" & Me._Countries & "|" & Functions3DG.Conversion.BooleanToInt(Me._UseBetaTestServer) & "|" & Me._PClassUpdated.ToShortDateString
                End Sub

            End Class
#End Region

            ''' <summary>
            ''' Settings for tPaymentType.Dibs in five fields, in this order: MerchantID, MacKey,
            ''' the instant-capture flag, Currency, and the test flag.
            ''' </summary>
            Public Class Dibs
                ''' <summary>
                ''' UseFor chooses which filtered list is searched, so a Dibs object for bookings
                ''' can be built with tUseFor.Booking. Without the argument, the Webshop row is
                ''' used.
                ''' </summary>
                Sub New(Optional ByVal UseFor As PaymenttypesCustomer.tUseFor = PaymenttypesCustomer.tUseFor.Webshop)
                    ' Läs in
                    Dim tSettings As New PaymenttypesCustomer.Settings
                    If tSettings.SettingsList(UseFor).Exists(Function(p) p.PaymentId = tPaymentType.Dibs) = True Then
                        Me._StringValues = tSettings.SettingsList(UseFor).Find(Function(p) p.PaymentId = tPaymentType.Dibs).SettingsString
                        Me.SetValuesFromString()
                    End If
                    tSettings = Nothing
                End Sub

                Private _StringValues As String = ""
                Public Property StringValues() As String
                    Get
                        Return Me._StringValues
                    End Get
                    Set(ByVal Value As String)
                        Me._StringValues = Value
                    End Set
                End Property

                Private _MerchantID As String = ""
                Public Property MerchantID() As String
                    Get
                        Return Me._MerchantID
                    End Get
                    Set(value As String)
                        Me._MerchantID = value
                    End Set
                End Property

                Private _MacKey As String = ""
                Public Property MacKey() As String
                    Get
                        Return Me._MacKey
                    End Get
                    Set(value As String)
                        Me._MacKey = value
                    End Set
                End Property

                ''' <summary>
                ''' Stays False unless a third field is present.
                ''' </summary>
                Private _InstantCapture As Boolean = False
                Public Property InstantCapture() As Boolean
                    Get
                        Return Me._InstantCapture
                    End Get
                    Set(value As Boolean)
                        Me._InstantCapture = value
                    End Set
                End Property

                Private _Currency As String = ""
                Public Property Currency() As String
                    Get
                        Return Me._Currency
                    End Get
                    Set(value As String)
                        Me._Currency = value
                    End Set
                End Property

                ''' <summary>
                ''' Defaults to True and changes only when a fifth field is present and converts to
                ''' False.
                ''' </summary>
                Private _Test As Boolean = True
                Public Property Test() As Boolean
                    Get
                        Return Me._Test
                    End Get
                    Set(value As Boolean)
                        Me._Test = value
                    End Set
                End Property


                ' Convert values from string
                Protected Friend Sub SetValuesFromString()
                    ' Example: 'M1|K1|1' sets MerchantID and MacKey and sets InstantCapture from
                    ' the third segment, leaving Currency empty and Test at True.
                    If Me.StringValues.Length > 0 Then
                        Dim strArr() As String = Me._StringValues.Split("|")

                        If strArr.Length >= 1 Then Me._MerchantID = strArr(0)
                        If strArr.Length >= 2 Then Me._MacKey = strArr(1)
                        ' The third and fifth segments go through CInt, so non-numeric text there
                        ' throws.
                        If strArr.Length >= 3 Then Me._InstantCapture = Functions3DG.Conversion.IntToBoolean(CInt(strArr(2)))
                        If strArr.Length >= 4 Then Me._Currency = strArr(3)
                        If strArr.Length >= 5 Then Me._Test = Functions3DG.Conversion.IntToBoolean(CInt(strArr(4)))
                    End If
                End Sub
                ' Convert values to string
                Protected Friend Sub SetStringFromValues()
                    ' Writes the five fields in read order, with both flags passed through
                    ' BooleanToInt.
                    Me._StringValues = Me._MerchantID & "|" & Me._MacKey & "|" & Functions3DG.Conversion.BooleanToInt(Me._InstantCapture) & "|" & Me._Currency & "|" & Functions3DG.Conversion.BooleanToInt(Me._Test)
                End Sub
            End Class

            ''' <summary>
            ''' Settings for tPaymentType.Handelsbanken in five fields, in this order: MerchantID,
            ''' MacKey, the beta-server flag, SystemUser, and SystemPassword.
            ''' </summary>
            Public Class Handelsbanken
                ''' <summary>
                ''' Loads the Webshop row on construction through a new Settings instance, so a
                ''' current web request is required.
                ''' </summary>
                Sub New()
                    ' Läs in
                    Dim tSettings As New PaymenttypesCustomer.Settings
                    If tSettings.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.Handelsbanken) = True Then
                        Me._StringValues = tSettings.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.Handelsbanken).SettingsString
                        Me.SetValuesFromString()
                    End If
                    tSettings = Nothing
                End Sub

                Private _StringValues As String = ""
                Public Property StringValues() As String
                    Get
                        Return Me._StringValues
                    End Get
                    Set(ByVal Value As String)
                        Me._StringValues = Value
                    End Set
                End Property

                Private _MerchantID As String = ""
                Public Property MerchantID() As String
                    Get
                        Return Me._MerchantID
                    End Get
                    Set(ByVal Value As String)
                        Me._MerchantID = Value
                    End Set
                End Property

                Private _MacKey As String = ""
                Public Property MacKey() As String
                    Get
                        Return Me._MacKey
                    End Get
                    Set(ByVal Value As String)
                        Me._MacKey = Value
                    End Set
                End Property

                Private _UseBetaTestServer As Boolean = False
                Public Property UseBetaTestServer() As Boolean
                    Get
                        Return Me._UseBetaTestServer
                    End Get
                    Set(ByVal Value As Boolean)
                        Me._UseBetaTestServer = Value
                    End Set
                End Property

                Private _SystemUser As String = ""
                Public Property SystemUser() As String
                    Get
                        Return Me._SystemUser
                    End Get
                    Set(ByVal Value As String)
                        Me._SystemUser = Value
                    End Set
                End Property

                Private _SystemPassword As String = ""
                Public Property SystemPassword() As String
                    Get
                        Return Me._SystemPassword
                    End Get
                    Set(ByVal Value As String)
                        Me._SystemPassword = Value
                    End Set
                End Property

                ' Convert values from string
                Protected Friend Sub SetValuesFromString()
                    ' Empty text leaves all fields as they are; otherwise each field is set only
                    ' when its position exists.
                    If Me.StringValues.Length > 0 Then
                        Dim strArr() As String = Me._StringValues.Split("|")

                        If strArr.Length >= 1 Then Me._MerchantID = strArr(0)
                        If strArr.Length >= 2 Then Me._MacKey = strArr(1)
                        ' CInt throws if the third segment is not numeric.
                        If strArr.Length >= 3 Then Me._UseBetaTestServer = Functions3DG.Conversion.IntToBoolean(CInt(strArr(2)))
                        If strArr.Length >= 4 Then Me._SystemUser = strArr(3)
                        If strArr.Length >= 5 Then Me._SystemPassword = strArr(4)

                    End If
                End Sub
                ' Convert values to string
                Protected Friend Sub SetStringFromValues()
                    ' Field order matches the reads above. A pipe inside any text field would
                    ' misalign the fields on the next parse.
                    Me._StringValues = Me._MerchantID & "|" & Me._MacKey & "|" & Functions3DG.Conversion.BooleanToInt(Me._UseBetaTestServer) & "|" & Me._SystemUser & "|" & Me._SystemPassword
                End Sub

            End Class

            ''' <summary>
            ''' Settings for tPaymentType.Payson as five plain text fields, in this order: AgentID,
            ''' Key, ReceiverEmail, ReceiverFirstName, and ReceiverLastName.
            ''' </summary>
            Public Class Payson
                ''' <summary>
                ''' Loads the Webshop row on construction through a new Settings instance.
                ''' </summary>
                Sub New()
                    ' Läs in
                    Dim tSettings As New PaymenttypesCustomer.Settings
                    If tSettings.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.Payson) = True Then
                        Me._StringValues = tSettings.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.Payson).SettingsString
                        Me.SetValuesFromString()
                    End If
                    tSettings = Nothing
                End Sub

                Private _StringValues As String = ""
                Public Property StringValues() As String
                    Get
                        Return Me._StringValues
                    End Get
                    Set(ByVal Value As String)
                        Me._StringValues = Value
                    End Set
                End Property

                Private _AgentID As String = ""
                Public Property AgentID() As String
                    Get
                        Return Me._AgentID
                    End Get
                    Set(ByVal Value As String)
                        Me._AgentID = Value
                    End Set
                End Property

                Private _Key As String = ""
                Public Property Key() As String
                    Get
                        Return Me._Key
                    End Get
                    Set(ByVal Value As String)
                        Me._Key = Value
                    End Set
                End Property

                Private _ReceiverEmail As String = ""
                Public Property ReceiverEmail() As String
                    Get
                        Return Me._ReceiverEmail
                    End Get
                    Set(ByVal Value As String)
                        Me._ReceiverEmail = Value
                    End Set
                End Property

                Private _ReceiverFirstName As String = ""
                Public Property ReceiverFirstName() As String
                    Get
                        Return Me._ReceiverFirstName
                    End Get
                    Set(ByVal Value As String)
                        Me._ReceiverFirstName = Value
                    End Set
                End Property

                Private _ReceiverLastName As String = ""
                Public Property ReceiverLastName() As String
                    Get
                        Return Me._ReceiverLastName
                    End Get
                    Set(ByVal Value As String)
                        Me._ReceiverLastName = Value
                    End Set
                End Property

                ''' <summary>
                ''' Derived, not stored. It returns True only when AgentID, Key and ReceiverEmail
                ''' all equal the fixed literals in the condition, so test mode follows from the
                ''' stored credentials themselves.
                ''' </summary>
                Public ReadOnly Property Test() As Boolean
                    Get
                        If Me._AgentID = "4" And Me._Key = "2acab30d-fe50-426f-90d7-8c60a7eb31d4" And Me._ReceiverEmail = "testagent-1@payson.se" Then
                            Return True
                        Else
                            Return False
                        End If
                    End Get
                End Property

                ''' <summary>
                ''' Returns the same constant text for every instance; it is not part of the stored
                ''' settings.
                ''' </summary>
                Public ReadOnly Property ApplicationId() As String
                    Get
                        Return "APPLICATION_ID"
                    End Get
                End Property

                ' Convert values from string
                Protected Friend Sub SetValuesFromString()
                    ' No conversions happen here, so any Settings text parses without throwing,
                    ' and missing fields stay empty.
                    If Me.StringValues.Length > 0 Then
                        Dim strArr() As String = Me._StringValues.Split("|")

                        If strArr.Length >= 1 Then Me._AgentID = strArr(0)
                        If strArr.Length >= 2 Then Me._Key = strArr(1)
                        If strArr.Length >= 3 Then Me._ReceiverEmail = strArr(2)
                        If strArr.Length >= 4 Then Me._ReceiverFirstName = strArr(3)
                        If strArr.Length >= 5 Then Me._ReceiverLastName = strArr(4)

                    End If
                End Sub
                ' Convert values to string
                Protected Friend Sub SetStringFromValues()
                    ' Writes the five text fields in read order.
                    Me._StringValues = Me._AgentID & "|" & Me._Key & "|" & Me._ReceiverEmail & "|" & Me._ReceiverFirstName & "|" & Me._ReceiverLastName
                End Sub

            End Class
            ''' <summary>
            ''' https://www.paypal.com/HK/webapps/mpp/modify-developer-testing
            ''' </summary>
            ''' <remarks></remarks>
            Public Class PayPal
                ''' <summary>
                ''' Loads the Webshop row for tPaymentType.PayPal on construction through a new
                ''' Settings instance.
                ''' </summary>
                Sub New()
                    ' Läs in
                    Dim tSettings As New PaymenttypesCustomer.Settings
                    If tSettings.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.PayPal) = True Then
                        Me._StringValues = tSettings.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.PayPal).SettingsString
                        Me.SetValuesFromString()
                    End If
                    tSettings = Nothing
                End Sub

                Private _StringValues As String = ""
                Public Property StringValues() As String
                    Get
                        Return Me._StringValues
                    End Get
                    Set(ByVal Value As String)
                        Me._StringValues = Value
                    End Set
                End Property

                Private _Username As String = ""
                Public Property Username() As String
                    Get
                        Return Me._Username
                    End Get
                    Set(ByVal Value As String)
                        Me._Username = Value
                    End Set
                End Property

                Private _Password As String = ""
                Public Property Password() As String
                    Get
                        Return Me._Password
                    End Get
                    Set(ByVal Value As String)
                        Me._Password = Value
                    End Set
                End Property

                Private _Signature As String = ""
                Public Property Signature() As String
                    Get
                        Return Me._Signature
                    End Get
                    Set(ByVal Value As String)
                        Me._Signature = Value
                    End Set
                End Property

                Private _UseBetaTestServer As Boolean = False
                Public Property UseBetaTestServer() As Boolean
                    Get
                        Return Me._UseBetaTestServer
                    End Get
                    Set(ByVal Value As Boolean)
                        Me._UseBetaTestServer = Value
                    End Set
                End Property

                ' Convert values from string
                Protected Friend Sub SetValuesFromString()
                    ' Assignments go through the public properties here rather than the backing
                    ' fields. The setters only store the value, so the result is the same.
                    If Me.StringValues.Length > 0 Then
                        Dim strArr() As String = Me._StringValues.Split("|")

                        If strArr.Length >= 1 Then Me.Username = strArr(0)
                        If strArr.Length >= 2 Then Me.Password = strArr(1)
                        If strArr.Length >= 3 Then Me.Signature = strArr(2)
                        ' CBool accepts 'true' or 'false' in any letter case as well as numeric
                        ' text, so it reads the lowercase text that SetStringFromValues writes.
                        ' Any other text throws.
                        If strArr.Length >= 4 Then Me.UseBetaTestServer = CBool(strArr(3))

                    End If
                End Sub
                ' Convert values to string
                Protected Friend Sub SetStringFromValues()
                    ' The flag is written as lowercase 'true' or 'false' text, not through
                    ' BooleanToInt as in most of the other classes.
                    Me._StringValues = Me.Username & "|" & Me.Password & "|" & Me.Signature & "|" & Me.UseBetaTestServer.ToString.ToLower
                End Sub

            End Class

            ''' <summary>
            ''' Settings for tPaymentType.Payer in four fields, in this order: AgentID, Key1, Key2,
            ''' and the test flag. Without a constructor, a new Payer keeps its defaults until
            ''' PayerSettings or a caller sets StringValues and calls SetValuesFromString.
            ''' </summary>
            Public Class Payer

                Private _StringValues As String = ""
                Public Property StringValues() As String
                    Get
                        Return Me._StringValues
                    End Get
                    Set(ByVal Value As String)
                        Me._StringValues = Value
                    End Set
                End Property

                Private _AgentID As String = ""
                Public Property AgentID() As String
                    Get
                        Return Me._AgentID
                    End Get
                    Set(ByVal Value As String)
                        Me._AgentID = Value
                    End Set
                End Property

                Private _Key1 As String = ""
                Public Property Key1() As String
                    Get
                        Return Me._Key1
                    End Get
                    Set(ByVal Value As String)
                        Me._Key1 = Value
                    End Set
                End Property

                Private _Key2 As String = ""
                Public Property Key2() As String
                    Get
                        Return Me._Key2
                    End Get
                    Set(ByVal Value As String)
                        Me._Key2 = Value
                    End Set
                End Property

                ''' <summary>
                ''' Defaults to True, so test mode stays on until a fourth field converts to False.
                ''' </summary>
                Private _Test As Boolean = True
                Public Property Test() As Boolean
                    Get
                        Return Me._Test
                    End Get
                    Set(ByVal Value As Boolean)
                        Me._Test = Value
                    End Set
                End Property

                ' Convert values from string
                Protected Friend Sub SetValuesFromString()
                    ' Each field is overwritten only when its position exists in the split result.
                    If Me.StringValues.Length > 0 Then
                        Dim strArr() As String = Me._StringValues.Split("|")

                        If strArr.Length >= 1 Then Me._AgentID = strArr(0)
                        If strArr.Length >= 2 Then Me._Key1 = strArr(1)
                        If strArr.Length >= 3 Then Me._Key2 = strArr(2)
                        ' CInt throws on a non-numeric fourth segment.
                        If strArr.Length >= 4 Then Me._Test = Functions3DG.Conversion.IntToBoolean(CInt(strArr(3)))

                    End If
                End Sub
                ' Convert values to string
                Protected Friend Sub SetStringFromValues()
                    ' Writes the four fields in read order.
                    Me._StringValues = Me._AgentID & "|" & Me._Key1 & "|" & Me._Key2 & "|" & Functions3DG.Conversion.BooleanToInt(Me._Test)
                End Sub

            End Class

            ''' <summary>
            ''' Settings for tPaymentType.Nets in three fields, in this order: MerchantID, Key, and
            ''' the test flag. It has no loading constructor, so it relies on NetsSettings to be
            ''' filled.
            ''' </summary>
            Public Class Nets
                Private _StringValues As String = ""
                Public Property StringValues() As String
                    Get
                        Return Me._StringValues
                    End Get
                    Set(ByVal Value As String)
                        Me._StringValues = Value
                    End Set
                End Property

                Private _MerchantID As String = ""
                Public Property MerchantID() As String
                    Get
                        Return Me._MerchantID
                    End Get
                    Set(ByVal Value As String)
                        Me._MerchantID = Value
                    End Set
                End Property

                Private _Key As String = ""
                Public Property Key() As String
                    Get
                        Return Me._Key
                    End Get
                    Set(ByVal Value As String)
                        Me._Key = Value
                    End Set
                End Property

                ''' <summary>
                ''' Stays True unless a third field is present and converts to False.
                ''' </summary>
                Private _Test As Boolean = True
                Public Property Test() As Boolean
                    Get
                        Return Me._Test
                    End Get
                    Set(ByVal Value As Boolean)
                        Me._Test = Value
                    End Set
                End Property

                ' Convert values from string
                Protected Friend Sub SetValuesFromString()
                    ' Empty text leaves all fields unchanged.
                    If Me.StringValues.Length > 0 Then
                        Dim strArr() As String = Me._StringValues.Split("|")

                        If strArr.Length >= 1 Then Me._MerchantID = strArr(0)
                        If strArr.Length >= 2 Then Me._Key = strArr(1)
                        ' CInt throws on a non-numeric third segment.
                        If strArr.Length >= 3 Then Me._Test = Functions3DG.Conversion.IntToBoolean(CInt(strArr(2)))

                    End If
                End Sub
                ' Convert values to string
                Protected Friend Sub SetStringFromValues()
                    ' Writes the three fields in read order.
                    Me._StringValues = Me._MerchantID & "|" & Me._Key & "|" & Functions3DG.Conversion.BooleanToInt(Me._Test)
                End Sub
            End Class

            ''' <summary>
            ''' Settings for tPaymentType.PaysonCheckout2 in three fields, in this order: AgentId,
            ''' ApiKey, and GuiColor.
            ''' </summary>
            Public Class PaysonCheckout2
                ''' <summary>
                ''' Loads the Webshop row on construction, going through the StringValues property.
                ''' </summary>
                Sub New()
                    ' Läs in
                    Dim tSettings As New PaymenttypesCustomer.Settings
                    If tSettings.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.PaysonCheckout2) = True Then
                        Me.StringValues = tSettings.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.PaysonCheckout2).SettingsString
                        Me.SetValuesFromString()
                    End If
                    tSettings = Nothing
                End Sub


                ''' <summary>
                ''' Auto-properties with initial values; the loading constructor overwrites them
                ''' only for fields present in the stored text.
                ''' </summary>
                Public Property StringValues() As String = ""
                Public Property AgentId() As String = ""
                Public Property ApiKey() As String = ""
                ''' <summary>
                ''' 'Gray' is kept when the stored text has fewer than three fields.
                ''' </summary>
                Public Property GuiColor() As String = "Gray"
                ''' <summary>
                ''' Derived from the stored credentials: True for either of the two fixed AgentId
                ''' and ApiKey pairs below, and False otherwise.
                ''' </summary>
                Public ReadOnly Property Test() As Boolean
                    Get
                        If AgentId = "4" And ApiKey = "2acab30d-fe50-426f-90d7-8c60a7eb31d4" Then
                            Return True
                        ElseIf AgentId = "1495" And ApiKey = "PAYSON_TEST_API_KEY" Then
                            Return True
                        Else
                            Return False
                        End If
                    End Get
                End Property

                ''' <summary>
                ''' No conversions happen here, so parsing never throws, and fields past the split
                ''' count keep their values.
                ''' </summary>
                Protected Friend Sub SetValuesFromString()
                    If Me.StringValues.Length > 0 Then
                        Dim strArr() As String = Me.StringValues.Split("|")

                        If strArr.Length >= 1 Then AgentId = strArr(0)
                        If strArr.Length >= 2 Then ApiKey = strArr(1)
                        If strArr.Length >= 3 Then GuiColor = strArr(2)
                    End If
                End Sub

                Protected Friend Sub SetStringFromValues()
                    ' Writes the three fields in read order.
                    Me.StringValues = Me.AgentId & "|" & Me.ApiKey & "|" & Me.GuiColor
                End Sub
            End Class
            ''' <summary>
            ''' Settings for tPaymentType.KlarnaCheckout in six fields, in this order: Eid,
            ''' SharedSecret, UseBetaTestServer, ErrorNotification, IncludeProductAndImageUrl, and
            ''' DebugEnabled.
            ''' </summary>
            Public Class KlarnaCheckout
                ''' <summary>
                ''' Loads the Webshop row on construction through a new Settings instance, so a
                ''' current web request is required.
                ''' </summary>
                Sub New()
                    ' Läs in
                    Dim tSettings As New PaymenttypesCustomer.Settings
                    If tSettings.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.KlarnaCheckout) = True Then
                        Me.StringValues = tSettings.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.KlarnaCheckout).SettingsString
                        Me.SetValuesFromString()
                    End If
                    tSettings = Nothing
                End Sub


                ''' <summary>
                ''' VB gives each auto-property a hidden backing field whose name has a leading
                ''' underscore. SetStringFromValues uses _StringValues, _Eid and _UseBetaTestServer,
                ''' which are the same storage as these properties.
                ''' </summary>
                Public Property StringValues() As String = ""
                Public Property Eid As String = ""
                Public Property SharedSecret As String = ""
                Public Property UseBetaTestServer() As Boolean = False

                Public Property ErrorNotification() As String = ""
                ''' <summary>
                ''' Defaults to True and changes only when a fifth field is present.
                ''' </summary>
                Public Property IncludeProductAndImageUrl() As Boolean = True
                Public Property DebugEnabled() As Boolean = False

                ''' <summary>
                ''' Each field is set only when its position exists; empty text changes nothing.
                ''' </summary>
                Protected Friend Sub SetValuesFromString()
                    If Me.StringValues.Length > 0 Then
                        Dim strArr() As String = Me.StringValues.Split("|")

                        If strArr.Length >= 1 Then Eid = strArr(0)
                        If strArr.Length >= 2 Then SharedSecret = strArr(1)
                        ' CBool reads both numeric text and True/False text for the three flags;
                        ' any other text throws.
                        If strArr.Length >= 3 Then UseBetaTestServer = CBool(strArr(2))
                        If strArr.Length >= 4 Then ErrorNotification = strArr(3)
                        If strArr.Length >= 5 Then IncludeProductAndImageUrl = CBool(strArr(4))
                        ' A stored string with five fields or fewer leaves DebugEnabled at False.
                        If strArr.Length >= 6 Then DebugEnabled = CBool(strArr(5))
                    End If
                End Sub

                Protected Friend Sub SetStringFromValues()
                    ' Writes the six fields in read order, with the three flags passed through
                    ' BooleanToInt. The CBool reads above accept numeric text, so this form loads
                    ' back.
                    Me._StringValues = Me._Eid & "|" & Me.SharedSecret & "|" & Functions3DG.Conversion.BooleanToInt(Me._UseBetaTestServer) & "|" & Me.ErrorNotification & "|" & Functions3DG.Conversion.BooleanToInt(Me.IncludeProductAndImageUrl) & "|" & Functions3DG.Conversion.BooleanToInt(Me.DebugEnabled)
                End Sub

            End Class

            ''' <summary>
            ''' https://developer.bambora.com/europe/getting-started/test-values
            ''' </summary>
            ''' <remarks></remarks>
            Public Class NetsEasyCheckout

                ''' <summary>
                ''' Loads the Webshop row for tPaymentType.NetsEasyCheckout on construction through
                ''' a new Settings instance.
                ''' </summary>
                Sub New()
                    ' Läs in
                    Dim tSettings As New PaymenttypesCustomer.Settings
                    If tSettings.SettingsList(tUseFor.Webshop).Exists(Function(p) p.PaymentId = tPaymentType.NetsEasyCheckout) = True Then
                        Me.StringValues = tSettings.SettingsList(tUseFor.Webshop).Find(Function(p) p.PaymentId = tPaymentType.NetsEasyCheckout).SettingsString
                        Me.SetValuesFromString()
                    End If
                    tSettings = Nothing
                End Sub

                ''' <summary>
                ''' Auto-properties; the parse and write methods below mix property access with the
                ''' hidden _Test backing field.
                ''' </summary>
                Public Property StringValues() As String = ""
                Public Property MerchantId As String = ""
                Public Property Secretkey() As String = ""
                Public Property Checkoutkey() As String = ""
                ''' <summary>
                ''' Defaults to True until a fourth field converts to False.
                ''' </summary>
                Public Property Test() As Boolean = True


                ' Convert values from string
                Protected Friend Sub SetValuesFromString()
                    ' Fields are positional and set only when present; empty text changes nothing.
                    If Me.StringValues.Length > 0 Then
                        Dim strArr() As String = Me.StringValues.Split("|")

                        If strArr.Length >= 1 Then Me.MerchantId = strArr(0)
                        If strArr.Length >= 2 Then Me.Secretkey = strArr(1)
                        If strArr.Length >= 3 Then Me.Checkoutkey = strArr(2)
                        ' _Test is the backing field of the Test auto-property, so this sets Test.
                        ' CInt throws on a non-numeric fourth segment.
                        If strArr.Length >= 4 Then Me._Test = Functions3DG.Conversion.IntToBoolean(CInt(strArr(3)))

                    End If
                End Sub
                ' Convert values to string
                Protected Friend Sub SetStringFromValues()
                    ' Writes the four fields in read order, with Test passed through BooleanToInt.
                    Me.StringValues = Me.MerchantId & "|" & Me.Secretkey & "|" & Me.Checkoutkey & "|" & Functions3DG.Conversion.BooleanToInt(Me._Test)
                End Sub

            End Class
#End Region
        End Class
#End Region

    End Class
End Namespace
