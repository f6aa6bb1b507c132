' Keeps member wishlists: each instance is one login and product pair, Wishlist returns every pair
' from the customer database, and Add and Delete write or remove one pair through stored
' procedures. The full list sits in the ASP.NET application cache, and Add and Delete remove that
' entry after a successful call so the next Wishlist read reloads from the database. Both writes
' fall back to the logged-in user's GUID when LoginGUID is empty.
Imports QuasaDex.Provider.DataProvider

Namespace DataTypes.Webshop
    <Serializable()> _
    Public Class MemberWishlist

#Region "Declarations"

        ''' <summary>
        ''' Provider shared by the read and both writes; each method opens the connection and closes
        ''' it again in Finally.
        ''' </summary>
        Dim tData As New QuasaDex.Provider.DataProvider

#End Region

#Region "Properties"

        ''' <summary>
        ''' Empty by default, which makes Add and Delete look up the current user.
        ''' </summary>
        Property LoginGUID As String = ""
        Property ProductId As Integer

#End Region

#Region "ReadOnly Properties"

        ''' <summary>
        ''' Returns the entries of all members; no filtering by LoginGUID happens here. Stage in the
        ''' error text runs from 0 to 4, as in the member list.
        ''' </summary>
        ReadOnly Property Wishlist() As List(Of MemberWishlist)
            Get
                Dim Stage As Integer = 0
                Try

                    ' Nothing means not loaded yet or expired; without a current HttpContext this
                    ' line throws and the error is wrapped below.
                    Dim cWishlist As List(Of MemberWishlist) = CType(System.Web.HttpContext.Current.Cache("DataTypes.Webshop.MemberWishlist.Wishlist"), List(Of MemberWishlist))
                    If cWishlist Is Nothing Then
                        Stage = 1
                        tData.SetConnection(ConnectionType.Customer)

                        tData.objConn.Open()
                        Stage = 2
                        Dim strSelect As String = "SELECT LoginGUID, Product FROM tbl_Webshop_Member_Wishlist"
                        Dim objRead As New SqlClient.SqlDataAdapter(strSelect, tData.objConn)
                        Dim tblResult As New DataSet
                        objRead.Fill(tblResult, "tblResult")
                        objRead.Dispose()

                        tData.objConn.Close()
                        Stage = 3
                        Dim cList As New List(Of MemberWishlist)
                        For Each row As DataRow In tblResult.Tables(0).Rows

                            Dim n As New MemberWishlist
                            n.LoginGUID = row("LoginGUID")
                            ' The table's Product column fills ProductId; a DBNull here fails
                            ' conversion and reports stage 3.
                            n.ProductId = row("Product")
                            cList.Add(n)

                        Next
                        Stage = 4
                        System.Web.HttpContext.Current.Cache.Insert("DataTypes.Webshop.MemberWishlist.Wishlist", cList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                        cWishlist = cList
                    End If

                    Return cWishlist
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.MemberWishlist.Wishlist) [" & Stage & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

#End Region

#Region "Subs"

        Public Sub Add()
            Dim Stage As Integer = 0
            Try
                ' Only an empty GUID is replaced; a GUID set by the caller is used as it is.
                If LoginGUID.Length = 0 Then LoginGUID = New Handlers.LoginHandler().GetUserGUID

                ' Or evaluates both sides; if the GUID is still empty or ProductId is still its
                ' default 0, the call does nothing and leaves the cache alone.
                If LoginGUID.Length = 0 Or ProductId = 0 Then Exit Sub

                Dim objCmd As New SqlClient.SqlCommand
                tData.SetConnection(ConnectionType.Customer)

                tData.objConn.Open()
                objCmd.Connection = tData.objConn
                objCmd.CommandType = CommandType.StoredProcedure
                objCmd.CommandText = "spWebshop_Member_Wishlist_Save"

                objCmd.Parameters.Add("@LoginGUID", SqlDbType.NVarChar).Value = LoginGUID
                objCmd.Parameters.Add("@Product", SqlDbType.Int).Value = ProductId
                objCmd.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
                objCmd.ExecuteNonQuery()

                tData.objConn.Close()

                ' Runs only after ExecuteNonQuery succeeds, so a failed insert keeps the cached
                ' list.
                System.Web.HttpContext.Current.Cache.Remove("DataTypes.Webshop.MemberWishlist.Wishlist")

            Catch ex As Exception
                Throw New Exception("Unable to save data to database (DataTypes.Webshop.MemberWishlist.Add) [" & Stage & "] " & ex.Message, ex)
            Finally
                tData.objConn.Close()
            End Try
        End Sub

        Public Sub Delete()
            Dim Stage As Integer = 0
            Try
                ' Uses the same identity fallback and guards as Add.
                If LoginGUID.Length = 0 Then LoginGUID = New Handlers.LoginHandler().GetUserGUID

                If LoginGUID.Length = 0 Or ProductId = 0 Then Exit Sub

                Dim objCmd As New SqlClient.SqlCommand
                tData.SetConnection(ConnectionType.Customer)

                tData.objConn.Open()
                objCmd.Connection = tData.objConn
                objCmd.CommandType = CommandType.StoredProcedure
                objCmd.CommandText = "spWebshop_Member_Wishlist_Delete"

                objCmd.Parameters.Add("@LoginGUID", SqlDbType.NVarChar).Value = LoginGUID
                objCmd.Parameters.Add("@Product", SqlDbType.Int).Value = ProductId
                objCmd.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
                objCmd.ExecuteNonQuery()

                tData.objConn.Close()

                ' Invalidated after the delete so the next Wishlist read no longer returns the
                ' removed pair.
                System.Web.HttpContext.Current.Cache.Remove("DataTypes.Webshop.MemberWishlist.Wishlist")

            Catch ex As Exception
                Throw New Exception("Unable to save data to database (DataTypes.Webshop.MemberWishlist.Delete) [" & Stage & "] " & ex.Message, ex)
            Finally
                tData.objConn.Close()
            End Try
        End Sub
#End Region

    End Class
End Namespace
