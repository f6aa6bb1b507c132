Imports QuasaDex.DataTypes
Imports DT = QuasaDex.DataTypes.Booking
Imports H = QuasaDex.Handlers.Booking

''' <summary>
''' Code of the booking user controls (~/UserControls/Booking/*/*.ascx): each control shows what its handler
''' hands it and calls the handler back (BookTime, CancelBooking).
''' </summary>
Namespace BookingControls
    ''' <summary>What every booking control is handed, and small helpers for the markup.</summary>
    Public MustInherit Class BookingControl
        Inherits UserControl
        ''' <summary>
        ''' The handler sets these before the control joins the page, because OnInit reads them.
        ''' Name matches texts against LanguageId.
        ''' </summary>
        Public Property LanguageId As Integer
        Public Property IsMobile As Boolean

        ''' <summary>
        ''' Markup and controls come out in call order, so literals written here and controls added
        ''' between them render in exactly the sequence of the calls.
        ''' </summary>
        Protected Sub Html(Text As String)
            Controls.Add(New LiteralControl(Text))
        End Sub

        ''' <summary>
        ''' The items are late-bound, so each must have LanguageId and Name. The first text in the
        ''' page's language wins and its name is HTML-encoded. With no such text the result is an
        ''' empty string.
        ''' </summary>
        Protected Function Name(Texts As IEnumerable(Of Object)) As String
            Dim t = Texts.FirstOrDefault(Function(n) n.LanguageId = LanguageId)
            Return If(t Is Nothing, "", HttpUtility.HtmlEncode(t.Name))
        End Function

        ''' <summary>The query of the address the browser asked for, with the given keys set.</summary>
        Protected Function Link(ParamArray Pairs() As String) As String
            ' Starts from RawUrl, the address the browser sent, so keys already in its query are
            ' kept. Keys come in pairs, and an odd trailing key is dropped by the loop bound.
            ' Example: /x?d=list&a=1 with (d, obook, oid, 5, a, empty) gives ?d=obook&a=&oid=5:
            ' existing keys are replaced in place and new ones are appended.
            Dim raw = Page.Request.RawUrl
            Dim q = HttpUtility.ParseQueryString(If(raw.Contains("?"), raw.Substring(raw.IndexOf("?") + 1), ""))
            For i = 0 To Pairs.Length - 2 Step 2
                q(Pairs(i)) = Pairs(i + 1)
            Next
            Return "?" & q.ToString
        End Function

        ''' <summary>
        ''' Both ends use one fixed year-month-day hour:minute pattern inside a single BookingTime
        ''' span.
        ''' </summary>
        Protected Shared Function Period(TimeFrom As Date, TimeTo As Date) As String
            Return "<span class=""BookingTime"">" & TimeFrom.ToString("yyyy-MM-dd HH:mm") & " - " & TimeTo.ToString("yyyy-MM-dd HH:mm") & "</span>"
        End Function
    End Class

    ''' <summary>The customer form of a checkout; the subclass books through its handler.</summary>
    Public MustInherit Class CheckoutControl
        Inherits BookingControl
        ''' <summary>
        ''' The handler fills these before Init, since OnInit builds the summary and fields from
        ''' them.
        ''' </summary>
        Public Property BookingPrice As String
        Public Property TimeFrom As Date
        Public Property TimeTo As Date
        Public Property TimeCancelMin As Date
        Public Property PhoneMandatory As Boolean
        Public Property ValidatePno As DT.Settings.tValidatePno
        Public Property NewsletteraddAtCheckout As Boolean
        Public Property CountriesList As List(Of Country)
        Public Property tUser As SiteFunctions.PasswordProtection
        Public Property PaymentControl As Control

        ''' <summary>
        ''' Filled in OnInit and keyed by field id. It stays empty when the time is unavailable, so
        ''' Field only works after the fields exist.
        ''' </summary>
        Private ReadOnly Fields As New Dictionary(Of String, TextBox)
        Private ReadOnly CountryList As New DropDownList With {.ID = "Country"}
        Private ReadOnly Newsletter As New CheckBox With {.ID = "Newsletter", .Text = "Newsletter"}
        ''' <summary>
        ''' Holds the chosen payment as posted by the browser. PaymentId interprets it.
        ''' </summary>
        Private ReadOnly Payment As New HiddenField With {.ID = "Payment"}
        Private ReadOnly Result As New Label With {.ID = "Result", .CssClass = "BookingResult"}

        ''' <summary>
        ''' The subclass supplies the summary text, whether the time can still be booked, and the
        ''' booking call itself. AddChoices lets it insert its own inputs ahead of the customer
        ''' fields.
        ''' </summary>
        Protected MustOverride ReadOnly Property Summary As String
        Protected MustOverride ReadOnly Property Available As Boolean
        Protected MustOverride Function Book(ByRef Err As String, ByRef BookingId As Integer) As Boolean
        Protected Overridable Sub AddChoices()
        End Sub

        ''' <summary>
        ''' The controls are rebuilt with fixed ids on every request, so on a postback they exist
        ''' before posted values and the Book click are applied to them.
        ''' </summary>
        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            Html("<div class=""BookingCheckout""><div class=""BookingSummary"">" & Summary & " " & Period(TimeFrom, TimeTo) &
                 " <span class=""BookingPrice"">" & BookingPrice & "</span></div>")
            ' An unavailable time closes the outer div and stops here. No fields and no Book
            ' button are created, so Book cannot be reached.
            If Not Available Then
                Html("<div class=""BookingWarning"">The time is no longer available.</div></div>")
                Return
            End If
            AddChoices()
            ' Each id serves as its label text and as its key in Fields, which Field reads back.
            For Each f In {"FirstName", "LastName", "Company", "OrgNo", "Address1", "Address2", "Zipcode", "City", "Phone", "Mobile", "Fax", "Mail", "Comment"}
                Fields(f) = New TextBox With {.ID = f}
                Html("<div><label>" & f & "</label> ")
                Controls.Add(Fields(f))
                Html("</div>")
            Next
            ' Prefills from the logged-in user only on first display. On a postback the posted
            ' values stand.
            If tUser IsNot Nothing AndAlso Not Page.IsPostBack Then
                Fields("FirstName").Text = tUser.FirstName : Fields("LastName").Text = tUser.LastName : Fields("Mail").Text = tUser.Mail
            End If
            ' A missing country list gives an empty dropdown, and CountryId then reads 0.
            For Each c In If(CountriesList, New List(Of Country))
                CountryList.Items.Add(New ListItem(c.Name, c.CountryId.ToString))
            Next
            Controls.Add(CountryList)
            ' The newsletter box is added only when allowed. Otherwise it never posts, and
            ' NewsletterAdd stays False.
            If NewsletteraddAtCheckout Then Controls.Add(Newsletter)
            If PaymentControl IsNot Nothing Then Controls.Add(PaymentControl)
            ' The hidden Payment field sits in its own BookingPayment div after any payment
            ' control the handler supplied.
            Html("<div class=""BookingPayment"">") : Controls.Add(Payment) : Html("</div>")
            Dim Submit As New Button With {.ID = "Book", .Text = "Book"}
            AddHandler Submit.Click, AddressOf BookClick
            Controls.Add(Submit)
            Controls.Add(Result)
            Html("</div>")
        End Sub

        ''' <summary>
        ''' Returns trimmed text and throws for a key not created in OnInit.
        ''' </summary>
        Protected Function Field(Key As String) As String
            Return Fields(Key).Text.Trim
        End Function
        Protected ReadOnly Property CountryId As Integer
            Get
                ' A value that is empty or not numeric gives 0.
                Return If(IsNumeric(CountryList.SelectedValue), CInt(CountryList.SelectedValue), 0)
            End Get
        End Property
        Protected ReadOnly Property NewsletterAdd As Boolean
            Get
                Return Newsletter.Checked
            End Get
        End Property
        Protected ReadOnly Property PaymentId As Integer
            Get
                ' Mono writes a payment RadioButton's own id as its first value, so a browser sends that id.
                Dim Chosen = TryCast(FindControl(Payment.Value), RadioButton)
                ' If the posted value is the id of a RadioButton in this control, that button's
                ' value attribute is used. Otherwise the value itself is used. Example: an id
                ' whose button has value 3 gives 3; a plain 7 gives 7; anything non-numeric gives
                ' 0.
                Dim Value = If(Chosen Is Nothing, Payment.Value, Chosen.Attributes("value"))
                Return If(IsNumeric(Value), CInt(Value), 0)
            End Get
        End Property

        ''' <summary>
        ''' Err starts empty and BookingId at zero, and the subclass's Book fills them. On success,
        ''' any note left in Err is shown encoded after the number. On failure, only the encoded
        ''' error is shown.
        ''' </summary>
        Private Sub BookClick(sender As Object, e As EventArgs)
            Dim Err As String = "", BookingId As Integer = 0
            If Book(Err, BookingId) Then
                Result.Text = "Booking confirmed. Booking number: <span class=""BookingId"">" & BookingId & "</span> " & HttpUtility.HtmlEncode(Err)
            Else
                Result.Text = "<span class=""BookingError"">" & HttpUtility.HtmlEncode(Err) & "</span>"
            End If
        End Sub
    End Class

    ''' <summary>Shows a booking and cancels it through the handler while that is allowed.</summary>
    Public MustInherit Class CancelControl
        Inherits BookingControl
        Public Property BookingPrice As String
        Public Property TimeCancelMin As Date
        Public Property MyWarning As String
        Public Property OverrideStopError As Boolean
        Private ReadOnly Result As New Label With {.ID = "Result", .CssClass = "BookingResult"}

        Protected MustOverride ReadOnly Property Summary As String
        Protected MustOverride Function Cancel() As Boolean

        Private ReadOnly Property Allowed As Boolean
            Get
                ' True only while the cancel deadline is strictly later than the server's clock
                ' and the override is off. A deadline equal to now already refuses.
                Return Not OverrideStopError AndAlso TimeCancelMin > Date.Now
            End Get
        End Property

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            Html("<div class=""BookingCancel""><div class=""BookingSummary"">" & Summary & " <span class=""BookingPrice"">" & BookingPrice & "</span></div>")
            ' The warning is written only when it is non-empty, and it is encoded.
            If MyWarning <> "" Then Html("<div class=""BookingWarning"">" & HttpUtility.HtmlEncode(MyWarning) & "</div>")
            ' The button is created only if cancelling is allowed while the control is built.
            If Allowed Then
                Dim Submit As New Button With {.ID = "Cancel", .Text = "Cancel booking"}
                ' Allowed is checked again when the click runs, and AndAlso skips Cancel once the
                ' deadline has passed. Both failure paths show the same message.
                AddHandler Submit.Click, Sub() Result.Text = If(Allowed AndAlso Cancel(), "The booking is cancelled.", "Unable to cancel the booking.")
                Controls.Add(Submit)
            End If
            ' Result is added even without a button, so the block keeps one layout.
            Controls.Add(Result)
            Html("</div>")
        End Sub
    End Class

    ''' <summary>
    ''' Writes plain HTML inputs rather than server controls. The search runs entirely in the
    ''' browser by changing the address.
    ''' </summary>
    Public Class ObjectsSearch01
        Inherits BookingControl
        Public Property CategoryList As List(Of DT.Category)
        Public Property CategorySubList As List(Of DT.Category)
        Public Property MyHandler As H.Objects.Objects

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            Html("<div class=""BookingObjectsSearch"">" & Choice("c", CategoryList) & Choice("sc", CategorySubList))
            ' These suffixes must match the key list in the button script, which reads #bo_ plus
            ' each key, including c and sc for the two selects.
            For Each f In {"sd", "sth", "stm", "ed", "xeth", "etm"}
                Html("<input type=""text"" id=""bo_" & f & """ placeholder=""" & f & """ /> ")
            Next
            ' Navigates to ?d=otime with every key present. A key is empty when its input is
            ' empty, and 0 when no category is chosen.
            Html("<input type=""button"" value=""Search"" onclick=""var q='?d=otime';$.each(['c','sc','sd','sth','stm','ed','xeth','etm'],function(i,k){q+='&'+k+'='+encodeURIComponent($('#bo_'+k).val()||'');});location.href=q;"" /></div>")
        End Sub

        Private Function Choice(Key As String, List As List(Of DT.Category)) As String
            ' An empty option with value 0 comes first, so no category is the default.
            Dim s = "<select id=""bo_" & Key & """><option value=""0""></option>"
            For Each c In List
                s &= "<option value=""" & c.CategoryId & """>" & Name(c.TextsList) & "</option>"
            Next
            Return s & "</select> "
        End Function
    End Class

    Public Class Objects01
        Inherits BookingControl
        Public Property ObjectsList As List(Of DT.Objects.Objects)
        Public Property ObjectDates As List(Of H.Objects.Objects.ObjectDates)
        Public Property MyHandler As H.Objects.Objects

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            ' SetPrice(o) gathers the checked inputs whose id is chbAddon followed by the object
            ' id. It cuts off 8 plus the id's length to leave addon ids, joins them with
            ' semicolons and appends them encoded to data-link as the Book href. It then posts the
            ' window, object, addons and language to objectprice.cal and writes the returned price
            ' element into the price span. Example: object 12 with chbAddon123 checked yields
            ' addon 3.
            Html("<script>function SetPrice(o){var a=$('input[id^=chbAddon'+o+']:checked').map(function(){return this.id.substring(8+(''+o).length);}).get().join(';');" &
                 "var d=$('#obj'+o);$('#book'+o).attr('href',d.data('link')+encodeURIComponent(a));" &
                 "$.post('objectprice.cal',{start:d.data('start'),end:d.data('end'),objectid:o,addons:a,language:" & LanguageId & "},function(x){$('#price'+o).text($(x).find('price').text());});}" &
                 "$(function(){$('.BookingObject').each(function(){SetPrice($(this).data('id'));});});</script>")
            For Each o In ObjectsList
                ' Each object's window is the ObjectDates entry with the same ObjectId. Its ends
                ' go into data attributes for SetPrice.
                Dim d = ObjectDates.Find(Function(n) n.ObjectId = o.ObjectId)
                ' Link sets a to empty last, so a query without a ends in a=, where SetPrice
                ' appends the addon list.
                Html("<div class=""BookingObject"" id=""obj" & o.ObjectId & """ data-id=""" & o.ObjectId & """ data-start=""" & d.DateStart.ToString("yyyy-MM-dd HH:mm") &
                     """ data-end=""" & d.DateEnd.ToString("yyyy-MM-dd HH:mm") & """ data-link=""" & Link("d", "obook", "oid", o.ObjectId.ToString, "a", "") & """><h2>" & Name(o.TextsList) & "</h2>" &
                     Period(d.DateStart, d.DateEnd) & " <span class=""BookingPrice"" id=""price" & o.ObjectId & """></span>")
                ' Handler-built controls are added between the heading literals and the Book link,
                ' so they render inside the object's div.
                Controls.Add(MyHandler.ImageControl(o.ImagesList))
                Controls.Add(MyHandler(o.ObjectId))
                ' Without script, the link keeps the empty addon list.
                Html("<a class=""BookingLink"" id=""book" & o.ObjectId & """ href=""" & Link("d", "obook", "oid", o.ObjectId.ToString, "a", "") & """>Book</a></div>")
            Next
        End Sub
    End Class

    Public Class ObjectsCheckout01
        Inherits CheckoutControl
        Public Property MyObject As DT.Objects.Objects
        Public Property AddonsList As List(Of DT.Objects.Objects.Addon)
        Public Property Price As Double
        Public Property MyWarning As H.Objects.Objects.WarningMessage
        Public Property MyHandler As H.Objects.Objects

        Protected Overrides ReadOnly Property Summary As String
            Get
                Return Name(MyObject.TextsList)
            End Get
        End Property
        Protected Overrides ReadOnly Property Available As Boolean
            Get
                ' The time counts as bookable only when the handler reported no warning.
                Return MyWarning = H.Objects.Objects.WarningMessage.None
            End Get
        End Property
        Protected Overrides Function Book(ByRef Err As String, ByRef BookingId As Integer) As Boolean
            ' Passes the trimmed customer fields with the object, window, addons and price.
            ' PaymentId supplies the payment, and Err and BookingId come back by reference.
            Return MyHandler.BookTime(Field("FirstName"), Field("LastName"), Field("Company"), Field("OrgNo"), Field("Address1"), Field("Address2"),
                                      Field("Zipcode"), Field("City"), CountryId, Field("Phone"), Field("Mobile"), Field("Fax"), Field("Mail"), Field("Comment"),
                                      NewsletterAdd, MyObject, TimeFrom, TimeTo, TimeCancelMin, AddonsList, Price, Err, BookingId, PaymentId)
        End Function
    End Class

    Public Class ObjectsCancel01
        Inherits CancelControl
        Public Property MyObject As DT.Objects.Objects
        Public Property tBooking As DT.Objects.Booking
        Public Property AddonsList As List(Of DT.Objects.Objects.Addon)
        Public Property MyHandler As H.Objects.Objects

        Protected Overrides ReadOnly Property Summary As String
            Get
                ' Object name followed by the booked period.
                Return Name(MyObject.TextsList) & " " & Period(tBooking.TimeFrom, tBooking.TimeTo)
            End Get
        End Property
        Protected Overrides Function Cancel() As Boolean
            ' Cancels by booking id. The Boolean result picks the message in CancelControl.
            Return MyHandler.CancelBooking(tBooking.BookingId)
        End Function
    End Class

    Public Class Person01
        Inherits BookingControl
        Public Property PersonList As List(Of DT.Person.Person)
        Public Property ServiceList As List(Of DT.Person.Service)
        Public Property MyHandler As H.Person.Person

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            Html("<div class=""BookingServices"">")
            For Each s In ServiceList
                ' Each service links to the same page with d=bookingsearch and s set to its id,
                ' keeping other query keys. Time is shown in minutes, and the handler formats the
                ' price.
                Html("<div class=""BookingService""><a href=""" & Link("d", "bookingsearch", "s", s.ServiceId.ToString) & """>" & Name(s.TextsList) & "</a> " &
                     s.Time & " min <span class=""BookingPrice"">" & MyHandler.PriceString(s.Price) & "</span></div>")
            Next
            Html("</div>")
        End Sub
    End Class

    Public Class PersonTime01
        Inherits BookingControl
        Public Property PersonList As List(Of DT.Person.Person)
        Public Property ServiceList As List(Of DT.Person.Service)
        Public Property AddonsList As List(Of DT.Addon)
        Public Property MyHandler As H.Person.Person
        Public Property HideDuplicateTimes As Boolean

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            ' Only the first service is used: its id goes into the script and the final links, and
            ' its name into the heading.
            Dim s = ServiceList(0).ServiceId.ToString
            ' The person select starts with an empty option of value 0, which the script sends as
            ' p.
            Html("<div class=""BookingPersonTime""><h2>" & Name(ServiceList(0).TextsList) & "</h2><select id=""bp_p""><option value=""0""></option>")
            For Each p In PersonList
                Html("<option value=""" & p.PersonId & """>" & HttpUtility.HtmlEncode(p.Name) & "</option>")
            Next
            Html("</select>")
            ' The class bp_a lets the script collect the ticked addon ids.
            For Each a In AddonsList
                Html("<label><input type=""checkbox"" class=""bp_a"" value=""" & a.AddonId & """ /> " & Name(a.TextsList) & "</label>")
            Next
            ' bpDay starts at today in the browser. Week(n) moves it n days, then asks person.cal
            ' for that date, the selected person, the service and the lower-case hidedup flag.
            ' Each returned time becomes a bookingfinal link from the first 16 characters of its
            ' TimeFrom. Addon ids are read when the links are built, so later ticks only count
            ' after a reload. Week(0) on load and on a person change reloads without moving.
            Html("<div id=""bp_times""></div><input type=""button"" value=""&lt;"" onclick=""Week(-7)"" /><input type=""button"" value=""&gt;"" onclick=""Week(7)"" /></div>" &
                 "<script>var bpDay=new Date();function Week(n){bpDay.setDate(bpDay.getDate()+n);$.get('person.cal',{d:bpDay.toISOString().substring(0,10),p:$('#bp_p').val(),s:'" & s &
                 "',hidedup:'" & HideDuplicateTimes.ToString.ToLower & "'},function(x){var h='';$(x).find('time').each(function(){var t=$(this).find('TimeFrom').text().substring(0,16);" &
                 "h+='<a href=""?d=bookingfinal&s=" & s & "&p='+$(this).find('PersonId').text()+'&t='+encodeURIComponent(t)+'&a='+$('.bp_a:checked').map(function(){return this.value;}).get().join(';')+'"">'+t+'</a> ';});" &
                 "$('#bp_times').html(h);});}$(function(){Week(0);$('#bp_p').change(function(){Week(0);});});</script>")
        End Sub
    End Class

    Public Class PersonCheckout01
        Inherits CheckoutControl
        Public Property tPerson As DT.Person.Person
        Public Property ServiceList As List(Of DT.Person.Service)
        Public Property AddonsList As List(Of DT.Addon)
        Public Property Price As Double
        Public Property MyWarning As H.Person.Person.WarningMessage
        Public Property MyHandler As H.Person.Person

        Protected Overrides ReadOnly Property Summary As String
            Get
                ' Service names are joined by commas, then the encoded person name is added.
                ' Example: services Cut and Wash with person P give "Cut, Wash, P".
                Return String.Join(", ", ServiceList.Select(Function(s) Name(s.TextsList))) & ", " & HttpUtility.HtmlEncode(tPerson.Name)
            End Get
        End Property
        Protected Overrides ReadOnly Property Available As Boolean
            Get
                ' Bookable only while the handler's warning is None.
                Return MyWarning = H.Person.Person.WarningMessage.None
            End Get
        End Property
        Protected Overrides Function Book(ByRef Err As String, ByRef BookingId As Integer) As Boolean
            ' Same customer fields as the other checkouts, plus the person, all services, addons
            ' and price.
            Return MyHandler.BookTime(Field("FirstName"), Field("LastName"), Field("Company"), Field("OrgNo"), Field("Address1"), Field("Address2"),
                                      Field("Zipcode"), Field("City"), CountryId, Field("Phone"), Field("Mobile"), Field("Fax"), Field("Mail"), Field("Comment"),
                                      NewsletterAdd, tPerson, TimeFrom, TimeTo, TimeCancelMin, ServiceList, AddonsList, Price, Err, BookingId)
        End Function
    End Class

    Public Class PersonCancel01
        Inherits CancelControl
        Public Property tPerson As DT.Person.Person
        Public Property tBooking As DT.Person.Booking
        Public Property ServiceList As List(Of DT.Person.Service)
        Public Property AddonsList As List(Of DT.Addon)
        Public Property MyHandler As H.Person.Person

        Protected Overrides ReadOnly Property Summary As String
            Get
                ' Names of every service, then the booked period.
                Return String.Join(", ", ServiceList.Select(Function(s) Name(s.TextsList))) & " " & Period(tBooking.TimeFrom, tBooking.TimeTo)
            End Get
        End Property
        Protected Overrides Function Cancel() As Boolean
            Return MyHandler.CancelBooking(tBooking.BookingId)
        End Function
    End Class

    Public Class PlaceCheckout01
        Inherits CheckoutControl
        Public Property Service As DT.Place.Service
        Public Property SchemaId As Integer
        Public Property AddonsList As List(Of DT.Addon)
        Public Property MyWarning As H.Person.Person.WarningMessage
        Public Property MyHandler As H.Place.Place
        Public Property Places As Integer
        ''' <summary>
        ''' Count lists the place numbers and Addons the optional extras. AddChoices fills both
        ''' before the customer fields.
        ''' </summary>
        Private ReadOnly Count As New DropDownList With {.ID = "PlaceCount"}
        Private ReadOnly Addons As New CheckBoxList With {.ID = "Addons"}

        Protected Overrides ReadOnly Property Summary As String
            Get
                Return Name(Service.TextsList)
            End Get
        End Property
        Protected Overrides ReadOnly Property Available As Boolean
            Get
                Return MyWarning = H.Person.Person.WarningMessage.None
            End Get
        End Property
        Protected Overrides Sub AddChoices()
            ' Count always holds at least one item, from 1 to Places, but is shown only when
            ' Places is above 0. Example: Places 3 gives 1, 2, 3; Places 0 gives a hidden list
            ' holding only 1.
            For i = 1 To Math.Max(Places, 1)
                Count.Items.Add(i.ToString)
            Next
            If Places > 0 Then Controls.Add(Count)
            For Each a In AddonsList
                Addons.Items.Add(New ListItem(Name(a.TextsList), a.AddonId.ToString))
            Next
            Controls.Add(Addons)
        End Sub
        Protected Overrides Function Book(ByRef Err As String, ByRef BookingId As Integer) As Boolean
            ' Selected addon ids joined by semicolons, such as "3;7", or an empty string when none
            ' is ticked.
            Dim Chosen = String.Join(";", Addons.Items.Cast(Of ListItem).Where(Function(i) i.Selected).Select(Function(i) i.Value))
            ' The count comes from the dropdown's selected value, so the hidden single-item list
            ' passes 1. The price is passed as the displayed BookingPrice string.
            Return MyHandler.BookTime(Field("FirstName"), Field("LastName"), Field("Company"), Field("OrgNo"), Field("Address1"), Field("Address2"),
                                      Field("Zipcode"), Field("City"), CountryId, Field("Phone"), Field("Mobile"), Field("Fax"), Field("Mail"), Field("Comment"),
                                      NewsletterAdd, Service, TimeFrom, TimeTo, TimeCancelMin, Chosen, SchemaId, PaymentId, CInt(Count.SelectedValue), BookingPrice, Err, BookingId)
        End Function
    End Class

    Public Class PlaceCancel01
        Inherits CancelControl
        Public Property tBooking As DT.Place.Booking
        Public Property Service As DT.Place.Service
        Public Property AddonsList As List(Of DT.Addon)
        Public Property MyHandler As H.Place.Place

        Protected Overrides ReadOnly Property Summary As String
            Get
                ' Service name followed by the booked period.
                Return Name(Service.TextsList) & " " & Period(tBooking.TimeFrom, tBooking.TimeTo)
            End Get
        End Property
        Protected Overrides Function Cancel() As Boolean
            ' Cancels by booking id through the place handler.
            Return MyHandler.CancelBooking(tBooking.BookingId)
        End Function
    End Class
End Namespace
