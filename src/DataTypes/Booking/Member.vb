Imports System.Data.SqlClient

Namespace DataTypes.Booking
    ''' <summary>
    ''' A booking member from tbl_Booking_Member: the login and the personal discount its bookings get.
    ''' </summary>
    <Serializable()> Public Class Member
        ''' <summary>
        ''' Only Members uses this provider. It opens its connection on a cache miss and closes it
        ''' in the Finally block.
        ''' </summary>
        Dim tData As New Provider.DataProvider

        Public Property LoginGUID() As String = ""
        Public Property Discount() As Integer = 0

        ''' <summary>
        ''' Every Member runs CheckCache when it is created, including each one the Members loop
        ''' builds for a row.
        ''' </summary>
        Public Sub New()
            Dim myControl As New Functions.Control
            myControl.CheckCache()
        End Sub

        ''' <summary>All booking members, cached.</summary>
        Public ReadOnly Property Members() As List(Of Member)
            Get
                ' intProgress records the last step reached and goes into the error message: 0 is
                ' the cache read, 1 is opening the connection, 2 is the query and 3 is building
                ' the list.
                Dim intProgress As Integer = 0
                Try
                    Dim cachedList As List(Of Member) = CType(Web.HttpContext.Current.Cache("DataTypes.Booking.Member"), List(Of Member))
                    ' On a miss the table is read once and stored under the key. Later calls
                    ' return that same list instance until the sliding CacheExpire period passes
                    ' without access.
                    If cachedList Is Nothing Then
                        intProgress = 1
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        intProgress = 2
                        Dim da As New SqlDataAdapter("SELECT LoginGUID, Discount FROM tbl_Booking_Member", tData.objConn)
                        Dim ds As New DataSet
                        da.Fill(ds, "tblResult")
                        da.Dispose()
                        tData.objConn.Close()

                        intProgress = 3
                        Dim list As New List(Of Member)
                        For Each Row As DataRow In ds.Tables(0).Rows
                            ' The row values are converted implicitly, so a NULL LoginGUID or
                            ' Discount fails here and is reported as step 3.
                            list.Add(New Member With {.LoginGUID = Row("LoginGUID"), .Discount = Row("Discount")})
                        Next
                        Web.HttpContext.Current.Cache.Insert("DataTypes.Booking.Member", list, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        cachedList = list
                    End If
                    Return cachedList
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Member.Members) [" & intProgress & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property
    End Class
End Namespace
