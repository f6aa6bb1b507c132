Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Book an object, a person, a place; cancel; the calendar feeds; then the booking rules.</summary>
Public Class BookingTests
    ''' <summary>
    ''' Two days ahead keeps every booking in the future, which the cancel test relies on: a
    ''' 60-minute deadline is still open, while a 60*24*7 = 10080-minute (seven-day) deadline has
    ''' already passed.
    ''' </summary>
    Shared ReadOnly Day As Date = Date.Today.AddDays(2)
    Shared ReadOnly Caches() As String = {"DataTypes.Booking.Settings", "DataTypes.Booking.Category", "DataTypes.Booking.Category.Texts", "DataTypes.Booking.Addon",
        "DataTypes.Booking.Addon.Texts", "DataTypes.Booking.Objects.Objects", "DataTypes.Booking.Objects.Objects.Texts", "DataTypes.Booking.Objects.Objects.Prices",
        "DataTypes.Booking.Objects.Objects.Addon", "DataTypes.Booking.Objects.Schema", "DataTypes.Booking.Objects.Schema.SchemaTime", "DataTypes.Booking.Person.Person",
        "DataTypes.Booking.Person.Schema", "DataTypes.Booking.Person.Schema.Worktime", "DataTypes.Booking.Person.Service", "DataTypes.Booking.Person.Service.Texts",
        "DataTypes.Booking.Place.Schema", "DataTypes.Booking.Place.Service", "DataTypes.Booking.Place.Service.Texts"}

    ''' <summary>Switches on the three booking functions, SEK and Sweden in the one settings row (only ever adding); prices stored with VAT, as the class has it.</summary>
    Shared Sub New()
        ' The insert runs only while the settings table is empty, so reruns never add a second
        ' row; the updates below fill in blanks or switch values on without touching anything else
        ' in that row.
        Sql(SiteDb, "INSERT INTO tbl_Booking_Settings (FunctionsAllowed, Currency_Standard, AllowedContinents) SELECT '1;2;3', 'SEK', '0' WHERE NOT EXISTS (SELECT 1 FROM tbl_Booking_Settings)")
        Sql(SiteDb, "UPDATE tbl_Booking_Settings SET Currency_Standard = 'SEK' WHERE Currency_Standard = ''")
        Sql(SiteDb, "UPDATE tbl_Booking_Settings SET AllowedContinents = '0' WHERE AllowedContinents = ''")
        Sql(SiteDb, "UPDATE tbl_Booking_Settings SET PriceIncludeVAT_DB = true WHERE NOT PriceIncludeVAT_DB")
        For Each f In {"1", "2", "3"}
            ' Wrapping the list in semicolons lets one LIKE pattern find a number at the start,
            ' middle or end without matching a longer number such as 11. For example, '1;3'
            ' becomes ';1;3;', which lacks ';2;', so 2 is appended to give '1;3;2'. An empty list
            ' gets no leading semicolon and becomes '2'.
            Sql(SiteDb, "UPDATE tbl_Booking_Settings SET FunctionsAllowed = FunctionsAllowed || CASE WHEN FunctionsAllowed = '' THEN '' ELSE ';' END || @p0 WHERE ';' || FunctionsAllowed || ';' NOT LIKE '%;' || @p0 || ';%'", f)
        Next
    End Sub

    ''' <summary>
    ''' RETURNING id is appended, so Text must be a single INSERT without its own RETURNING clause;
    ''' the value Sql gives back is the new row's id.
    ''' </summary>
    Shared Function Id(Text As String, ParamArray Values() As Object) As Integer
        Return CInt(Sql(SiteDb, Text & " RETURNING id", Values))
    End Function

    ''' <summary>An object open 08–20 every day at 100 an hour (CancelMin minutes cancel deadline); returns its id and category.</summary>
    Shared Function AddObject(Name As String, Optional CancelMin As Integer = 60) As Integer()
        ' Each call makes its own category, so objects from different tests never share one and
        ' ObjectQuery can search by that category alone.
        Dim cat = Id("INSERT INTO tbl_Booking_Category (Type, Sort, Active) VALUES (0, 0, true)")
        Sql(SiteDb, "INSERT INTO tbl_Booking_Category_Texts (CategoryId, LanguageId, Name, Description) VALUES (@p0, 6, @p1, '')", cat, Name)
        Dim schema = Id("INSERT INTO tbl_Booking_Objects_Schema (Name) VALUES (@p0)", Name)
        ' generate_series(0, 6) yields one row per weekday number, so the 08:00–20:00 window is
        ' stored for all seven days; only the hours differ from the fixed 2000-01-01 date.
        Sql(SiteDb, "INSERT INTO tbl_Booking_Objects_Schema_Time (SchemaId, TimeFrom, TimeTo, WeekDay, FixedTime) SELECT @p0, '2000-01-01 08:00', '2000-01-01 20:00', d, false FROM generate_series(0, 6) d", schema)
        Dim obj = Id("INSERT INTO tbl_Booking_Objects (CategoryId, CategorySub, SchemaId, TimeMin, TimeMax, BookMin, BookMax, CancelMin, Mail, Active) VALUES (@p0, 0, @p1, 0, 0, 0, 0, @p2, @p3, true)",
                     cat, schema, CancelMin, Name & "@example.com")
        Sql(SiteDb, "INSERT INTO tbl_Booking_Objects_Text (ObjectId, LanguageId, Name, Description) VALUES (@p0, 6, @p1, '')", obj, Name)
        ' TypeId 1 at 100 with CountFrom 1 is the hourly rate the summary names. Date limits are
        ' switched off, so the two fixed dates are not used.
        Sql(SiteDb, "INSERT INTO tbl_Booking_Objects_Price (ObjectId, TypeId, Price, CountFrom, CountTo, UseDateLimits, DateLimitStart, DateLimitEnd) VALUES (@p0, 1, 100, 1, 0, false, '2000-01-01', '2000-01-01')", obj)
        Return {obj, cat}
    End Function

    ''' <summary>A person working 08–20 every day with a 60-minute service costing 100; returns person and service ids.</summary>
    Shared Function AddPerson(Name As String) As Integer()
        Dim schema = Id("INSERT INTO tbl_Booking_Person_Schema (Name) VALUES (@p0)", Name)
        Sql(SiteDb, "INSERT INTO tbl_Booking_Person_Schema_Worktime (SchemaId, TimeFrom, TimeTo, WeekDay) SELECT @p0, '2000-01-01 08:00', '2000-01-01 20:00', d FROM generate_series(0, 6) d", schema)
        Dim cat = Id("INSERT INTO tbl_Booking_Category (Type, Sort, Active) VALUES (3, 0, true)")
        Sql(SiteDb, "INSERT INTO tbl_Booking_Category_Texts (CategoryId, LanguageId, Name, Description) VALUES (@p0, 6, @p1, '')", cat, Name)
        Dim service = Id("INSERT INTO tbl_Booking_Person_Service (CategoryId, Time, ReservationBefore, ReservationAfter, ServiceConnect, Addons, Price, NotBookable, BookMin, BookMax, CancelMin, Sort, Active, StartInterval) VALUES (@p0, 60, 0, 0, '', '', 100, false, 0, 0, 60, 0, true, 1)", cat)
        Sql(SiteDb, "INSERT INTO tbl_Booking_Person_Service_Texts (ServiceId, LanguageId, Name, Description) VALUES (@p0, 6, @p1, '')", service, Name)
        ' SchemaId and ServiceId are passed as their string forms, and CategoryId is 0 here,
        ' unlike the service, which has its own category.
        Dim person = Id("INSERT INTO tbl_Booking_Person (CategoryId, Name, SchemaId, ServiceId, Mail, Active) VALUES (0, @p0, @p1, @p2, '', true)", Name, schema.ToString, service.ToString)
        Return {person, service}
    End Function

    ''' <summary>A one-off event at Day 10:00 with 5 places; returns schema and service ids.</summary>
    Shared Function AddEvent(Name As String) As Integer()
        Dim cat = Id("INSERT INTO tbl_Booking_Category (Type, Sort, Active) VALUES (3, 0, true)")
        Sql(SiteDb, "INSERT INTO tbl_Booking_Category_Texts (CategoryId, LanguageId, Name, Description) VALUES (@p0, 6, @p1, '')", cat, Name)
        Dim service = Id("INSERT INTO tbl_Booking_Place_Service (CategoryId, Time, Addons, Price, BookMin, BookMax, CancelMin, Active) VALUES (@p0, 90, '', 200, 0, 0, 60, true)", cat)
        Sql(SiteDb, "INSERT INTO tbl_Booking_Place_Service_Texts (ServiceId, LanguageId, Name, Description) VALUES (@p0, 6, @p1, '')", service, Name)
        ' WeekDay -1 with Day 10:00 to Day.AddHours(11.5), that is 11:30, gives a single 90-minute
        ' occurrence matching the service Time of 90.
        Dim schema = Id("INSERT INTO tbl_Booking_Place_Schema (ServiceId, Places, Mail, TimeFrom, TimeTo, WeekDay, Active) VALUES (@p0, 5, '', @p1, @p2, -1, true)",
                        service, Day.AddHours(10), Day.AddHours(11.5))
        Return {schema, service}
    End Function

    Shared Function AddBookingPage(Tag As String) As String
        ' The module tag goes between pipes in the body of a new page with a unique name, and the
        ' page's URL is returned.
        Dim url = PageTests.AddPage(Unique("book"), "<p>|" & Tag & "|</p>")
        ' Changed is given every booking cache name after the page is added, so the page reads the
        ' rows the Add helpers inserted.
        Changed(Caches)
        Return url
    End Function

    ''' <summary>Posts the page's server form back as a browser does: its hidden fields, the customer fields, the button.</summary>
    Shared Function PostBack(Url As String, Page As String, Button As String, Fields As Dictionary(Of String, String)) As Reply
        Dim form As New List(Of String)
        ' Only input and select tags that carry a name are matched. Values are taken from the
        ' tag's own value attribute, so a select keeps an empty value unless Fields supplies one.
        For Each m As Match In Regex.Matches(Page, "<(?:input|select)[^>]*name=""([^""]+)""[^>]*>")
            ' The key is the part after the last $, so an ASP.NET-style name such as
            ' ctl00$Main$FirstName yields FirstName, which is what Fields and Button are matched
            ' against. A name without $ is used whole, because LastIndexOf returns -1.
            Dim name = m.Groups(1).Value, key = name.Substring(name.LastIndexOf("$") + 1)
            Dim value = Regex.Match(m.Value, "value=""([^""]*)""").Groups(1).Value
            ' A browser posts only the clicked submit button; every other submit input is dropped,
            ' so the server sees just Button.
            If m.Value.Contains("type=""submit""") AndAlso key <> Button Then Continue For
            If Fields.ContainsKey(key) Then value = Fields(key)
            ' Country is always sent as 43, the same value CartTests sets as the shop's default
            ' country, whatever Fields holds.
            If key = "Country" Then value = "43"
            ' Attribute values in the page are HTML-encoded, so they are decoded first and then
            ' URL-encoded for the form body; without the decode, entities such as &amp; would be
            ' posted literally.
            form.Add(WebUtility.UrlEncode(name) & "=" & WebUtility.UrlEncode(WebUtility.HtmlDecode(value)))
        Next
        Return Request(Url, String.Join("&", form))
    End Function

    Shared Function Customer(Mail As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"FirstName", "Ann"}, {"LastName", "Berg"}, {"Address1", "Street 1"}, {"Zipcode", "12345"},
                                                       {"City", "Town"}, {"Phone", "0701234567"}, {"Mail", Mail}}
    End Function

    Shared Function MailTo(Address As String) As Integer
        ' Each file in MailFolder is counted once if it contains Address. The unique names from
        ' Unique keep counts from other tests out, so 1 means exactly one mail reached that
        ' address.
        Return Directory.GetFiles(MailFolder).Count(Function(f) File.ReadAllText(f).Contains(Address))
    End Function

    Shared Function ObjectQuery(Obj As Integer(), Action As String) As String
        ' The search runs on Day from 10:00 to 12:00 for the object's category (Obj(1)) and object
        ' (Obj(0)); Rules_ObjectAvailability rewrites the sth and xeth pairs to move the hours.
        Return "?d=" & Action & "&c=" & Obj(1) & "&sc=0&sd=" & Day.ToString("yyyy-MM-dd") & "&sth=10&stm=0&ed=" & Day.ToString("yyyy-MM-dd") & "&xeth=12&etm=0&oid=" & Obj(0) & "&a="
    End Function

    <Fact>
    Public Sub SearchAndBookAnObject()
        Dim name = Unique("room"), mail = name & "@customer.example.com"
        Dim obj = AddObject(name)
        Dim url = AddBookingPage("bookingobject")
        Assert.Contains(name, Request(url).Body)
        Dim found = Request(url & ObjectQuery(obj, "otime")).Body
        Assert.Contains("<h2>" & name & "</h2>", found)
        ' Two hours at the hourly price of 100 gives the 200 kr quoted by the price feed.
        Assert.Contains("<price>200 kr</price>", Request("/en/objectprice.cal", "start=" & Day.ToString("yyyy-MM-dd") & " 10:00&end=" & Day.ToString("yyyy-MM-dd") & " 12:00&objectid=" & obj(0) & "&addons=&language=6").Body)
        Dim checkout = Request(url & ObjectQuery(obj, "obook")).Body
        ' The checkout page's own form is posted back to the same obook URL, so its hidden fields
        ' carry the server state and the Book button places the booking.
        Dim done = PostBack(url & ObjectQuery(obj, "obook"), checkout, "Book", Customer(mail)).Body
        Assert.Contains("Booking confirmed", done)
        ' The stored price matches the quoted 200.
        Assert.Equal(200D, CDec(Sql(SiteDb, "SELECT Price FROM tbl_Booking_Objects_Booking WHERE ObjectId = @p0 AND Mail = @p1", obj(0), mail)))
        Assert.Equal(1, MailTo(mail))
        ' One mail goes to the customer and one to the object's own address set in AddObject.
        Assert.Equal(1, MailTo(name & "@example.com"))
    End Sub

    <Fact>
    Public Sub BookAPersonAndTheSlotIsCheckedAgain()
        Dim name = Unique("hair"), mail = name & "@customer.example.com"
        Dim ids = AddPerson(name)
        Dim url = AddBookingPage("bookingperson")
        Assert.Contains(name, Request(url).Body)
        ' The search step for the service id must offer person times before a time can be chosen.
        Assert.Contains("PersonTime", Request(url & "?d=bookingsearch&s=" & ids(1)).Body)
        Dim feed = Request("/en/person.cal?d=" & Day.ToString("yyyy-MM-dd") & "&p=" & ids(0) & "&s=" & ids(1)).Body
        ' With a 60-minute service and StartInterval 1, 09:00 is one of the free times the feed
        ' lists for Day.
        Assert.Contains("<TimeFrom>" & Day.ToString("yyyy-MM-dd") & " 09:00:00</TimeFrom>", feed)
        Dim final = url & "?d=bookingfinal&p=" & ids(0) & "&t=" & Uri.EscapeDataString(Day.ToString("yyyy-MM-dd") & " 09:00") & "&s=" & ids(1) & "&a="
        Dim checkout = Request(final).Body
        Assert.Contains("Booking confirmed", PostBack(final, checkout, "Book", Customer(mail)).Body)
        ' The same checkout page is posted a second time. The slot is checked again at booking, so
        ' the repeat is refused rather than saved twice.
        Assert.Contains("no longer available", PostBack(final, checkout, "Book", Customer(mail)).Body)
        ' Only the first post was stored.
        Assert.Equal(1, CInt(Sql(SiteDb, "SELECT count(*) FROM tbl_Booking_Person_Booking WHERE PersonId = @p0", ids(0))))
        ' After the booking, 09:00 no longer appears among the person's free times.
        Assert.DoesNotContain(Day.ToString("yyyy-MM-dd") & " 09:00:00</TimeFrom>", Request("/en/person.cal?d=" & Day.ToString("yyyy-MM-dd") & "&p=" & ids(0) & "&s=" & ids(1)).Body)
        Assert.Equal(1, MailTo(mail))
    End Sub

    <Fact>
    Public Sub BookAPlaceAtAnEvent()
        Dim name = Unique("course"), mail = name & "@customer.example.com"
        Dim ids = AddEvent(name)
        Dim url = AddBookingPage("bookingplace")
        Assert.Contains(name, Request(url).Body)
        Dim feed = Request("/en/place.cal?lang=6&s=" & ids(1) & "&d=" & Day.ToString("yyyy-MM-dd")).Body
        ' The place feed for the service lists the event's schema id with all five places still
        ' free.
        Assert.Contains("<id>" & ids(0) & "</id>", feed)
        Assert.Contains("<places>5</places>", feed)
        Dim final = url & "?d=bookingfinal&e=" & ids(0) & "&t=" & Uri.EscapeDataString(Day.ToString("yyyy-MM-dd") & " 10:00")
        Dim checkout = Request(final).Body
        Assert.Contains(name, checkout)
        ' the event's day at another hour is no time of the event, so it can't be booked
        Assert.Contains("$Book""", checkout)
        ' Uri.EscapeDataString turned " 10:00" into %2010%3A00, so this replacement moves the
        ' request to 11:00 on the same day.
        Assert.DoesNotContain("$Book""", Request(final.Replace("%2010%3A00", "%2011%3A00")).Body)
        Assert.Contains("Booking confirmed", PostBack(final, checkout, "Book", Customer(mail)).Body)
        Assert.Equal(1, CInt(Sql(SiteDb, "SELECT count(*) FROM tbl_Booking_Place_Booking WHERE SchemaId = @p0 AND Mail = @p1", ids(0), mail)))
        ' One booking takes one of the five places, so the feed now shows 4.
        Assert.Contains("<places>4</places>", Request("/en/place.cal?lang=6&s=" & ids(1) & "&d=" & Day.ToString("yyyy-MM-dd")).Body)
        Assert.Equal(1, MailTo(mail))
    End Sub

    <Fact>
    Public Sub CancelABookingAndRefuseAfterTheDeadline()
        Dim name = Unique("boat"), mail = name & "@customer.example.com"
        Dim obj = AddObject(name)
        Dim late = AddObject(name & "late", 60 * 24 * 7)
        Dim url = AddBookingPage("bookingobject")
        Dim guid = Unique("g"), lateGuid = Unique("g")
        ' Both bookings are inserted directly for Day 10:00–12:00 with known GUIDs, so the cancel
        ' page can be reached without booking through the site.
        For Each b In {New Object() {obj(0), guid}, New Object() {late(0), lateGuid}}
            Sql(SiteDb, "INSERT INTO tbl_Booking_Objects_Booking (BookingGUID, ObjectId, TimeFrom, TimeTo, Price, FirstName, LastName, Mail) VALUES (@p0, @p1, @p2, @p3, 200, 'Ann', 'Berg', @p4)",
                b(1), b(0), Day.AddHours(10), Day.AddHours(12), mail)
        Next
        ' Changed is called for the booking data after the direct inserts, so the cancel page can
        ' find the two rows.
        Changed("DataTypes.Booking.Objects.Booking")
        Dim page = Request(url & "?d=bookingcancel&bg=" & guid).Body
        ' Cancelling needs no customer fields, only the page's hidden fields and the Cancel
        ' button.
        Assert.Contains("The booking is cancelled", PostBack(url & "?d=bookingcancel&bg=" & guid, page, "Cancel", New Dictionary(Of String, String)).Body)
        Assert.Equal(0, CInt(Sql(SiteDb, "SELECT count(*) FROM tbl_Booking_Objects_Booking WHERE BookingGUID = @p0", guid)))
        ' The cancellation sends one mail to the customer.
        Assert.Equal(1, MailTo(mail))
        Dim refused = Request(url & "?d=bookingcancel&bg=" & lateGuid).Body
        Assert.Contains("The time to cancel the booking has passed", refused)
        ' Past the deadline, the page explains the refusal and offers no cancel button.
        Assert.DoesNotContain("Cancel booking", refused)
    End Sub
    ''' <summary>
    ''' Times are posted as yyyy-MM-dd HH:mm to the price feed; Addons is an addon id or empty.
    ''' </summary>
    Shared Function Price(Obj As Integer, TimeFrom As Date, TimeTo As Date, Optional Addons As String = "") As String
        Return Request("/en/objectprice.cal", "start=" & TimeFrom.ToString("yyyy-MM-dd HH:mm") & "&end=" & TimeTo.ToString("yyyy-MM-dd HH:mm") &
                       "&objectid=" & Obj & "&addons=" & Addons & "&language=6").Body
    End Function

    <Fact>
    Public Sub Rules_ObjectPrice_AddonOnceAndDayRateBeforeHours()
        Dim obj = AddObject(Unique("car"))
        Dim addon = Id("INSERT INTO tbl_Booking_Addon (Price, Active) VALUES (40, true)")
        Sql(SiteDb, "INSERT INTO tbl_Booking_Objects_Addon (ObjectId, AddonId, PriceType) VALUES (@p0, @p1, 0)", obj(0), addon)
        Sql(SiteDb, "INSERT INTO tbl_Booking_Objects_Price (ObjectId, TypeId, Price, CountFrom, CountTo, UseDateLimits, DateLimitStart, DateLimitEnd) VALUES (@p0, 2, 500, 1, 0, false, '2000-01-01', '2000-01-01')", obj(0))
        Changed(Caches)
        ' Two hours at 100 plus the addon's 40, charged once rather than per hour: 200 + 40 = 240.
        Assert.Contains("<price>240 kr</price>", Price(obj(0), Day.AddHours(10), Day.AddHours(12), addon.ToString))
        ' Day 10:00 to Day+1 12:00 is 26 hours. The day rate of 500 (TypeId 2) covers 24 of them
        ' and the last 2 are hourly: 500 + 2 × 100 = 700.
        Assert.Contains("<price>700 kr</price>", Price(obj(0), Day.AddHours(10), Day.AddHours(36)))
        ' a Mon–Thu day rate from two days leaves a single weekday to the hourly rate, not free
        Dim weekday = AddObject(Unique("car")), monday = Day.AddDays((8 - CInt(Day.DayOfWeek)) Mod 7)
        ' The TypeId 3 rate of 300 needs at least two days (CountFrom 2).
        Sql(SiteDb, "INSERT INTO tbl_Booking_Objects_Price (ObjectId, TypeId, Price, CountFrom, CountTo, UseDateLimits, DateLimitStart, DateLimitEnd) VALUES (@p0, 3, 300, 2, 0, false, '2000-01-01', '2000-01-01')", weekday(0))
        Changed(Caches)
        ' Monday 10:00 to Tuesday 10:00 is one day, too short for the two-day rate, so 24 hours at
        ' 100 gives 2400. \D? allows a thousands separator of any one character.
        Assert.Matches("<price>2\D?400 kr</price>", Price(weekday(0), monday.AddHours(10), monday.AddHours(34)))
    End Sub

    <Fact>
    Public Sub Rules_ObjectAvailability_OpeningHoursAndOverlap()
        Dim free = AddObject(Unique("hall")), taken = AddObject(Unique("hall"))
        Dim url = AddBookingPage("bookingobject")
        ' The taken hall is booked 11:00–13:00, which overlaps the 10:00–12:00 search window.
        Sql(SiteDb, "INSERT INTO tbl_Booking_Objects_Booking (BookingGUID, ObjectId, TimeFrom, TimeTo, Price, Mail) VALUES (@p0, @p1, @p2, @p3, 100, '')",
            Unique("g"), taken(0), Day.AddHours(11), Day.AddHours(13))
        Changed("DataTypes.Booking.Objects.Booking")
        Dim found = Request(url & ObjectQuery(free, "otime")).Body
        ' The object's element id is obj plus its id, so these checks look for a specific hall in
        ' the results.
        Assert.Contains("id=""obj" & free(0) & """", found)
        Assert.DoesNotContain("id=""obj" & taken(0) & """", Request(url & ObjectQuery(taken, "otime")).Body)
        ' 06:00–07:00 ends before the 08:00 opening, so even the free hall must not be offered.
        Dim early = ObjectQuery(free, "otime").Replace("&sth=10&", "&sth=6&").Replace("&xeth=12&", "&xeth=7&")
        Assert.DoesNotContain("id=""obj" & free(0) & """", Request(url & early).Body)
    End Sub
End Class
