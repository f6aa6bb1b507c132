' Loads the booking configuration from tbl_Booking_Settings and per-language booking texts from
' tbl_Booking_Settings_Texts, and keeps each in the ASP.NET application cache so the database is
' queried only on a cache miss. Constructing a Settings with the default argument calls CheckCache
' and then Fill. Fill takes the cached Settings, or queries the table and builds a cached instance
' with Settings(False), then copies that instance's values into the new object's fields. The
' nested Texts class does the same for the texts table and returns one cached list shared by all
' callers. IsSellToContinent and IsFunctionAllowed answer lookups by reading the delimited strings
' AllowedContinents and FunctionsAllowed.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Collections.Generic
Imports QuasaDex.DataTypes
Imports QuasaDex.Provider

Namespace DataTypes.Booking

    <Serializable()> _
    Public Class Settings

#Region "Variables"
        ''' <summary>
        ''' Each instance gets its own DataProvider; Fill points it at the Customer connection only
        ''' on a cache miss.
        ''' </summary>
        Dim tData As New DataProvider
#Region "Tables"
        ''' <summary>
        ''' Enum-valued settings are stored as Integer and converted implicitly by their properties;
        ''' these initializers are what a Settings keeps when built with Update False, or when Fill
        ''' finds nothing cached and the table has no rows.
        ''' </summary>
        Private _Type As Integer = Settings.tType.Normal
        Private _MemberRegOnSite As Boolean = True
        Private _ShowForNotLoggedin As Integer = Settings.eShowForNotLoggedin.All
        ''' <summary>
        ''' Read by IsFunctionAllowed as empty, a single number, or numbers separated by semicolons,
        ''' e.g. "1;3" for Objects and Place.
        ''' </summary>
        Private _FunctionsAllowed As String = ""

        Private _PriceIncludeVAT_DB As Boolean = True
        Private _ShowPrice As Integer = Settings.eShowPrice.InclVat

        Private _Currency_Standard As String = "SEK"
        Private _Currency_Types As String = ""
        Private _CountryDefault As Integer = 43
        ''' <summary>
        ''' Holds tContinent numbers as digits; IsSellToContinent searches it as text, so the
        ''' default "0" allows only Sweden.
        ''' </summary>
        Private _AllowedContinents As String = "0"
        Private _ValidatePno As Integer = Settings.tValidatePno.No
        Private _PhoneMandatory As Boolean = False
        Private _NewsletteraddAtCheckout As Boolean = False

        Private _Mail As String = ""
        Private _Phone As String = ""
        Private _Homepage As String = ""
        Private _Company As String = ""
        Private _Address As String = ""
        Private _ZipCode As String = ""
        Private _City As String = ""

        Private _ImageMaxHeight As Integer = 800
        Private _ImageMaxWidth As Integer = 1000
        Private _ThumbsMaxHeight As Integer = 150
        Private _ThumbsMaxWidth As Integer = 150
        ''' <summary>
        ''' Mobile limits start at 0, unlike the image and thumbnail limits; Fill replaces all six
        ''' from the database.
        ''' </summary>
        Private _MobileMaxHeight As Integer = 0
        Private _MobileMaxWidth As Integer = 0

#End Region
#End Region

        ''' <summary>
        ''' IsFunctionAllowed treats Member and Mix alike when it is asked for function id -1.
        ''' </summary>
        Public Enum tType
            Normal = 0
            Mix = 1
            Member = 2
        End Enum

        ''' <summary>The booking function ids IsFunctionAllowed checks.</summary>
        Public Enum tFunction
            Objects = 1
            PersonTime = 2
            Place = 3
        End Enum

        Public Enum tValidatePno
            No = 0
            Yes = 1
            Yes18 = 2
            CheckFilled = 3
        End Enum

        Public Enum eShowPrice
            InclVat = 0
            ExclVat = 1
            InclAndExclVat = 2
        End Enum

        Public Enum eShowForNotLoggedin
            All = 0
            Resources = 1
            None = 2
        End Enum

        ''' <summary>
        ''' Numbered from 0 with Sweden, unlike Country.tContinent, which starts at Europe = 1;
        ''' IsSellToContinent looks for these numbers, not the names, in AllowedContinents.
        ''' </summary>
        Public Enum tContinent
            Sweden = 0
            Europe = 1
            Africa = 2
            Asia = 3
            NorthAmerica = 4
            SouthAmerica = 5
            Oceania = 6
        End Enum

#Region "datatype Booking.Settings"

        Public Property Type As tType
            Get
                Return _Type
            End Get
            Set(ByVal value As tType)
                _Type = value
            End Set
        End Property
        Public Property MemberRegOnSite() As Boolean
            Get
                Return _MemberRegOnSite
            End Get
            Set(ByVal value As Boolean)
                _MemberRegOnSite = value
            End Set
        End Property
        Public Property ShowForNotLoggedin As eShowForNotLoggedin
            Get
                Return _ShowForNotLoggedin
            End Get
            Set(value As eShowForNotLoggedin)
                _ShowForNotLoggedin = value
            End Set
        End Property
        Public Property FunctionsAllowed As String
            Get
                Return _FunctionsAllowed
            End Get
            Set(value As String)
                _FunctionsAllowed = value
            End Set
        End Property

        Public Property PriceIncludeVAT_DB() As Boolean
            Get
                Return _PriceIncludeVAT_DB
            End Get
            Set(ByVal value As Boolean)
                _PriceIncludeVAT_DB = value
            End Set
        End Property
        Public Property ShowPrice As eShowPrice
            Get
                Return _ShowPrice
            End Get
            Set(value As eShowPrice)
                _ShowPrice = value
            End Set
        End Property

        Public Property Currency_Standard As String
            Get
                Return _Currency_Standard
            End Get
            Set(value As String)
                _Currency_Standard = value
            End Set
        End Property
        Public Property Currency_Types As String
            Get
                Return _Currency_Types
            End Get
            Set(value As String)
                _Currency_Types = value
            End Set
        End Property
        Public Property CountryDefault As Integer
            Get
                Return _CountryDefault
            End Get
            Set(value As Integer)
                _CountryDefault = value
            End Set
        End Property
        Public Property AllowedContinents As String
            Get
                Return _AllowedContinents
            End Get
            Set(value As String)
                _AllowedContinents = value
            End Set
        End Property
        ''' <summary>
        ''' As the Default property it can be read as settings(Settings.tContinent.Europe). The
        ''' continent's number is turned into text and searched for anywhere in AllowedContinents:
        ''' with "0;1", Europe gives "1", found at index 2, so True; Asia gives "3", not found, so
        ''' False; an empty string gives False.
        ''' </summary>
        Default Public ReadOnly Property IsSellToContinent(Continent As tContinent) As Boolean
            Get
                If _AllowedContinents.Length > 0 AndAlso _AllowedContinents.IndexOf(CStr(CInt(Continent))) >= 0 Then Return True
                Return False
            End Get
        End Property
        Public Property ValidatePno As tValidatePno
            Get
                Return _ValidatePno
            End Get
            Set(value As tValidatePno)
                _ValidatePno = value
            End Set
        End Property
        Public Property PhoneMandatory As Boolean
            Get
                Return _PhoneMandatory
            End Get
            Set(value As Boolean)
                _PhoneMandatory = value
            End Set
        End Property
        Public Property NewsletteraddAtCheckout As Boolean
            Get
                Return _NewsletteraddAtCheckout
            End Get
            Set(value As Boolean)
                _NewsletteraddAtCheckout = value
            End Set
        End Property

        Public Property Mail As String
            Get
                Return _Mail
            End Get
            Set(value As String)
                _Mail = value
            End Set
        End Property
        Public Property Phone As String
            Get
                Return _Phone
            End Get
            Set(value As String)
                _Phone = value
            End Set
        End Property
        Public Property Homepage As String
            Get
                Return _Homepage
            End Get
            Set(value As String)
                _Homepage = value
            End Set
        End Property
        Public Property Company As String
            Get
                Return _Company
            End Get
            Set(value As String)
                _Company = value
            End Set
        End Property
        Public Property Address As String
            Get
                Return _Address
            End Get
            Set(value As String)
                _Address = value
            End Set
        End Property
        Public Property ZipCode As String
            Get
                Return _ZipCode
            End Get
            Set(value As String)
                _ZipCode = value
            End Set
        End Property
        Public Property City As String
            Get
                Return _City
            End Get
            Set(value As String)
                _City = value
            End Set
        End Property

        Public Property ImageMaxHeight As Integer
            Get
                Return _ImageMaxHeight
            End Get
            Set(value As Integer)
                _ImageMaxHeight = value
            End Set
        End Property
        Public Property ImageMaxWidth As Integer
            Get
                Return _ImageMaxWidth
            End Get
            Set(value As Integer)
                _ImageMaxWidth = value
            End Set
        End Property
        Public Property ThumbsMaxHeight As Integer
            Get
                Return _ThumbsMaxHeight
            End Get
            Set(value As Integer)
                _ThumbsMaxHeight = value
            End Set
        End Property
        Public Property ThumbsMaxWidth As Integer
            Get
                Return _ThumbsMaxWidth
            End Get
            Set(value As Integer)
                _ThumbsMaxWidth = value
            End Set
        End Property
        Public Property MobileMaxHeight As Integer
            Get
                Return _MobileMaxHeight
            End Get
            Set(value As Integer)
                _MobileMaxHeight = value
            End Set
        End Property
        Public Property MobileMaxWidth As Integer
            Get
                Return _MobileMaxWidth
            End Get
            Set(value As Integer)
                _MobileMaxWidth = value
            End Set
        End Property

        ''' <summary>
        ''' Builds a Texts only to reach its cached list, so every call returns the same List object
        ''' from the application cache and loads it first if it is missing.
        ''' </summary>
        Public ReadOnly Property TextsList() As List(Of Texts)
            Get
                Dim tTexts As New Texts
                Return tTexts.TextsList
            End Get
        End Property

#End Region


#Region "datatype Booking.Settings.Texts"
        ''' <summary>
        ''' One language's booking text; TextsList builds one instance per table row and caches the
        ''' whole list.
        ''' </summary>
        <Serializable()> _
        Public Class Texts

            Dim tData As New DataProvider
            Private _LanguageId As Integer = 0
            Private _ConfirmationExtraInfo As String = ""

#Region "Object"
            ''' <summary>
            ''' Runs the same CheckCache step as the Settings constructor before any cached list is
            ''' read.
            ''' </summary>
            Sub New()
                Dim tC As New QuasaDex.Functions.Control
                tC.CheckCache()
            End Sub
#End Region

            Public Property LanguageId() As Integer
                Get
                    Return Me._LanguageId
                End Get
                Set(ByVal value As Integer)
                    Me._LanguageId = value
                End Set
            End Property
            Public Property ConfirmationExtraInfo() As String
                Get
                    Return Me._ConfirmationExtraInfo
                End Get
                Set(ByVal value As String)
                    Me._ConfirmationExtraInfo = value
                End Set
            End Property

            ''' <summary>
            ''' On a cache miss, loads every row of tbl_Booking_Settings_Texts through the Customer
            ''' connection, wraps each row in a Texts and caches the list. On a hit it returns the
            ''' cached list itself, so callers share it and a change to it is seen by all. iLoc
            ''' records the last step reached (1 before opening, 2 after opening, 3 after reading, 4
            ''' before caching) for the error message.
            ''' </summary>
            Public ReadOnly Property TextsList() As List(Of Texts)
                Get
                    Dim iLoc As Integer = 0
                    Try
                        Dim oCached As List(Of Texts) = CType(Current.Cache("DataTypes.Booking.Settings.Texts"), List(Of Texts))
                        ' A missing or expired entry reads back as Nothing, which triggers the
                        ' reload.
                        If oCached Is Nothing Then

                            iLoc = 1
                            tData.SetConnection(DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()
                            iLoc = 2

                            Dim sSQL As String = "SELECT LanguageId, ConfirmationExtraInfo FROM tbl_Booking_Settings_Texts"
                            Dim tAdapter As System.Data.SqlClient.SqlDataAdapter = _
                                   New System.Data.SqlClient.SqlDataAdapter(sSQL, tData.objConn)
                            Dim tDS As New DataSet

                            tAdapter.Fill(tDS, "tblResult")
                            tAdapter.Dispose()
                            ' Closed as soon as the rows are in the DataSet, because the loop
                            ' below reads them from memory and does not need the connection.
                            tData.objConn.Close()

                            iLoc = 3

                            Dim oList As New List(Of Texts)
                            For Each Row As DataRow In tDS.Tables(0).Rows
                                ' Creating each Texts runs its constructor, so CheckCache runs
                                ' once per row.
                                Dim t As New Settings.Texts
                                t.LanguageId = Row.Item("LanguageId")
                                t.ConfirmationExtraInfo = Row.Item("ConfirmationExtraInfo")
                                oList.Add(t)
                            Next

                            iLoc = 4

                            ' NoAbsoluteExpiration with CacheExpire as the sliding window keeps
                            ' the list cached for as long as it is read again within that window.
                            Current.Cache.Insert("DataTypes.Booking.Settings.Texts", oList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                            oCached = oList

                        End If

                        Return oCached

                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Settings.Texts.TextsList) [" & iLoc & "] " & ex.Message, ex)
                    Finally
                        ' Runs on success and on failure, so a connection opened before an
                        ' exception is still closed.
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

        End Class
#End Region


        ''' <summary>
        ''' Update defaults to True, so a plain New Settings loads from the cache or the database.
        ''' Fill passes False for the instance it caches, which stops that constructor from calling
        ''' Fill again and recursing. CheckCache runs first in both cases.
        ''' </summary>
        Sub New(Optional ByVal Update As Boolean = True)
            Dim tC As New QuasaDex.Functions.Control
            tC.CheckCache()
            If Update = True Then Fill()
        End Sub

        ''' <summary>
        ''' Copies the settings into this instance from a cached Settings and queries
        ''' tbl_Booking_Settings only when the cache holds none. The values are copied into fields,
        ''' so changing this object never changes the cached one. If the table has no rows, nothing
        ''' is cached and the field defaults stay. iLoc marks the last step reached (10 before
        ''' opening, 20 after opening, 30 after reading) for the error message.
        ''' </summary>
        Private Sub Fill()

            Dim iLoc As Integer = 0
            Try

                Dim tSingle As Settings = CType(Current.Cache("DataTypes.Booking.Settings"), Settings)

                If tSingle Is Nothing Then

                    iLoc = 10
                    tData.SetConnection(DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()
                    iLoc = 20
                    ' Each column read below must be non-null: its value is assigned by implicit
                    ' conversion, and a DBNull would throw and come out as the wrapped exception.
                    Dim sSQL As String = "SELECT " & _
                    "Type, " & _
                    "MemberRegOnSite, " & _
                    "ShowForNotLoggedin, " & _
                    "FunctionsAllowed, " & _
                    "PriceIncludeVAT_DB, " & _
                    "ShowPrice, " & _
                    "Currency_Standard, " & _
                    "Currency_Types, " & _
                    "CountryDefault, " & _
                    "AllowedContinents, " & _
                    "ValidatePno, " & _
                    "PhoneMandatory, " & _
                    "NewsletteraddAtCheckout, " & _
                    "Mail, " & _
                    "Phone, " & _
                    "Homepage, " & _
                    "Company, " & _
                    "Address, " & _
                    "ZipCode, " & _
                    "City, " & _
                    "ImageMaxHeight, " & _
                    "ImageMaxWidth, " & _
                    "ThumbsMaxHeight, " & _
                    "ThumbsMaxWidth, " & _
                    "MobileMaxHeight, " & _
                    "MobileMaxWidth, " & _
                    "WatermarkTypeId, " & _
                    "WatermarkSource, " & _
                    "WatermarkPosX, " & _
                    "WatermarkPosY, " & _
                    "WatermarkFont, " & _
                    "WatermarkFontSize, " & _
                    "WatermarkFontColor, " & _
                    "WatermarkFontBG " & _
                   "FROM tbl_Booking_Settings"

                    Dim tAdapter As System.Data.SqlClient.SqlDataAdapter = _
                           New System.Data.SqlClient.SqlDataAdapter(sSQL, tData.objConn)
                    Dim tDS As New DataSet

                    tAdapter.Fill(tDS, "tblResult")
                    tAdapter.Dispose()
                    tData.objConn.Close()

                    iLoc = 30

                    ' Each row makes a new Settings and inserts it under the same key, so with
                    ' several rows the last one is both the one cached and the one copied below.
                    For Each Row As DataRow In tDS.Tables(0).Rows

                        ' False keeps this inner constructor from calling Fill.
                        tSingle = New Settings(False)
                        tSingle.Type = Row.Item("Type")
                        tSingle.MemberRegOnSite = Row.Item("MemberRegOnSite")
                        tSingle.ShowForNotLoggedin = Row.Item("ShowForNotLoggedin")
                        tSingle.FunctionsAllowed = Row.Item("FunctionsAllowed")
                        tSingle.PriceIncludeVAT_DB = Row.Item("PriceIncludeVAT_DB")
                        tSingle.ShowPrice = Row.Item("ShowPrice")
                        tSingle.Currency_Standard = Row.Item("Currency_Standard")
                        tSingle.Currency_Types = Row.Item("Currency_Types")
                        tSingle.CountryDefault = Row.Item("CountryDefault")
                        tSingle.AllowedContinents = Row.Item("AllowedContinents")
                        tSingle.ValidatePno = Row.Item("ValidatePno")
                        tSingle.PhoneMandatory = Row.Item("PhoneMandatory")
                        tSingle.NewsletteraddAtCheckout = Row.Item("NewsletteraddAtCheckout")
                        tSingle.Mail = Row.Item("Mail")
                        tSingle.Phone = Row.Item("Phone")
                        tSingle.Homepage = Row.Item("Homepage")
                        tSingle.Company = Row.Item("Company")
                        tSingle.Address = Row.Item("Address")
                        tSingle.ZipCode = Row.Item("ZipCode")
                        tSingle.City = Row.Item("City")

                        tSingle.ImageMaxHeight = Row.Item("ImageMaxHeight")
                        tSingle.ImageMaxWidth = Row.Item("ImageMaxWidth")
                        tSingle.ThumbsMaxHeight = Row.Item("ThumbsMaxHeight")
                        tSingle.ThumbsMaxWidth = Row.Item("ThumbsMaxWidth")
                        tSingle.MobileMaxHeight = Row.Item("MobileMaxHeight")
                        tSingle.MobileMaxWidth = Row.Item("MobileMaxWidth")

                        ' Uses the same sliding CacheExpire window as the Texts list; later
                        ' constructions within the window skip the query.
                        Current.Cache.Insert("DataTypes.Booking.Settings", tSingle, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                    Next

                    tDS.Dispose()

                End If

                ' tSingle is Nothing only when the cache missed and the query returned no rows.
                If tSingle Is Nothing = False Then

                    _Type = tSingle.Type
                    _MemberRegOnSite = tSingle.MemberRegOnSite
                    _ShowForNotLoggedin = tSingle.ShowForNotLoggedin
                    _FunctionsAllowed = tSingle.FunctionsAllowed
                    _PriceIncludeVAT_DB = tSingle.PriceIncludeVAT_DB
                    _ShowPrice = tSingle.ShowPrice
                    _Currency_Standard = tSingle.Currency_Standard
                    _Currency_Types = tSingle.Currency_Types
                    _CountryDefault = tSingle.CountryDefault
                    _AllowedContinents = tSingle.AllowedContinents
                    _ValidatePno = tSingle.ValidatePno
                    _PhoneMandatory = tSingle.PhoneMandatory
                    _NewsletteraddAtCheckout = tSingle.NewsletteraddAtCheckout
                    _Mail = tSingle.Mail
                    _Phone = tSingle.Phone
                    _Homepage = tSingle.Homepage
                    _Company = tSingle.Company
                    _Address = tSingle.Address
                    _ZipCode = tSingle.ZipCode
                    _City = tSingle.City
                    _ImageMaxHeight = tSingle.ImageMaxHeight
                    _ImageMaxWidth = tSingle.ImageMaxWidth
                    _ThumbsMaxHeight = tSingle.ThumbsMaxHeight
                    _ThumbsMaxWidth = tSingle.ThumbsMaxWidth
                    _MobileMaxHeight = tSingle.MobileMaxHeight
                    _MobileMaxWidth = tSingle.MobileMaxWidth
                    ' Drops only the local reference; the instance stays in the cache.
                    tSingle = Nothing
                End If

            Catch ex As Exception
                ' Wraps any failure, including connection and conversion errors, with the iLoc
                ' step and keeps the original exception as InnerException.
                Throw New Exception("Unable to fill with data from database (DataTypes.Booking.Settings.Fill) [" & iLoc & "] " & ex.Message, ex)
            Finally
                tData.objConn.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Returns True for function id -1 whenever Type is Member or Mix, whatever
        ''' FunctionsAllowed holds. Otherwise an empty FunctionsAllowed allows nothing, a plain
        ''' number allows only that id, and a semicolon list allows each listed id. With "1;3",
        ''' FunctionId 3 matches the second element and returns True; FunctionId 2 checks both
        ''' elements and returns False.
        ''' </summary>
        Public Function IsFunctionAllowed(FunctionId As Integer) As Boolean

            If FunctionId = -1 AndAlso (Type = Settings.tType.Member Or Type = Settings.tType.Mix) Then Return True

            If _FunctionsAllowed.Length = 0 Then
                Return False
            ElseIf IsNumeric(_FunctionsAllowed) = True Then
                If CInt(_FunctionsAllowed) = FunctionId Then Return True Else Return False
            Else
                ' Every element goes through CInt, so each part of the list must be numeric, with
                ' no empty parts between or after the semicolons.
                Dim aList As String() = _FunctionsAllowed.Split(";")
                For i As Integer = 0 To aList.Length - 1
                    If CInt(aList(i)) = FunctionId Then Return True
                Next
                Return False
            End If

        End Function
    End Class

End Namespace
