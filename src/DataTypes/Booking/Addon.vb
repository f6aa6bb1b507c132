Imports System.Data.SqlClient

Namespace DataTypes.Booking
    ''' <summary>
    ''' A bookable extra from tbl_Booking_Addon, with its names and descriptions per language in the
    ''' nested Texts class. Objects.Addon links it to an object and says how Price is counted.
    ''' </summary>
    <Serializable()> Public Class Addon
        ''' <summary>
        ''' Each instance has its own provider, and it is used only when the cached list has to be
        ''' loaded.
        ''' </summary>
        Dim tData As New Provider.DataProvider

        Public Property AddonId() As Integer = 0
        Public Property Price() As Double = 0
        Public Property Active() As Boolean = True

        ''' <summary>
        ''' CheckCache runs for every new instance, including the one the loader builds for each row
        ''' and the one made only to reach TextsList.
        ''' </summary>
        Public Sub New()
            Dim myControl As New Functions.Control
            myControl.CheckCache()
        End Sub

        ''' <summary>The texts of this addon, one per language.</summary>
        Public ReadOnly Property TextsList() As List(Of Texts)
            Get
                ' Filters the full cached list of texts by this AddonId. The Texts instance exists
                ' only to reach that cache. FindAll returns a new list, which is empty when the
                ' addon has no texts.
                Return New Texts().TextsList.FindAll(Function(n) n.AddonId = AddonId)
            End Get
        End Property

        ''' <summary>All addons, cached.</summary>
        Public ReadOnly Property AddonList() As List(Of Addon)
            Get
                ' Records how far loading got, so the wrapped error shows where it failed: 0
                ' reading the cache, 1 opening the connection, 2 running the query, 3 building the
                ' list.
                Dim intProgress As Integer = 0
                Try
                    ' On a cache hit, no database call is made and the cached list itself is
                    ' returned. Callers share that one instance, so changing it changes what every
                    ' later request sees.
                    Dim cachedList As List(Of Addon) = CType(Web.HttpContext.Current.Cache("DataTypes.Booking.Addon"), List(Of Addon))
                    If cachedList Is Nothing Then
                        intProgress = 1
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        intProgress = 2
                        Dim da As New SqlDataAdapter("SELECT id, Price, Active FROM tbl_Booking_Addon ORDER BY id", tData.objConn)
                        Dim ds As New DataSet
                        da.Fill(ds, "tblResult")
                        da.Dispose()
                        ' Closes the connection before the rows are turned into objects. Finally
                        ' closes it again on every path.
                        tData.objConn.Close()

                        intProgress = 3
                        Dim list As New List(Of Addon)
                        For Each Row As DataRow In ds.Tables(0).Rows
                            ' The row values are converted to the typed properties implicitly, so
                            ' a value that will not convert throws here at stage 3.
                            list.Add(New Addon With {.AddonId = Row("id"), .Price = Row("Price"), .Active = Row("Active")})
                        Next
                        ' The cache uses no absolute expiry, only the sliding
                        ' Functions.Control.CacheExpire, so the list stays as long as it keeps
                        ' being read within that window.
                        Web.HttpContext.Current.Cache.Insert("DataTypes.Booking.Addon", list, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        cachedList = list
                    End If
                    Return cachedList
                Catch ex As Exception
                    ' The message carries the property name and the stage number, and ex is kept
                    ' as the inner exception.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Addon.AddonList) [" & intProgress & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

        ''' <summary>The name and description of one addon in one language.</summary>
        <Serializable()> Public Class Texts
            Dim tData As New Provider.DataProvider

            Public Property AddonId() As Integer = 0
            Public Property LanguageId() As Integer = 0
            Public Property Name() As String = ""
            Public Property Description() As String = ""

            ''' <summary>The texts of all addons, cached.</summary>
            Public ReadOnly Property TextsList() As List(Of Texts)
                Get
                    Dim intProgress As Integer = 0
                    Try
                        ' This has its own cache key, apart from the addons, so texts and addons
                        ' load and expire on their own.
                        Dim cachedList As List(Of Texts) = CType(Web.HttpContext.Current.Cache("DataTypes.Booking.Addon.Texts"), List(Of Texts))
                        If cachedList Is Nothing Then
                            intProgress = 1
                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            intProgress = 2
                            ' One query loads the texts of all addons for all languages. Per-addon
                            ' filtering happens in Addon.TextsList.
                            Dim da As New SqlDataAdapter("SELECT AddonId, LanguageId, Name, Description FROM tbl_Booking_Addon_Texts ORDER BY AddonId, LanguageId", tData.objConn)
                            Dim ds As New DataSet
                            da.Fill(ds, "tblResult")
                            da.Dispose()
                            tData.objConn.Close()

                            intProgress = 3
                            Dim list As New List(Of Texts)
                            For Each Row As DataRow In ds.Tables(0).Rows
                                ' Name and Description come straight from the row, so each row
                                ' needs convertible values in all four columns.
                                list.Add(New Texts With {.AddonId = Row("AddonId"), .LanguageId = Row("LanguageId"), .Name = Row("Name"), .Description = Row("Description")})
                            Next
                            ' Uses the same sliding expiry as the addon list.
                            Web.HttpContext.Current.Cache.Insert("DataTypes.Booking.Addon.Texts", list, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            cachedList = list
                        End If
                        Return cachedList
                    Catch ex As Exception
                        ' The stage number means the same as in the addon list: 1 connection, 2
                        ' query, 3 building.
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Addon.Texts.TextsList) [" & intProgress & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property
        End Class
    End Class
End Namespace
