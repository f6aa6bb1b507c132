' Keeps the ASP.NET cache in line with cache keys recorded as changed in the database. CheckCache
' stores the time of its last run under CacheTimeStamp and does nothing if that run was within one
' second. Otherwise it asks spCacheChange_Get for changes, passing a time two seconds before the
' last run, and removes each returned key from the cache. CacheChangeTimestamp backdates that
' stamp so the next check is not skipped. CacheExpire supplies the ten-minute sliding expiry used
' for these cache entries.
Imports Functions3DG
Imports QuasaDex.DataTypes.Logging
Imports QuasaDex.Provider
Imports QuasaDex.Handlers
Imports System.Data.SqlClient
Imports System.Web


Namespace Functions
    Public Class Control

        ''' <summary>
        ''' Cache key holding the Date of the last completed check.
        ''' </summary>
        Private Const CacheTimeStamp As String = "Functions.Control.CheckCache.Time"

#Region " Constructors "
        ' #############################################################
        Public Sub New()
            MyBase.New()
        End Sub
        ' #############################################################
#End Region

        Public Sub CheckCache()
            Dim iStep As Integer = 0
            Dim tData As New QuasaDex.Provider.DataProvider
            Try

                ' check at least one sec
                iStep = 10
                Try
                    ' Throttle: with a stamp set at time T, a call before T plus one second
                    ' returns at once. A stamp that cannot be read as a Date also makes the method
                    ' return without checking.
                    If HttpContext.Current.Cache(CacheTimeStamp) IsNot Nothing Then
                        If DirectCast(HttpContext.Current.Cache(CacheTimeStamp), Date) >= DateTime.Now.AddSeconds(-1) Then
                            Exit Sub
                        End If
                    End If
                Catch ex As Exception
                    Exit Sub
                End Try

                iStep = 20
                ' With no stamp yet (first call, or after it expired), no query is made, and only
                ' the stamp below is written.
                If HttpContext.Current.Cache(CacheTimeStamp) IsNot Nothing Then
                    iStep = 30
                    ' Create Instance of Connection and Command Object
                    Dim objCmd As New SqlCommand

                    ' Open connection
                    tData.SetConnection(DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()

                    iStep = 40
                    ' Attach the Connection to the Command
                    objCmd.Connection = tData.objConn

                    ' Mark the Command as a SPROC
                    objCmd.CommandType = CommandType.StoredProcedure

                    ' Use Stored Procedure
                    objCmd.CommandText = "spCacheChange_Get"

                    iStep = 50
                    ' Add Parameters to SPROC
                    objCmd.Parameters.Add("@DateLastChecked", SqlDbType.DateTime).Value = DirectCast(HttpContext.Current.Cache(CacheTimeStamp), Date).AddSeconds(-2)

                    iStep = 60
                    objCmd.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue

                    iStep = 70
                    ' Execute the command
                    Dim dr As SqlDataReader = objCmd.ExecuteReader
                    iStep = 80
                    If dr.HasRows Then
                        iStep = 90
                        ' An error while reading or removing keys is swallowed and leaves the
                        ' remaining rows unread; the reader is still closed and the stamp is still
                        ' updated below.
                        Try
                            While dr.Read
                                ' Clear cache
                                If HttpContext.Current.Cache(dr.Item("CacheKey").ToString) IsNot Nothing Then
                                    HttpContext.Current.Cache.Remove(dr.Item("CacheKey").ToString)
                                End If
                            End While
                        Catch ex As Exception

                        End Try
                    End If
                    iStep = 100
                    dr.Close()
                    ' Close Connection
                    tData.objConn.Close()
                End If

                ' Remove then Insert replaces the stamp with the current time under a ten-minute
                ' sliding expiry, and each read of it during the throttle test keeps it alive.
                HttpContext.Current.Cache.Remove(CacheTimeStamp)
                HttpContext.Current.Cache.Insert(CacheTimeStamp, DateTime.Now, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, CacheExpire)
            Catch ex As Exception
                ' Errors are logged through ErrorHandler with the stage number and are not
                ' rethrown, so callers such as the ShoppingCart constructor continue.
                Dim tError As New ErrorHandler()
                tError.ErrorLog(ex, "Unable to check if cache is valid (Functions.Control.CheckCache) [" & iStep & "] " & ex.Message)
            Finally
                tData.objConn.Close()
            End Try
        End Sub

#Region " Help Methods "
        ' #############################################################
        Public Shared ReadOnly Property CacheExpire() As TimeSpan
            Get
                Return TimeSpan.FromMinutes(10)
            End Get
        End Property

        Protected Friend Shared Sub CacheChangeTimestamp()
            HttpContext.Current.Cache.Remove(CacheTimeStamp)
            ' Sets the stamp five seconds in the past, which is older than the one-second
            ' throttle. The next CheckCache therefore queries, passing seven seconds before now.
            HttpContext.Current.Cache.Insert(CacheTimeStamp, DateTime.Now.AddSeconds(-5), Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, CacheExpire)
        End Sub
        ' #############################################################
#End Region

    End Class
End Namespace
