Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Web forms, contact list, newsletter, SMS signup, forum, page search, member directory.</summary>
Public Class SiteFunctions2Tests
    ''' <summary>Switches a site function on (additively) so the site offers it.</summary>
    Private Shared Sub FunctionOn(Id As Integer)
        ' Appends the id to the semicolon-separated FunctionsAllowed list, with a separator only
        ' when the list is not empty. The WHERE clause wraps the list in semicolons so that only
        ' whole entries match. For example, with "3;8", id 8 tests ";3;8;" LIKE "%;8;%", matches,
        ' and nothing changes, so repeated calls add no duplicate. Id 15 does not match, and the
        ' list becomes "3;8;15". An entry "18" would not count as 8.
        Sql(AdminDb, "UPDATE tbl_Company_Page_Settings SET FunctionsAllowed = FunctionsAllowed || CASE WHEN FunctionsAllowed = '' THEN '' ELSE ';' END || @p0 " &
            "WHERE id = 1 AND NOT (';' || FunctionsAllowed || ';') LIKE '%;' || @p0 || ';%'", Id.ToString)
        ' Called even when the UPDATE matched no row because the id was already listed.
        Changed("DataTypes.Settings.FunctionsAllowed")
    End Sub

    ''' <summary>Loads the page, then posts it back as a browser would: its hidden fields, the given inputs (by the end of their names) and the button.</summary>
    Private Shared Function Submit(Url As String, Button As String, ParamArray Inputs() As String) As Reply
        ' Passes Nothing as Cookies, which the other overload hands to both its GET and its POST.
        Return Submit(Url, Nothing, Button, Inputs)
    End Function

    ''' <summary>
    ''' Makes two requests: a GET to scrape the form, then a POST of the rebuilt form body to the
    ''' same URL, both with the same Cookies. This lets a logged-in member see and post the controls
    ''' that only members get.
    ''' </summary>
    Private Shared Function Submit(Url As String, Cookies As CookieContainer, Button As String, ParamArray Inputs() As String) As Reply
        Dim Page = Request(Url, Cookies:=Cookies).Body
        Dim Form As New List(Of String)
        ' Only hidden inputs whose markup starts exactly with type, then name, and has value later
        ' are picked up. Values are HTML-decoded from the markup and then URL-encoded for the
        ' body. Names are used as matched.
        For Each m As Match In Regex.Matches(Page, "<input type=""hidden"" name=""([^""]*)""[^>]*value=""([^""]*)""")
            Form.Add(m.Groups(1).Value & "=" & WebUtility.UrlEncode(WebUtility.HtmlDecode(m.Groups(2).Value)))
        Next
        ' Inputs come in pairs of name ending and value, so their count must be even, or Inputs(i
        ' + 1) runs past the end. For example, "Phone", "0701234567" becomes "<full
        ' name>=0701234567".
        For i = 0 To Inputs.Length - 1 Step 2
            Form.Add(FullName(Page, Inputs(i)) & "=" & WebUtility.UrlEncode(Inputs(i + 1)))
        Next
        ' A browser posts the clicked submit button under its name. The value "x" is arbitrary,
        ' and only the name's presence marks which button was pressed.
        Form.Add(FullName(Page, Button) & "=x")
        ' The pairs are joined with "&" as an urlencoded body, and the hidden fields come first.
        Return Request(Url, String.Join("&", Form), Cookies:=Cookies)
    End Function

    ''' <summary>
    ''' Resolves a short ending to the full name attribute in the page. The ending must be preceded
    ''' by "$" and followed by the closing quote. For example, "Mail" matches name="a$b$Mail" but
    ''' not name="a$b$NewsMail" or a plain name="Mail". The first match wins.
    ''' </summary>
    Private Shared Function FullName(Page As String, Ending As String) As String
        Dim m = Regex.Match(Page, "name=""([^""]*\$" & Regex.Escape(Ending) & ")""")
        ' A missing input fails the test here, with the ending in the message, before any POST is
        ' sent.
        Assert.True(m.Success, "no input " & Ending)
        Return m.Groups(1).Value
    End Function

    ''' <summary>The mail sent to an address (read from the pickup folder).</summary>
    Private Shared Function MailTo(Address As String) As String
        ' Each .eml file in the folder is read whole. A file counts if the address appears
        ' anywhere in it, in any header or in the body. The first hit in the order GetFiles
        ' returns is used.
        For Each f In Directory.GetFiles(MailFolder, "*.eml")
            Dim t = File.ReadAllText(f)
            If t.Contains(Address) Then Return t
        Next
        ' Nothing when no mail mentions the address, which the reply test relies on with
        ' Assert.Null.
        Return Nothing
    End Function

    ''' <summary>A visible page holding the text; returns its URL.</summary>
    Private Shared Function PageWith(Text As String) As String
        Return PageTests.AddPage(Unique("sf"), Text)
    End Function

    <Fact>
    Public Sub WebForm_MailsReceiversWithCopyToSenderAndSavesResult()
        Dim name = Unique("form")
        ' RecipientMail holds two comma-separated receivers, and SenderCopy and SaveResult are
        ' switched on. The form name doubles as the key for finding the saved result later.
        Dim formId = Sql(SiteDb, "INSERT INTO tbl_Forms (Name, RecipientMail, SenderCopy, SaveResult) VALUES (@p0, @p1, 1, true) RETURNING id", name, name & "@a.test, " & name & "@b.test")
        ' The Message field is mandatory and sorts first. Its id becomes part of its input name,
        ' "Field" plus id.
        Dim msg = Sql(SiteDb, "INSERT INTO tbl_Forms_Fields (FormsId, Name, FieldType, Mandatory, Sort) VALUES (@p0, 'Message', 1, true, 1) RETURNING id", formId)
        Dim mail = Sql(SiteDb, "INSERT INTO tbl_Forms_Fields (FormsId, Name, FieldType, Sort) VALUES (@p0, 'Mail', 1, 2) RETURNING id", formId)
        ' Points the form at the Mail field, whose posted value the test then expects in the Cc
        ' header.
        Sql(SiteDb, "UPDATE tbl_Forms SET SenderMailField = @p0 WHERE id = @p1", mail, formId)
        Changed("DataTypes.SiteFunctions.Forms", "DataTypes.SiteFunctions.Forms.Fields")
        ' The page text embeds the form by id with the "|form;<id>|" token.
        Dim url = PageWith("|form;" & formId & "|")

        Dim r = Submit(url, "btnSend", "Field" & msg, "Hello " & name, "Field" & mail, name & "@sender.test")
        Assert.Equal(200, r.Status)
        ' The mail is found through the first receiver. The second receiver is then asserted in
        ' the same text, so both share one message.
        Dim sent = MailTo(name & "@a.test")
        Assert.Contains(name & "@b.test", sent)
        Assert.Contains("Cc: " & name & "@sender.test", sent)
        ' The saved row keeps the receiver list as configured, both addresses included.
        Assert.Contains(name & "@a.test, " & name & "@b.test", CStr(Sql(SiteDb, "SELECT MailTo FROM tbl_Forms_Saved WHERE FormName = @p0", name)))
    End Sub

    <Fact>
    Public Sub ContactList_SearchShowsOnlyMatchingContacts()
        Dim name = Unique("contact")
        Dim field = Sql(SiteDb, "INSERT INTO tbl_Contactlist_Fields (Name, Active) VALUES (@p0, true) RETURNING id", name)
        For Each who In {"Anna", "Bertil"}
            ' Fielddata pairs the field id with the value, for example "12;Anna<name>". The other
            ' two columns are fixed literals the list accepts.
            Sql(SiteDb, "INSERT INTO tbl_Contactlist_Contacts (Categories, Images, Fielddata, Active) VALUES ('0;0', ';;0;0', @p0, true)", field & ";" & who & name)
        Next
        Changed("DataTypes.SiteFunctions.Contactlist", "DataTypes.SiteFunctions.Contactlist.Fields")
        Dim url = PageWith("|contactlist;search=true;category=0;hideimage=true|")
        ' The search box's input is named "Field2" plus the field id. Searching "anna" in lower
        ' case for a stored "Anna" shows that the match ignores case.
        Dim r = Submit(url, "btnSearch", "Field2" & field, "anna" & name)
        Assert.Contains("Anna" & name, r.Body)
        Assert.DoesNotContain("Bertil" & name, r.Body)
    End Sub

    <Fact>
    Public Sub NewsletterSignup_SavesTheAddressInItsCategory()
        Dim mail = Unique("nl") & "@mail.test"
        ' The category name reuses the address only as a distinct value.
        Dim cat = Sql(SiteDb, "INSERT INTO tbl_Newsletter_Category (Name) VALUES (@p0) RETURNING id", mail)
        Changed("DataTypes.SiteFunctions.Newsletter.Category")
        Dim r = Submit(PageWith("|newsletteradd;" & cat & "|"), "btnSubscribe", "Name", "Nina", "Mail", mail)
        Assert.Contains(mail & " is added", r.Body)
        ' The row is looked up by both address and category, so a save into another category would
        ' not pass.
        Assert.Equal("Nina", Sql(SiteDb, "SELECT Name FROM tbl_Newsletter_Addresses WHERE Mail = @p0 AND CategoryId = @p1", mail, cat))
    End Sub

    <Fact>
    Public Sub NewsletterArchive_ListsSentVisibleLettersNewestFirst()
        Dim title = Unique("letter")
        Dim guids = {Guid.NewGuid.ToString, Guid.NewGuid.ToString, Guid.NewGuid.ToString}
        ' Three letters share one title. 2020 and 2021 are visible, and the 2022 one has Hide =
        ' true.
        Sql(SiteDb, "INSERT INTO tbl_Newsletter (LetterGUID, DateSent, LanguageId, Title, Hide) VALUES (@p0, '2020-01-01', 6, @p3, false), " &
            "(@p1, '2021-01-01', 6, @p3, false), (@p2, '2022-01-01', 6, @p3, true)", guids(0), guids(1), guids(2), title)
        Changed("DataTypes.SiteFunctions.Newsletter")
        Dim body = Request(PageWith("|newsletterlist|")).Body
        ' InRange with lower bound 0 checks that the 2021 link is present and lies before the 2020
        ' link. If the 2020 link were missing, its IndexOf of -1 would make the range empty and
        ' fail.
        Assert.InRange(body.IndexOf("newsletter.system.htm?g=" & guids(1)), 0, body.IndexOf("newsletter.system.htm?g=" & guids(0)))
        Assert.DoesNotContain(guids(2), body)
    End Sub

    <Fact>
    Public Sub NewsletterPage_ShowsTheLetterAndUnsubscribesAMail()
        Dim g = Guid.NewGuid.ToString, mail = Unique("off") & "@mail.test"
        Sql(SiteDb, "INSERT INTO tbl_Newsletter (LetterGUID, DateSent, LanguageId, Title, Lettertext) VALUES (@p0, '2020-01-01', 6, 'Spring news', @p1)", g, "Body " & g)
        ' One address in two categories, so the unsubscribe must remove both rows to reach a count
        ' of zero.
        Sql(SiteDb, "INSERT INTO tbl_Newsletter_Addresses (CategoryId, Name, Mail) VALUES (1, 'a', @p0), (2, 'b', @p0)", mail)
        Changed("DataTypes.SiteFunctions.Newsletter", "DataTypes.SiteFunctions.Newsletter.Address")
        ' The g parameter selects a letter by its GUID. The title must appear at the start of the
        ' page's <title>.
        Dim letter = Request("/newsletter.system.htm?g=" & g).Body
        Assert.Contains("<title>Spring news", letter)
        Assert.Contains("Body " & g, letter)
        ' The m parameter unsubscribes by address, and the reply echoes the address.
        Assert.Contains(mail & " borttagen/removed", Request("/newsletter.system.htm?m=" & mail).Body)
        Assert.Equal(0L, CLng(Sql(SiteDb, "SELECT count(*) FROM tbl_Newsletter_Addresses WHERE Mail = @p0", mail)))
    End Sub

    <Fact>
    Public Sub SmsSignup_SavesTheNumberAndRefusesABadOne()
        Dim cat = Sql(SiteDb, "INSERT INTO tbl_SMS_Category (Name) VALUES (@p0) RETURNING id", Unique("sms"))
        Changed("DataTypes.SiteFunctions.SMS.Category")
        Dim url = PageWith("|smsphonenumberadd;category=" & cat & "|")
        Assert.Contains("is added", Submit(url, "btnAdd", "Phone", "0701234567").Body)
        Assert.Equal("0701234567", Sql(SiteDb, "SELECT Phone FROM tbl_SMS_Number WHERE CategoryId = @p0", cat))
        ' The same form then refuses a malformed number and echoes it in brackets.
        Assert.Contains("Phonenumber not correct format [07x]", Submit(url, "btnAdd", "Phone", "07x").Body)
    End Sub

    ''' <summary>An active forum (anyone reads and writes, subscriptions on) shown on its own page, with two categories and a topic in the first; returns forum id, category ids, topic id.</summary>
    Private Shared Function AddForum(Name As String, Optional Settings As String = "") As Integer()
        ' Function 8 is switched on before the forum is created. FunctionOn leaves it listed if it
        ' already was.
        FunctionOn(8)
        Dim forum = CInt(Sql(SiteDb, "INSERT INTO tbl_Forum_Settings (Name, Categories, AllCanAdd, AllCanRead, Subscribe, Active) VALUES (@p0, true, true, true, true, true) RETURNING id", Name))
        ' Settings is a raw SQL SET fragment such as "Categories = false". It is applied before
        ' the page and categories exist.
        If Settings.Length > 0 Then Sql(SiteDb, "UPDATE tbl_Forum_Settings SET " & Settings & " WHERE id = @p0", forum)
        ' The page is named after the forum, which is why tests reach it at "/en/<name>.htm".
        PageTests.AddPage(Name, "|forum;forum=" & forum & "|")
        ' Must run after AddPage. ShowOnPage takes the Site value of the text row that AddPage
        ' stored under this name.
        Sql(SiteDb, "UPDATE tbl_Forum_Settings SET ShowOnPage = (SELECT Site FROM tbl_Sites_Text WHERE Name = @p0) WHERE id = @p1", Name, forum)
        ' Two categories, "Cars" plus name and then "Boats" plus name. They are created even when
        ' Settings turns categories off.
        Dim cats = (From c In {"Cars", "Boats"} Select CInt(Sql(SiteDb, "INSERT INTO tbl_Forum_Category (ForumId, Language, Name, Active) VALUES (@p0, 6, @p1, true) RETURNING id", forum, c & Name))).ToArray
        ' The topic is a post with no ParentId in the first category. Replies later point at its
        ' id.
        Dim topic = CInt(Sql(SiteDb, "INSERT INTO tbl_Forum_Posts (ForumId, CategoryId, Title, Post, Name, Active) VALUES (@p0, @p1, @p2, 'First words', 'Olle', true) RETURNING id", forum, cats(0), "Topic" & Name))
        Changed("DataTypes.SiteFunctions.Forum", "DataTypes.SiteFunctions.Forum.Category", "DataTypes.SiteFunctions.Forum.Post", "DataTypes.Page", "DataTypes.PageTexts")
        ' The order is forum, first category, second category, topic. Tests index ids(1) for the
        ' category and ids(3) for the topic.
        Return {forum, cats(0), cats(1), topic}
    End Function

    Private Shared Function Link(Body As String, Text As String) As String
        ' The href must be the anchor's last attribute, directly followed by the exact link text
        ' and "<". The first such link is taken.
        Dim m = Regex.Match(Body, "href=""([^""]*)"">" & Regex.Escape(Text) & "<")
        Assert.True(m.Success, "no link " & Text)
        Return m.Groups(1).Value
    End Function

    <Fact>
    Public Sub ForumOverview_ListsCategoriesWhoseLinksListTheirTopics()
        Dim name = Unique("f")
        AddForum(name)
        Dim forumPage = Request("/en/" & name & ".htm").Body
        Assert.Contains("Boats" & name, forumPage)
        ' The category page is reached through the link on the forum page, not a guessed URL.
        Dim category = Request(Link(forumPage, "Cars" & name))
        Assert.Equal(200, category.Status)
        Assert.Contains("Topic" & name, category.Body)
        ' a forum without categories lists its own topics, not those of other forums
        Dim flat = Unique("f")
        ' The second forum turns categories off. Its own topic must then appear on the forum page,
        ' and the first forum's topic must not.
        AddForum(flat, "Categories = false")
        Dim flatPage = Request("/en/" & flat & ".htm").Body
        Assert.Contains("Topic" & flat, flatPage)
        Assert.DoesNotContain("Topic" & name, flatPage)
    End Sub

    ''' <summary>The URL of the forum's topic, found as a visitor would: forum page, category, topic.</summary>
    Private Shared Function TopicUrl(Name As String) As String
        Dim forumPage = Request("/en/" & Name & ".htm").Body
        ' Needs the "Cars" category link on the forum page and the topic link on the category
        ' page, so it only suits forums with categories on.
        Return Link(Request(Link(forumPage, "Cars" & Name)).Body, "Topic" & Name)
    End Function

    <Fact>
    Public Sub ForumThread_ShowsOpeningPostRepliesAndEditor()
        Dim name = Unique("f")
        Dim ids = AddForum(name)
        ' The reply's ParentId is the topic id from AddForum, in the same forum and category.
        Sql(SiteDb, "INSERT INTO tbl_Forum_Posts (ForumId, CategoryId, ParentId, Title, Post, Name, Active) VALUES (@p0, @p1, @p2, 'Re', 'A reply here', 'Pia', true)", ids(0), ids(1), ids(3))
        Changed("DataTypes.SiteFunctions.Forum.Post")
        Dim body = Request(TopicUrl(name)).Body
        ' The opening post's index must be at least 0 and no later than the reply's.
        Assert.InRange(body.IndexOf("First words"), 0, body.IndexOf("A reply here"))
        Assert.Contains("ForumEditor", body)
        Dim closed = Unique("f")
        AddForum(closed, "RequireLogin = true")
        ' For a RequireLogin forum, an anonymous request gets a "Write a reply" link.
        Assert.Contains(">Write a reply</a>", Request(TopicUrl(closed)).Body)
    End Sub

    <Fact>
    Public Sub ForumReply_IsSavedAndMailedToSubscribers()
        Dim name = Unique("f")
        Dim ids = AddForum(name)
        Dim member = Guid.NewGuid.ToString
        Sql(SiteDb, "INSERT INTO tbl_Login_Users (LoginGUID, Mail, Active) VALUES (@p0, @p1, true)", member, name & "@member.test")
        ' PostId 0 with a category id subscribes this member to the whole first category.
        Sql(SiteDb, "INSERT INTO tbl_Forum_Subscribe (CategoryId, PostId, LoginGUID) VALUES (@p0, 0, @p1)", ids(1), member)
        Dim other = Guid.NewGuid.ToString
        Sql(SiteDb, "INSERT INTO tbl_Login_Users (LoginGUID, Mail, Active) VALUES (@p0, @p1, true)", other, name & "@other.test")
        Dim topic2 = Sql(SiteDb, "INSERT INTO tbl_Forum_Posts (ForumId, CategoryId, Title, Post, Active) VALUES (@p0, @p1, 'Other', 'Other words', true) RETURNING id", ids(0), ids(1))
        ' The other member subscribes only to a different topic in the same category, so a reply
        ' to the first topic must not reach them.
        Sql(SiteDb, "INSERT INTO tbl_Forum_Subscribe (CategoryId, PostId, LoginGUID) VALUES (@p0, @p1, @p2)", ids(1), topic2, other)
        Changed("DataTypes.Users", "DataTypes.SiteFunctions.Forum.Subscription")
        ' Posted anonymously, with name, mail and text filled in on the topic page.
        Dim r = Submit(TopicUrl(name), "btnSend", "Name", "Stina", "Mail", "stina@mail.test", "Text", "My reply " & name)
        ' A 302 after a successful reply.
        Assert.Equal(302, r.Status)
        Assert.Equal("Stina", Sql(SiteDb, "SELECT Name FROM tbl_Forum_Posts WHERE ParentId = @p0 AND Post = @p1", ids(3), "My reply " & name))
        Assert.Contains("Subject: New forum post", MailTo(name & "@member.test"))
        Assert.Null(MailTo(name & "@other.test"))
    End Sub

    ''' <summary>A forum member (moderator or not) logged in; returns the cookies and the member's GUID.</summary>
    Private Shared Function ForumMember(Moderator As Boolean) As (Cookies As CookieContainer, Guid As String)
        Dim member = LoginTests.LoggedIn(3)
        ' The forum member row is keyed by the GUID of the logged-in user, and Moderator picks the
        ' role.
        Sql(SiteDb, "INSERT INTO tbl_Forum_Member (LoginGUID, Moderator) VALUES (@p0, @p1)", member.Guid, Moderator)
        Changed("DataTypes.SiteFunctions.Forum.Member")
        Return member
    End Function

    <Fact>
    Public Sub ForumModerator_HidesAndLocksAThread()
        Dim name = Unique("f")
        Dim ids = AddForum(name)
        ' The moderator's cookies make the topic page show that topic's Moderate button and Hide
        ' and Lock checkboxes, each named with the topic id. "on" is what a browser sends for a
        ' checked checkbox.
        Submit(TopicUrl(name), ForumMember(True).Cookies, "Moderate" & ids(3), "Hide" & ids(3), "on", "Lock" & ids(3), "on")
        ' Both flags must be true, since the query returns Hidden AND ReplyLock.
        Assert.Equal(True, Sql(SiteDb, "SELECT Hidden AND ReplyLock FROM tbl_Forum_Posts WHERE id = @p0", ids(3)))
    End Sub

    <Fact>
    Public Sub ForumSubscribe_SavesTheMembersSubscription()
        Dim name = Unique("f")
        Dim ids = AddForum(name)
        Dim member = ForumMember(False)
        ' Only the subscribe button is posted, under the member's cookies. A 302 marks success.
        Assert.Equal(302, Submit(TopicUrl(name), member.Cookies, "btnSubscribe").Status)
        ' Exactly one row ties this topic to this member.
        Assert.Equal(1L, CLng(Sql(SiteDb, "SELECT count(*) FROM tbl_Forum_Subscribe WHERE PostId = @p0 AND LoginGUID = @p1", ids(3), member.Guid)))
    End Sub

    <Fact>
    Public Sub PageSearch_BoxLeadsToSearchPageListingTheMatchingPage()
        ' Switches on function 15 before the search page is used.
        FunctionOn(15)
        Dim word = Unique("word")
        Dim url = PageWith("<p>Text about " & word & "</p>|pagesearch;button=true|")
        ' The box's input is "q". Its reply redirects, and the results page is read from Location.
        Dim r = Submit(url, "btnSearch", "q", word)
        Assert.Equal(302, r.Status)
        Dim results = Request(r.Location).Body
        ' The page URL followed by a quote and ">" means it appears as the end of a link's href.
        Assert.Contains(url & """>", results)
    End Sub

    <Fact>
    Public Sub MemberDirectory_ListsActiveMembersOfTheGroup()
        Dim name = Unique("m")
        Dim group = CInt(Sql(SiteDb, "INSERT INTO tbl_Login_Groups (Name) VALUES (@p0) RETURNING id", name))
        ' Two users in the new group: one active, one not.
        For Each u In {New With {.N = "Active" & name, .A = True}, New With {.N = "Gone" & name, .A = False}}
            Sql(SiteDb, "INSERT INTO tbl_Login_Users (LoginGUID, FirstName, LoginGroup, Active) VALUES (@p0, @p1, @p2, @p3)", Guid.NewGuid.ToString, u.N, group, u.A)
        Next
        Changed("DataTypes.Users")
        Dim body = Request(PageWith("|loginusers;logingroup=" & group & "|")).Body
        Assert.Contains("Active" & name, body)
        Assert.DoesNotContain("Gone" & name, body)
    End Sub

    <Fact>
    Public Sub ForumRules_BadMailIsRefusedAndALockedThreadTakesNoReply()
        Dim name = Unique("f")
        Dim ids = AddForum(name)
        Dim url = TopicUrl(name)
        ' A malformed address is refused with an error echoing it.
        Assert.Contains("Error! E-mail address (no-mail) is not valid.", Submit(url, "btnSend", "Name", "Stina", "Mail", "no-mail", "Text", "Rejected words").Body)
        ' Nothing was saved under the topic after the refused post.
        Assert.Equal(0L, CLng(Sql(SiteDb, "SELECT count(*) FROM tbl_Forum_Posts WHERE ParentId = @p0", ids(3))))
        ' Locking is set directly in the table, and the page is then requested again.
        Sql(SiteDb, "UPDATE tbl_Forum_Posts SET ReplyLock = true WHERE id = @p0", ids(3))
        Changed("DataTypes.SiteFunctions.Forum.Post")
        Dim locked = Request(url).Body
        Assert.Contains("This thread is locked", locked)
        ' The locked page offers no send button at all.
        Assert.DoesNotContain("btnSend", locked)
    End Sub
End Class
