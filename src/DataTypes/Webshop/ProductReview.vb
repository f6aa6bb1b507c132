' Reads and writes product reviews. ProductReviews loads every active review on an active product
' by an active user, together with the reviewer's name, and caches the list application-wide. Save
' writes this instance's product, grade and review text through a stored procedure for the current
' user. On success it removes the cache entry so the next ProductReviews call reloads from the
' database and includes the new review. Both paths use the same cache key, and that key is what
' ties them together.
Imports System.ComponentModel
Imports System.Web
Imports QuasaDex.Provider
Imports QuasaDex.Functions
Imports QuasaDex.Handlers
Imports System.Web.Caching
Imports Functions3DG


Namespace DataTypes.Webshop

    <Serializable> _
    Public Class ProductReview
        Private tData As DataProvider = New DataProvider

        Private _ReviewId As Integer
        Private _ProductId As Integer
        ''' <summary>
        ''' The member fields start as empty strings so they stay "" when a loaded row has no
        ''' username.
        ''' </summary>
        Private _LoginGUID As String = ""
        Private _MemberName As String = ""
        Private _MemberUsername As String = ""
        Private _ReviewDate As Date
        Private _Grade As Double
        Private _Review As String

        Public Property ReviewId() As Integer
            Get
                Return _ReviewId
            End Get
            Set(ByVal value As Integer)
                _ReviewId = value
            End Set
        End Property

        Public Property ProductId() As Integer
            Get
                Return _ProductId
            End Get
            Set(ByVal value As Integer)
                _ProductId = value
            End Set
        End Property

        Public Property LoginGUID() As String
            Get
                Return _LoginGUID
            End Get
            Set(ByVal value As String)
                _LoginGUID = value
            End Set
        End Property

        Public Property MemberName() As String
            Get
                Return _MemberName
            End Get
            Set(ByVal value As String)
                _MemberName = value
            End Set
        End Property

        Public Property MemberUsername() As String
            Get
                Return _MemberUsername
            End Get
            Set(ByVal value As String)
                _MemberUsername = value
            End Set
        End Property

        Public Property ReviewDate() As Date
            Get
                Return _ReviewDate
            End Get
            Set(ByVal value As Date)
                _ReviewDate = value
            End Set
        End Property

        Public Property Grade() As Double
            Get
                Return _Grade
            End Get
            Set(ByVal value As Double)
                _Grade = value
            End Set
        End Property

        Public Property Review() As String
            Get
                Return _Review
            End Get
            Set(ByVal value As String)
                _Review = value
            End Set
        End Property

        ''' <summary>
        ''' The query's ordering is kept in the cached list, so reviews come grouped by product and,
        ''' within each product, newest first.
        ''' </summary>
        Public ReadOnly Property ProductReviews() As List(Of ProductReview)
            Get
                Dim iProcessStep As Integer = 0
                Try
                    Dim oCached As List(Of ProductReview) = CType(HttpContext.Current.Cache("DataTypes.Webshop.ProductReview"), List(Of ProductReview))
                    If oCached Is Nothing Then
                        iProcessStep = 1
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        iProcessStep = 2
                        ' A review is included only if it, its product and its user all have
                        ' Active = 1. For example, two reviews of product 5 dated in March and
                        ' January come out March first, both before any review of product 6.
                        Dim sSQL As String = "SELECT tbl_Webshop_Products_Review.id, tbl_Webshop_Products_Review.ProductId, tbl_Webshop_Products_Review.LoginGUID, tbl_Webshop_Products_Review.Date, tbl_Webshop_Products_Review.Grade, tbl_Webshop_Products_Review.Review, tbl_Login_Users.FirstName, tbl_Login_Users.LastName, " & _
                                "tbl_Login_Users.Username FROM tbl_Webshop_Products_Review INNER JOIN tbl_Login_Users ON tbl_Webshop_Products_Review.LoginGUID = tbl_Login_Users.LoginGUID INNER JOIN tbl_Webshop_Products ON tbl_Webshop_Products_Review.ProductId = tbl_Webshop_Products.id " & _
                                "WHERE (tbl_Webshop_Products_Review.Active = 1) AND (tbl_Webshop_Products.Active = 1) AND (tbl_Login_Users.Active = 1) ORDER BY tbl_Webshop_Products_Review.ProductId, tbl_Webshop_Products_Review.Date DESC"
                        Dim tAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(sSQL, tData.objConn)
                        Dim tDS As DataSet = New DataSet
                        tAdapter.Fill(tDS, "tblResult")
                        tAdapter.Dispose()
                        tData.objConn.Close()
                        iProcessStep = 3

                        Dim oList As New List(Of ProductReview)
                        For Each oRow As DataRow In tDS.Tables(0).Rows
                            Dim oData As New ProductReview
                            oData.ReviewId = oRow("id")
                            oData.ProductId = oRow("ProductId")
                            oData.LoginGUID = oRow("LoginGUID")
                            ' Name and username are filled only when Username is not DBNull.
                            ' MemberName is FirstName and LastName joined by one space, for
                            ' example "Ann" and "Lee" give "Ann Lee".
                            If IsDBNull(oRow("Username")) = False Then
                                oData.MemberName = oRow("FirstName") & " " & oRow("LastName")
                                oData.MemberUsername = oRow("Username")
                            End If
                            oData.ReviewDate = oRow("Date")
                            oData.Grade = oRow("Grade")
                            oData.Review = oRow("Review")

                            oList.Add(oData)
                        Next
                        iProcessStep = 4

                        ' Cached with no absolute expiry and Control.CacheExpire as the sliding
                        ' window; Save removes this same key.
                        HttpContext.Current.Cache.Insert("DataTypes.Webshop.ProductReview", oList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
                        oCached = oList
                    End If

                    Return oCached
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.ProductReview.ProductReviews) [" & iProcessStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try

            End Get
        End Property

        ''' <summary>
        ''' Returns True only when the stored procedure's return value is nonzero. A zero return
        ''' gives False and leaves the cache untouched. Database errors are rethrown wrapped with
        ''' the step reached.
        ''' </summary>
        Public Function Save() As Boolean
            Dim iProcessStep As Integer = 0
            Try
                iProcessStep = 1
                Dim objFunctions As New LoginHandler
                Dim cmdQuery As New SqlClient.SqlCommand
                tData.SetConnection(DataProvider.ConnectionType.Customer)
                tData.objConn.Open()

                cmdQuery.Connection = tData.objConn
                cmdQuery.CommandType = CommandType.StoredProcedure
                cmdQuery.CommandText = "spWebshop_Product_Review_Save"

                iProcessStep = 2
                cmdQuery.Parameters.Add("@ProductId", SqlDbType.Int).Value = _ProductId
                ' The GUID comes from LoginHandler.GetUserGUID for the current request, not from
                ' this instance's LoginGUID property.
                cmdQuery.Parameters.Add("@LoginGUID", SqlDbType.NVarChar).Value = objFunctions.GetUserGUID
                cmdQuery.Parameters.Add("@Grade", SqlDbType.Decimal).Value = _Grade
                ' The review text goes through Security.SafeHTML with both flags False before it
                ' is sent. ReviewId and ReviewDate are not passed.
                cmdQuery.Parameters.Add("@Review", SqlDbType.NVarChar).Value = Security.SafeHTML(_Review, False, False)

                iProcessStep = 3
                ' The ReturnValue parameter captures the procedure's RETURN code, which decides
                ' the result below.
                Dim oParam As SqlClient.SqlParameter = cmdQuery.Parameters.Add("return_value", SqlDbType.Int)
                oParam.Direction = ParameterDirection.ReturnValue

                cmdQuery.ExecuteNonQuery()
                tData.objConn.Close()

                iProcessStep = 4
                ' The parameter value is only available after ExecuteNonQuery has finished.
                If oParam.Value = 0 Then
                    Return False
                Else
                    ' Removing the entry, rather than changing the cached list, makes the next
                    ' ProductReviews call run the full query again.
                    HttpContext.Current.Cache.Remove("DataTypes.Webshop.ProductReview")

                    Return True
                End If
            Catch ex As Exception
                Throw New Exception("Unable to save review (DataTypes.Webshop.ProductReview.Save) [" & iProcessStep & "] " & ex.Message, ex)
            Finally
                tData.objConn.Close()
            End Try
        End Function

    End Class
End Namespace
