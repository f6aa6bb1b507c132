' Loads contacts, contact categories and contact fields from three customer-database tables and
' keeps each full list in the ASP.NET cache under its own fixed key. Each contact stores its
' category choices, images and field values as packed strings. The lazy list properties split
' these strings on "|" and ";". ContactsTable joins the three cached lists into one flat
' DataTable: it makes one column per active, non-hidden category and field, then fills one row per
' active contact by matching id prefixes in the packed strings. Every list read goes through
' HttpContext.Current, so these members work only during a web request.
Imports System.Data.SqlClient
Imports System.Web

Namespace DataTypes.SiteFunctions
    ''' <summary>
    ''' One type serves two roles: each loaded contact row is a Contactlist, and any instance can be
    ''' used to reach the shared Contacts list and build ContactsTable.
    ''' </summary>
    <Serializable()> Public Class Contactlist
        ''' <summary>
        ''' Database provider for Contacts. On a cache miss its connection is opened, then closed
        ''' after the fill and again in Finally.
        ''' </summary>
        Private tData As New QuasaDex.Provider.DataProvider

#Region " Properties "
        ''' <summary>
        ''' Filled from the id column and used as the ContactsId column in ContactsTable. It stays 0
        ''' on an instance that was not loaded.
        ''' </summary>
        Private _ContactsId As Integer = 0
        Public Property ContactsId() As Integer
            Get
                Return _ContactsId
            End Get
            Set(ByVal value As Integer)
                _ContactsId = value
            End Set
        End Property

        ''' <summary>
        ''' Packed category choices from the Categories column. Both CategoriesList and
        ''' ContactsTable parse this string on their own.
        ''' </summary>
        Private _Categories As String = ""
        Public Property Categories() As String
            Get
                Return _Categories
            End Get
            Set(ByVal value As String)
                _Categories = value
            End Set
        End Property
        ''' <summary>
        ''' Nothing means "not parsed yet". Once the list is built, setting Categories again does
        ''' not rebuild it.
        ''' </summary>
        Private _CategoriesList As List(Of UserCategories) = Nothing
        Public ReadOnly Property CategoriesList As List(Of UserCategories)
            Get
                If _CategoriesList Is Nothing Then
                    _CategoriesList = New List(Of UserCategories)
                    ' Entries are separated by "|" and parts by ";", as "categoryId;selection".
                    ' Both parts must be integers. Empty entries are skipped, so an empty
                    ' Categories string gives an empty list.
                    For Each sRow As String In _Categories.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                        ' Nothing on a structure gives its default value, so both properties start
                        ' at 0 before they are set.
                        Dim usCategory As UserCategories = Nothing
                        ' Example: the entry "4;12" gives CategoryId 4 and Selection 12. An entry
                        ' without ";" gives a one-part array, so the index 1 read below throws.
                        usCategory.CategoryId = CInt(sRow.Split(";")(0))
                        usCategory.Selection = CInt(sRow.Split(";")(1))
                        _CategoriesList.Add(usCategory)
                    Next
                End If
                Return _CategoriesList
            End Get
        End Property


        ''' <summary>
        ''' Packed image entries from the Images column, parsed into ImagesList on first read.
        ''' </summary>
        Private _Images As String = ""
        Public Property Images() As String
            Get
                Return _Images
            End Get
            Set(ByVal value As String)
                _Images = value
            End Set
        End Property
        ''' <summary>
        ''' Built once, like CategoriesList. A later change to Images is not reflected here.
        ''' </summary>
        Private _ImagesList As List(Of UserImages) = Nothing
        Public ReadOnly Property ImagesList As List(Of UserImages)
            Get
                If _ImagesList Is Nothing Then
                    _ImagesList = New List(Of UserImages)
                    ' Each entry needs at least four ";"-separated parts. Part 0 is the image GUID
                    ' text, part 1 is not read, and parts 2 and 3 must be integers. Empty entries
                    ' are skipped, so an empty Images string gives an empty list.
                    For Each sRow As String In _Images.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim usImage As UserImages = Nothing
                        ' The GUID is kept as raw text and is not checked or parsed.
                        usImage.ImageGuid = sRow.Split(";")(0)
                        ' CInt runs first and throws on non-numeric text before IntToBoolean is
                        ' reached.
                        usImage.HasThumb = Functions3DG.Conversion.IntToBoolean(CInt(sRow.Split(";")(2)))
                        usImage.HasMobile = Functions3DG.Conversion.IntToBoolean(CInt(sRow.Split(";")(3)))
                        _ImagesList.Add(usImage)
                    Next
                End If
                Return _ImagesList
            End Get
        End Property

        ''' <summary>
        ''' Packed field values from the Fielddata column, as "fieldId;value" entries joined by "|".
        ''' </summary>
        Private _Fielddata As String = ""
        Public Property Fielddata() As String
            Get
                Return _Fielddata
            End Get
            Set(ByVal value As String)
                _Fielddata = value
            End Set
        End Property

        Private _FielddataList As List(Of UserFields) = Nothing
        Public ReadOnly Property FielddataList As List(Of UserFields)
            Get
                If _FielddataList Is Nothing Then
                    _FielddataList = New List(Of UserFields)
                    ' Parsed once on first read, like CategoriesList. Empty entries are skipped,
                    ' so an empty Fielddata string gives an empty list.
                    For Each sRow As String In _Fielddata.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim usFields As UserFields = Nothing
                        usFields.FieldId = CInt(sRow.Split(";")(0))
                        ' Only the text between the first and second ";" is kept, so stored values
                        ' must not contain ";" or "|". Example: "7;Main street" gives FieldId 7
                        ' and Data "Main street".
                        usFields.Data = sRow.Split(";")(1)
                        _FielddataList.Add(usFields)
                    Next
                End If
                Return _FielddataList
            End Get
        End Property

        ''' <summary>
        ''' Defaults to 1 when not loaded. Contacts and ContactsTable rows follow the Sort, then id,
        ''' order from the query.
        ''' </summary>
        Private _Sort As Integer = 1
        Public Property Sort() As Integer
            Get
                Return _Sort
            End Get
            Set(ByVal value As Integer)
                _Sort = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True. ContactsTable includes only contacts where this is True, while
        ''' Contacts returns all of them.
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

        Private _UserFields As Integer

#End Region

#Region " CustomProperties "

        ''' <summary>
        ''' Returns every contact row, active or not. The list is cached under one fixed key for the
        ''' whole application, so all instances get the same list object until the entry expires,
        ''' and changes made to its items are seen by later readers.
        ''' </summary>
        Public ReadOnly Property Contacts As List(Of Contactlist)
            Get
                ' iStep records the last stage reached, so the wrapped exception message shows
                ' where loading failed, for example [2] for the query and fill.
                Dim iStep As Integer = 0

                Try
                    ' Only a cache miss touches the database. A hit skips straight to the final
                    ' read.
                    If HttpContext.Current.Cache("DataTypes.SiteFunctions.Contactlist") Is Nothing Then
                        iStep = 1
                        ' SetConnection is called before Open on every miss, so the connection is
                        ' chosen each time the list is reloaded.
                        tData.SetConnection(QuasaDex.Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        iStep = 2
                        Dim objDataSet As New DataSet
                        Dim Sql As String = "SELECT id, Categories, Images, Fielddata, Sort, Active FROM tbl_Contactlist_Contacts ORDER BY Sort, id"
                        With New SqlClient.SqlDataAdapter(Sql, tData.objConn)
                            .Fill(objDataSet, "tblResult")
                            .Dispose()
                        End With
                        ' Closing here frees the connection before the rows are converted. The
                        ' second Close in Finally does nothing on an already closed SqlConnection.
                        tData.objConn.Close()

                        iStep = 3
                        Dim objList As New List(Of Contactlist)
                        For Each objRow As DataRow In objDataSet.Tables(0).Rows
                            ' New Contactlist runs the constructor, so CheckCache is called once
                            ' for every loaded row.
                            Dim mItem As New Contactlist
                            mItem.ContactsId = CInt(objRow("id"))
                            ' CStr, CInt and CBool throw on DBNull, so every selected column must
                            ' be non-null for loading to succeed.
                            mItem.Categories = CStr(objRow("Categories"))
                            mItem.Images = CStr(objRow("Images"))
                            mItem.Fielddata = CStr(objRow("Fielddata"))
                            mItem.Sort = CInt(objRow("Sort"))
                            mItem.Active = CBool(objRow("Active"))

                            Call objList.Add(mItem)
                        Next

                        iStep = 4
                        ' The list is inserted with no absolute expiry and with CacheExpire as the
                        ' sliding expiry. The entry therefore stays while it keeps being read
                        ' within that span.
                        Call HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Contactlist", objList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                    End If
                    Return CType(HttpContext.Current.Cache("DataTypes.SiteFunctions.Contactlist"), List(Of Contactlist))
                Catch ex As Exception
                    ' Wraps any failure with the stage number and keeps the original as the inner
                    ' exception.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Contactlist.Contacts) [" & CStr(iStep) & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()

                End Try
            End Get
        End Property

        ''' <summary>
        ''' A table with no columns means "not built yet". A built table always has at least
        ''' ContactsId and Sort, so it is built once per instance and then reused.
        ''' </summary>
        Private _ContactsTable As New DataTable
        ''' <summary>
        ''' Builds the display table of active contacts. It has ContactsId and Sort columns, then
        ''' one string column per active, non-hidden category named "CategoryId" plus its id, then
        ''' one per such field named "FieldId" plus its id.
        ''' </summary>
        Public ReadOnly Property ContactsTable As DataTable
            Get
                Dim iStep As Integer = 0

                Try
                    iStep = 10
                    If _ContactsTable.Columns.Count = 0 Then
                        iStep = 20
                        Dim objData As New DataTable
                        ' These instances exist only to reach the cached CategoryList and
                        ' FieldsList. Category and Fields declare no constructor, so no CheckCache
                        ' call happens here.
                        Dim objCategory As New Contactlist.Category()
                        Dim objFields As New Contactlist.Fields()

                        'Default
                        objData.Columns.Add("ContactsId", Type.GetType("System.Int32"))
                        objData.Columns.Add("Sort", Type.GetType("System.Int32"))

                        'Categories
                        iStep = 30
                        ' Column order follows CategoryList order. The same Active and not Hidden
                        ' filter is used again when rows are filled, so every column made here
                        ' gets a value in each row.
                        For Each Category As Contactlist.Category In objCategory.CategoryList.FindAll(Function(n) n.Active And Not n.Hidden)
                            objData.Columns.Add("CategoryId" & Category.CategoryId, Type.GetType("System.String"))
                        Next

                        'FieldIds
                        iStep = 40
                        For Each Field As Contactlist.Fields In objFields.FieldsList.FindAll(Function(n) n.Active And Not n.Hidden)
                            objData.Columns.Add("FieldId" & Field.FieldId, Type.GetType("System.String"))
                        Next

                        iStep = 50
                        ' Only active contacts become rows, in the order of Contacts. Inactive
                        ' contacts are still loaded and cached.
                        For Each objRow As Contactlist In Me.Contacts.FindAll(Function(n) n.Active)
                            iStep = 60
                            Dim vRow As DataRow = objData.NewRow

                            vRow("ContactsId") = objRow.ContactsId
                            vRow("Sort") = objRow.Sort

                            iStep = 70
                            ' Split is called without RemoveEmptyEntries, so an empty Categories
                            ' value yields one empty string. That string matches no prefix, so the
                            ' row gets only empty category cells.
                            Dim varCategories As List(Of String) = objRow.Categories.Split("|").ToList()
                            For Each Category As Contactlist.Category In objCategory.CategoryList.FindAll(Function(n) n.Active And Not n.Hidden)

                                ' The trailing ";" in the prefix keeps category id 3 from matching
                                ' an entry for id 31.
                                If varCategories.Exists(Function(n) n.StartsWith(Category.CategoryId & ";")) Then
                                    ' The cell gets the Name of the category whose id equals the
                                    ' entry's second part, not the name of the column's own
                                    ' category. Example: Categories "3;7|5;9" puts the name of
                                    ' category 7 in CategoryId3 and the name of category 9 in
                                    ' CategoryId5. The lookup searches the whole CategoryList, and
                                    ' Find takes the first entry when a prefix repeats.
                                    vRow("CategoryId" & Category.CategoryId) = objCategory.CategoryList.Find(Function(x) x.CategoryId = varCategories.Find(Function(n As String) n.StartsWith(Category.CategoryId & ";")).Split(";")(1)).Name
                                Else
                                    ' A category missing from the packed string gives an empty
                                    ' string rather than DBNull.
                                    vRow("CategoryId" & Category.CategoryId) = ""
                                End If
                            Next

                            iStep = 80
                            ' Parsed the same way as the categories above. An empty Fielddata
                            ' value gives only empty field cells.
                            Dim varFieldIds As List(Of String) = objRow.Fielddata.Split("|").ToList()
                            For Each Field As Contactlist.Fields In objFields.FieldsList.FindAll(Function(n) n.Active And Not n.Hidden)

                                If varFieldIds.Exists(Function(n) n.StartsWith(Field.FieldId & ";")) Then
                                    ' The raw second part is stored. For example, "2;Hello" fills
                                    ' FieldId2 with "Hello". If a field id appears twice, the
                                    ' first entry wins.
                                    vRow("FieldId" & Field.FieldId) = varFieldIds.Find(Function(n) n.StartsWith(Field.FieldId & ";")).Split(";")(1)
                                Else
                                    vRow("FieldId" & Field.FieldId) = ""
                                End If
                            Next

                            iStep = 90
                            objData.Rows.Add(vRow)
                        Next

                        iStep = 100
                        ' The table is stored only after every row is added. An exception part-way
                        ' through leaves the empty table in place, so the next read builds it
                        ' again.
                        _ContactsTable = objData
                    End If

                    iStep = 200
                    Return _ContactsTable
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Contactlist.ContactsTable) [" & CStr(iStep) & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property
#End Region
#Region " Structure "
        ''' <summary>
        ''' Parsed form of one Categories entry: the category id and the selected value, which
        ''' ContactsTable looks up as another category's id.
        ''' </summary>
        <Serializable()> Public Structure UserCategories
            Private _CategoryId As Integer
            Public Property CategoryId() As Integer
                Get
                    Return _CategoryId
                End Get
                Set(ByVal value As Integer)
                    _CategoryId = value
                End Set
            End Property
            Private _Selection As Integer
            Public Property Selection() As Integer
                Get
                    Return _Selection
                End Get
                Set(ByVal value As Integer)
                    _Selection = value
                End Set
            End Property
        End Structure

        ''' <summary>
        ''' Parsed form of one Fielddata entry: the field id and its raw text value.
        ''' </summary>
        <Serializable()> Public Structure UserFields
            Private _FieldId As Integer
            Public Property FieldId() As Integer
                Get
                    Return _FieldId
                End Get
                Set(ByVal value As Integer)
                    _FieldId = value
                End Set
            End Property
            Private _Data As String
            Public Property Data() As String
                Get
                    Return _Data
                End Get
                Set(ByVal value As String)
                    _Data = value
                End Set
            End Property
        End Structure

        ''' <summary>
        ''' Parsed form of one Images entry. HasThumb and HasMobile come from its third and fourth
        ''' parts.
        ''' </summary>
        <Serializable()> Public Structure UserImages
            Private _ImageGuid As String
            Public Property ImageGuid() As String
                Get
                    Return _ImageGuid
                End Get
                Set(ByVal value As String)
                    _ImageGuid = value
                End Set
            End Property

            Private _HasThumb As Boolean
            Public Property HasThumb() As Boolean
                Get
                    Return _HasThumb
                End Get
                Set(ByVal value As Boolean)
                    _HasThumb = value
                End Set
            End Property

            Private _HasMobile As Boolean
            Public Property HasMobile() As Boolean
                Get
                    Return _HasMobile
                End Get
                Set(ByVal value As Boolean)
                    _HasMobile = value
                End Set
            End Property
        End Structure
#End Region

#Region " Subclass "

        ''' <summary>
        ''' One row of tbl_Contactlist_Category. CategoryList on any instance returns the same
        ''' cached list of all rows.
        ''' </summary>
        <Serializable()> Public Class Category
            Private tData As New QuasaDex.Provider.DataProvider

#Region " Properties "
            Private _CategoryId As Integer = 0
            Public Property CategoryId() As Integer
                Get
                    Return _CategoryId
                End Get
                Set(ByVal value As Integer)
                    _CategoryId = value
                End Set
            End Property

            ''' <summary>
            ''' Filled from the Parent column. In this code it affects only the query's ordering.
            ''' </summary>
            Private _Parent As Integer = 0
            Public Property Parent() As Integer
                Get
                    Return _Parent
                End Get
                Set(ByVal value As Integer)
                    _Parent = value
                End Set
            End Property

            Private _Name As String = ""
            Public Property Name() As String
                Get
                    Return _Name
                End Get
                Set(ByVal value As String)
                    _Name = value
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

            ''' <summary>
            ''' Hidden or inactive categories get no column in ContactsTable, but their names can
            ''' still appear as selected values in other columns.
            ''' </summary>
            Private _Hidden As Boolean = False
            Public Property Hidden() As Boolean
                Get
                    Return _Hidden
                End Get
                Set(ByVal value As Boolean)
                    _Hidden = value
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

#End Region

#Region " CustomProperties "
            ''' <summary>
            ''' Uses the same cache-or-load pattern as Contacts under its own key. It returns all
            ''' categories, including hidden and inactive ones, ordered by Parent, Sort, Name, id.
            ''' </summary>
            Public ReadOnly Property CategoryList As List(Of Contactlist.Category)
                Get
                    ' Stage numbers 1 to 4 match those in Contacts and appear in the wrapped error
                    ' message.
                    Dim iStep As Integer = 0

                    Try
                        If HttpContext.Current.Cache("DataTypes.SiteFunctions.Contactlist.Category") Is Nothing Then
                            iStep = 1
                            tData.SetConnection(QuasaDex.Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            iStep = 2
                            Dim objDataSet As New DataSet
                            Dim Sql As String = "SELECT id, Parent, Name, Sort, Hidden, Active FROM tbl_Contactlist_Category ORDER BY Parent, Sort, Name, id"
                            With New SqlClient.SqlDataAdapter(Sql, tData.objConn)
                                .Fill(objDataSet, "tblResult")
                                .Dispose()
                            End With
                            tData.objConn.Close()

                            iStep = 3
                            Dim objList As New List(Of Contactlist.Category)
                            For Each objRow As DataRow In objDataSet.Tables(0).Rows
                                Dim mItem As New Contactlist.Category
                                mItem.CategoryId = CInt(objRow("id"))
                                mItem.Parent = CInt(objRow("Parent"))
                                mItem.Name = CStr(objRow("Name"))
                                mItem.Sort = CInt(objRow("Sort"))
                                mItem.Hidden = CBool(objRow("Hidden"))
                                mItem.Active = CBool(objRow("Active"))

                                Call objList.Add(mItem)
                            Next

                            iStep = 4
                            ' Uses the same sliding expiry as the contacts list, but each cache
                            ' key expires on its own, so the lists can be reloaded at different
                            ' times.
                            Call HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Contactlist.Category", objList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                        End If
                        Return CType(HttpContext.Current.Cache("DataTypes.SiteFunctions.Contactlist.Category"), List(Of Contactlist.Category))
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Contactlist.Category.CategoryList) [" & CStr(iStep) & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property
#End Region

        End Class

        ''' <summary>
        ''' One row of tbl_Contactlist_Fields, loaded and cached the same way as Category.
        ''' </summary>
        <Serializable()> Public Class Fields
            Private tData As New QuasaDex.Provider.DataProvider

#Region " Properties "
            Private _FieldId As Integer = 0
            Public Property FieldId() As Integer
                Get
                    Return _FieldId
                End Get
                Set(ByVal value As Integer)
                    _FieldId = value
                End Set
            End Property

            Private _Name As String = ""
            Public Property Name() As String
                Get
                    Return _Name
                End Get
                Set(ByVal value As String)
                    _Name = value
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

            ''' <summary>
            ''' Hidden or inactive fields get no FieldId column in ContactsTable, even if contacts
            ''' hold values for them.
            ''' </summary>
            Private _Hidden As Boolean = False
            Public Property Hidden() As Boolean
                Get
                    Return _Hidden
                End Get
                Set(ByVal value As Boolean)
                    _Hidden = value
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

#End Region

#Region " CustomProperties "
            ''' <summary>
            ''' Cached under its own key. It returns all fields, including hidden and inactive ones,
            ''' ordered by Sort, Name, id, and that order sets the order of the FieldId columns in
            ''' ContactsTable.
            ''' </summary>
            Public ReadOnly Property FieldsList As List(Of Contactlist.Fields)
                Get
                    Dim iStep As Integer = 0

                    Try
                        If HttpContext.Current.Cache("DataTypes.SiteFunctions.Contactlist.Fields") Is Nothing Then
                            iStep = 1
                            tData.SetConnection(QuasaDex.Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            iStep = 2
                            Dim objDataSet As New DataSet
                            Dim Sql As String = "SELECT id, Name, Sort, Hidden, Active FROM tbl_Contactlist_Fields ORDER BY Sort, Name, id"
                            With New SqlClient.SqlDataAdapter(Sql, tData.objConn)
                                .Fill(objDataSet, "tblResult")
                                .Dispose()
                            End With
                            tData.objConn.Close()

                            iStep = 3
                            Dim objList As New List(Of Contactlist.Fields)
                            For Each objRow As DataRow In objDataSet.Tables(0).Rows
                                Dim mItem As New Contactlist.Fields
                                mItem.FieldId = CInt(objRow("id"))
                                mItem.Name = CStr(objRow("Name"))
                                mItem.Sort = CInt(objRow("Sort"))
                                ' CBool on a DBNull value throws, so Hidden and Active must be set
                                ' on every row.
                                mItem.Hidden = CBool(objRow("Hidden"))
                                mItem.Active = CBool(objRow("Active"))

                                Call objList.Add(mItem)
                            Next

                            iStep = 4
                            Call HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Contactlist.Fields", objList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                        End If
                        Return CType(HttpContext.Current.Cache("DataTypes.SiteFunctions.Contactlist.Fields"), List(Of Contactlist.Fields))
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Contactlist.Fields.FieldsList) [" & CStr(iStep) & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property
#End Region

        End Class

#End Region

        ''' <summary>
        ''' Every construction, including each row built by Contacts, first runs CheckCache on a new
        ''' Control object.
        ''' </summary>
        Sub New()
            Dim objCheck As New QuasaDex.Functions.Control
            Call objCheck.CheckCache()
        End Sub
    End Class
End Namespace
