' Reads webshop members and, in the nested MemberCredit class, their credit balances from the
' customer database, and caches each full list in the ASP.NET application cache under its own key.
' Reads go through the Members properties, which load on a cache miss and put the step they
' reached into their error message. MemberCredit.Save writes one balance through a stored
' procedure and then drops the cached credit list, so the next read of Members reloads it.
Imports QuasaDex.Provider.DataProvider

Namespace DataTypes.Webshop
    <Serializable()> _
    Public Class Member

#Region "Declarations"

        ''' <summary>
        ''' Provider whose connection Members opens and closes; the Finally block closes it again
        ''' when the load fails partway.
        ''' </summary>
        Dim tData As New QuasaDex.Provider.DataProvider

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Runs CheckCache on each construction, including for every row object built inside
        ''' Members.
        ''' </summary>
        Public Sub New()
            Call New QuasaDex.Functions.Control().CheckCache()
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Defaults to an empty string rather than Nothing; only loaded rows overwrite it.
        ''' </summary>
        Property LoginGUID As String = ""
        Property CustomerNo As String = ""

#End Region

#Region "ReadOnly Properties"

        ReadOnly Property Members() As List(Of Member)
            Get
                ' Stage records the last step reached and goes into the error text: 0 before the
                ' connection is chosen, 1 after, 2 once open, 3 after the read, and 4 after the
                ' list is built, so a failing Fill reports [2].
                Dim Stage As Integer = 0
                Try

                    ' A non-Nothing entry is returned as it is, so callers share one list object
                    ' across requests until it expires.
                    Dim cCached As List(Of Member) = CType(System.Web.HttpContext.Current.Cache("DataTypes.Webshop.Member.Members"), List(Of Member))
                    If cCached Is Nothing Then

                        Stage = 1
                        tData.SetConnection(ConnectionType.Customer)

                        tData.objConn.Open()
                        Stage = 2
                        Dim strSelect As String = "SELECT LoginGUID, CustomerNo FROM tbl_Webshop_Member"
                        Dim objRead As New SqlClient.SqlDataAdapter(strSelect, tData.objConn)
                        Dim tblResult As New DataSet
                        objRead.Fill(tblResult, "tblResult")
                        objRead.Dispose()

                        tData.objConn.Close()
                        Stage = 3
                        Dim cList As New List(Of Member)
                        For Each row As DataRow In tblResult.Tables(0).Rows

                            Dim n As New Member
                            ' Implicit conversion from the row; a DBNull value fails here and is
                            ' reported with stage 3.
                            n.LoginGUID = row("LoginGUID")
                            n.CustomerNo = row("CustomerNo")
                            cList.Add(n)

                        Next
                        Stage = 4
                        ' Sliding expiration only: each read within CacheExpire keeps the list
                        ' alive.
                        System.Web.HttpContext.Current.Cache.Insert("DataTypes.Webshop.Member.Members", cList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                        cCached = cList
                    End If

                    Return cCached
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Member.Members) [" & Stage & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

#End Region

#Region "MemberCredit"

        ''' <summary>
        ''' Holds a credit balance per login, loaded and saved separately from the member list and
        ''' cached under its own key.
        ''' </summary>
        <Serializable()>
        Public Class MemberCredit

#Region "Declarations"

            Dim tData As New QuasaDex.Provider.DataProvider

#End Region

#Region "Constructor"

            ''' <summary>
            ''' Sets LoginGUID to an empty string so that the length check in Save works on a fresh
            ''' instance.
            ''' </summary>
            Public Sub New()
                LoginGUID = ""
                Credits = 0
                Call New QuasaDex.Functions.Control().CheckCache()
            End Sub

#End Region

#Region "Properties"

            Property LoginGUID As String
            Property Credits As Double

#End Region

#Region "ReadOnly Properties"

            ''' <summary>
            ''' Protected Friend, so only this assembly or derived types read the credit list; it
            ''' uses the same load pattern and stage numbering as Member.Members.
            ''' </summary>
            Protected Friend ReadOnly Property Members As List(Of MemberCredit)
                Get
                    Dim Stage As Integer = 0
                    Try

                        Dim cCached As List(Of MemberCredit) = CType(System.Web.HttpContext.Current.Cache("DataTypes.Webshop.Member.MemberCredit.Members"), List(Of MemberCredit))
                        If cCached Is Nothing Then

                            Stage = 1
                            tData.SetConnection(ConnectionType.Customer)

                            tData.objConn.Open()
                            Stage = 2
                            Dim strSelect As String = "SELECT LoginGUID, Credits FROM tbl_Webshop_Member_Credit"
                            Dim objRead As New SqlClient.SqlDataAdapter(strSelect, tData.objConn)
                            Dim tblResult As New DataSet
                            objRead.Fill(tblResult, "tblResult")
                            objRead.Dispose()

                            tData.objConn.Close()
                            Stage = 3
                            Dim cList As New List(Of MemberCredit)
                            For Each row As DataRow In tblResult.Tables(0).Rows
                                cList.Add(New MemberCredit With {
                                          .LoginGUID = row("LoginGUID"),
                                          .Credits = row("Credits")
                                          })
                            Next
                            Stage = 4
                            System.Web.HttpContext.Current.Cache.Insert("DataTypes.Webshop.Member.MemberCredit.Members", cList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                            cCached = cList
                        End If

                        Return cCached
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Member.MemberCredit.Members) [" & Stage & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

#End Region

#Region "Protected Friend Subs"

            Protected Friend Sub Save()
                Try
                    ' With an empty LoginGUID nothing is written and the cache is left untouched.
                    If LoginGUID.Length = 0 Then Exit Sub

                    Dim objCmd As New SqlClient.SqlCommand
                    tData.SetConnection(ConnectionType.Customer)

                    tData.objConn.Open()
                    objCmd.Connection = tData.objConn
                    objCmd.CommandType = CommandType.StoredProcedure
                    objCmd.CommandText = "spWebshop_Member_Credit_Save"

                    objCmd.Parameters.Add("@LoginGUID", SqlDbType.NVarChar).Value = LoginGUID
                    ' Credits is sent as SQL Money, matching the Double property through ADO.NET
                    ' conversion.
                    objCmd.Parameters.Add("@Credits", SqlDbType.Money).Value = Credits
                    objCmd.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
                    objCmd.ExecuteNonQuery()

                    tData.objConn.Close()

                    ' Clear cache.
                    Dim tCache As New QuasaDex.Functions.Cache
                    ' Passes the credit cache key to the QuasaDex Cache helper before the local
                    ' entry is removed; both steps run only after ExecuteNonQuery succeeds, so a
                    ' failed write leaves the cached list in place.
                    tCache.CacheKey = "DataTypes.Webshop.Member.MemberCredit.Members"
                    tCache.Save()

                    ClearCache()

                Catch ex As Exception
                    Throw New Exception("Unable to save data to database (DataTypes.Webshop.Member.MemberCredit.Save) " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Sub

            ''' <summary>
            ''' Any exception from removing the entry, such as a missing HttpContext, is caught and
            ''' ignored, so Save does not fail after its write has already succeeded.
            ''' </summary>
            Protected Friend Sub ClearCache()
                Try
                    System.Web.HttpContext.Current.Cache.Remove("DataTypes.Webshop.Member.MemberCredit.Members")
                Catch ex As Exception

                End Try
            End Sub

#End Region

        End Class


#End Region

    End Class
End Namespace
