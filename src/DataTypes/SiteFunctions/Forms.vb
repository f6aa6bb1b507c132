' Reads site form definitions, their fields and the selectable values of each field from the
' customer database, and writes records of sent form mails through a stored procedure. Forms,
' Fields and Values each load their whole table into one list on first use and keep it in the
' ASP.NET cache under a fixed key, so later reads in any request reuse it until the sliding
' expiration passes. Forms.FormFields filters the shared field list by form id, and
' Fields.FieldValues filters the shared value list by field id. Saved only writes and never reads
' back.
Imports QuasaDex.SiteConfiguration
Imports QuasaDex.Provider
Imports System.IO
Imports System.Data.SqlClient
Imports System.Web
Imports Functions3DG


Namespace DataTypes.SiteFunctions
    <Serializable()> _
    Public Class Forms
        ''' <summary>
        ''' Each instance sets up its own DataProvider connection when one of its list properties
        ''' misses the cache; the connection is opened and closed inside that property.
        ''' </summary>
        Private tData As DataProvider = New DataProvider()

        'Enumn for SenderCopy
        Public Enum tSenderCopy
            ''' <summary>
            ''' These numbers are what the SenderCopy column holds; the loader copies the raw
            ''' integer, so a stored value outside 0 to 2 is kept as is.
            ''' </summary>
            No = 0
            Yes = 1
            UserChoice = 2
        End Enum

        'Private variables
        Private _FormsId As Integer
        Private _Name As String = ""
        Private _RecipientMail As String = ""
        Private _RecipientMailField As Integer = 0
        ''' <summary>
        ''' Kept as Integer behind the enum-typed SenderCopy property, with implicit conversion both
        ''' ways, so no range check happens on set or get.
        ''' </summary>
        Private _SenderCopy As Integer = 0
        Private _SenderMailField As Integer = 0
        Private _Javascript As String = ""
        Private _SaveResult As Boolean = False
        Private _UseSenderMail As Boolean = False

        'Constructor
        Sub New()
            ' Runs on every construction, including each row object the loaders build, so a cache
            ' miss over N rows makes N calls on top of the one for the instance being read.
            Dim tControl As New Functions.Control
            tControl.CheckCache()
        End Sub

        'Properties
        Property FormsId As Integer
            Get
                Return _FormsId
            End Get
            Set
                _FormsId = Value
            End Set
        End Property

        Property Name As String
            Get
                Return _Name
            End Get
            Set
                _Name = Value
            End Set
        End Property

        Property RecipientMail As String
            Get
                Return _RecipientMail
            End Get
            Set
                _RecipientMail = Value
            End Set
        End Property

        Property RecipientMailField As Integer
            Get
                Return _RecipientMailField
            End Get
            Set
                _RecipientMailField = Value
            End Set
        End Property

        Property SenderCopy As tSenderCopy
            Get
                Return _SenderCopy
            End Get
            Set
                _SenderCopy = Value
            End Set
        End Property

        Property SenderMailField As Integer
            Get
                Return _SenderMailField
            End Get
            Set
                _SenderMailField = Value
            End Set
        End Property

        Property Javascript As String
            Get
                Return _Javascript
            End Get
            Set
                _Javascript = Value
            End Set
        End Property

        Property SaveResult As Boolean
            Get
                Return _SaveResult
            End Get
            Set
                _SaveResult = Value
            End Set
        End Property

        Property UseSenderMail As Boolean
            Get
                Return _UseSenderMail
            End Get
            Set
                _UseSenderMail = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns every form ordered by id, from the cache when present, otherwise from tbl_Forms;
        ''' it never filters, so any instance gives the same list.
        ''' </summary>
        Public ReadOnly Property FormsList() As List(Of Forms)
            Get
                ' Stage marker copied into the error message: 0 cache access, 1 connecting, 2
                ' query, 3 row mapping, 4 cache insert, so a failure can be placed without a stack
                ' trace.
                Dim strError As Integer = 0
                Try
                    ' HttpContext.Current is Nothing outside a web request, so reading this
                    ' property there throws and is reported as stage 0.
                    Dim tCached As List(Of Forms) = CType(HttpContext.Current.Cache("DataTypes.SiteFunctions.Forms"), List(Of Forms))
                    If tCached Is Nothing Then

                            strError = 1
                            tData.SetConnection(DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            strError = 2
                            Dim strSQL As String = "SELECT id, Name, RecipientMail, RecipientMailField, SenderCopy, SenderMailField, Javascript, SaveResult, UseSenderMail " & _
                                                   "FROM tbl_Forms ORDER BY id"
                            ' The adapter runs the fixed SELECT on the already opened connection;
                            ' no parameters are involved because the whole table is read.
                            Dim objAdapter As New SqlDataAdapter(strSQL, tData.objConn)
                            Dim ds As New DataSet
                            objAdapter.Fill(ds, "tblResult")
                            objAdapter.Dispose()
                            ' Closed as soon as the data is in the DataSet; the Finally block
                            ' closes again, which SqlConnection allows on an already closed
                            ' connection.
                            tData.objConn.Close()

                            strError = 3
                            Dim _list As New List(Of Forms)

                            For Each dsRow As DataRow In ds.Tables(0).Rows
                                Dim tCategory As New Forms
                                ' Each column goes through implicit conversion, so a NULL in any
                                ' column (DBNull) throws here and the whole load fails as stage 3
                                ' with nothing cached.
                                tCategory.FormsId = dsRow.Item("id")
                                tCategory.Name = dsRow.Item("Name")
                                tCategory.RecipientMail = dsRow.Item("RecipientMail")
                                tCategory.RecipientMailField = dsRow.Item("RecipientMailField")
                                tCategory.SenderCopy = dsRow.Item("SenderCopy")
                                tCategory.SenderMailField = dsRow.Item("SenderMailField")
                                tCategory.Javascript = dsRow.Item("Javascript")
                                tCategory.SaveResult = dsRow.Item("SaveResult")
                                tCategory.UseSenderMail = dsRow.Item("UseSenderMail")
                                _list.Add(tCategory)
                            Next

                            strError = 4
                            ' No absolute expiry plus a sliding window of
                            ' Functions.Control.CacheExpire keeps the list alive while it is read
                            ' at least once per window, so database edits show only after it
                            ' lapses or is removed.
                            HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Forms", _list, Nothing, Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            tCached = _list

                    End If
                    ' The cached list itself is returned, not a copy, so a caller that adds,
                    ' removes or changes items alters what every later request sees.
                    Return tCached
                Catch ex As Exception
                    Throw (New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Forms.FormsList) [" & strError & "] " & ex.Message, ex))
                Finally
                    ' Runs on success, on cache hits and on failure alike.
                    tData.objConn.Close()
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Filters the shared field list by this form's id, keeping its FormsId, Sort, Name order;
        ''' fields (1,1,A), (3,1,Z), (3,2,B) give form 3 the list Z then B.
        ''' </summary>
        Public ReadOnly Property FormFields() As List(Of DataTypes.SiteFunctions.Forms.Fields)
            Get
                ' A throwaway Fields instance is built only to reach FieldsList, which all
                ' instances share through the cache; FindAll returns a new list, so callers can
                ' reorder it without touching the cache.
                Dim tList As New Fields
                Return tList.FieldsList.FindAll(
                    Function(n As Fields)
                        Return n.FormsId = _FormsId
                    End Function)
            End Get
        End Property
        <Serializable()> _
        Public Class Fields
            Private tData As DataProvider = New DataProvider()
            ''' <summary>
            ''' Members are matched by the number stored in the FieldType column, not by declaration
            ''' order; Subject is 8 though listed after DivText, and 9 is not declared.
            ''' </summary>
            Public Enum tFieldType
                Hidden = 0
                TextboxSingleline = 1
                TextboxMultiline = 2
                Options = 3
                Checkbox = 4
                Dropdown = 5
                File = 6
                DatePicker = 7
                DivText = 10
                Subject = 8
            End Enum
            Private _FieldsId As Integer = 0
            Private _FormsId As Integer = 0
            Private _Name As String = ""
            Private _FieldType As Integer = 0
            ''' <summary>
            ''' Unlike the other members this is an auto-property, filled from the last column of
            ''' the field query.
            ''' </summary>
            Property Placeholder As String = ""
            ''' <summary>
            ''' These defaults only apply to objects built in code; the loader overwrites Width,
            ''' Height, Sort and the other columns for every row read.
            ''' </summary>
            Private _Width As Integer = 50
            Private _Height As Integer = 100
            Private _Mandatory As Boolean = False
            Private _Sort As Integer = 1
            Private _MaxLength As Integer = 0
            Private _JavascriptEvent As String = ""
            'Constructor
            Sub New()
                Dim tControl As New Functions.Control
                tControl.CheckCache()
            End Sub
            Property FieldsId As Integer
                Get
                    Return _FieldsId
                End Get
                Set
                    _FieldsId = Value
                End Set
            End Property
            Property FormsId As Integer
                Get
                    Return _FormsId
                End Get
                Set
                    _FormsId = Value
                End Set
            End Property
            Property Name As String
                Get
                    Return _Name
                End Get
                Set
                    _Name = Value
                End Set
            End Property
            Property FieldType As tFieldType
                Get
                    Return _FieldType
                End Get
                Set
                    _FieldType = Value
                End Set
            End Property

            Property Width As Integer
                Get
                    Return _Width
                End Get
                Set
                    _Width = Value
                End Set
            End Property
            Property Height As Integer
                Get
                    Return _Height
                End Get
                Set
                    _Height = Value
                End Set
            End Property
            Property Mandatory As Boolean
                Get
                    Return _Mandatory
                End Get
                Set
                    _Mandatory = Value
                End Set
            End Property
            Property Sort As Integer
                Get
                    Return _Sort
                End Get
                Set
                    _Sort = Value
                End Set
            End Property
            Property MaxLength As Integer
                Get
                    Return _MaxLength
                End Get
                Set
                    _MaxLength = Value
                End Set
            End Property
            Property JavascriptEvent As String
                Get
                    Return _JavascriptEvent
                End Get
                Set
                    _JavascriptEvent = Value
                End Set
            End Property
            ''' <summary>
            ''' Same load-and-cache pattern as Forms.FormsList, but over tbl_Forms_Fields under its
            ''' own cache key, so it can be fresh while the form list is stale or the other way
            ''' round.
            ''' </summary>
            Public ReadOnly Property FieldsList() As List(Of DataTypes.SiteFunctions.Forms.Fields)
                Get
                    Dim strError As Integer = 0
                    Try
                        Dim tCached As List(Of Fields) = CType(HttpContext.Current.Cache("DataTypes.SiteFunctions.Forms.Fields"), List(Of Fields))
                        If tCached Is Nothing Then

                                strError = 1
                                tData.SetConnection(DataProvider.ConnectionType.Customer)
                                tData.objConn.Open()

                                strError = 2
                                ' Ordering by FormsId first groups each form's fields together,
                                ' then Sort and Name give the display order that FormFields keeps
                                ' after filtering.
                                Dim strSQL As String = "SELECT id, FormsId, Name, FieldType, Width, Height, Mandatory, Sort, JavascriptEvent, MaxLength, Placeholder " & _
                                                       "FROM tbl_Forms_Fields ORDER BY FormsId, Sort, Name"
                                Dim objAdapter As New SqlDataAdapter(strSQL, tData.objConn)
                                Dim ds As New DataSet
                                objAdapter.Fill(ds, "tblResult")
                                objAdapter.Dispose()
                                tData.objConn.Close()

                                strError = 3
                                Dim _list As New List(Of Fields)
                                For Each dsRow As DataRow In ds.Tables(0).Rows
                                    Dim tCategory As New Fields
                                    tCategory.FieldsId = dsRow.Item("id")
                                    tCategory.FormsId = dsRow.Item("FormsId")
                                    tCategory.Name = dsRow.Item("Name")
                                    ' The stored integer becomes a tFieldType member through
                                    ' implicit conversion; an undeclared number such as 9 is kept
                                    ' without error.
                                    tCategory.FieldType = dsRow.Item("FieldType")
                                    tCategory.Width = dsRow.Item("Width")
                                    tCategory.Height = dsRow.Item("Height")
                                    tCategory.Mandatory = dsRow.Item("Mandatory")
                                    tCategory.Sort = dsRow.Item("Sort")
                                    tCategory.JavascriptEvent = dsRow.Item("JavascriptEvent")
                                    tCategory.MaxLength = dsRow.Item("MaxLength")
                                    tCategory.Placeholder = dsRow.Item("Placeholder")
                                    _list.Add(tCategory)
                                Next

                                strError = 4
                                ' The key must differ from the Forms and Values keys, since a
                                ' shared key would make the CType in another list property read
                                ' the wrong list type and throw.
                                HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Forms.Fields", _list, Nothing, Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                                tCached = _list

                        End If
                        Return tCached
                    Catch ex As Exception
                        Throw (New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Forms.Fields.FieldsList) [" & strError & "] " & ex.Message, ex))
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property
            ''' <summary>
            ''' Returns the selectable values belonging to this field, in the Sort then Text order
            ''' of ValuesList, by filtering the shared cached list on FieldId.
            ''' </summary>
            Public ReadOnly Property FieldValues() As List(Of DataTypes.SiteFunctions.Forms.Values)
                Get
                    Dim tList As New Values
                    Return tList.ValuesList.FindAll(
                        Function(n As Values)
                            ' Matches against this field's id, so on an object not loaded from the
                            ' database (FieldsId still 0) it returns values whose FieldId is 0, if
                            ' any.
                            Return n.FieldId = _FieldsId
                        End Function)
                End Get
            End Property
        End Class

        <Serializable()> _
        Public Class Values
            ''' <summary>
            ''' Used only when ValuesList misses the cache and has to read tbl_Forms_fields_Values.
            ''' </summary>
            Private tData As DataProvider = New DataProvider()

            Private _ValueId As Integer = 0
            Private _FieldId As Integer = 0
            Private _Text As String = ""
            Private _ReturnValue As String = ""
            Private _Sort As Integer = 1
            'Constructor
            Sub New()
                ' Called for every value row built during a load as well, as with Forms and
                ' Fields.
                Dim tControl As New Functions.Control
                tControl.CheckCache()
            End Sub
            Property ValueId As Integer
                Get
                    Return _ValueId
                End Get
                Set
                    _ValueId = Value
                End Set
            End Property
            Property FieldId As Integer
                Get
                    Return _FieldId
                End Get
                Set
                    _FieldId = Value
                End Set
            End Property
            Property Text As String
                Get
                    Return _Text
                End Get
                Set
                    _Text = Value
                End Set
            End Property
            Property ReturnValue As String
                Get
                    Return _ReturnValue
                End Get
                Set
                    _ReturnValue = Value
                End Set
            End Property
            Property Sort As Integer
                Get
                    Return _Sort
                End Get
                Set
                    _Sort = Value
                End Set
            End Property
            ''' <summary>
            ''' Loads every option value of every field once and caches it; filtering per field
            ''' happens in Fields.FieldValues, not here.
            ''' </summary>
            Public ReadOnly Property ValuesList() As List(Of DataTypes.SiteFunctions.Forms.Values)
                Get
                    Dim strError As Integer = 0
                    Try
                        Dim tCached As List(Of Values) = CType(HttpContext.Current.Cache("DataTypes.SiteFunctions.Forms.Values"), List(Of Values))
                        If tCached Is Nothing Then

                                strError = 1
                                tData.SetConnection(DataProvider.ConnectionType.Customer)
                                tData.objConn.Open()

                                strError = 2
                                ' FieldId first keeps each field's options together; within one
                                ' field Sort decides order and Text breaks ties, e.g. two options
                                ' with Sort 1 appear alphabetically.
                                Dim strSQL As String = "SELECT id, FieldId, Text, ReturnValue, Sort " & _
                                                       "FROM tbl_Forms_fields_Values ORDER BY FieldId, Sort, Text"
                                Dim objAdapter As New SqlDataAdapter(strSQL, tData.objConn)
                                Dim ds As New DataSet
                                objAdapter.Fill(ds, "tblResult")
                                objAdapter.Dispose()
                                tData.objConn.Close()

                                strError = 3
                                Dim _list As New List(Of Values)
                                For Each dsRow As DataRow In ds.Tables(0).Rows
                                    Dim tCategory As New Values
                                    tCategory.ValueId = dsRow.Item("id")
                                    tCategory.FieldId = dsRow.Item("FieldId")
                                    tCategory.Text = dsRow.Item("Text")
                                    tCategory.ReturnValue = dsRow.Item("ReturnValue")
                                    tCategory.Sort = dsRow.Item("Sort")
                                    _list.Add(tCategory)
                                Next

                                strError = 4
                                ' Same sliding expiration as the other two lists, but each key
                                ' expires on its own schedule.
                                HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Forms.Values", _list, Nothing, Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                                tCached = _list

                        End If
                        Return tCached
                    Catch ex As Exception
                        Throw (New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Forms.Values.ValuesList) [" & strError & "] " & ex.Message, ex))
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property
        End Class
        ''' <summary>
        ''' Holds one record of a sent form mail; it has no constructor calling CheckCache and no
        ''' list loader, only Save.
        ''' </summary>
        <Serializable()> _
        Public Class Saved
            Private tData As DataProvider = New DataProvider()

            Private _SavedId As Integer = 0
            ''' <summary>
            ''' Save passes only id, MailTo, FormName and MailContent to the procedure, so DateSent
            ''' is not sent by this class.
            ''' </summary>
            Private _DateSent As Date
            Private _MailTo As String = ""
            Private _FormName As String = ""
            Private _MailContent As String = ""

            Property SavedId As Integer
                Get
                    Return _SavedId
                End Get
                Set
                    _SavedId = Value
                End Set
            End Property
            Property DateSent As DateTime
                Get
                    Return _DateSent
                End Get
                Set
                    _DateSent = Value
                End Set
            End Property
            Property MailTo As String
                Get
                    Return _MailTo
                End Get
                Set
                    _MailTo = Value
                End Set
            End Property
            Property FormName As String
                Get
                    Return _FormName
                End Get
                Set
                    _FormName = Value
                End Set
            End Property
            Property MailContent As String
                Get
                    Return _MailContent
                End Get
                Set
                    _MailContent = Value
                End Set
            End Property

            ''' <summary>
            ''' Opens a connection, calls spForms_Saved_Save with the current property values, and
            ''' closes the connection; any failure is rethrown with the stage number and the
            ''' original exception as inner exception.
            ''' </summary>
            Public Sub Save()
                Dim strError As Integer = 0
                Try
                    strError = 1
                    Dim cmd As New SqlCommand
                    tData.SetConnection(DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()

                    strError = 2
                    cmd.Connection = tData.objConn
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "spForms_Saved_Save"

                    strError = 3
                    ' Values go in as typed parameters, so their content is bound, not spliced
                    ' into SQL text; what the procedure does with id 0 is up to the procedure.
                    cmd.Parameters.Add("@iId", SqlDbType.Int).Value = _SavedId
                    ' MailTo and FormName pass through Security.SafeHTML with both flags False,
                    ' while MailContent on the next lines uses both flags True and is sent as
                    ' NText for long content.
                    cmd.Parameters.Add("@MailTo", SqlDbType.NVarChar).Value = Security.SafeHTML(_MailTo, False, False)
                    cmd.Parameters.Add("@FormName", SqlDbType.NVarChar).Value = Security.SafeHTML(_FormName, False, False)
                    cmd.Parameters.Add("@MailContent", SqlDbType.NText).Value = Security.SafeHTML(_MailContent, True, True)

                    strError = 4
                    ' The procedure's RETURN integer lands in this parameter after
                    ' ExecuteNonQuery.
                    cmd.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
                    strError = 5
                    cmd.ExecuteNonQuery()
                    tData.objConn.Close()

                    ' Reached only after the call and the close succeeded; a failure while closing
                    ' is therefore reported as stage 5.
                    strError = 6
                Catch ex As Exception
                    Throw (New Exception("Unable to save data to database (DataTypes.SiteFunctions.Forms.Saved.Save) [" & strError & "] " & ex.Message, ex))
                Finally
                    ' Closes again whether Save succeeded or threw, so a failure between Open and
                    ' ExecuteNonQuery does not leave the connection open.
                    tData.objConn.Close()
                End Try
            End Sub
        End Class
    End Class
End Namespace
