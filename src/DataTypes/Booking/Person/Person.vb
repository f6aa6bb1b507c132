' Represents a bookable person with a category, semicolon-separated schema and service ids, a mail
' address and an active flag. PersonList loads all persons into a list kept in the ASP.NET cache
' under DataTypes.Booking.Person.Person: it reads the table only when that entry is empty and
' otherwise returns the cached list. Booking.PersonData resolves a booking's person through this
' list, and CategoryData resolves CategoryId against Category.CategoriesList on each read.
Imports System.Data.SqlClient
Imports QuasaDex.Provider
Imports QuasaDex.Functions
Imports QuasaDex.Functions.Control
Imports System.Web
Imports System.Web.Caching
Imports QuasaDex.Errors

Namespace DataTypes.Booking.Person
<Serializable> Public Class Person

#Region " Init "

    '----- Database provider -----
    Private tData As New DataProvider

    ''' <summary>
    ''' Runs CheckCache on every construction, including each row object that PersonList builds.
    ''' </summary>
    Public Sub New()
        Call New QuasaDex.Functions.Control().CheckCache()
    End Sub

#End Region

#Region " properties "

    Private _PersonId As Integer = 0
    Public Property PersonId() As Integer
        Get
            Return _PersonId
        End Get
        Set(ByVal Value As Integer)
            _PersonId = Value
        End Set
    End Property

    Private _CategoryId As Integer = 0
    Public Property CategoryId() As Integer
        Get
            Return _CategoryId
        End Get
        Set(ByVal Value As Integer)
            _CategoryId = Value
        End Set
    End Property
    Public ReadOnly Property CategoryData As Category
        Get
            With New Category
                ' Looks the category up on every read and returns Nothing when no category has
                ' this CategoryId.
                CategoryData = .CategoriesList.Find(Function(n) n.CategoryId = _CategoryId)
            End With
        End Get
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

    Private _SchemaId As String = ""
    Public Property SchemaId() As String
        Get
            Return _SchemaId
        End Get
        Set(ByVal Value As String)
            _SchemaId = Value
        End Set
    End Property
    Public ReadOnly Property SchemaList As List(Of String)
        Get
            ' "2;5" gives "2" and "5", but an empty SchemaId gives a single empty string, so
            ' callers that convert the entries must skip empty ones.
            Return _SchemaId.Split(";").ToList
        End Get
    End Property

    Private _ServiceId As String = ""
    Public Property ServiceId() As String
        Get
            Return _ServiceId
        End Get
        Set(ByVal Value As String)
            _ServiceId = Value
        End Set
    End Property
    Public ReadOnly Property ServiceList As List(Of String)
        Get
            ' Splits ServiceId the same way SchemaList splits SchemaId and builds a new list on
            ' every read.
            Return _ServiceId.Split(";").ToList
        End Get
    End Property

    Private _Mail As String = ""
    Public Property Mail() As String
        Get
            Return _Mail
        End Get
        Set(ByVal Value As String)
            _Mail = Value
        End Set
    End Property

    ''' <summary>
    ''' Persons are active by default; loaded rows overwrite this with the stored value.
    ''' </summary>
    Private _Active As Boolean = True
    Public Property Active() As Boolean
        Get
            Return _Active
        End Get
        Set(ByVal Value As Boolean)
            _Active = Value
        End Set
    End Property

#End Region

#Region " Functions & Subs "

    '----- This returns a list of all persons -----
    Public ReadOnly Property PersonList() As List(Of Person)
        Get
            Dim iStep As Integer = 0
            Try
                ' Reads the cache once into a typed local, so the check and the returned value
                ' refer to the same object.
                Dim tCached As List(Of Person) = CType(HttpContext.Current.Cache("DataTypes.Booking.Person.Person"), List(Of Person))
                If tCached Is Nothing Then
                    iStep = 1

                    tData.SetConnection(DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()

                    iStep = 2

                    Dim ds As New DataSet

                    ' Ordered by name, then id, so the cached list is alphabetical.
                    Dim strSQL As String = "SELECT id, CategoryId, Name, SchemaId, ServiceId, Mail, Active FROM tbl_Booking_Person ORDER BY Name, id"
                    Dim da As New SqlDataAdapter(strSQL, tData.objConn)
                    da.Fill(ds, "tblResult")

                    iStep = 3
                    Dim tList As New List(Of Person)

                    For Each row As DataRow In ds.Tables("tblResult").Rows
                        ' Inside the loop this local hides the tData provider field, which keeps
                        ' the connection closed in Finally.
                        Dim tData As New Person

                        ' Implicit conversions require every column to be non-null, or the load
                        ' fails at step 3.
                        tData.PersonId = row("id")
                        tData.CategoryId = row("CategoryId")
                        tData.Name = row("Name")
                        tData.SchemaId = row("SchemaId")
                        tData.ServiceId = row("ServiceId")
                        tData.Mail = row("Mail")
                        tData.Active = row("Active")

                        tList.Add(tData)
                    Next row

                    iStep = 4

                    ' Inserted with a sliding expiration of Control.CacheExpire, and the freshly
                    ' built list is returned directly.
                    HttpContext.Current.Cache.Insert("DataTypes.Booking.Person.Person", tList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                    tCached = tList
                End If
                PersonList = tCached
            Catch ex As Exception
                Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Person.Person.PersonList) [" & iStep & "] " & ex.Message, ex)
            Finally
                ' The connection is closed on success and on failure alike.
                tData.objConn.Close()
            End Try
        End Get
    End Property

#End Region

End Class
End Namespace
