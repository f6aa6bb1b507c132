Imports System.Data.SqlClient

Namespace DataTypes.Booking
    ''' <summary>
    ''' A booking category (objects, object sub categories, persons, person services) from
    ''' tbl_Booking_Category, with its names per language in the nested Texts class.
    ''' </summary>
    <Serializable()> Public Class Category
        ''' <summary>
        ''' The provider is used only when the cached list is loaded.
        ''' </summary>
        Dim tData As New Provider.DataProvider

        ''' <summary>The values the Type column stores.</summary>
        Public Enum eType
            ''' <summary>
            ''' These are the integer values stored in the Type column. Renumbering them changes how
            ''' the stored rows map to types.
            ''' </summary>
            Objects = 0
            ObjectsSub = 1
            Person = 2
            PersonService = 3
        End Enum

        Public Property CategoryId() As Integer = 0
        Public Property Type() As eType = eType.Objects
        Public Property Sort() As Integer = 0
        Public Property Active() As Boolean = True

        ''' <summary>
        ''' Every new instance calls CheckCache, including the one the loader makes for each row.
        ''' </summary>
        Public Sub New()
            Dim myControl As New Functions.Control
            myControl.CheckCache()
        End Sub

        ''' <summary>The texts of this category, one per language.</summary>
        Public ReadOnly Property TextsList() As List(Of Texts)
            Get
                ' Filters the cached texts of all categories by this CategoryId and returns a new
                ' list, which is empty when none match.
                Return New Texts().TextsList.FindAll(Function(n) n.CategoryId = CategoryId)
            End Get
        End Property

        ''' <summary>All categories of every type, cached.</summary>
        Public ReadOnly Property CategoriesList() As List(Of Category)
            Get
                ' Records the stage for the error message: 0 cache read, 1 connection, 2 query, 3
                ' list building.
                Dim intProgress As Integer = 0
                Try
                    ' A hit returns the shared cached list without a database call. The list holds
                    ' categories of every type, so callers filter by Type themselves.
                    Dim cachedList As List(Of Category) = CType(Web.HttpContext.Current.Cache("DataTypes.Booking.Category"), List(Of Category))
                    If cachedList Is Nothing Then
                        intProgress = 1
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        intProgress = 2
                        ' Ordered by Sort and then id, so the list is already in display order,
                        ' with id breaking ties between equal Sort values.
                        Dim da As New SqlDataAdapter("SELECT id, Type, Sort, Active FROM tbl_Booking_Category ORDER BY Sort, id", tData.objConn)
                        Dim ds As New DataSet
                        da.Fill(ds, "tblResult")
                        da.Dispose()
                        ' Closes the connection before the rows are converted. Finally closes it
                        ' again on every path.
                        tData.objConn.Close()

                        intProgress = 3
                        Dim list As New List(Of Category)
                        For Each Row As DataRow In ds.Tables(0).Rows
                            ' The stored Type integer is cast to eType. An integer with no
                            ' matching member still casts, with no error.
                            list.Add(New Category With {.CategoryId = Row("id"), .Type = CType(Row("Type"), eType), .Sort = Row("Sort"), .Active = Row("Active")})
                        Next
                        ' Cached with only the sliding CacheExpire and no absolute expiry.
                        Web.HttpContext.Current.Cache.Insert("DataTypes.Booking.Category", list, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        cachedList = list
                    End If
                    Return cachedList
                Catch ex As Exception
                    ' Wraps the error with the property name, the stage and the original message,
                    ' and keeps ex as the inner exception.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Category.CategoriesList) [" & intProgress & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

        ''' <summary>The name and description of one category in one language.</summary>
        <Serializable()> Public Class Texts
            Dim tData As New Provider.DataProvider

            Public Property CategoryId() As Integer = 0
            Public Property LanguageId() As Integer = 0
            Public Property Name() As String = ""
            Public Property Description() As String = ""

            ''' <summary>The texts of all categories, cached.</summary>
            Public ReadOnly Property TextsList() As List(Of Texts)
                Get
                    Dim intProgress As Integer = 0
                    Try
                        ' Texts are cached under their own key, so they can expire apart from the
                        ' category list.
                        Dim cachedList As List(Of Texts) = CType(Web.HttpContext.Current.Cache("DataTypes.Booking.Category.Texts"), List(Of Texts))
                        If cachedList Is Nothing Then
                            intProgress = 1
                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            intProgress = 2
                            ' Loads every category's texts in every language at once.
                            ' Category.TextsList does the filtering per category.
                            Dim da As New SqlDataAdapter("SELECT CategoryId, LanguageId, Name, Description FROM tbl_Booking_Category_Texts ORDER BY CategoryId, LanguageId", tData.objConn)
                            Dim ds As New DataSet
                            da.Fill(ds, "tblResult")
                            da.Dispose()
                            tData.objConn.Close()

                            intProgress = 3
                            Dim list As New List(Of Texts)
                            For Each Row As DataRow In ds.Tables(0).Rows
                                ' All four columns are converted implicitly, so a value that will
                                ' not convert fails here at stage 3.
                                list.Add(New Texts With {.CategoryId = Row("CategoryId"), .LanguageId = Row("LanguageId"), .Name = Row("Name"), .Description = Row("Description")})
                            Next
                            ' Same sliding expiry as the category list.
                            Web.HttpContext.Current.Cache.Insert("DataTypes.Booking.Category.Texts", list, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            cachedList = list
                        End If
                        Return cachedList
                    Catch ex As Exception
                        ' Uses the same stage numbers as the category list when reporting a
                        ' failure.
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Category.Texts.TextsList) [" & intProgress & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property
        End Class
    End Class
End Namespace
