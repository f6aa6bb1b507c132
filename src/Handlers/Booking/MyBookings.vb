' Builds the "my bookings" section of a page for the logged-in user. It gathers that user's
' bookings of up to three kinds (objects, persons, places) and splits each into upcoming or past
' by its end time. It sorts both groups and renders them as nested HTML literals, where each item
' has a clickable time that toggles a hidden panel holding the kind-specific detail control.
' LanguageId, GlobalData and IsMobile are set before PageControl is read, and PageControl both
' changes GlobalData and passes it on to every detail handler it creates. A step counter runs
' through the whole build, so any failure is rethrown with the last step reached.
Imports QuasaDex.Handlers


Namespace Handlers.Booking
Public Class MyBookings
    Private _LanguageId As Integer
    ''' <summary>
    ''' Starts as Nothing, and PageControl dereferences it at step 10, so reading PageControl before
    ''' assigning GlobalData ends in the wrapped exception tagged [10].
    ''' </summary>
    Private _GlobalData As DataTypes.GlobalData = Nothing
    Private _IsMobile As Boolean = False

    Public Property LanguageId As Integer
        Get
            Return _LanguageId
        End Get
        Set(value As Integer)
            _LanguageId = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only because the class only receives this object, flags it for jQuery and forwards it
    ''' to the per-kind handlers.
    ''' </summary>
    WriteOnly Property GlobalData As DataTypes.GlobalData
        Set(value As DataTypes.GlobalData)
            _GlobalData = value
        End Set
    End Property

    Public Property IsMobile As Boolean
        Get
            Return _IsMobile
        End Get
        Set(value As Boolean)
            _IsMobile = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a fresh control tree on every read and queries the bookings again each time, so the
    ''' result reflects the current time and data whenever it is read.
    ''' </summary>
    Protected Friend ReadOnly Property PageControl As System.Web.UI.Control
        Get
            ' The last value held here appears in brackets in the rethrown message; for example,
            ' [620] means the failure came while picking the detail control for an upcoming
            ' booking.
            Dim Step_ As Integer = 0
            Try
                Step_ = 10
                Dim ReturnValue As New System.Web.UI.Control

                ' Set before any markup is produced because every item's time link calls the
                ' jQuery $ function in its onclick.
                _GlobalData.jQuery = True

                Dim Texts As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}
                ' Every booking query below filters on this value, so only the current login's
                ' bookings are listed.
                Dim LoginGUID As String = New LoginHandler().GetUserGUID
                Step_ = 20
                ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div id=""MyBookings"">"})
                ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<h1 id=""MyBookingsHead"">" & Texts.Text(Functions3DG.TextsStandardEnum.MyBookings) & "</h1>"})

                Step_ = 100
                ' IsFunctionAllowed is asked with 1, 2 and 3, the same numbers as eBookingsType
                ' Objects, Person and Place, so a kind that is not allowed is skipped entirely.
                Dim GuidingLoginSettings As New DataTypes.Booking.Settings(True)

                Dim BookingsFuture As New List(Of xBookings)()
                Dim BookingsPast As New List(Of xBookings)()

                Step_ = 200
                ' The booking list is loaded with the False argument and then filtered in memory
                ' by LoginGUID.
                If GuidingLoginSettings.IsFunctionAllowed(1) Then
                    Step_ = 210
                    For Each Booking As DataTypes.Booking.Objects.Booking In (New DataTypes.Booking.Objects.Booking)(False).FindAll(Function(n) n.LoginGUID = LoginGUID)
                        Step_ = 220
                        ' A booking counts as upcoming while its end is still later than now, so
                        ' one already in progress stays in the upcoming list; an end equal to now
                        ' counts as past.
                        If Booking.TimeTo > Date.Now Then
                            Step_ = 230
                            BookingsFuture.Add(New xBookings With {.BookingType = eBookingsType.Objects, .BookingId = Booking.BookingId, .BookingGUID = Booking.BookingGUID, .TimeFrom = Booking.TimeFrom, .TimeTo = Booking.TimeTo})
                        Else
                            Step_ = 240
                            BookingsPast.Add(New xBookings With {.BookingType = eBookingsType.Objects, .BookingId = Booking.BookingId, .BookingGUID = Booking.BookingGUID, .TimeFrom = Booking.TimeFrom, .TimeTo = Booking.TimeTo})
                        End If
                    Next
                End If

                Step_ = 300
                If GuidingLoginSettings.IsFunctionAllowed(2) Then
                    Step_ = 310
                    ' Same split as for object bookings, tagged as Person.
                    For Each Booking As DataTypes.Booking.Person.Booking In (New DataTypes.Booking.Person.Booking)(False).FindAll(Function(n) n.LoginGUID = LoginGUID)
                        Step_ = 320
                        If Booking.TimeTo > Date.Now Then
                            Step_ = 330
                            BookingsFuture.Add(New xBookings With {.BookingType = eBookingsType.Person, .BookingId = Booking.BookingId, .BookingGUID = Booking.BookingGUID, .TimeFrom = Booking.TimeFrom, .TimeTo = Booking.TimeTo})
                        Else
                            Step_ = 340
                            BookingsPast.Add(New xBookings With {.BookingType = eBookingsType.Person, .BookingId = Booking.BookingId, .BookingGUID = Booking.BookingGUID, .TimeFrom = Booking.TimeFrom, .TimeTo = Booking.TimeTo})
                        End If
                    Next
                End If

                Step_ = 400
                If GuidingLoginSettings.IsFunctionAllowed(3) Then
                    Step_ = 410
                    ' Same split again, tagged as Place; all three kinds end up mixed in the same
                    ' two lists.
                    For Each Booking As DataTypes.Booking.Place.Booking In (New DataTypes.Booking.Place.Booking)(False).FindAll(Function(n) n.LoginGUID = LoginGUID)
                        Step_ = 420
                        If Booking.TimeTo > Date.Now Then
                            Step_ = 430
                            BookingsFuture.Add(New xBookings With {.BookingType = eBookingsType.Place, .BookingId = Booking.BookingId, .BookingGUID = Booking.BookingGUID, .TimeFrom = Booking.TimeFrom, .TimeTo = Booking.TimeTo})
                        Else
                            Step_ = 440
                            BookingsPast.Add(New xBookings With {.BookingType = eBookingsType.Place, .BookingId = Booking.BookingId, .BookingGUID = Booking.BookingGUID, .TimeFrom = Booking.TimeFrom, .TimeTo = Booking.TimeTo})
                        End If
                    Next
                End If

                Step_ = 500
                ' Upcoming bookings run by start time ascending so the next one is on top, and
                ' past bookings run descending so the most recent is on top; past starts on the
                ' 1st and the 5th list the 5th first.
                BookingsFuture.Sort(Function(a, b) a.TimeFrom.CompareTo(b.TimeFrom))
                BookingsPast.Sort(Function(a, b) b.TimeFrom.CompareTo(a.TimeFrom))

                Step_ = 600
                ' A section and its heading are only emitted when the list has entries; with no
                ' bookings at all, only the outer div and the h1 are rendered.
                If BookingsFuture.Count > 0 Then
                    Step_ = 605
                    ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<h2 id=""MyBookingsListFutureHead"">" & Texts.Text(Functions3DG.TextsStandardEnum.MyBookingsFuture) & "</h2>"})
                    ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div id=""MyBookingsListFuture"">"})
                    For Each Booking As xBookings In BookingsFuture
                        Step_ = 610
                        ' The id joins the numeric kind and BookingId, for example BookingItem2_15
                        ' for person booking 15, which keeps ids apart when different kinds share
                        ' a BookingId.
                        ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div id=""BookingItem" & Booking.BookingType & "_" & Booking.BookingId & """ class=""BookingItem"">"})
                        ' The time text shows a range, but only one time when start and end are
                        ' equal. The onclick targets the info div below by building the same
                        ' kind-and-id suffix.
                        ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div class=""BookingItemTime""><a href=""javascript: //;"" onclick=""$('#BookingItemInfo" & Booking.BookingType & "_" & Booking.BookingId & "').toggle('blind');"">" & Functions3DG.Dates.DateDisplay(Booking.TimeFrom, Functions3DG.Dates.tDisplayType.TimeCalendarPeriod, Texts.Text(Functions3DG.TextsStandardEnum.Hours)) & If(Booking.TimeFrom = Booking.TimeTo, "", " - " & Functions3DG.Dates.DateDisplay(Booking.TimeTo, Functions3DG.Dates.tDisplayType.TimeCalendarPeriod, Texts.Text(Functions3DG.TextsStandardEnum.Hours))) & "</a></div>"})
                        ' Starts hidden and is shown only by the link's toggle.
                        ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div id=""BookingItemInfo" & Booking.BookingType & "_" & Booking.BookingId & """ class=""BookingItemInfo"" style=""display: none;"">"})

                        Step_ = 620
                        ' Object bookings go through the Cancellation method, while person and
                        ' place bookings use the handler's default indexed member with the GUID.
                        ' Every handler gets the same GlobalData, IsMobile and LanguageId.
                        Select Case Booking.BookingType
                            Case eBookingsType.Objects
                                Step_ = 630
                                ReturnValue.Controls.Add(New Booking.Objects.Objects With {.GlobalData = _GlobalData, .IsMobile = _IsMobile, .LanguageId = _LanguageId}.Cancellation(Booking.BookingGUID))

                            Case eBookingsType.Person
                                Step_ = 640
                                ReturnValue.Controls.Add((New Booking.Person.Person With {.GlobalData = _GlobalData, .IsMobile = _IsMobile, .LanguageId = _LanguageId})(Booking.BookingGUID))

                            Case eBookingsType.Place
                                Step_ = 650
                                ReturnValue.Controls.Add((New Booking.Place.Place With {.GlobalData = _GlobalData, .IsMobile = _IsMobile, .LanguageId = _LanguageId})(Booking.BookingGUID))

                        End Select

                        Step_ = 660
                        ' The first closing tag ends the info div and the second ends the item
                        ' div; the close after the loop ends the list div.
                        ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "</div>"})
                        ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "</div>"})
                    Next
                    ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "</div>"})
                End If

                Step_ = 700
                If BookingsPast.Count > 0 Then
                    Step_ = 705
                    ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<h2 id=""MyBookingsListPastHead"">" & Texts.Text(Functions3DG.TextsStandardEnum.MyBookingsPast) & "</h2>"})
                    ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div id=""MyBookingsListPast"">"})
                    ' Same markup as the upcoming list. Each booking sits in only one list, so
                    ' item ids stay unique across both sections.
                    For Each Booking As xBookings In BookingsPast
                        Step_ = 710
                        ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div id=""BookingItem" & Booking.BookingType & "_" & Booking.BookingId & """ class=""BookingItem"">"})
                        ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div class=""BookingItemTime""><a href=""javascript: //;"" onclick=""$('#BookingItemInfo" & Booking.BookingType & "_" & Booking.BookingId & "').toggle('blind');"">" & Functions3DG.Dates.DateDisplay(Booking.TimeFrom, Functions3DG.Dates.tDisplayType.TimeCalendarPeriod, Texts.Text(Functions3DG.TextsStandardEnum.Hours)) & If(Booking.TimeFrom = Booking.TimeTo, "", " - " & Functions3DG.Dates.DateDisplay(Booking.TimeTo, Functions3DG.Dates.tDisplayType.TimeCalendarPeriod, Texts.Text(Functions3DG.TextsStandardEnum.Hours))) & "</a></div>"})
                        ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div id=""BookingItemInfo" & Booking.BookingType & "_" & Booking.BookingId & """ class=""BookingItemInfo"" style=""display: none;"">"})

                        Step_ = 720
                        Select Case Booking.BookingType
                            Case eBookingsType.Objects
                                Step_ = 730
                                ReturnValue.Controls.Add(New Booking.Objects.Objects With {.GlobalData = _GlobalData, .IsMobile = _IsMobile, .LanguageId = _LanguageId}.Cancellation(Booking.BookingGUID))

                            Case eBookingsType.Person
                                Step_ = 740
                                ReturnValue.Controls.Add((New Booking.Person.Person With {.GlobalData = _GlobalData, .IsMobile = _IsMobile, .LanguageId = _LanguageId})(Booking.BookingGUID))

                            Case eBookingsType.Place
                                Step_ = 750
                                ReturnValue.Controls.Add((New Booking.Place.Place With {.GlobalData = _GlobalData, .IsMobile = _IsMobile, .LanguageId = _LanguageId})(Booking.BookingGUID))

                        End Select

                        Step_ = 760
                        ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "</div>"})
                        ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "</div>"})
                    Next
                    ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "</div>"})
                End If

                ' Closes the outer MyBookings div opened at the start, and is emitted whether or
                ' not either list was rendered.
                ReturnValue.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "</div>"})

                Step_ = 800
                Texts = Nothing
                GuidingLoginSettings = Nothing

                Return ReturnValue
            Catch ex As Exception
                ' The message carries the step reached and the inner message, and the original
                ' exception is kept as the inner exception.
                Throw New Exception("Unable to create control (Handlers.Booking.MyBookings.PageControl) [" & Step_ & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Common shape copied out of the three booking kinds, so they can share one list, one sort and
    ''' one rendering loop.
    ''' </summary>
    Private Structure xBookings
        Public Property TimeFrom As Date
        Public Property TimeTo As Date
        Public Property BookingType As eBookingsType
        Public Property BookingId As Integer
        Public Property BookingGUID As String
    End Structure

    ''' <summary>
    ''' The numeric values end up in the element ids and match the IsFunctionAllowed arguments used
    ''' for each kind.
    ''' </summary>
    Private Enum eBookingsType
        Objects = 1
        Person = 2
        Place = 3
    End Enum

End Class
End Namespace
