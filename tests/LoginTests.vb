Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Protected pages, log in and out, forgotten password, register, profile and member pages.</summary>
Public Class LoginTests
    ''' <summary>
    ''' Every user made by NewUser gets this password, stored through Security.Encrypt; the
    ''' forgotten-password test expects it back as plain text in the mail.
    ''' </summary>
    Const Pass As String = "secret-pw"
    Const Account As String = "/en/account-catalog/"

    ''' <summary>An active member (unless told otherwise) with password Pass; returns its user name and login GUID.</summary>
    Private Shared Function NewUser(Optional Group As Integer = 0, Optional FromFunction As Integer = 0, Optional Active As Boolean = True) As (Name As String, Guid As String)
        ' The first tuple item is a fresh name from Unique and the second a new GUID string,
        ' returned as Name and Guid; the mail address is built from the name, so tests can find
        ' the member's mail by name plus @example.com.
        Dim User = (Unique("member"), Guid.NewGuid.ToString)
        ' Parameters bind in order to @p0 to @p6, so a plain NewUser() inserts an active member in
        ' group 0 with FromFunction 0.
        Sql(SiteDb, "INSERT INTO tbl_Login_Users (LoginGUID, UserName, Password, Mail, LoginGroup, FromFunction, Active) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
            User.Item2, User.Item1, Functions3DG.Security.Encrypt(Pass), User.Item1 & "@example.com", Group, FromFunction, Active)
        Changed("DataTypes.Users")
        Return User
    End Function

    ''' <summary>
    ''' Returns the new group's id through RETURNING. The tests show how Registration steers
    ''' register.htm: 0 refuses sign-up, 1 saves and logs in, and 2 keeps the member inactive. Mail
    ''' receives the notice of a new member.
    ''' </summary>
    Private Shared Function NewGroup(Registration As Integer, Optional Mail As String = "") As Integer
        Dim id = Sql(SiteDb, "INSERT INTO tbl_Login_Groups (Name, Registration, Mail) VALUES (@p0, @p1, @p2) RETURNING id", Unique("group"), Registration, Mail)
        Changed("DataTypes.PasswordProtection.Groups")
        Return id
    End Function

    Private Shared Function ProtectedPage(Group As Integer, Text As String) As String
        Dim url = PageTests.AddPage(Unique("page"), Text)
        ' The page name is cut from its URL by dropping the four-character /en/ prefix and the
        ' .htm suffix: /en/page1.htm has length 13, so Substring(4, 5) gives page1.
        Sql(SiteDb, "UPDATE tbl_Sites SET PageProtect = @p0 WHERE id = (SELECT Site FROM tbl_Sites_Text WHERE Name = @p1)", Group, url.Substring(4, url.Length - 8))
        Changed("DataTypes.Page")
        Return url
    End Function

    ''' <summary>Posts the page's form back as a browser does: its inputs, with Fields (control id, value) set;
    ''' a field without value is a LinkButton to press.</summary>
    Private Shared Function Submit(Page As Reply, Cookies As CookieContainer, ParamArray Fields() As String) As Reply
        ' The collection keeps one value per name, and assigning a name again replaces its value,
        ' so an entry in Fields overrides the value read from the page.
        Dim form As New Specialized.NameValueCollection
        ' Only hidden, text and password inputs are collected, so the page state and typed values
        ' post back, while checkboxes and submit buttons are sent only when named in Fields.
        For Each input As Match In Regex.Matches(Page.Body, "<input[^>]*type=""(hidden|text|password)""[^>]*>")
            form(Regex.Match(input.Value, "name=""([^""]*)""").Groups(1).Value) = WebUtility.HtmlDecode(Regex.Match(input.Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        ' Fields is read in pairs, control id then value, so its length must be even.
        For i = 0 To Fields.Length - 1 Step 2
            If Fields(i + 1) Is Nothing Then
                ' A Nothing value presses a LinkButton. Its full name is taken from its
                ' __doPostBack call, where the quote may appear raw or as &#39;, and the match
                ' ends in $ plus the id, which keeps the container prefix. Posting that name as
                ' __EVENTTARGET raises the control's click.
                form("__EVENTTARGET") = Regex.Match(Page.Body, "__doPostBack\((?:'|&#39;)([^'&]*\$" & Fields(i) & ")").Groups(1).Value
            Else
                ' Other ids are matched against a name attribute ending in $ plus the id; for
                ' LoginButton the posted value, Log in, reports a submit-button click.
                form(Regex.Match(Page.Body, "name=""([^""]*\$" & Fields(i) & ")""").Groups(1).Value) = Fields(i + 1)
            End If
        Next
        Dim action = WebUtility.HtmlDecode(Regex.Match(Page.Body, "<form[^>]*action=""([^""]*)""").Groups(1).Value)
        ' Values are escaped and the pairs joined with &; the reply is returned unfollowed, so a
        ' successful post shows as status 302 for the caller to check.
        Return Request(action, String.Join("&", form.AllKeys.Select(Function(k) k & "=" & Uri.EscapeDataString(form(k)))), Cookies:=Cookies)
    End Function

    Private Shared Function LogIn(Url As String, Name As String, Password As String, Cookies As CookieContainer) As Reply
        ' The login page is fetched first with the same jar, so the posted hidden state comes from
        ' the page the cookies belong to.
        Return Submit(Request(Url, Cookies:=Cookies), Cookies, "UserName", Name, "Password", Password, "LoginButton", "Log in")
    End Function

    ''' <summary>A new member of the function logged in through a login box; returns the cookies and the member's GUID.</summary>
    Friend Shared Function LoggedIn(FromFunction As Integer) As (Cookies As CookieContainer, Guid As String)
        Dim user = NewUser(FromFunction:=FromFunction)
        Dim cookies As New CookieContainer
        ' A 302 means the login was accepted; a refused login answers 200, as the wrong-password
        ' test shows.
        Assert.Equal(302, LogIn(PageTests.AddPage(Unique("page"), "|login|"), user.Name, Pass, cookies).Status)
        Return (cookies, user.Guid)
    End Function

    ''' <summary>The decoded body of the newest mail sent to Address.</summary>
    Private Shared Function MailTo(Address As String) As String
        ' Only files containing To: with the address are kept, and they are ordered by write time,
        ' so Last picks the newest; with no match, Last throws InvalidOperationException.
        Dim file = IO.Directory.GetFiles(MailFolder).Where(Function(f) IO.File.ReadAllText(f).Contains("To: " & Address)).OrderBy(Function(f) IO.File.GetLastWriteTime(f)).Last
        Dim raw = IO.File.ReadAllText(file)
        ' The body starts after the first blank line; Trim strips the leading line breaks before
        ' the text is Base64-decoded and read as UTF-8.
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(raw.Substring(raw.IndexOf(vbCrLf & vbCrLf)).Trim))
    End Function

    <Fact>
    Public Sub ProtectedPage_ShowsLoginUntilGroupMemberLogsIn()
        Dim group = NewGroup(0)
        Dim user = NewUser(group)
        ' The page text holds the member's unique name, so seeing it after login proves that this
        ' page was served.
        Dim url = ProtectedPage(group, "Members only " & user.Name)
        Dim cookies As New CookieContainer
        Dim before = Request(url, Cookies:=cookies)
        Assert.Contains("class=""Login1""", before.Body)
        Assert.DoesNotContain("Members only", before.Body)
        ' The login is posted back from the protected page itself, with the jar that then carries
        ' the auth cookie to the next request.
        Dim r = Submit(before, cookies, "UserName", user.Name, "Password", Pass, "LoginButton", "Log in")
        Assert.Equal(302, r.Status)
        Assert.NotNull(r.Cookies("QuasaDexAuth"))
        Assert.Contains("Members only " & user.Name, Request(url, Cookies:=cookies).Body)
    End Sub

    <Fact>
    Public Sub LogOut_ShowsLoginBoxAgain()
        Dim user = NewUser()
        Dim url = PageTests.AddPage(Unique("page"), "|login|")
        Dim cookies As New CookieContainer
        Assert.Equal(302, LogIn(url, user.Name, Pass, cookies).Status)
        Dim page = Request(url, Cookies:=cookies)
        Assert.Contains("Membernavigation01", page.Body)
        ' LogOutButton with a Nothing value is pressed through __EVENTTARGET.
        Assert.Equal(302, Submit(page, cookies, "LogOutButton", Nothing).Status)
        ' The same jar is still used, so the returning login box shows that the server ended the
        ' session.
        Assert.Contains("class=""Login1""", Request(url, Cookies:=cookies).Body)
    End Sub

    <Fact>
    Public Sub ForgottenPassword_MailsTheLogin()
        Dim user = NewUser()
        Dim url = PageTests.AddPage(Unique("page"), "|login|")
        ' No jar is passed: the forgotten-password form is used without a session.
        Dim r = Submit(Request(url), Nothing, "ForgotMail", user.Name & "@example.com", "SendButton", "Send my login")
        Assert.Contains("Your login has been sent", r.Body)
        Dim mail = MailTo(user.Name & "@example.com")
        Assert.Contains(user.Name, mail)
        Assert.Contains(Pass, mail)
    End Sub

    <Fact>
    Public Sub Register_SavesMemberNotifiesGroupAndLogsIn()
        Dim notify = Unique("admin") & "@example.com"
        Dim group = NewGroup(1, notify)
        Dim name = Unique("new")
        ' The name check takes a form post and answers available true before the member exists and
        ' false after registration.
        Assert.Contains("<available>true</available>", Request("/username-check.system.xml", "username=" & name).Body)
        Dim cookies As New CookieContainer
        ' g carries the group id, whose Registration 1 lets the form save; the same jar is used
        ' for the GET and the post, so the new session stays with the test.
        Dim r = Submit(Request(Account & "register.htm?s=1&g=" & group & "&f=0", Cookies:=cookies), cookies,
                       "UserName", name, "Password", Pass, "FirstName", "Nora", "Mail", name & "@example.com", "SaveButton", "Save")
        Assert.Equal(302, r.Status)
        ' Following the 302 with the jar shows a page that holds the new name as an input value,
        ' so registering also logged the member in.
        Assert.Contains("value=""" & name & """", Request(r.Location, Cookies:=cookies).Body)
        Assert.Contains("<available>false</available>", Request("/username-check.system.xml", "username=" & name).Body)
        Assert.Contains(name, MailTo(notify))
        Assert.Equal(group, Sql(SiteDb, "SELECT LoginGroup FROM tbl_Login_Users WHERE UserName = @p0", name))
    End Sub

    <Fact>
    Public Sub EditProfile_SavesChanges()
        Dim user = NewUser()
        Dim cookies As New CookieContainer
        Assert.Equal(302, LogIn(Account & "settings-menu.htm", user.Name, Pass, cookies).Status)
        Dim page = Request(Account & "settings-menu.htm", Cookies:=cookies)
        Assert.Contains("value=""" & user.Name & "@example.com""", page.Body)
        ' Only FirstName is changed; every other field posts back the value the page showed, which
        ' the unchanged Mail column then confirms.
        Assert.Contains("Your settings have been saved.", Submit(page, cookies, "FirstName", "Edited", "SaveButton", "Save").Body)
        Assert.Equal("Edited", Sql(SiteDb, "SELECT FirstName FROM tbl_Login_Users WHERE LoginGUID = @p0", user.Guid))
        Assert.Equal(user.Name & "@example.com", Sql(SiteDb, "SELECT Mail FROM tbl_Login_Users WHERE LoginGUID = @p0", user.Guid))
    End Sub

    <Fact>
    Public Sub ForumAvatar_IsSavedAndShown()
        Dim user = NewUser(FromFunction:=3)
        ' The member gets FromFunction 3 and a forum settings row with avatars on at 40 by 40,
        ' after which the settings page has AvatarFile and UploadButton fields.
        Sql(SiteDb, "INSERT INTO tbl_Forum_Settings (Name, Active, Avatar, AvatarWidth, AvatarHeight) VALUES (@p0, true, true, 40, 40)", user.Name)
        Changed("DataTypes.SiteFunctions.Forum", "DataTypes.SiteFunctions.Forum.Member")
        Dim cookies As New CookieContainer
        Assert.Equal(302, LogIn(Account & "settings-menu.htm", user.Name, Pass, cookies).Status)
        Dim page = Request(Account & "settings-menu.htm", Cookies:=cookies).Body
        ' Submit sends only URL-encoded forms, so the file upload is a multipart post through
        ' HttpClient sharing the logged-in jar.
        Using client As New Http.HttpClient(New Http.HttpClientHandler With {.CookieContainer = cookies}), form As New Http.MultipartFormDataContent
            ' Only hidden inputs are copied, carrying the page state; the button and the file part
            ' are then added under their full names.
            For Each input As Match In Regex.Matches(page, "<input[^>]*type=""hidden""[^>]*>")
                form.Add(New Http.StringContent(WebUtility.HtmlDecode(Regex.Match(input.Value, "value=""([^""]*)""").Groups(1).Value)), Regex.Match(input.Value, "name=""([^""]*)""").Groups(1).Value)
            Next
            form.Add(New Http.StringContent("Save avatar"), Regex.Match(page, "name=""([^""]*\$UploadButton)""").Groups(1).Value)
            ' The file part carries fixed image bytes under the file name a.png.
            form.Add(New Http.ByteArrayContent(Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAIAAAACCAIAAAD91JpzAAAAEElEQVR42mM4IScHRAwQCgAfJgQRSo6NIAAAAABJRU5ErkJggg==")),
                     Regex.Match(page, "name=""([^""]*\$AvatarFile)""").Groups(1).Value, "a.png")
            Dim action = WebUtility.HtmlDecode(Regex.Match(page, "<form[^>]*action=""([^""]*)""").Groups(1).Value)
            Assert.Contains("Your avatar has been saved.", client.PostAsync(New Uri(New Uri(BaseUrl), action), form).Result.Content.ReadAsStringAsync().Result)
        End Using
        Dim src = Regex.Match(Request(Account & "settings-menu.htm", Cookies:=cookies).Body, "src=""(/files/avatars/[^""]+)""").Groups(1).Value
        ' The avatar path shown on the page must end in the Avatar value stored for the member's
        ' LoginGUID, and the file itself must answer 200.
        Assert.Equal("/files/avatars/" & Sql(SiteDb, "SELECT Avatar FROM tbl_Forum_Member WHERE LoginGUID = @p0", user.Guid).ToString, src)
        Assert.Equal(200, Request(src).Status)
    End Sub

    <Fact>
    Public Sub MyOrders_ListsMembersOrders()
        Dim user = NewUser(FromFunction:=1)
        ' The order number is Date.Now.Ticks mod 10^12, so it differs between runs and has at most
        ' 12 digits: ticks 638412345678901234 give 345678901234.
        Dim orderNo = CLng(Date.Now.Ticks Mod 1000000000000L), orderGuid = Guid.NewGuid.ToString
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Order (OrderNo, OrderGuid, OrderDate, LoginGUID, Status, PriceTotal, VatTotal, Currency, Rate, LanguageId) VALUES (@p0, @p1, now(), @p2, 1, 100, 25, 'SEK', 1, 6)",
            orderNo, orderGuid, user.Guid)
        Changed("DataTypes.Webshop.Order")
        Dim cookies As New CookieContainer
        Assert.Equal(302, LogIn(Account & "order.htm", user.Name, Pass, cookies).Status)
        Dim body = Request(Account & "order.htm", Cookies:=cookies).Body
        ' The number is matched between > and < as an element's whole text, and the order link
        ' must carry the order GUID.
        Assert.Contains(">" & orderNo & "<", body)
        Assert.Contains("order.system.htm?o=" & orderGuid, body)
    End Sub

    <Fact>
    Public Sub MyWishlist_ListsMembersProducts()
        Dim user = NewUser(FromFunction:=1)
        Dim name = Unique("wish")
        Dim id = Sql(SiteDb, "INSERT INTO tbl_Webshop_Products (ArtNo, PriceOut, VAT, Stock, Active) VALUES (@p0, 10, 25, 5, true) RETURNING id", name)
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Products_Text (Product, Language, Name) VALUES (@p0, 6, @p1)", id, name)
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Member_Wishlist (LoginGUID, Product) VALUES (@p0, @p1)", user.Guid, id)
        Changed("DataTypes.Webshop.Product", "DataTypes.Webshop.MemberWishlist.Wishlist")
        Dim cookies As New CookieContainer
        Assert.Equal(302, LogIn(Account & "wishlist.htm", user.Name, Pass, cookies).Status)
        ' The unique product name appears as link text only when the wishlist page lists this
        ' member's row.
        Assert.Contains(">" & name & "</a>", Request(Account & "wishlist.htm", Cookies:=cookies).Body)
    End Sub

    <Fact>
    Public Sub MyBonus_ShowsMembersPoints()
        Dim user = NewUser(FromFunction:=1)
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Bonus_Member (LoginGUID, Points) VALUES (@p0, 4711)", user.Guid)
        Changed("DataTypes.Webshop.BonusMembers")
        Dim cookies As New CookieContainer
        Assert.Equal(302, LogIn(Account & "bonus.htm", user.Name, Pass, cookies).Status)
        Assert.Contains("<span class=""BonusPoints"">4711</span>", Request(Account & "bonus.htm", Cookies:=cookies).Body)
    End Sub

    <Fact>
    Public Sub MyBookings_ListsMembersUpcomingBooking()
        Dim user = NewUser(FromFunction:=4)
        Dim name = Unique("obj")
        Dim obj = BookingTests.AddObject(name)
        ' The booking starts in two days and lasts an hour, so it falls in the future list; its id
        ' comes back through RETURNING and reappears in the item's element id.
        Dim id = Sql(SiteDb, "INSERT INTO tbl_Booking_Objects_Booking (BookingGUID, ObjectId, TimeFrom, TimeTo, LoginGUID) VALUES (@p0, @p1, now() + interval '2 days', now() + interval '2 days 1 hour', @p2) RETURNING id",
                     Guid.NewGuid.ToString, obj(0), user.Guid)
        Changed("DataTypes.Booking.Objects.Booking", "DataTypes.Booking.Objects.Objects", "DataTypes.Booking.Objects.Objects.Texts", "DataTypes.Booking.Settings")
        Dim cookies As New CookieContainer
        Assert.Equal(302, LogIn(Account & "my-bookings.htm", user.Name, Pass, cookies).Status)
        Dim body = Request(Account & "my-bookings.htm", Cookies:=cookies).Body
        Assert.Contains("id=""MyBookingsListFuture""", body)
        Assert.Contains("BookingItem1_" & id, body)
        Assert.Contains(name, body)
    End Sub

    <Fact>
    Public Sub Login_RefusesWrongPasswordAndInactiveAccount()
        Dim url = PageTests.AddPage(Unique("page"), "|login|")
        Dim user = NewUser(), inactive = NewUser(Active:=False)
        ' Each attempt uses its own jar, and both a wrong password and an inactive account must
        ' give 200, the error text and no auth cookie.
        For Each attempt In {(user.Name, "wrong-pw"), (inactive.Name, Pass)}
            Dim r = LogIn(url, attempt.Item1, attempt.Item2, New CookieContainer)
            Assert.Equal(200, r.Status)
            Assert.Contains("Wrong user name or password.", r.Body)
            Assert.Null(r.Cookies("QuasaDexAuth"))
        Next
    End Sub

    <Fact>
    Public Sub MemberPages_RequireTheGroupOrFunction()
        Dim group = NewGroup(0)
        Dim url = ProtectedPage(group, "Group text")
        ' The member belongs to a second new group, not the page's, so the login succeeds but the
        ' page stays locked.
        Dim user = NewUser(NewGroup(0))
        Dim cookies As New CookieContainer
        Assert.Equal(302, LogIn(url, user.Name, Pass, cookies).Status)
        Dim page = Request(url, Cookies:=cookies).Body
        Assert.Contains("class=""Login1""", page)
        Assert.DoesNotContain("Group text", page)
        ' With FromFunction 0, the order page also shows the login box; MyOrders logs in a member
        ' with FromFunction 1.
        Assert.Contains("class=""Login1""", Request(Account & "order.htm", Cookies:=cookies).Body)
    End Sub

    <Fact>
    Public Sub Register_FollowsTheGroupsRegistrationRule()
        Assert.Contains("Registration is not open here.", Request(Account & "register.htm?s=1&g=" & NewGroup(0) & "&f=0").Body)
        Dim name = Unique("verify")
        Dim cookies As New CookieContainer
        ' Registration 2 saves the member without logging them in: no auth cookie is set, the
        ' verify notice is shown, and Active stays false.
        Dim r = Submit(Request(Account & "register.htm?s=1&g=" & NewGroup(2) & "&f=0", Cookies:=cookies), cookies,
                       "UserName", name, "Password", Pass, "SaveButton", "Save")
        Assert.Contains("once it has been verified", r.Body)
        Assert.Null(r.Cookies("QuasaDexAuth"))
        Assert.Equal(False, Sql(SiteDb, "SELECT Active FROM tbl_Login_Users WHERE UserName = @p0", name))
    End Sub
End Class
