' Records a cache invalidation. Save stores CacheKey in the database through spCacheChange_Save,
' backdates the shared check timestamp with Control.CacheChangeTimestamp, and then drops the key
' from this server's ASP.NET cache. Control.CheckCache reads the recorded keys back through
' spCacheChange_Get and removes them from the cache it runs against. ClearCache empties the whole
' local cache without touching the database.
Imports QuasaDex.Provider
Imports System.Data.SqlClient
Imports System.Web
Imports Functions3DG

Namespace Functions
    Public Class Cache

        Private tData As New DataProvider

#Region " Local Values "
        ''' <summary>
        ''' Starts empty, and Save sends whatever key is set, so the key must be assigned before
        ''' Save is called.
        ''' </summary>
        Private _CacheKey As String = ""
#End Region

#Region " Constructors "
        ' #############################################################
        Public Sub New()

        End Sub
        ' #############################################################
#End Region

#Region " Public Properties "
        ' #############################################################
        Public Property CacheKey() As String
            Get
                Return _CacheKey
            End Get
            Set(ByVal Value As String)
                _CacheKey = Value
            End Set
        End Property
        ' #############################################################
#End Region

#Region " Public Methods "
        ' #############################################################
        Public Sub Save()
            ' iStep marks progress from 1 (open) to 6 (local removal) and is shown in brackets if
            ' Save fails.
            Dim iStep As Integer = 0

            Try

                iStep = 1
                ' Create Instance of Connection and Command Object
                Dim objCmd As New SqlCommand

                ' Open connection
                tData.SetConnection(DataProvider.ConnectionType.Customer)
                tData.objConn.Open()

                iStep = 2
                ' Attach the Connection to the Command
                objCmd.Connection = tData.objConn

                ' Mark the Command as a SPROC
                objCmd.CommandType = CommandType.StoredProcedure

                ' Use Stored Procedure
                objCmd.CommandText = "spCacheChange_Save"

                iStep = 3
                ' Add Parameters to SPROC
                objCmd.Parameters.Add("@CacheKey", SqlDbType.NVarChar).Value = _CacheKey

                iStep = 4
                objCmd.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue

                iStep = 5
                ' Execute the command
                objCmd.ExecuteNonQuery()

                ' Close Connection
                tData.objConn.Close()

                iStep = 6
                ' Backdating the timestamp by five seconds takes it outside CheckCache's
                ' one-second throttle, so the next CheckCache on this server queries for changes
                ' again.
                Control.CacheChangeTimestamp()
                ' Errors from the local removal are swallowed, so Save completes once the database
                ' call has run.
                Try
                    If HttpContext.Current.Cache.Item(CacheKey) IsNot Nothing Then
                        HttpContext.Current.Cache.Remove(CacheKey)
                    End If
                Catch ex As Exception

                End Try


            Catch ex As Exception
                Throw New Exception("Unable to save data to database (Functions.Cache.Save) [" & iStep & "] " & ex.Message, ex)
            Finally
                tData.objConn.Close()
            End Try

        End Sub
        ' #############################################################
#End Region

#Region " Internal/Protected Methods "
        ' #############################################################
        Protected Friend Sub ClearCache()
            Try
                ' Walks every cache entry and removes it by key. A failure on one entry is ignored
                ' and the loop continues, and an error from getting the enumerator is swallowed
                ' too.
                Dim iEnum As IDictionaryEnumerator = HttpContext.Current.Cache.GetEnumerator()
                While iEnum.MoveNext
                    Try
                        HttpContext.Current.Cache.Remove(iEnum.Key)
                    Catch ex As Exception
                    End Try
                End While
            Catch ex As Exception

            End Try
        End Sub
        ' #############################################################
#End Region

    End Class
End Namespace
