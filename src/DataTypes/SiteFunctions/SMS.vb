' Maps SMS categories and registered phone numbers between the customer database and in-memory
' lists, and saves single numbers through a stored procedure. Category rows are read once into a
' list held in the application-wide HttpContext cache under a fixed key, so every instance and
' request shares it until the sliding expiry lapses. PhoneNumbers instead keeps its loaded list on
' the instance that read it. Save writes one number back and takes on the id the procedure
' returns. Each data method tracks a step number and rethrows failures wrapped with that step and
' the method path in the message.
Imports Functions3DG

Namespace DataTypes.SiteFunctions
    Public Class SMS

#Region " Category "
        ''' <summary>
        ''' One SMS category row; an instance also serves as the entry point to CategoryList, whose
        ''' entries are themselves new Category objects.
        ''' </summary>
        Public Class Category
#Region " Class Variables "
            Private tData As New Provider.DataProvider
#End Region

            ''' <summary>
            ''' Every construction, including the one per row inside CategoryList, runs CheckCache
            ''' on a new Functions.Control.
            ''' </summary>
            Public Sub New()
                Dim oControl As New Functions.Control
                oControl.CheckCache()
            End Sub
#Region " Private Properties "
            Private _CategoryId As Integer = 0
            Private _Name As String = ""
            Private _Hide As Boolean = False
#End Region

#Region " Public Properties "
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
#End Region

#Region " Method "
            ''' <summary>
            ''' Returns the shared cached list when present. Otherwise it opens a customer
            ''' connection, fills a DataSet with all categories ordered by Name then id, and
            ''' converts each row. It then stores the list in the cache with no absolute expiry and
            ''' a sliding expiry of Functions.Control.CacheExpire. Hide is copied from each row, not
            ''' filtered on, so hidden categories are in the list.
            ''' </summary>
            Public ReadOnly Property CategoryList() As Generic.List(Of Category)
                Get
                    ' iStep marks the last stage reached and goes into the wrapped error message;
                    ' for example a null Name in any row fails the CStr conversion after iStep was
                    ' set to 30, so the message shows [30].
                    Dim iStep As Integer = 0
                    Try
                        Dim oCached As Generic.List(Of Category) = DirectCast(System.Web.HttpContext.Current.Cache.Item("DataTypes.SiteFunctions.SMS.Category"), Generic.List(Of Category))
                        If oCached Is Nothing Then
                            iStep = 10
                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()
                            iStep = 20

                            Dim sSQL As String = "SELECT id, Name, Hide FROM tbl_SMS_Category ORDER BY Name, id"
                            Dim ad As New SqlClient.SqlDataAdapter(sSQL, tData.objConn)
                            Dim ds As New DataSet
                            ad.Fill(ds, "tblResult")
                            ad.Dispose()
                            ' Fill leaves an already opened connection open, so it is closed here
                            ' as soon as the data is in memory; the Finally block closes it again,
                            ' which is harmless on a closed SqlConnection and also covers the
                            ' failure paths.
                            tData.objConn.Close()
                            iStep = 30

                            Dim oList As New Generic.List(Of Category)

                            For Each [oR] As DataRow In ds.Tables(0).Rows
                                oList.Add(New Category With {.CategoryId = CInt([oR]("id")),
                                          .Name = CStr([oR]("Name")),
                                          .Hide = CBool([oR]("Hide")) _
                                      })
                            Next

                            ' The list object itself is cached, so the same instance is handed to
                            ' every caller and any change to it is seen by all later readers until
                            ' the entry expires.
                            System.Web.HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.SMS.Category", oList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            oCached = oList
                            iStep = 40
                        End If

                        Return oCached
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.SMS.Category.CategoryList) [" & iStep & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property
#End Region

        End Class
#End Region
#Region " PhoneNumbers "
        ''' <summary>
        ''' One registered phone number in a category, with loading of all numbers and saving of the
        ''' current one.
        ''' </summary>
        Public Class PhoneNumbers
#Region " Class Variables "
            Private tData As New Provider.DataProvider
#End Region

            Public Sub New()

            End Sub
#Region " Private Properties "
            Private _PhoneNumberId As Integer = 0
            ''' <summary>
            ''' Taken from the clock when the object is built; only rows read in PhoneNumbersList
            ''' overwrite it, since the public property is read-only.
            ''' </summary>
            Private _DateRegister As DateTime = DateTime.Now
            Private _CategoryId As Integer = 0
            Private _Phone As String = ""
            ''' <summary>
            ''' Nothing until PhoneNumbersList is first read on this instance; after that the loaded
            ''' list is reused for the life of the object and never goes into the HttpContext cache.
            ''' </summary>
            Private _PhoneNumbersList As Generic.List(Of PhoneNumbers) = Nothing
#End Region

#Region " Public Properties "
            Public Property PhoneNumberId() As Integer
                Get
                    Return _PhoneNumberId
                End Get
                Set(ByVal value As Integer)
                    _PhoneNumberId = value
                End Set
            End Property

            Public ReadOnly Property DateRegister() As Date
                Get
                    Return _DateRegister
                End Get
            End Property

            Public Property CategoryId() As Integer
                Get
                    Return _CategoryId
                End Get
                Set(ByVal value As Integer)
                    _CategoryId = value
                End Set
            End Property

            Public Property Phone() As String
                Get
                    Return _Phone
                End Get
                Set(ByVal value As String)
                    _Phone = value
                End Set
            End Property

            ''' <summary>
            ''' Loads every number ordered by Phone then DateRegister on first read and returns the
            ''' same list on later reads of this instance. The initializer sets the _DateRegister
            ''' field directly, which compiles because the code is inside the same class.
            ''' </summary>
            Public ReadOnly Property PhoneNumbersList() As Generic.List(Of PhoneNumbers)
                Get
                    Dim iStep As Integer = 0
                    Try
                        If _PhoneNumbersList Is Nothing Then
                            iStep = 10
                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()
                            iStep = 20

                            Dim sSQL As String = "SELECT id, DateRegister, CategoryId, Phone FROM tbl_SMS_Number ORDER BY Phone, DateRegister"
                            Dim ad As New SqlClient.SqlDataAdapter(sSQL, tData.objConn)
                            Dim ds As New DataSet
                            ad.Fill(ds, "tblResult")
                            ad.Dispose()
                            tData.objConn.Close()
                            iStep = 30

                            _PhoneNumbersList = New Generic.List(Of PhoneNumbers)

                            For Each [oR] As DataRow In ds.Tables(0).Rows
                                _PhoneNumbersList.Add(New PhoneNumbers With {.PhoneNumberId = CInt([oR]("id")),
                                                                             ._DateRegister = CDate([oR]("DateRegister")),
                                                                             .CategoryId = CInt([oR]("CategoryId")),
                                                                             .Phone = CStr([oR]("Phone"))
                                               })
                            Next

                            iStep = 40
                        End If

                        Return _PhoneNumbersList
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.SMS.PhoneNumbers.PhoneNumbersList) [" & iStep & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property
#End Region

#Region " Method "
            ''' <summary>
            ''' Validates Phone, then calls spSMS_Number_Save with the id, category and phone, and
            ''' stores the id the procedure writes back into PhoneNumberId. Any failure, including
            ''' the validation one, is rethrown wrapped with the step number, so a badly formatted
            ''' phone reports [5].
            ''' </summary>
            Public Sub Save()
                Dim iStep As Integer = 0
                Try
                    iStep = 5
                    ' An empty Phone passes; a non-empty one must be numeric as IsNumeric judges
                    ' it and at least 5 characters long, so 1234 is rejected while 12345 is
                    ' accepted.
                    If Phone.Length > 0 And (Not IsNumeric(Phone) OrElse Phone.Length < 5) Then
                        Throw New Exception("Phonenumber not correct format [" & Phone & "]")
                    End If

                    iStep = 10
                    Dim oCmd As New SqlClient.SqlCommand
                    tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()
                    iStep = 20

                    oCmd.Connection = tData.objConn
                    oCmd.CommandType = CommandType.StoredProcedure
                    oCmd.CommandText = "spSMS_Number_Save"
                    iStep = 30

                    ' @iId is in-out: the current PhoneNumberId goes in, and whatever value the
                    ' procedure leaves in the parameter replaces PhoneNumberId after execution.
                    Dim oReturn As SqlClient.SqlParameter = oCmd.Parameters.Add("@iId", SqlDbType.Int)
                    oReturn.Direction = ParameterDirection.InputOutput
                    oReturn.Value = PhoneNumberId
                    oCmd.Parameters.Add("@CategoryId", SqlDbType.Int).Value = CategoryId
                    oCmd.Parameters.Add("@Phone", SqlDbType.NVarChar).Value = Functions3DG.Security.DataSafePage(Phone)
                    iStep = 40

                    oCmd.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
                    iStep = 50

                    oCmd.ExecuteNonQuery()
                    tData.objConn.Close()
                    iStep = 60

                    ' Output parameter values are only available once the command has run, so this
                    ' read has to come after ExecuteNonQuery.
                    PhoneNumberId = CInt(oReturn.Value)
                    iStep = 70

                Catch ex As Exception
                    Throw New Exception("Unable to save data to database (DataTypes.SiteFunctions.SMS.PhoneNumbers.Save) [" & iStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Sub
#End Region
        End Class
#End Region
    End Class
End Namespace
