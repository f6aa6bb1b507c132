Imports System.Web.UI.HtmlControls
Imports QuasaDex.Handlers.SiteFunctions.Controls
Imports DT = QuasaDex.DataTypes.SiteFunctions

''' <summary>
''' Code of the site-function controls of web forms, contact list, newsletter, SMS, forum, page search and member
''' directory (~/UserControls/SiteFunctions/...): each shows what its handler hands it and posts back to the handler's methods.
''' </summary>
Namespace SiteFunctions2
    ''' <summary>
    ''' Base for every control here. LanguageId and IsMobile are passed on to handlers, Reply
    ''' carries status text, and the helpers build markup as child controls in call order.
    ''' </summary>
    Public MustInherit Class Base
        Inherits UserControl
        Public Property LanguageId As Integer
        Public Property IsMobile As Boolean
        Protected ReadOnly Reply As New Label With {.ID = "Reply", .CssClass = "obs"}

        ''' <summary>
        ''' Adds raw, unencoded markup, so callers pass user values through Enc. Output order
        ''' follows call order.
        ''' </summary>
        Protected Sub Html(Text As String, Optional Into As Control = Nothing)
            Call If(Into, Me).Controls.Add(New LiteralControl(Text))
        End Sub

        ''' <summary>
        ''' The ID comes from the text, and moderation buttons replace it with one per post. The
        ''' handler is attached before the button is added in OnInit, so the click is raised on
        ''' postback. CausesValidation False lets the click run without page validators.
        ''' </summary>
        Protected Function Button(Text As String, Click As EventHandler, Optional Into As Control = Nothing) As Button
            Dim b As New Button With {.ID = "btn" & Text, .Text = Text, .CausesValidation = False}
            AddHandler b.Click, Click
            Call If(Into, Me).Controls.Add(b)
            Return b
        End Function

        ''' <summary>The value of a category choice the handler hands over (HiddenField or DropDownList).</summary>
        Protected Shared Function Choice(c As Control) As Integer
            ' Reads a HiddenField's value, or else a DropDownList's selection; any other control
            ' type fails in CType. Val takes the leading number, so "" gives 0 and "12abc" gives
            ' 12.
            Dim h = TryCast(c, HiddenField)
            Return CInt(Val(If(h IsNot Nothing, h.Value, CType(c, DropDownList).SelectedValue)))
        End Function

        Protected Shared Function Enc(s As String) As String
            Return HttpUtility.HtmlEncode(s)
        End Function
    End Class

    ''' <summary>Forms01: the form's fields, copy choice, captcha box; Send → Forms.SendForm.</summary>
    Public Class Forms01
        Inherits Base
        Public Property FormsId As Integer
        Public Property CopyChoice As Boolean
        Public Property Javascript As String = ""
        Public Property FormControls As Control
        Public Property UseCaptcha As Boolean
        Private ReadOnly Copy As New CheckBox With {.ID = "Copy", .Text = "Send me a copy"}

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            If Javascript.Length > 0 Then Html("<script type=""text/javascript"">" & Javascript & "</script>")
            Html("<div class=""SendForm SendForm" & FormsId & """>")
            ' The handler's field controls are added as given; Send later reads their values from
            ' FormControls.Controls.
            Controls.Add(FormControls)
            If CopyChoice Then Controls.Add(Copy)
            If UseCaptcha Then Html("<div class=""g-recaptcha""></div>")
            ' The validation group carries FormsId, for example "vgSendForm7", so forms on one
            ' page keep separate groups.
            Button("Send", AddressOf Send).ValidationGroup = "vgSendForm" & FormsId
            Controls.Add(Reply)
            Html("</div>")
        End Sub

        Private Sub Send(sender As Object, e As EventArgs)
            Dim Text As String = ""
            ' SendForm gets the fields and the copy choice and fills Text, which becomes the
            ' reply.
            Call New Forms With {.FormsId = FormsId, .LanguageId = LanguageId}.SendForm(FormControls.Controls, Copy.Checked, Text)
            Reply.Text = Text
        End Sub
    End Class

    ''' <summary>Contactlist01: search inputs and the list; Search → Contactlist.SearchPerform.</summary>
    Public Class Contactlist01
        Inherits Base
        Public Property Search As Boolean
        Public Property SearchCategory As String = ""
        Public Property HideData As String = ""
        Public Property HideImage As Boolean
        Public Property EmailText As String = ""
        Public Property SearchControl As Control
        Public Property ListControl As Control
        ''' <summary>
        ''' Holds ListControl at first; a search replaces it with the results.
        ''' </summary>
        Private ReadOnly Result As New PlaceHolder

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            If SearchControl IsNot Nothing Then
                Html("<div class=""ContactsSearchForm"">")
                Controls.Add(SearchControl)
                Button("Search", AddressOf DoSearch)
                Html("</div>")
            End If
            Controls.Add(Result)
            If ListControl IsNot Nothing Then Result.Controls.Add(ListControl)
        End Sub

        Private Sub DoSearch(sender As Object, e As EventArgs)
            ' Clearing removes the initial list before the search result from the filled search
            ' fields is added.
            Result.Controls.Clear()
            Result.Controls.Add(New Contactlist With {.LanguageId = LanguageId, .IsMobile = IsMobile, .Search = Search, .SearchCategory = SearchCategory,
                                .HideData = HideData, .HideImage = HideImage, .EmailText = EmailText}.SearchPerform(SearchControl.Controls))
        End Sub
    End Class

    ''' <summary>NewsletterAdd01: name, mail and category; Add → Newsletter.Address.Save.</summary>
    Public Class NewsletterAdd01
        Inherits Base
        Public Property Category As Control
        Private ReadOnly Name As New TextBox With {.ID = "Name"}, Mail As New TextBox With {.ID = "Mail"}

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            Html("<div class=""NewsletterAdd""><label>Name ") : Controls.Add(Name)
            Html("</label><label>Mail ") : Controls.Add(Mail) : Html("</label>")
            ' Must be a HiddenField or DropDownList, because Choice reads it on Add.
            Controls.Add(Category)
            Button("Subscribe", AddressOf Add)
            Controls.Add(Reply) : Html("</div>")
        End Sub

        Private Sub Add(sender As Object, e As EventArgs)
            ' An invalid address stops before anything is saved and shows the ErrorHandler text.
            If Not Functions3DG.Mail.SharedFunctions.IsEmail(Mail.Text) Then Reply.Text = New QuasaDex.Handlers.ErrorHandler().MailInvalid(Mail.Text) : Return
            Dim a As New DT.Newsletter.Address With {.CategoryId = Choice(Category), .Name = Name.Text, .Mail = Mail.Text}
            a.Save()
            ' Mail is encoded because the label's text renders as HTML.
            Reply.Text = "Thank you, " & Enc(Mail.Text) & " is added."
        End Sub
    End Class

    ''' <summary>NewsletterList01: the sent newsletters, each opening its web version.</summary>
    Public Class NewsletterList01
        Inherits Base
        Public Property Newsletters As List(Of DT.Newsletter)

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            Html("<ul class=""NewsletterList"">")
            For Each n In Newsletters
                ' LetterGUID goes into both the element id and the g= query; the title is encoded
                ' and the date is written as yyyy-MM-dd.
                Html("<li><a id=""NewsletterList" & n.LetterGUID & """ class=""iframe"" href=""/newsletter.system.htm?g=" & n.LetterGUID & """>" &
                     Enc(n.Title) & "</a> <span>" & n.DateSent.ToString("yyyy-MM-dd") & "</span></li>")
            Next
            Html("</ul>")
        End Sub
    End Class

    ''' <summary>SmsAdd01: phone number and category; Add → SMS.PhoneNumbers.Save.</summary>
    Public Class SmsAdd01
        Inherits Base
        Public Property Category As Control
        Private ReadOnly Phone As New TextBox With {.ID = "Phone"}

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            Html("<div class=""SmsAdd""><label>Phone ") : Controls.Add(Phone) : Html("</label>")
            Controls.Add(Category)
            Button("Add", AddressOf Add)
            Controls.Add(Reply) : Html("</div>")
        End Sub

        Private Sub Add(sender As Object, e As EventArgs)
            Try
                ' The phone is trimmed before saving. Any exception from Choice or Save is shown
                ' as its innermost message, encoded.
                Dim p As New DT.SMS.PhoneNumbers With {.CategoryId = Choice(Category), .Phone = Phone.Text.Trim}
                p.Save()
                Reply.Text = Enc(p.Phone) & " is added."
            Catch ex As Exception
                Reply.Text = Enc(ex.GetBaseException.Message)
            End Try
        End Sub
    End Class

    ''' <summary>ResultsListing01: the hits of a page search.</summary>
    Public Class ResultsListing01
        Inherits Base
        Public Property SearchResults As List(Of PageSearch.SearchResult)

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            ' The hit count comes first; URL is attribute-encoded, and name and description are
            ' HTML-encoded.
            Html("<div class=""PageSearchResults""><div class=""PageSearchCount"">" & SearchResults.Count & "</div>")
            For Each r In SearchResults
                Html("<div class=""PageSearchResult""><a href=""" & HttpUtility.HtmlAttributeEncode(r.URL) & """>" & Enc(r.Name) & "</a><p>" & Enc(r.Description) & "</p></div>")
            Next
            Html("</div>")
        End Sub
    End Class

    ''' <summary>SearchBox01 (page search): text box; Search → the search page with ?q=.</summary>
    Public Class PageSearchBox01
        Inherits Base
        Public Property ButtonShow As Boolean
        Public Property WatermarkShow As Boolean
        Public Property WatermarkText As String = ""
        Public Property URL As String = ""
        Private ReadOnly Query As New TextBox With {.ID = "q"}

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            If WatermarkShow Then Query.Attributes("placeholder") = WatermarkText
            Html("<div class=""PageSearchBox"">") : Controls.Add(Query)
            ' The button is always created, but it renders only when ButtonShow is on.
            Button("Search", AddressOf Go).Visible = ButtonShow
            Html("</div>")
        End Sub

        Private Sub Go(sender As Object, e As EventArgs)
            ' The query text is URL-encoded. For example, URL /search.aspx with "a b" redirects to
            ' /search.aspx?q=a+b.
            Response.Redirect(URL & "?q=" & HttpUtility.UrlEncode(Query.Text))
        End Sub
    End Class

    ''' <summary>LoginUsersList01: the active members, filtered in the browser when Search is on.</summary>
    Public Class LoginUsersList01
        Inherits Base
        Public Property Search As Boolean
        Public Property UserList As List(Of DT.PasswordProtection)

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            ' On each keyup it hides table rows whose text lacks the typed value,
            ' case-insensitively, using jQuery's $ on the page.
            If Search Then Html("<input class=""LoginUsersSearch"" onkeyup=""var v=this.value.toLowerCase();$('.LoginUsersList tr').each(function(){$(this).toggle($(this).text().toLowerCase().indexOf(v)>=0);});"" />")
            Html("<table class=""LoginUsersList"">")
            For Each u In UserList
                ' Every member field is encoded before output.
                Html("<tr><td>" & Enc(u.FirstName & " " & u.LastName) & "</td><td>" & Enc(u.Company) & "</td><td>" & Enc(u.Mail) & "</td><td>" & Enc(u.PhoneNo) & "</td></tr>")
            Next
            Html("</table>")
        End Sub
    End Class

    ''' <summary>CategoryList01: the forum's categories with their topic and post counts.</summary>
    Public Class CategoryList01
        Inherits Base
        Public Property CategoryList As List(Of DT.Forum.Category)

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            Html("<table class=""ForumCategoryList"">")
            For Each c In CategoryList
                Html("<tr><td><a href=""" & c.UrlLink(IsMobile) & """>" & Enc(c.Name) & "</a></td><td>" & c.CountTopics & "</td><td>" & c.CountPosts & "</td></tr>")
            Next
            Html("</table>")
        End Sub
    End Class

    ''' <summary>Forum posts shown one after another, paged by the query's page=n; moderators hide or lock each (Forum.UpdatePost).</summary>
    Public MustInherit Class PagedPosts
        Inherits Base
        Public Property PageSize As Integer
        Public Property Moderator As Boolean

        Protected Function PageOf(List As List(Of DT.Forum.Post)) As IEnumerable(Of DT.Forum.Post)
            ' With PageSize 0 or less, or a list that fits one page, the full list returns and no
            ' page links are written.
            If PageSize <= 0 OrElse List.Count <= PageSize Then Return List
            ' Val gives 0 for a missing page, which is raised to 1. There is no upper clamp, so a
            ' page past the end shows no posts.
            Dim n = Math.Max(1, CInt(Val(Request.QueryString("page"))))
            ' Uses ceiling division: 23 posts with PageSize 10 give (23+9)\10 = 3 links, written
            ' where PageOf is called.
            For i = 1 To (List.Count + PageSize - 1) \ PageSize
                Html(If(i = n, " <b>" & i & "</b>", " <a href=""?page=" & i & """>" & i & "</a>"))
            Next
            ' For example, page 3 with size 10 skips 20 and shows posts 21–23.
            Return List.Skip((n - 1) * PageSize).Take(PageSize)
        End Function

        Protected Sub Show(p As DT.Forum.Post)
            Html("<div class=""ForumPost""><h3>" & Enc(p.Title) & "</h3><div class=""ForumPostBy"">" & Enc(p.DisplayName) & " " & p.DatePost.ToString("yyyy-MM-dd HH:mm") &
                 "</div><div class=""ForumPostText"">" & p.Post & "</div>")
            If Moderator Then
                ' IDs carry PostId, so each post's boxes and button are distinct and keep their
                ' posted state.
                Dim Hide As New CheckBox With {.ID = "Hide" & p.PostId, .Text = "Hidden", .Checked = p.Hidden}
                Dim Lock As New CheckBox With {.ID = "Lock" & p.PostId, .Text = "Replies locked", .Checked = p.ReplyLock}
                Controls.Add(Hide) : Controls.Add(Lock)
                ' The lambda captures this post and its two boxes. On click it copies their
                ' states, calls UpdatePost, and treats an empty error string as success.
                Button("Save", Sub()
                                   p.Hidden = Hide.Checked : p.ReplyLock = Lock.Checked
                                   Dim Err = New Forum With {.LanguageId = LanguageId}.UpdatePost(p)
                                   Reply.Text = If(Err.Length > 0, Enc(Err), "Saved.")
                               End Sub).ID = "Moderate" & p.PostId
            End If
            Html("</div>")
        End Sub
    End Class

    ''' <summary>ThreadList01: the topics, paged.</summary>
    Public Class ThreadList01
        Inherits PagedPosts
        Public Property PostList As List(Of DT.Forum.Post)
        Public Property ShowCategory As Boolean

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            Html("<table class=""ForumThreadList"">")
            For Each p In PageOf(PostList)
                Html("<tr><td><a href=""" & p.UrlLink(IsMobile) & """>" & Enc(p.Title) & "</a></td>" & If(ShowCategory, "<td>" & Enc(p.Category.Name) & "</td>", "") &
                     "<td>" & Enc(p.DisplayName) & "</td><td>" & p.ReplyCount & "</td><td>" & p.LastReply.ToString("yyyy-MM-dd HH:mm") & "</td></tr>")
            Next
            Html("</table>")
        End Sub
    End Class

    ''' <summary>PostMain01: the opening post.</summary>
    Public Class PostMain01
        Inherits PagedPosts
        Public Property Post As DT.Forum.Post

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            ' Reply follows the post, so moderation feedback appears below it.
            Show(Post)
            Controls.Add(Reply)
        End Sub
    End Class

    ''' <summary>PostReplyList01: the replies, paged.</summary>
    Public Class PostReplyList01
        Inherits PagedPosts
        Public Property Post As List(Of DT.Forum.Post)

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            ' Reply sits above the replies, so feedback shows before the page links and posts.
            Controls.Add(Reply)
            For Each p In PageOf(Post)
                Show(p)
            Next
        End Sub
    End Class

    ''' <summary>Subscribe01: subscribes the member to the category or thread, or ends the subscription.</summary>
    Public Class Subscribe01
        Inherits Base
        Public Property LoginGUID As String = ""
        Public Property CategoryId As Integer
        Public Property PostId As Integer

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            ' The same object serves as the lookup key and as the record added or deleted.
            Dim s As New DT.Forum.Subscription With {.LoginGUID = LoginGUID, .CategoryId = CategoryId, .PostId = PostId}
            ' Recomputed at Init on each request, so it decides both the label and the click
            ' action.
            Dim Has = s.Subscriptions.Exists(Function(n) n.LoginGUID = LoginGUID AndAlso n.CategoryId = CategoryId AndAlso n.PostId = PostId)
            Html("<div class=""ForumSubscribe"">")
            ' After adding or deleting, the page redirects to itself so Has and the label are read
            ' again.
            Button(If(Has, "Unsubscribe", "Subscribe"), Sub()
                                                             If Has Then s.Delete() Else s.Add()
                                                             Response.Redirect(Request.RawUrl)
                                                         End Sub)
            Html("</div>")
        End Sub
    End Class

    ''' <summary>Editor01: a new topic (PostId 0) or a reply; Send → Forum.AddPost.</summary>
    Public Class Editor01
        Inherits Base
        Public Property Moderator As Boolean
        Public Property ForumId As Integer
        Public Property CategoryId As Integer
        Public Property PostId As Integer
        Public Property Title As String = ""
        Public Property Name As String = ""
        Private ReadOnly TitleBox As New TextBox With {.ID = "Title"}, NameBox As New TextBox With {.ID = "Name"}, MailBox As New TextBox With {.ID = "Mail"},
            Text As New TextBox With {.ID = "Text", .TextMode = TextBoxMode.MultiLine}, Lock As New CheckBox With {.ID = "Lock", .Text = "Replies locked"}

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            Html("<div id=""ForumEditor"" class=""ForumEditor"">")
            ' Only a new topic asks for a title; a reply uses the Title property.
            If PostId = 0 Then Html("<label>Title ") : Controls.Add(TitleBox) : Html("</label>")
            ' Name and mail boxes appear only when Name is empty; otherwise their empty texts are
            ' sent.
            If Name.Length = 0 Then
                Html("<label>Name ") : Controls.Add(NameBox) : Html("</label><label>Mail ") : Controls.Add(MailBox) : Html("</label>")
            End If
            Controls.Add(Text)
            ' Without the Lock box, Lock.Checked stays False for non-moderators.
            If Moderator Then Controls.Add(Lock)
            Button("Send", AddressOf Send)
            Controls.Add(Reply) : Html("</div>")
        End Sub

        Private Sub Send(sender As Object, e As EventArgs)
            ' ParentId takes PostId, so 0 makes a new topic.
            Dim p As New DT.Forum.Post With {.ForumId = ForumId, .CategoryId = CategoryId, .ParentId = PostId, .Title = If(PostId = 0, TitleBox.Text, Title),
                .Name = NameBox.Text, .Mail = MailBox.Text, .Post = Text.Text, .ReplyLock = Lock.Checked, .Active = True}
            Dim Err = New Forum With {.LanguageId = LanguageId}.AddPost(p)
            ' On error the encoded text is shown. On success a new topic goes to its own URL, and
            ' a reply reloads the current page.
            If Err.Length > 0 Then Reply.Text = Enc(Err) Else Response.Redirect(If(PostId = 0, p.UrlLink(IsMobile), Request.RawUrl))
        End Sub
    End Class
End Namespace
