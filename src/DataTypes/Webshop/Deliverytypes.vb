' Loads webshop delivery options from the database. Deliverytypes holds the delivery types from
' tbl_Webshop_DeliveryTypes, and DeliverytypesCustomer holds per-delivery prices, amount and
' weight limits, and user-type rules from tbl_Webshop_DeliveryPayment. Its nested OwnDefinition
' holds shop-defined delivery types whose names are stored for every language in one
' pipe-separated string. Deliverytypes and OwnDefinition both decode the semicolon-separated Areas
' column with the shared Deliverytypes.GetArea, so the Area values fix where each flag sits. The
' two outer lists are kept in the ASP.NET application cache with a sliding expiry, while
' OwnDefinitionList is kept only in the instance that loaded it.
Imports System.Web.HttpContext
Imports System.Data.SqlClient

Namespace DataTypes.Webshop
<Serializable()> Public Class Deliverytypes

    ''' <summary>
    ''' Per-instance provider, used only when DeliveryTypes misses the cache.
    ''' </summary>
    Private tData As New Provider.DataProvider

    Public Sub New()
        Call New Functions.Control().CheckCache()
    End Sub

    Private _DeliveryId As Integer
    Public Property DeliveryId() As Integer
        Get
            Return _DeliveryId
        End Get
        Set(ByVal value As Integer)
            _DeliveryId = value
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

    Private _TextId As Integer
    Public Property TextId() As Integer
        Get
            Return _TextId
        End Get
        Set(ByVal value As Integer)
            _TextId = value
        End Set
    End Property

    Private _Company As String
    Public Property Company() As String
        Get
            Return _Company
        End Get
        Set(ByVal value As String)
            _Company = value
        End Set
    End Property

    Private _Pic As String
    Public Property Pic() As String
        Get
            Return _Pic
        End Get
        Set(ByVal value As String)
            _Pic = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a string, unlike OwnDefinition.Sort, because the column is read with CStr.
    ''' </summary>
    Private _Sort As String
    Public Property Sort() As String
        Get
            Return _Sort
        End Get
        Set(ByVal value As String)
            _Sort = value
        End Set
    End Property

    Private _PaymentTypes As String
    Public Property PaymentTypes() As String
        Get
            Return _PaymentTypes
        End Get
        Set(ByVal value As String)
            _PaymentTypes = value
        End Set
    End Property

    Private _SendDomestic As Boolean
    Public Property SendDomestic() As Boolean
        Get
            Return _SendDomestic
        End Get
        Set(ByVal value As Boolean)
            _SendDomestic = value
        End Set
    End Property

    Private _SendEurope As Boolean
    Public Property SendEurope() As Boolean
        Get
            Return _SendEurope
        End Get
        Set(ByVal value As Boolean)
            _SendEurope = value
        End Set
    End Property

    Private _SendWorld As Boolean
    Public Property SendWorld() As Boolean
        Get
            Return _SendWorld
        End Get
        Set(ByVal value As Boolean)
            _SendWorld = value
        End Set
    End Property

    Private _Active As Boolean
    Public Property Active() As Boolean
        Get
            Return _Active
        End Get
        Set(ByVal value As Boolean)
            _Active = value
        End Set
    End Property

    ''' <summary>
    ''' Starts from the stored name. When the lang query string value is non-empty, the name is
    ''' replaced by the standard webshop text with TextId in that language, and CInt throws if the
    ''' value is not numeric. A non-empty Company is appended after a space, for example "Parcel"
    ''' and "Post" give "Parcel Post".
    ''' </summary>
    Public ReadOnly Property FullName() As String
        Get
            Dim MyReturn As String = _Name
            If Current.Request.QueryString("lang") <> "" Then
                MyReturn = New TextsStandard With {.LanguageId = CInt(Current.Request.QueryString("lang"))}.Text(Functions3DG.TextsStandardEnum.Standard.Webshop, _TextId)
            End If
            If _Company.Length > 0 Then MyReturn &= " " & _Company
            Return MyReturn
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached list or loads every row, active or not, in the order the database returns
    ''' them since there is no ORDER BY. The list is then cached under a key shared by all
    ''' instances, so each caller gets the same list object.
    ''' </summary>
    Public ReadOnly Property DeliveryTypes() As List(Of Deliverytypes)
        Get
            Try
                Dim CachedList As List(Of Deliverytypes) = CType(Current.Cache("DataTypes.Webshop.Deliverytypes"), List(Of Deliverytypes))
                If CachedList Is Nothing Then
                    tData.SetConnection(Provider.DataProvider.ConnectionType.Admin)
                    tData.objConn.Open()

                    Dim strSQL As String = "SELECT id, Name, TextId, Company, Pic, Sort, PaymentTypes, Areas, Active FROM tbl_Webshop_DeliveryTypes "
                    Dim objDataSet As New DataSet
                    Dim objAdapter As New SqlDataAdapter(strSQL, tData.objConn)
                    objAdapter.Fill(objDataSet, "tblResult")
                    objAdapter.Dispose()

                    tData.objConn.Close()

                    Dim MyReturn As New List(Of Deliverytypes)
                    For Each tblRow As DataRow In objDataSet.Tables(0).Rows
                        Dim ListItem As New Deliverytypes
                        ListItem.DeliveryId = CInt(tblRow("id"))
                        ListItem.Name = CStr(tblRow("Name"))
                        ListItem.TextId = CInt(tblRow("TextId"))
                        ListItem.Company = CStr(tblRow("Company"))
                        ListItem.Pic = CStr(tblRow("Pic"))
                        ListItem.Sort = CStr(tblRow("Sort"))
                        ListItem.PaymentTypes = CStr(tblRow("PaymentTypes"))
                        ' Each row's Areas string is split three times, once per flag; a string
                        ' with fewer than three parts makes GetArea throw and the whole load fail.
                        ListItem.SendDomestic = GetArea(Area.Domestic, CStr(tblRow("Areas")))
                        ListItem.SendEurope = GetArea(Area.Europe, CStr(tblRow("Areas")))
                        ListItem.SendWorld = GetArea(Area.World, CStr(tblRow("Areas")))
                        ListItem.Active = CBool(tblRow("Active"))
                        MyReturn.Add(ListItem)
                    Next

                    Current.Cache.Insert("DataTypes.Webshop.Deliverytypes", MyReturn, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                    CachedList = MyReturn
                End If

                Return CachedList
            Catch ex As Exception
                Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Deliverytypes.DeliveryTypes) " & ex.Message, ex)
            Finally
                ' Runs on success and on failure; closing the already closed SqlConnection has no
                ' effect.
                tData.objConn.Close()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Each value is the zero-based position of that area's flag in an Areas string.
    ''' </summary>
    Protected Friend Enum Area
        Domestic = 0
        Europe = 1
        World = 2
    End Enum

    ''' <summary>
    ''' Splits the string on semicolons, takes the part at the enum's position, converts it with
    ''' CInt and passes the number to IntToBoolean. Example: "1;0;1" gives "1" for Domestic, "0" for
    ''' Europe and "1" for World. A missing part throws IndexOutOfRangeException, and a non-numeric
    ''' part makes CInt throw.
    ''' </summary>
    Protected Friend Overloads Shared Function GetArea(ByVal eArea As Area, ByVal AreaString As String) As Boolean
        Return Functions3DG.Conversion.IntToBoolean(CInt(AreaString.Split(CChar(";"))(CInt(eArea))))
    End Function

End Class

''' <summary>
''' Pricing and limit settings for one delivery type, linked to Deliverytypes through DeliveryId.
''' </summary>
<Serializable()> Public Class DeliverytypesCustomer

    Private tData As New Provider.DataProvider

    Public Sub New()
        Call New Functions.Control().CheckCache()
    End Sub

    Private _DeliveryId As Integer
    Public Property DeliveryId() As Integer
        Get
            Return _DeliveryId
        End Get
        Set(ByVal value As Integer)
            _DeliveryId = value
        End Set
    End Property

    Private _ExtraInfo As String
    Public Property ExtraInfo() As String
        Get
            Return _ExtraInfo
        End Get
        Set(ByVal value As String)
            _ExtraInfo = value
        End Set
    End Property

    Private _Fee As Integer
    Public Property Fee() As Integer
        Get
            Return _Fee
        End Get
        Set(ByVal value As Integer)
            _Fee = value
        End Set
    End Property

    Private _FixedPrice As Integer
    Public Property FixedPrice() As Integer
        Get
            Return _FixedPrice
        End Get
        Set(ByVal value As Integer)
            _FixedPrice = value
        End Set
    End Property

    Private _MaxPrice As Integer
    Public Property MaxPrice() As Integer
        Get
            Return _MaxPrice
        End Get
        Set(ByVal value As Integer)
            _MaxPrice = value
        End Set
    End Property

    Private _MinAmount As Integer
    Public Property MinAmount() As Integer
        Get
            Return _MinAmount
        End Get
        Set(ByVal value As Integer)
            _MinAmount = value
        End Set
    End Property

    Private _MaxAmount As Integer
    Public Property MaxAmount() As Integer
        Get
            Return _MaxAmount
        End Get
        Set(ByVal value As Integer)
            _MaxAmount = value
        End Set
    End Property

    Private _FreeFreight As Integer
    Public Property FreeFreight() As Integer
        Get
            Return _FreeFreight
        End Get
        Set(ByVal value As Integer)
            _FreeFreight = value
        End Set
    End Property

    Private _OnlyDomestic As Boolean
    Public Property OnlyDomestic() As Boolean
        Get
            Return _OnlyDomestic
        End Get
        Set(ByVal value As Boolean)
            _OnlyDomestic = value
        End Set
    End Property

    Private _SystemPricelist As Boolean
    Public Property SystemPricelist() As Boolean
        Get
            Return _SystemPricelist
        End Get
        Set(ByVal value As Boolean)
            _SystemPricelist = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as an integer in the UserType column; row values are cast to this enum without a
    ''' range check, so an unknown number is kept as is.
    ''' </summary>
    Public Enum tUserType
        All = 0
        NotReseller = 1
        IsReseller = 2
    End Enum

    Private _UserType As tUserType = tUserType.All
    Public Property UserType() As tUserType
        Get
            Return _UserType
        End Get
        Set(ByVal value As tUserType)
            _UserType = value
        End Set
    End Property

    ''' <summary>
    ''' Weight limits default to 0 and are filled as Long from the MinWeight and MaxWeight columns.
    ''' </summary>
    Private _MinWeight As Long = 0
    Public Property MinWeight() As Long
        Get
            Return _MinWeight
        End Get
        Set(ByVal value As Long)
            _MinWeight = value
        End Set
    End Property

    Private _MaxWeight As Long = 0
    Public Property MaxWeight() As Long
        Get
            Return _MaxWeight
        End Get
        Set(ByVal value As Long)
            _MaxWeight = value
        End Set
    End Property

    Private _Selected As Boolean = False
    Public Property Selected() As Boolean
        Get
            Return _Selected
        End Get
        Set(ByVal value As Boolean)
            _Selected = value
        End Set
    End Property

    ''' <summary>
    ''' Loads through the Customer connection, unlike Deliverytypes, which uses Admin. Only rows
    ''' with DeliveryId above 0 are read, ordered by Sort and then DeliveryId, and the list is
    ''' cached for all instances under its own key.
    ''' </summary>
    Public ReadOnly Property DeliveryList() As List(Of DeliverytypesCustomer)
        Get
            Try
                Dim CachedList As List(Of DeliverytypesCustomer) = CType(Current.Cache("DataTypes.Webshop.DeliverytypesCustomer"), List(Of DeliverytypesCustomer))
                If CachedList Is Nothing Then
                    tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()

                    Dim strSQL As String = "SELECT DeliveryId, ExtraInfo, Fee, FixedPrice, MaxPrice, MinAmount, MaxAmount, FreeFreight, OnlyDomestic, SystemPricelist, UserType, MinWeight, MaxWeight, Selected FROM tbl_Webshop_DeliveryPayment WHERE (DeliveryId > 0) ORDER BY Sort, DeliveryId"
                    Dim objDataSet As New DataSet
                    Dim objAdapter As New SqlDataAdapter(strSQL, tData.objConn)
                    objAdapter.Fill(objDataSet, "tblResult")
                    objAdapter.Dispose()

                    tData.objConn.Close()

                    Dim MyReturn As New List(Of DeliverytypesCustomer)
                    For Each tblRow As DataRow In objDataSet.Tables(0).Rows
                        Dim ListItem As New DeliverytypesCustomer
                        ListItem.DeliveryId = CInt(tblRow("DeliveryId"))
                        ListItem.ExtraInfo = CStr(tblRow("ExtraInfo"))
                        ListItem.Fee = CInt(tblRow("Fee"))
                        ListItem.FixedPrice = CInt(tblRow("FixedPrice"))
                        ListItem.MaxPrice = CInt(tblRow("MaxPrice"))
                        ListItem.MinAmount = CInt(tblRow("MinAmount"))
                        ListItem.MaxAmount = CInt(tblRow("MaxAmount"))
                        ListItem.FreeFreight = CInt(tblRow("FreeFreight"))
                        ListItem.OnlyDomestic = CBool(tblRow("OnlyDomestic"))
                        ListItem.SystemPricelist = CBool(tblRow("SystemPricelist"))
                        ' The integer column is cast to tUserType, for example 2 becomes
                        ' IsReseller.
                        ListItem.UserType = CType(CInt(tblRow("UserType")), tUserType)
                        ListItem.MinWeight = CLng(tblRow("MinWeight"))
                        ListItem.MaxWeight = CLng(tblRow("MaxWeight"))
                        ListItem.Selected = CBool(tblRow("Selected"))
                        MyReturn.Add(ListItem)
                    Next

                    Current.Cache.Insert("DataTypes.Webshop.DeliverytypesCustomer", MyReturn, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                    CachedList = MyReturn
                End If

                Return CachedList
            Catch ex As Exception
                Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.DeliverytypesCustomer.DeliveryList) " & ex.Message, ex)
            Finally
                tData.objConn.Close()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' A delivery type defined in the customer database. Its names for all languages are stored in
    ''' one string separated by "|", where part n holds language n.
    ''' </summary>
    <Serializable()> Public Class OwnDefinition

        ''' <summary>
        ''' Each OwnDefinition has its own provider, including the ones built as list items, which
        ''' never open it.
        ''' </summary>
        Private tData As New Provider.DataProvider

        Public Sub New()
            Call New Functions.Control().CheckCache()
        End Sub

        ''' <summary>
        ''' Language used by FullName when the query string has no lang value; OwnDefinitionList
        ''' copies it into every item it builds.
        ''' </summary>
        Private _LanguageId As Integer = 0
        Public Property LanguageId() As Integer
            Get
                Return _LanguageId
            End Get
            Set(ByVal value As Integer)
                _LanguageId = value
            End Set
        End Property

        Private _DefinitionId As Integer = 0
        Public Property DefinitionId() As Integer
            Get
                Return _DefinitionId
            End Get
            Set(ByVal value As Integer)
                _DefinitionId = value
            End Set
        End Property

        ''' <summary>
        ''' Pipe-separated names, one slot per language; it is filled straight from the Name column
        ''' and rebuilt by the NameByLanguage setter.
        ''' </summary>
        Private _Name As String = ""
        Protected Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        ''' <summary>
        ''' LanguageId counts from 1. The getter returns "" when there are no names or fewer parts
        ''' than LanguageId; otherwise it returns part LanguageId - 1. Example: with "Post|Mail|",
        ''' language 2 gives "Mail", language 3 gives "", and language 4 also gives "" because there
        ''' are only 3 parts.
        ''' </summary>
        Default Public Property NameByLanguage(ByVal LanguageId As Integer) As String
            Get
                If _Name.Length = 0 OrElse _Name.Split(CChar("|")).Length < LanguageId Then Return ""
                Return _Name.Split(CChar("|"))(LanguageId - 1)
            End Get
            Set(ByVal value As String)
                ' Pipes are removed from the new name so that it cannot shift the slots of other
                ' languages.
                value = value.Replace("|", "")
                Dim tName As String = ""
                ' Rebuilds one slot for each language from 1 to the highest LanguageId in the
                ' language list. The given language gets the new value, and every other slot is
                ' read back through the getter, so missing slots become "". Example: "A|B" with
                ' three languages, after setting language 3 to "C", becomes "A|B|C". _Name is
                ' assigned only after the loop because the getter reads the old string during it.
                For Count As Integer = 1 To New Language().Languages.Last.LanguageId
                    tName &= If(tName.Length > 0, "|", "") & If(Count = LanguageId, value, Me(Count))
                Next
                _Name = tName
            End Set
        End Property

        ''' <summary>
        ''' Returns the first non-empty slot, so a definition named only in a later language still
        ''' has a display name. For "|Mail|" it returns "Mail".
        ''' </summary>
        Public ReadOnly Property ListName() As String
            Get
                If _Name.Length = 0 Then Return ""
                For Each part As String In _Name.Split(CChar("|"))
                    If part.Length > 0 Then Return part
                Next
                Return ""
            End Get
        End Property

        Private _Pic As String = ""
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

        Private _PaymentTypes As String = ""
        Public Property PaymentTypes() As String
            Get
                Return _PaymentTypes
            End Get
            Set(ByVal value As String)
                _PaymentTypes = value
            End Set
        End Property

        Private _SendDomestic As Boolean = True
        Public Property SendDomestic() As Boolean
            Get
                Return _SendDomestic
            End Get
            Set(ByVal value As Boolean)
                _SendDomestic = value
            End Set
        End Property

        Private _SendEurope As Boolean = True
        Public Property SendEurope() As Boolean
            Get
                Return _SendEurope
            End Get
            Set(ByVal value As Boolean)
                _SendEurope = value
            End Set
        End Property

        Private _SendWorld As Boolean = True
        Public Property SendWorld() As Boolean
            Get
                Return _SendWorld
            End Get
            Set(ByVal value As Boolean)
                _SendWorld = value
            End Set
        End Property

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
        ''' The lang query string takes priority, then LanguageId when it is above 0; otherwise the
        ''' result is "". A non-numeric lang value makes CInt throw.
        ''' </summary>
        Public ReadOnly Property FullName() As String
            Get
                If Current.Request.QueryString("lang") <> "" Then
                    Return Me(CInt(Current.Request.QueryString("lang")))
                ElseIf LanguageId > 0 Then
                    Return Me(LanguageId)
                End If
                Return ""
            End Get
        End Property

        Private _OwnDefinitionList As List(Of OwnDefinition) = Nothing
        ''' <summary>
        ''' Loads only active definitions, ordered by Sort and then id, through the Customer
        ''' connection. The list is kept in this instance's field rather than the application cache,
        ''' so each new OwnDefinition queries the database again on first access.
        ''' </summary>
        Public ReadOnly Property OwnDefinitionList() As List(Of OwnDefinition)
            Get
                Try
                    If _OwnDefinitionList Is Nothing Then
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        Dim strSQL As String = "SELECT id, Name, Pic, Sort, PaymentTypes, Areas, Active FROM tbl_Webshop_DeliveryTypes_OwnDefinition WHERE (Active = 1) ORDER BY Sort, id "
                        Dim objDataSet As New DataSet
                        Dim objAdapter As New SqlDataAdapter(strSQL, tData.objConn)
                        objAdapter.Fill(objDataSet, "tblResult")
                        objAdapter.Dispose()

                        tData.objConn.Close()

                        _OwnDefinitionList = New List(Of OwnDefinition)
                        For Each tblRow As DataRow In objDataSet.Tables(0).Rows
                            ' The parent's LanguageId is passed to each item so that item.FullName
                            ' resolves a name even when the request has no lang parameter.
                            Dim ListItem As New OwnDefinition With {.LanguageId = LanguageId}
                            ListItem.DefinitionId = CInt(tblRow("id"))
                            ListItem.Name = CStr(tblRow("Name"))
                            ListItem.Pic = CStr(tblRow("Pic"))
                            ListItem.Sort = CInt(tblRow("Sort"))
                            ListItem.PaymentTypes = CStr(tblRow("PaymentTypes"))
                            ' Areas uses the same three-position semicolon format as delivery
                            ' types, so the shared GetArea decodes it.
                            ListItem.SendDomestic = Deliverytypes.GetArea(Deliverytypes.Area.Domestic, CStr(tblRow("Areas")))
                            ListItem.SendEurope = Deliverytypes.GetArea(Deliverytypes.Area.Europe, CStr(tblRow("Areas")))
                            ListItem.SendWorld = Deliverytypes.GetArea(Deliverytypes.Area.World, CStr(tblRow("Areas")))
                            ListItem.Active = CBool(tblRow("Active"))
                            _OwnDefinitionList.Add(ListItem)
                        Next
                    End If

                    Return _OwnDefinitionList
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.DeliverytypesCustomer.OwnDefinition.OwnDefinitionList) " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

    End Class

End Class


End Namespace
