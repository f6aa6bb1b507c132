' Keeps point balances per login. Bonus loads every member row whose login matches an active user
' into one cached list. Save writes one member's points through a stored procedure and then drops
' that cache entry, so the next Bonus read reloads from the database. Delete goes through the same
' save path with the points set to zero.
Imports QuasaDex.Functions
Imports QuasaDex.Provider
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Caching


Namespace DataTypes.Webshop
    ''' <summary>
    ''' One member balance keyed by LoginGUID. Any instance also gives access to the shared cached
    ''' list through Bonus.
    ''' </summary>
    <Serializable()> Public Class BonusMembers

        Dim tData As New DataProvider

        Sub New()
            Dim tCtrl As New Functions.Control
            tCtrl.CheckCache()
        End Sub

#Region "Properties"

        Private _Points As Integer = 0
        Public Property Points() As Integer
            Get
                Return _Points
            End Get
            Set(ByVal Value As Integer)
                _Points = Value
            End Set
        End Property

        Private _LoginGUID As String = ""
        Public Property LoginGUID() As String
            Get
                Return _LoginGUID
            End Get
            Set(ByVal Value As String)
                _LoginGUID = Value
            End Set
        End Property

        Public ReadOnly Property Bonus As List(Of DataTypes.Webshop.BonusMembers)
            Get
                Try
                    Dim myCached As List(Of DataTypes.Webshop.BonusMembers) = CType(HttpContext.Current.Cache("DataTypes.Webshop.BonusMembers"), List(Of DataTypes.Webshop.BonusMembers))
                    If myCached Is Nothing Then
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()
                        ' The WHERE test on tbl_Login_Users.Active drops rows without a matching
                        ' user, because their Active comes back NULL. Only members tied to an
                        ' active login are returned.
                        Dim strSQL As String = "SELECT tbl_Webshop_Bonus_Member.LoginGUID, tbl_Webshop_Bonus_Member.Points FROM tbl_Webshop_Bonus_Member LEFT OUTER JOIN tbl_Login_Users ON tbl_Webshop_Bonus_Member.LoginGUID = tbl_Login_Users.LoginGUID WHERE (tbl_Login_Users.Active = 1)"
                        Dim adpt As New SqlDataAdapter(strSQL, tData.objConn)
                        Dim myData As New DataSet
                        adpt.Fill(myData, "tblResult")
                        adpt.Dispose()
                        tData.objConn.Close()

                        Dim myList As New List(Of DataTypes.Webshop.BonusMembers)
                        ' A NULL Points or LoginGUID makes CInt or CStr throw, which fails the
                        ' whole load through the wrapping exception.
                        For Each dRow As DataRow In myData.Tables(0).Rows
                            Dim mItem As New DataTypes.Webshop.BonusMembers
                            mItem.Points = CInt(dRow.Item("Points"))
                            mItem.LoginGUID = CStr(dRow.Item("LoginGUID"))

                            myList.Add(mItem)
                        Next

                        ' Sliding expiration only: between saves, the entry is dropped once no
                        ' read happens within Functions.Control.CacheExpire, and the next read
                        ' reloads it.
                        HttpContext.Current.Cache.Insert("DataTypes.Webshop.BonusMembers", myList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        myCached = myList
                    End If

                    Return myCached
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.BonusMembers.Bonus) " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Sends this instance's LoginGUID and Points to the stored procedure, so both must be set
        ''' before calling.
        ''' </summary>
        Public Sub Save()
            Try
                Dim scmd As New SqlCommand

                tData.SetConnection(DataProvider.ConnectionType.Customer)
                tData.objConn.Open()

                scmd.Connection = tData.objConn
                scmd.CommandType = CommandType.StoredProcedure
                scmd.CommandText = "spWebshop_Bonus_Member_Save"

                scmd.Parameters.Add("@LoginGUID", SqlDbType.NVarChar).Value = _LoginGUID
                scmd.Parameters.Add("@Points", SqlDbType.Int).Value = _Points
                scmd.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue

                scmd.ExecuteNonQuery()

                tData.objConn.Close()

                ' The cache is cleared only after the procedure succeeds, so the next Bonus call
                ' reloads. If the call throws, the old cached list stays in place.
                HttpContext.Current.Cache.Remove("DataTypes.Webshop.BonusMembers")
            Catch ex As Exception
                Throw New Exception("Unable to save data to database (DataTypes.Webshop.BonusMembers.Save) " & ex.Message, ex)
            Finally
                tData.objConn.Close()
            End Try
        End Sub


        ''' <summary>
        ''' Issues no separate delete: it zeroes the points and calls Save, so the procedure
        ''' receives Points 0 for this LoginGUID and the cache is cleared as in Save.
        ''' </summary>
        Public Sub Delete()

            _Points = 0
            Save()
        End Sub

    End Class
End Namespace
