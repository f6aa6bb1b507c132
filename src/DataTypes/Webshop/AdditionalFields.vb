' Loads the webshop's extra order fields and their selectable values from the customer database.
' Each set is kept as one list in the ASP.NET application cache, and the fields can be joined with
' a submitted value string. Fields reads the active field definitions, Values.ValuesList reads
' every value row, and FieldValues filters that shared value list down to one field's rows by
' FieldsId. AddtionalFieldsWithValues takes a string of "fieldId¤value" entries separated by "|"
' and pairs each entry with the field definition it names for one language. Both loaders read
' HttpContext.Current, so they only work inside a web request.
Imports QuasaDex.Functions
Imports QuasaDex.Provider
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Caching

Namespace DataTypes.Webshop
    ''' <summary>
    ''' One field definition. Any instance, whatever its own property values are, is also the way to
    ''' reach the cached list of all definitions through Fields.
    ''' </summary>
    <Serializable()> Public Class AdditionalFields

        ''' <summary>
        ''' Each instance owns its own provider, so each cache miss opens and closes a connection on
        ''' this object only.
        ''' </summary>
        Dim tData As New DataProvider

        ''' <summary>
        ''' Runs the cache check on every construction, including each row object that Fields builds
        ''' while loading.
        ''' </summary>
        Sub New()
            Dim tCtrl As New Functions.Control
            tCtrl.CheckCache()
        End Sub

#Region "Properties"

        Private _FieldsId As Integer = 0
        Public Property FieldsId() As Integer
            Get
                Return _FieldsId
            End Get
            Set(ByVal Value As Integer)
                _FieldsId = Value
            End Set
        End Property

        Private _Name As String = ""
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property

        ''' <summary>
        ''' Stored as Integer and converted to and from the form-field enum by the property, so the
        ''' raw database number is kept.
        ''' </summary>
        Private _FieldType As Integer = 0
        Public Property FieldType() As QuasaDex.DataTypes.SiteFunctions.Forms.Fields.tFieldType
            Get
                Return _FieldType
            End Get
            Set(ByVal Value As QuasaDex.DataTypes.SiteFunctions.Forms.Fields.tFieldType)
                _FieldType = Value
            End Set
        End Property

        ''' <summary>
        ''' The Width, Height, Sort and Language defaults only apply to instances built by hand;
        ''' every item loaded by Fields has them overwritten from its row.
        ''' </summary>
        Private _Width As Integer = 50
        Public Property Width() As Integer
            Get
                Return _Width
            End Get
            Set(ByVal Value As Integer)
                _Width = Value
            End Set
        End Property

        Private _Height As Integer = 100
        Public Property Height() As Integer
            Get
                Return _Height
            End Get
            Set(ByVal Value As Integer)
                _Height = Value
            End Set
        End Property

        Private _Mandatory As Boolean = False
        Public Property Mandatory() As Boolean
            Get
                Return _Mandatory
            End Get
            Set(ByVal Value As Boolean)
                _Mandatory = Value
            End Set
        End Property

        Private _Sort As Integer = 1
        Public Property Sort() As Integer
            Get
                Return _Sort
            End Get
            Set(ByVal Value As Integer)
                _Sort = Value
            End Set
        End Property

        Private _Language As Integer = 1
        Public Property Language() As Integer
            Get
                Return _Language
            End Get
            Set(ByVal Value As Integer)
                _Language = Value
            End Set
        End Property

        Private _JavascriptEvent As String = ""
        Public Property JavascriptEvent() As String
            Get
                Return _JavascriptEvent
            End Get
            Set(ByVal Value As String)
                _JavascriptEvent = Value
            End Set
        End Property

        Private _Active As Boolean = True
        Public Property Active() As Boolean
            Get
                Return _Active
            End Get
            Set(ByVal Value As Boolean)
                _Active = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the shared cached list rather than anything tied to this instance, so callers
        ''' receive the same list object that later readers get, and changes made to it are visible
        ''' to them.
        ''' </summary>
        Public ReadOnly Property Fields As List(Of DataTypes.Webshop.AdditionalFields)
            Get
                Try
                    ' Casting a missing or expired entry yields Nothing, which falls through to
                    ' the database load below.
                    Dim myCached As List(Of DataTypes.Webshop.AdditionalFields) = CType(HttpContext.Current.Cache("DataTypes.Webshop.AdditionalFields"), List(Of DataTypes.Webshop.AdditionalFields))
                    If myCached Is Nothing Then
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()
                        ' Only active rows are read, so Active is always True on loaded items. The
                        ' order Language, Sort, id is kept by any FindAll over the result.
                        Dim strSQL As String = "SELECT id, Name, FieldType, Width, Height, Mandatory, Sort, Language, JavascriptEvent, Active FROM tbl_Webshop_AdditionalFields WHERE (Active = 1) ORDER BY Language, Sort, id"
                        Dim adpt As New SqlDataAdapter(strSQL, tData.objConn)
                        Dim myData As New DataSet
                        adpt.Fill(myData, "tblResult")
                        adpt.Dispose()
                        tData.objConn.Close()

                        Dim myList As New List(Of DataTypes.Webshop.AdditionalFields)
                        ' A NULL in any of these columns makes CInt, CStr or CBool throw. That
                        ' aborts the whole load, and the failure is reported through the wrapping
                        ' exception below.
                        For Each dRow As DataRow In myData.Tables(0).Rows
                            Dim mItem As New DataTypes.Webshop.AdditionalFields
                            mItem.FieldsId = CInt(dRow.Item("id"))
                            mItem.Name = CStr(dRow.Item("Name"))
                            mItem.FieldType = CInt(dRow.Item("FieldType"))
                            mItem.Width = CInt(dRow.Item("Width"))
                            mItem.Height = CInt(dRow.Item("Height"))
                            mItem.Mandatory = CBool(dRow.Item("Mandatory"))
                            mItem.Sort = CInt(dRow.Item("Sort"))
                            mItem.Language = CInt(dRow.Item("Language"))
                            mItem.JavascriptEvent = CStr(dRow.Item("JavascriptEvent"))
                            mItem.Active = CBool(dRow.Item("Active"))

                            myList.Add(mItem)
                        Next

                        ' Uses a sliding expiration of Functions.Control.CacheExpire with no
                        ' absolute limit, so the list stays cached as long as it is read within
                        ' that window.
                        HttpContext.Current.Cache.Insert("DataTypes.Webshop.AdditionalFields", myList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        myCached = myList
                    End If

                    Return myCached
                Catch ex As Exception
                    ' Connection errors, SQL errors, conversion failures and a missing HttpContext
                    ' all surface here, with the original exception kept as InnerException.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.AdditionalFields.Fields) " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Memoised per instance: after the first read, changing FieldsId does not refresh this
        ''' list, and the list is serialized together with the object.
        ''' </summary>
        Private _FieldValues As List(Of DataTypes.Webshop.AdditionalFields.Values) = Nothing
        Public ReadOnly Property FieldValues As List(Of DataTypes.Webshop.AdditionalFields.Values)
            Get
                If _FieldValues Is Nothing Then
                    Dim cValues As New DataTypes.Webshop.AdditionalFields.Values()
                    ' Pulls the full cached value list and keeps the rows whose FieldId matches; a
                    ' field without values yields an empty list, not Nothing. Because ValuesList
                    ' is ordered by FieldId, Sort, Text, the result is ordered by Sort and then
                    ' Text.
                    _FieldValues = cValues.ValuesList.FindAll(Function(n) n.FieldId = _FieldsId)
                End If

                Return _FieldValues
            End Get
        End Property

#End Region

        ''' <summary>
        ''' One selectable value, linked to its field through FieldId. Like the outer class, any
        ''' instance also gives access to the cached list of all values.
        ''' </summary>
        <Serializable()> Public Class Values

            ''' <summary>
            ''' A separate provider from the outer class's, used only when ValuesList misses the
            ''' cache.
            ''' </summary>
            Dim tData As New DataProvider

            Sub New()


            End Sub

#Region "Properties"

            Private _ValueId As Integer = 0
            Public Property ValueId() As Integer
                Get
                    Return _ValueId
                End Get
                Set(ByVal Value As Integer)
                    _ValueId = Value
                End Set
            End Property

            Private _FieldId As Integer = 0
            Public Property FieldId() As Integer
                Get
                    Return _FieldId
                End Get
                Set(ByVal Value As Integer)
                    _FieldId = Value
                End Set
            End Property

            Private _Text As String = ""
            Public Property Text() As String
                Get
                    Return _Text
                End Get
                Set(ByVal Value As String)
                    _Text = Value
                End Set
            End Property

            Private _ReturnValue As String = ""
            Public Property ReturnValue() As String
                Get
                    Return _ReturnValue
                End Get
                Set(ByVal Value As String)
                    _ReturnValue = Value
                End Set
            End Property

            Private _Sort As Integer = 1
            Public Property Sort() As Integer
                Get
                    Return _Sort
                End Get
                Set(ByVal Value As Integer)
                    _Sort = Value
                End Set
            End Property

            ''' <summary>
            ''' Unlike Fields, this loads every value row without an active filter and caches the
            ''' result under its own key.
            ''' </summary>
            Public ReadOnly Property ValuesList As List(Of DataTypes.Webshop.AdditionalFields.Values)
                Get
                    ' Progress marker put into the error message: 0 is the cache read, 1
                    ' connection setup and open, 2 query and fill, 3 row mapping and 4 the cache
                    ' insert, so the bracketed number tells which stage failed.
                    Dim iValuesList As Integer = 0

                    Try
                        Dim myCached As List(Of DataTypes.Webshop.AdditionalFields.Values) = CType(HttpContext.Current.Cache("DataTypes.Webshop.AdditionalFields.Values"), List(Of DataTypes.Webshop.AdditionalFields.Values))
                        If myCached Is Nothing Then
                            iValuesList = 1
                            tData.SetConnection(DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()
                            iValuesList = 2

                            Dim strSQL As String = "SELECT id, FieldId, Text, ReturnValue, Sort FROM tbl_Webshop_AdditionalFields_Values ORDER BY FieldId, Sort, Text"
                            Dim adpt As New SqlDataAdapter(strSQL, tData.objConn)
                            Dim myData As New DataSet
                            adpt.Fill(myData, "tblResult")
                            adpt.Dispose()
                            tData.objConn.Close()

                            iValuesList = 3
                            Dim myList As New List(Of DataTypes.Webshop.AdditionalFields.Values)
                            For Each dRow As DataRow In myData.Tables(0).Rows
                                Dim mItem As New DataTypes.Webshop.AdditionalFields.Values
                                mItem.ValueId = CInt(dRow.Item("id"))
                                mItem.FieldId = CInt(dRow.Item("FieldId"))
                                ' CStr throws on a NULL Text or ReturnValue, which fails the whole
                                ' load with marker 3.
                                mItem.Text = CStr(dRow.Item("Text"))
                                mItem.ReturnValue = CStr(dRow.Item("ReturnValue"))
                                mItem.Sort = CInt(dRow.Item("Sort"))

                                myList.Add(mItem)
                            Next
                            iValuesList = 4
                            HttpContext.Current.Cache.Insert("DataTypes.Webshop.AdditionalFields.Values", myList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            myCached = myList
                        End If

                        Return myCached
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.AdditionalFields.Values.ValuesList) [" & iValuesList & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

#End Region

        End Class

        ''' <summary>
        ''' Pairs one submitted value with the field definition it belongs to, carrying that field's
        ''' id, name and type for a given language.
        ''' </summary>
        <Serializable()> Public Class AddtionalFieldsWithValues

            Private _LanguageId As Integer = 1
            ''' <summary>
            ''' Exposed as String over an Integer field. Reads turn the number into text and writes
            ''' convert text back, so assigning non-numeric text throws InvalidCastException.
            ''' </summary>
            Public Property LanguageId As String
                Get
                    Return _LanguageId
                End Get
                Set(value As String)

                    _LanguageId = value
                End Set
            End Property

            Private _FieldsId As Integer
            Public Property FieldsId As Integer
                Get
                    Return _FieldsId
                End Get
                Set(value As Integer)
                    _FieldsId = value
                End Set
            End Property

            Private _Headline As String = ""
            Public Property Headline As String
                Get
                    Return _Headline
                End Get
                Set(value As String)
                    _Headline = value

                End Set
            End Property

            Private _Type As Integer = 0
            Public Property Type As QuasaDex.DataTypes.SiteFunctions.Forms.Fields.tFieldType
                Get
                    Return _Type
                End Get
                Set(value As QuasaDex.DataTypes.SiteFunctions.Forms.Fields.tFieldType)
                    _Type = value
                End Set
            End Property

            Private _OrderValue As String = ""
            Public Property OrderValue As String
                Get
                    Select Case Type
                    End Select

                    Return _OrderValue
                End Get
                Set(value As String)
                    _OrderValue = value
                End Set
            End Property


            ''' <summary>
            ''' Default property, so an instance can be indexed directly with the submitted string;
            ''' set LanguageId first, because only fields of that language are considered. Example:
            ''' with LanguageId 1, active language-1 fields 3, 5 and 7, and Values "7¤Large|3¤Red",
            ''' the result holds field 3 with OrderValue "Red" and then field 7 with "Large". Field
            ''' 5 is left out, and entries for unknown, inactive or other-language fields are
            ''' ignored.
            ''' </summary>
            Default Public ReadOnly Property ValuesList(Values As String) As List(Of DataTypes.Webshop.AdditionalFields.AddtionalFieldsWithValues)
                Get
                    Dim iStep As Integer = 0
                    Try
                        iStep = 10
                        Dim mList = New List(Of DataTypes.Webshop.AdditionalFields.AddtionalFieldsWithValues)
                        ' Iterates the cached field list, so the output order is Sort then id
                        ' within the language, not the order of the entries in Values. If the
                        ' language has no fields, Values is never read and an empty list comes
                        ' back.
                        For Each af As DataTypes.Webshop.AdditionalFields In New DataTypes.Webshop.AdditionalFields().Fields.FindAll(Function(n) n.Language = _LanguageId)
                            iStep = 20
                            ' Turning the id into text lets it serve as a prefix; the trailing "¤"
                            ' keeps id 3 from matching an entry for id 31.
                            Dim nFieldsId As String = af.FieldsId

                            iStep = 30
                            ' Checked before building the item, so fields absent from Values
                            ' produce nothing. A Nothing Values string throws here and is wrapped
                            ' below.
                            If Values.Split("|").ToList.Exists(Function(n) n.StartsWith(nFieldsId & "¤")) Then
                                iStep = 40


                                Dim cAdd As New DataTypes.Webshop.AdditionalFields.AddtionalFieldsWithValues
                                iStep = 50
                                ' Each result carries the caller's language, passed through the
                                ' String property and back to Integer.
                                cAdd.LanguageId = _LanguageId
                                cAdd.FieldsId = af.FieldsId
                                cAdd.Headline = af.Name
                                cAdd.Type = af.FieldType
                                iStep = 60
                                ' Find returns the first entry with this prefix, so a duplicated
                                ' field id keeps only its first value. The prefix is then stripped
                                ' to leave the bare value.
                                cAdd.OrderValue = Values.Split("|").ToList.Find(Function(n) n.StartsWith(nFieldsId & "¤")).Replace(nFieldsId & "¤", "")

                                iStep = 70
                                mList.Add(cAdd)
                                iStep = 80
                            End If
                            iStep = 90

                        Next
                        iStep = 100
                        Return mList

                    Catch ex As Exception
                        ' iStep shows how far the build got: 10 means loading Fields failed, and
                        ' 30 means splitting or matching Values failed.
                        Throw New Exception("Unable to create list (DataTypes.Webshop.AdditionalFields.AddtionalFieldsWithValues.ValuesList) [" & iStep & "] " & ex.Message, ex)

                    End Try


                End Get
            End Property


        End Class

    End Class

End Namespace
