' Loads newsletter records, a single settings row, categories and subscriber addresses from the
' customer database, and saves or removes addresses through one stored procedure. The list
' properties and Settings.Fill share one pattern: read a fixed HttpContext cache key, and on a
' miss open the provider's connection, fill a DataSet from a fixed query, map each row onto new
' objects and insert the result into the cache with a sliding expiry. Address.AddressList instead
' keeps its rows in a field of its own object. Each data method records a step number so its
' wrapped exception shows which phase failed, and a Finally block closes the connection.
Imports System.Web
Imports Functions3DG

Namespace DataTypes.SiteFunctions

  ''' <summary>
  ''' One newsletter row; an instance is also the way to reach the shared cached list of every
  ''' newsletter through NewsletterList.
  ''' </summary>
  <Serializable()> _
  Public Class Newsletter
    ''' <summary>
    ''' Each instance owns its own provider; data methods set the connection type on it before
    ''' opening objConn, and close objConn in Finally.
    ''' </summary>
    Dim tData As New Provider.DataProvider
    Private _NewsletterId As Integer
    Private _LetterGUID As String = ""
    Private _DateSaved As Date
    Private _DateSent As Date
    Private _LanguageId As Integer
    Private _Title As String
    Private _Lettertext As String
    Private _Hide As Boolean

    Public Sub New()
      ' Runs on every construction, including the one made for each row inside NewsletterList, so
      ' loading N rows calls CheckCache N more times.
      Dim cControl As New QuasaDex.Functions.Control
      cControl.CheckCache()
    End Sub


    Public Property NewsletterId() As Integer
      Get
        Return _NewsletterId
      End Get
      Set(ByVal value As Integer)
        _NewsletterId = value
      End Set
    End Property

    Public Property LetterGUID() As String
      Get
        Return _LetterGUID
      End Get
      Set(ByVal value As String)
        _LetterGUID = value
      End Set
    End Property

    Public Property DateSaved() As Date
      Get
        Return _DateSaved
      End Get
      Set(ByVal value As Date)
        _DateSaved = value
      End Set
    End Property

    Public Property DateSent() As Date
      Get
        Return _DateSent
      End Get
      Set(ByVal value As Date)
        _DateSent = value
      End Set
    End Property

    Public Property LanguageId() As Integer
      Get
        Return _LanguageId
      End Get
      Set(ByVal value As Integer)
        _LanguageId = value
      End Set
    End Property

    Public Property Title() As String
      Get
        Return _Title
      End Get
      Set(ByVal value As String)
        _Title = value
      End Set
    End Property

    Public Property Lettertext() As String
      Get
        Return _Lettertext
      End Get
      Set(ByVal value As String)
        _Lettertext = value
      End Set
    End Property

    Public Property Hide() As Boolean
      Get
        Return _Hide
      End Get
      Set(ByVal value As Boolean)
        _Hide = value
      End Set
    End Property

    ''' <summary>
    ''' The result does not depend on the instance it is read from: while the cache entry lives,
    ''' every caller gets the same list object, so changing its items changes what later callers
    ''' see.
    ''' </summary>
    Public ReadOnly Property NewsletterList As List(Of Newsletter)

      Get
        ' The number in the wrapped message names the phase: 1 opening the connection, 2 running
        ' the query, 3 mapping rows, 4 caching; a failing SELECT, for example, gives "[2]"
        ' followed by the SQL error text.
        Dim iStep As Integer = 0
        Try
          ' The key must match the Insert below exactly, or the list is reloaded on
          ' every access. HttpContext.Current is Nothing outside a
          ' request, which fails here at step 0.
          Dim tCached As List(Of Newsletter) = DirectCast(HttpContext.Current.Cache("DataTypes.SiteFunctions.Newsletter"), List(Of Newsletter))
          If tCached Is Nothing Then
            iStep = 1
            ' SetConnection has to run before objConn is opened, since it selects the Customer
            ' connection for this provider.
            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
            tData.objConn.Open()

            iStep = 2
            Dim strSQL As String = "SELECT id, LetterGUID, DateSaved, DateSent, LanguageId, Title, Lettertext, Hide " & _
                                            "FROM tbl_Newsletter " & _
                                            "ORDER BY id"
            Dim objDL As New SqlClient.SqlDataAdapter(strSQL, tData.objConn)
            Dim ds As New DataSet()
            objDL.Fill(ds, "tblResult")
            objDL.Dispose()
            ' Closed as soon as the rows are in memory; the Close in Finally repeats it, which
            ' SqlConnection accepts without error.
            tData.objConn.Close()

            iStep = 3
            Dim tList As New List(Of Newsletter)
            ' A NULL in any selected column fails the implicit conversion into the typed property
            ' and surfaces as a step 3 error; an empty table yields an empty list, which is cached
            ' like any other.
            For Each row As DataRow In ds.Tables(0).Rows
              Dim tNewsletter As New Newsletter
              tNewsletter.NewsletterId = row("id")
              tNewsletter.LetterGUID = row("LetterGUID")
              tNewsletter.DateSaved = row("DateSaved")
              tNewsletter.DateSent = row("DateSent")
              tNewsletter.LanguageId = row("LanguageId")
              tNewsletter.Title = row("Title")
              tNewsletter.Lettertext = row("Lettertext")
              tNewsletter.Hide = row("Hide")
              tList.Add(tNewsletter)
            Next

            iStep = 4
            ' The fifth argument is a sliding expiration, so the entry stays while it is read
            ' again within the CacheExpire span; nothing links it to the table, so database
            ' changes appear only after it expires.
            HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Newsletter", tList, Nothing, Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
            tCached = tList
          End If
          Return tCached

        Catch ex As Exception
          ' The original exception is kept as InnerException, so its stack trace survives the
          ' rewrap.
          Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Newsletter.NewsletterList) [" & iStep & "] " & ex.Message, ex)

        Finally
          tData.objConn.Close()

        End Try
      End Get
    End Property

    ''' <summary>
    ''' The single head, foot and CSS row. The default Update True fills a new object straight away
    ''' from the cache or database; Update False leaves 0 and empty strings.
    ''' </summary>
    Public Class Settings
      Dim tData As New Provider.DataProvider
      Private _SettingsId As Integer = 0
      Private _Head As String = ""
      Private _Foot As String = ""
      Private _Css As String = ""


      Public Sub New(Optional Update As Boolean = True)
        Dim cControl As New QuasaDex.Functions.Control
        cControl.CheckCache()
        If Update Then
          Fill()
        End If
      End Sub


      Public Property SettingsId() As Integer
        Get
          Return _SettingsId
        End Get
        Set(ByVal value As Integer)
          _SettingsId = value
        End Set
      End Property

      Public Property Head() As String
        Get
          Return _Head
        End Get
        Set(ByVal value As String)
          _Head = value
        End Set
      End Property

      Public Property Foot() As String
        Get
          Return _Foot
        End Get
        Set(ByVal value As String)
          _Foot = value
        End Set
      End Property

      Public Property Css() As String
        Get
          Return _Css
        End Get
        Set(ByVal value As String)
          _Css = value
        End Set
      End Property


      ''' <summary>
      ''' True when at least one of head, CSS or foot has text; with no settings row all three stay
      ''' empty and this is False.
      ''' </summary>
      Protected Friend ReadOnly Property HasMailextras As Boolean
        Get
          If _Head.Length > 0 OrElse _Css.Length > 0 OrElse _Foot.Length > 0 Then
            Return True
          Else
            Return False
          End If
        End Get
      End Property


      ''' <summary>
      ''' Copies values out of a cached Settings object instead of caching this instance, so each
      ''' caller gets its own object whose later edits do not reach the cache.
      ''' </summary>
      Private Sub Fill()
        Dim iStep As Integer = 0
        Try
          Dim tCached As Newsletter.Settings = DirectCast(HttpContext.Current.Cache("DataTypes.SiteFunctions.Newsletter.Settings"), Newsletter.Settings)
          If tCached Is Nothing Then
            iStep = 1
            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
            tData.objConn.Open()

            iStep = 2
            ' Only one row is read; with several rows in the table, the query does not fix which
            ' one comes back.
            Dim strSQL As String = "SELECT TOP (1) id, Head, Foot, Css " & _
                                            "FROM tbl_Newsletter_Settings"
            Dim objDL As New SqlClient.SqlDataAdapter(strSQL, tData.objConn)
            Dim ds As New DataSet()
            objDL.Fill(ds, "tblResult")
            objDL.Dispose()
            tData.objConn.Close()

            iStep = 3
            ' Built with False so its constructor skips Fill; passing True would re-enter Fill
            ' and, on a cache miss, recurse until the stack overflows.
            Dim tItem As New Newsletter.Settings(False)
            ' With no row, the defaults are cached as they are, so an empty settings table is not
            ' queried again until the entry expires.
            If ds.Tables(0).Rows.Count > 0 Then
              tItem.SettingsId = ds.Tables(0).Rows(0)("id")
              tItem.Head = ds.Tables(0).Rows(0)("Head")
              tItem.Foot = ds.Tables(0).Rows(0)("Foot")
              tItem.Css = ds.Tables(0).Rows(0)("Css")
            End If

            iStep = 4
            HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Newsletter.Settings", tItem, Nothing, Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
            tCached = tItem
          End If

          Dim rItem As Newsletter.Settings = tCached
          _SettingsId = rItem.SettingsId
          _Head = rItem.Head
          _Foot = rItem.Foot
          _Css = rItem.Css

        Catch ex As Exception
          Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Newsletter.Settings.Fill) [" & iStep & "] " & ex.Message, ex)

        Finally
          tData.objConn.Close()

        End Try
      End Sub

    End Class

    ''' <summary>
    ''' One category row; as with Newsletter, the full list is cached under a key of its own and
    ''' shared by all callers.
    ''' </summary>
    <Serializable()> _
    Public Class Category
      Dim tData As New Provider.DataProvider
      Private _CategoryId As Integer
      Private _Name As String
      Private _Hide As Boolean

      Public Sub New()
        Dim cControl As New QuasaDex.Functions.Control
        cControl.CheckCache()
      End Sub


      Public Property CategoryId() As Integer
        Get
          Return _CategoryId
        End Get
        Set(ByVal value As Integer)
          _CategoryId = value
        End Set
      End Property

      Public Property Name() As String
        Get
          Return _Name
        End Get
        Set(ByVal value As String)
          _Name = value
        End Set
      End Property

      Public Property Hide() As Boolean
        Get
          Return _Hide
        End Get
        Set(ByVal value As Boolean)
          _Hide = value
        End Set
      End Property

      Public ReadOnly Property CategoryList As List(Of Newsletter.Category)

        Get
          Dim iStep As Integer = 0
          Try
            Dim tCached As List(Of Newsletter.Category) = DirectCast(HttpContext.Current.Cache("DataTypes.SiteFunctions.Newsletter.Category"), List(Of Newsletter.Category))
            If tCached Is Nothing Then
              iStep = 1
              tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
              tData.objConn.Open()

              iStep = 2
              ' Sorted by name, with id breaking ties between equal names so the order is stable.
              Dim strSQL As String = "SELECT id, Name, Hide " & _
                                              "FROM tbl_Newsletter_Category " & _
                                              "ORDER BY Name, id"
              Dim objDL As New SqlClient.SqlDataAdapter(strSQL, tData.objConn)
              Dim ds As New DataSet()
              objDL.Fill(ds, "tblResult")
              objDL.Dispose()
              tData.objConn.Close()

              iStep = 3
              Dim tList As New List(Of Newsletter.Category)
              For Each row As DataRow In ds.Tables(0).Rows
                Dim tItem As New Newsletter.Category
                tItem.CategoryId = row("id")
                tItem.Name = row("Name")
                tItem.Hide = row("Hide")
                tList.Add(tItem)
              Next

              iStep = 4
              HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Newsletter.Category", tList, Nothing, Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
              tCached = tList
            End If
            Return tCached

          Catch ex As Exception
            Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Newsletter.Category.CategoryList) [" & iStep & "] " & ex.Message, ex)

          Finally
            tData.objConn.Close()

          End Try
        End Get
      End Property

    End Class

    ''' <summary>
    ''' One subscriber address; unlike the other types, its constructor makes no CheckCache call and
    ''' its list lives in the object rather than in HttpContext.
    ''' </summary>
    <Serializable()> _
    Public Class Address
      Dim tData As New Provider.DataProvider
      Private _AddressId As Integer = 0
      ''' <summary>
      ''' Set to the moment of construction until a loaded or assigned value replaces it; Save does
      ''' not send this value.
      ''' </summary>
      Private _DateRegister As Date = Date.Now
      Private _CategoryId As Integer = 0
      Private _Name As String = ""
      Private _Mail As String = ""
      ''' <summary>
      ''' Owned by each object; AddressList fills it in place, and every row item created there
      ''' starts with a separate empty list of its own.
      ''' </summary>
      Private _AddressList As New List(Of Newsletter.Address)

      Public Sub New()
      End Sub


      Public Property AddressId() As Integer
        Get
          Return _AddressId
        End Get
        Set(ByVal value As Integer)
          _AddressId = value
        End Set
      End Property

      Public Property DateRegister() As Date
        Get
          Return _DateRegister
        End Get
        Set(ByVal value As Date)
          _DateRegister = value
        End Set
      End Property

      Public Property CategoryId() As Integer
        Get
          Return _CategoryId
        End Get
        Set(ByVal value As Integer)
          _CategoryId = value
        End Set
      End Property

      Public Property Name() As String
        Get
          Return _Name
        End Get
        Set(ByVal value As String)
          _Name = value
        End Set
      End Property

      Public Property Mail() As String
        Get
          Return _Mail
        End Get
        Set(ByVal value As String)
          _Mail = value
        End Set
      End Property

      Public ReadOnly Property AddressList As List(Of Newsletter.Address)

        Get
          Dim iStep As Integer = 0
          Try
            ' Loads only while the list is empty: once filled, later reads return the same list
            ' without a query, so this object does not see later database changes; if the table is
            ' empty, every read queries again.
            If _AddressList Is Nothing OrElse _AddressList.Count = 0 Then
              iStep = 1
              tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
              tData.objConn.Open()

              iStep = 2
              Dim strSQL As String = "SELECT id, DateRegister, CategoryId, Name, Mail " & _
                                              "FROM tbl_Newsletter_Addresses " & _
                                              "ORDER BY id"
              Dim objDL As New SqlClient.SqlDataAdapter(strSQL, tData.objConn)
              Dim ds As New DataSet()
              objDL.Fill(ds, "tblResult")
              objDL.Dispose()
              tData.objConn.Close()

              iStep = 3
              For Each row As DataRow In ds.Tables(0).Rows
                Dim tItem As New Newsletter.Address
                tItem.AddressId = row("id")
                tItem.DateRegister = row("DateRegister")
                tItem.CategoryId = row("CategoryId")
                tItem.Name = row("Name")
                tItem.Mail = row("Mail")
                ' Rows are appended to this object's field, and only the emptiness check above
                ' keeps a second read from adding them twice.
                _AddressList.Add(tItem)
              Next

              iStep = 4
            End If

            Return _AddressList

          Catch ex As Exception
            Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Newsletter.Address.AddressList) [" & iStep & "] " & ex.Message, ex)

          Finally
            tData.objConn.Close()

          End Try
        End Get
      End Property


      Public Sub Save()
        Dim iStep As Integer = 0
        Try
          iStep = 1
          Dim objCommand As New SqlClient.SqlCommand
          tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
          tData.objConn.Open()

          iStep = 2
          objCommand.Connection = tData.objConn
          objCommand.CommandType = CommandType.StoredProcedure
          objCommand.CommandText = "spNewsletter_Addresses_Save"

          iStep = 3
          ' An object that was never loaded or assigned an id sends 0 here.
          objCommand.Parameters.Add("@iId", SqlDbType.Int).Value = _AddressId
          objCommand.Parameters.Add("@CategoryId", SqlDbType.Int).Value = _CategoryId
          objCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Security.DataSafePage(_Name)
          objCommand.Parameters.Add("@Mail", SqlDbType.NVarChar).Value = Security.DataSafePage(_Mail)
          objCommand.Parameters.Add("@Remove", SqlDbType.Bit).Value = False

          iStep = 4
          objCommand.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue

          iStep = 5
          objCommand.ExecuteNonQuery()
          tData.objConn.Close()

          iStep = 6
        Catch ex As Exception
          Throw New Exception("Unable to save data to database (DataTypes.SiteFunctions.Newsletter.Address.Save) [" & iStep & "] " & ex.Message, ex)
        Finally
          tData.objConn.Close()
        End Try
      End Sub

      Public Sub Delete()
        Dim iStep As Integer = 0
        Try
          iStep = 1
          Dim objCommand As New SqlClient.SqlCommand
          tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
          tData.objConn.Open()

          iStep = 2
          objCommand.Connection = tData.objConn
          objCommand.CommandType = CommandType.StoredProcedure
          objCommand.CommandText = "spNewsletter_Addresses_Save"

          iStep = 3
          ' The id has to be set, by loading or assignment, before Delete is called, or the
          ' default 0 is sent.
          objCommand.Parameters.Add("@iId", SqlDbType.Int).Value = _AddressId
          objCommand.Parameters.Add("@CategoryId", SqlDbType.Int).Value = _CategoryId
          objCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Security.DataSafePage(_Name)
          objCommand.Parameters.Add("@Mail", SqlDbType.NVarChar).Value = Security.DataSafePage(_Mail)
          objCommand.Parameters.Add("@Remove", SqlDbType.Bit).Value = True

          iStep = 4
          objCommand.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue

          iStep = 5
          objCommand.ExecuteNonQuery()
          tData.objConn.Close()

          iStep = 6
        Catch ex As Exception
          Throw New Exception("Unable to delete data from database (DataTypes.SiteFunctions.Newsletter.Address.Delete) [" & iStep & "] " & ex.Message, ex)
        Finally
          tData.objConn.Close()
        End Try
      End Sub

    End Class

  End Class

End Namespace
