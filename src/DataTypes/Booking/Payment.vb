' Holds one booking payment, keyed by BookingGUID, and provides three operations on the payment
' table: loading every row, saving one row through the spBooking_Payment_Save stored procedure,
' and cancelling stale unpaid online payments. PaymentList keeps its rows in an instance field
' rather than the web cache, so each Payment object loads the table at most once while the list is
' non-empty. RemoveUnpaied reads that list and, for each stale GUID, deletes the booking from the
' first of three booking kinds that holds it, marks the payment -1 and saves it. It then calls
' ClearCache on all three booking kinds.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports QuasaDex.Provider

Namespace DataTypes.Booking

    <System.Serializable()>
    Public Class Payment

        Private tData As QuasaDex.Provider.DataProvider = New QuasaDex.Provider.DataProvider

        Private _BookingGUID As String = ""
        ''' <summary>
        ''' Nothing for a DateTime is DateTime.MinValue. These dates stay at that value unless
        ''' PaymentList fills them, since their public properties have no setters.
        ''' </summary>
        Private _DateCreate As DateTime = Nothing
        Private _DateUpdate As DateTime = Nothing
        Private _Payment As Integer = 0
        Private _PaymentAmount As Double = 0.0
        Private _PaymentStatus As Integer = 0
        Private _Transact As Long = 0
        Private _TransactStatus As Integer = 0
        Private _TransactCardtype As String = ""
        Private _InvoiceNo As Integer = 0

        ''' <summary>
        ''' Per-instance storage for the loaded rows; it lives and dies with this Payment object and
        ''' is not shared between requests.
        ''' </summary>
        Private _PaymentList As List(Of Payment) = Nothing


        ''' <summary>
        ''' Returns a new one-element list on each call; RemoveUnpaied only considers payments whose
        ''' PaymentType is in it.
        ''' </summary>
        Protected Friend Shared ReadOnly Property OnlinePayments As List(Of Integer)
            Get
                Return New List(Of Integer)({7})
            End Get
        End Property

        Public Property BookingGUID As String
            Get
                Return _BookingGUID
            End Get
            Set(ByVal value As String)
                _BookingGUID = value
            End Set
        End Property

        Public ReadOnly Property DateCreate As DateTime
            Get
                Return _DateCreate
            End Get
        End Property

        Public ReadOnly Property DateUpdate As DateTime
            Get
                Return _DateUpdate
            End Get
        End Property

        Public Property PaymentType As Integer
            Get
                Return _Payment
            End Get
            Set(ByVal value As Integer)
                _Payment = value
            End Set
        End Property

        Public Property PaymentAmount As Double
            Get
                Return _PaymentAmount
            End Get
            Set(ByVal value As Double)
                _PaymentAmount = value
            End Set
        End Property

        Public Property PaymentStatus As Integer
            Get
                Return _PaymentStatus
            End Get
            Set(ByVal value As Integer)
                _PaymentStatus = value
            End Set
        End Property

        Public Property Transact As Long
            Get
                Return _Transact
            End Get
            Set(ByVal value As Long)
                _Transact = value
            End Set
        End Property

        Public Property TransactStatus As Integer
            Get
                Return _TransactStatus
            End Get
            Set(ByVal value As Integer)
                _TransactStatus = value
            End Set
        End Property

        Public Property TransactCardtype As String
            Get
                Return _TransactCardtype
            End Get
            Set(ByVal value As String)
                _TransactCardtype = value
            End Set
        End Property

        Public Property InvoiceNo As Integer
            Get
                Return _InvoiceNo
            End Get
            Set(ByVal value As Integer)
                _InvoiceNo = value
            End Set
        End Property

        ''' <summary>
        ''' Reloads whenever the list is Nothing or empty, so an empty table is queried again on
        ''' every read. The query has no ORDER BY, so row order is whatever the server returns.
        ''' </summary>
        Protected Friend ReadOnly Property PaymentList() As List(Of Payment)
            Get
                Dim iStep As Integer = 0
                Try
                    If _PaymentList Is Nothing OrElse _PaymentList.Count = 0 Then

                        iStep = 1
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()
                        iStep = 2
                        Dim myData As DataSet = New DataSet
                        Dim dataCommand As String = "SELECT BookingGUID, DateCreate, DateUpdate, Payment, PaymentAmount, PaymentStatus, Transact, TransactStatus, TransactCardtype, InvoiceNo FROM tbl_Booking_Payment"
                        Dim adapter As SqlDataAdapter = New SqlDataAdapter(dataCommand, tData.objConn)
                        adapter.Fill(myData, "tblResult")

                        iStep = 3
                        _PaymentList = New List(Of Payment)
                        For Each dr As DataRow In myData.Tables("tblResult").Rows
                            Dim pItem As New Payment()
                            pItem.BookingGUID = dr.Item("BookingGUID")
                            ' Private fields of another instance can be reached inside the class,
                            ' which is how the read-only dates get set.
                            pItem._DateCreate = dr.Item("DateCreate")
                            pItem._DateUpdate = dr.Item("DateUpdate")
                            pItem.PaymentType = dr.Item("Payment")
                            pItem.PaymentAmount = dr.Item("PaymentAmount")
                            pItem.PaymentStatus = dr.Item("PaymentStatus")
                            pItem.Transact = dr.Item("Transact")
                            pItem.TransactStatus = dr.Item("TransactStatus")
                            pItem.TransactCardtype = dr.Item("TransactCardtype")
                            pItem.InvoiceNo = dr.Item("InvoiceNo")
                            _PaymentList.Add(pItem)
                            pItem = Nothing
                        Next

                        iStep = 4
                    End If
                    Return _PaymentList
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Payment.PaymentList) [" & iStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Sends every field except the two dates to the stored procedure; what it inserts or
        ''' updates is decided there.
        ''' </summary>
        Protected Friend Sub Save()
            Try
                Dim myCommand As SqlCommand = New SqlCommand
                tData.SetConnection(DataProvider.ConnectionType.Customer)
                tData.objConn.Open()
                myCommand.Connection = tData.objConn

                myCommand.CommandType = CommandType.StoredProcedure
                myCommand.CommandText = "spBooking_Payment_Save"
                myCommand.Parameters.Add("@BookingGUID", SqlDbType.NVarChar).Value = _BookingGUID
                myCommand.Parameters.Add("@Payment", SqlDbType.Int).Value = _Payment
                myCommand.Parameters.Add("@PaymentAmount", SqlDbType.Money).Value = _PaymentAmount
                myCommand.Parameters.Add("@PaymentStatus", SqlDbType.Int).Value = _PaymentStatus
                myCommand.Parameters.Add("@Transact", SqlDbType.BigInt).Value = _Transact
                myCommand.Parameters.Add("@TransactStatus", SqlDbType.Int).Value = _TransactStatus
                myCommand.Parameters.Add("@TransactCardtype", SqlDbType.NVarChar).Value = _TransactCardtype
                myCommand.Parameters.Add("@InvoiceNo", SqlDbType.Int).Value = _InvoiceNo
                myCommand.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
                myCommand.ExecuteNonQuery()
                ' On success the connection is closed here and again in Finally; closing an
                ' already closed SqlConnection does nothing.
                tData.objConn.Close()
            Catch ex As Exception
                ' Unlike the loaders, only the original message is kept; the exception itself is
                ' not attached as InnerException.
                Throw New Exception("Unable to save data to database (DataTypes.Booking.Payment.Save) " & ex.Message)
            Finally
                tData.objConn.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Returns True after a complete run. Any failure is thrown with the iStep reached rather
        ''' than returned as False.
        ''' </summary>
        Protected Friend Function RemoveUnpaied() As Boolean
            Dim iStep As Integer = 0
            Try
                iStep = 10
                Dim pBooking As QuasaDex.DataTypes.Booking.Objects.Booking = New QuasaDex.DataTypes.Booking.Objects.Booking
                Dim pPerson As QuasaDex.DataTypes.Booking.Person.Booking = New QuasaDex.DataTypes.Booking.Person.Booking
                Dim pPlace As QuasaDex.DataTypes.Booking.Place.Booking = New QuasaDex.DataTypes.Booking.Place.Booking

                iStep = 20
                For Each iPType As Integer In OnlinePayments
                    iStep = 100
                    ' A payment is stale when it is an online type, still has status 0 and was
                    ' last updated more than 15 minutes ago. Example: a DateUpdate of 10:00
                    ' checked at 10:20 is before the cutoff of 10:05, so it is removed; checked at
                    ' 10:10 the cutoff is 09:55, so it is kept. The items are the instances held
                    ' in _PaymentList, so later changes to them show up in that list.
                    Dim pList = From MyPayments In PaymentList
                                Where MyPayments.PaymentType = iPType AndAlso MyPayments.PaymentStatus = 0 AndAlso MyPayments.DateUpdate < Date.Now.AddMinutes(-15)
                    iStep = 110
                    For Each pItem In pList
                        iStep = 200
                        Dim pBookingItem As String = pItem.BookingGUID
                        ' The three booking kinds are checked in order, and only the first that
                        ' holds the GUID has its booking deleted. A GUID found in none of them is
                        ' skipped.
                        If pBooking(True).Exists(Function(n) n.BookingGUID = pBookingItem) Then
                            pBooking(True).Find(Function(n) n.BookingGUID = pBookingItem).Delete()
                        ElseIf pPerson(True).Exists(Function(n) n.BookingGUID = pBookingItem) Then
                            pPerson(True).Find(Function(n) n.BookingGUID = pBookingItem).Delete()
                        ElseIf pPlace(True).Exists(Function(n) n.BookingGUID = pBookingItem) Then
                            pPlace(True).Find(Function(n) n.BookingGUID = pBookingItem).Delete()
                        End If

                        iStep = 290
                        ' Setting -1 moves the payment out of the status 0 filter so it is not
                        ' picked again, and it is saved even when no booking was found.
                        pItem.PaymentStatus = -1
                        pItem.Save()
                    Next
                    iStep = 300
                Next
                iStep = 400
                ' Reached only when every payment was handled; an earlier exception skips all
                ' three ClearCache calls.
                pBooking.ClearCache()
                pBooking = Nothing
                pPerson.ClearCache()
                pPerson = Nothing
                pPlace.ClearCache()
                pPlace = Nothing
                Return True
            Catch ex As Exception
                Throw New Exception("Unable to remove invalid data from database (DataTypes.Booking.Payment.RemoveUnpaied) [" & iStep & "] " & ex.Message, ex)
            End Try
        End Function

    End Class

End Namespace
