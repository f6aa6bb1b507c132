' Turns stored page text into a tree of ASP.NET controls by expanding inline markers written as
' |name;key=value;...| between ordinary text. The default Text property first rewrites absolute
' links to the site's own files, then splits the text on pipes and alternates between literal text
' and markers, handing each marker to Evaluate. Evaluate dispatches on the lower-cased name before
' the first semicolon: it either sets a script or style flag on the shared GlobalData or calls a
' tc builder that configures a site, booking or webshop control from the remaining segments and
' returns that control's output. The GlobalData and IsMobile setters should run before Text is
' read, because most builders pass those values on. A builder that throws does not stop the page;
' its failure appears in the output as a labelled message.
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Handlers
    ''' <summary>
    ''' An instance keeps the language of the request that was current when it was created, and the
    ''' site record loaded then, for its whole lifetime.
    ''' </summary>
    Public Class TextHandler

        ''' <summary>
        ''' Read once at construction from the lang query-string value and passed as LanguageId to
        ''' most built controls. HttpContext.Current must exist when the class is instantiated, or
        ''' construction throws.
        ''' </summary>
        Private _LanguageId As Integer = HttpContext.Current.Request.QueryString("lang")
        ''' <summary>
        ''' Site record used only by LinkHandler, which strips this site's own directory from links
        ''' to its file area.
        ''' </summary>
        Private tSite As New DataTypes.Site(True)
        ''' <summary>
        ''' Shared with Evaluate's flag cases and handed by reference to the builders. It stays
        ''' Nothing until the GlobalData setter runs, and a flag marker such as jquery read before
        ''' that fails inside Evaluate and is shown as an error label.
        ''' </summary>
        Private _GlobalData As DataTypes.GlobalData = Nothing
        Private _IsMobile As Boolean = False
        ''' <summary>
        ''' Write-only: callers hand in the page-wide object, and the handler never exposes it back.
        ''' </summary>
        Public WriteOnly Property GlobalData() As DataTypes.GlobalData
            Set(ByVal value As DataTypes.GlobalData)
                _GlobalData = value
            End Set
        End Property
        ''' <summary>
        ''' Forwarded unchanged as IsMobile to most of the controls built below; the handler itself
        ''' never reads it.
        ''' </summary>
        Public Property IsMobile() As Boolean
            Get
                Return _IsMobile
            End Get
            Set(ByVal value As Boolean)
                _IsMobile = value
            End Set
        End Property
        ''' <summary>
        ''' Segments alternate between text and markers. Text is copied as a Literal and the
        ''' following segment is tried as a marker. When Evaluate returns False the name was not
        ''' recognised, so that segment is output with its leading pipe restored and the next
        ''' segment is tried as a marker instead; a recognised marker swallows its closing pipe.
        ''' Example: 'Cost | 5 |date|' splits into 'Cost ', ' 5 ', 'date' and '': ' 5 ' is unknown
        ''' and becomes '| 5 ', 'date' becomes today's date, and the empty tail is plain text.
        ''' </summary>
        Default Public ReadOnly Property Text(ByVal TextInput As String, Optional ByVal RemoveFunctions As Boolean = False) As Control
            Get
                ' Rewriting runs on the whole text before splitting, so links inside marker
                ' parameters, such as a share href, are shortened as well.
                TextInput = LinkHandler(TextInput)

                ' Plain container with no markup of its own; its children render in the order they
                ' are added.
                Dim lControl As New Control
                Dim FunktionTitle As Boolean = False
                ' Splits on the pipe character; text with no pipes yields one segment, which is
                ' output as text and no marker is evaluated.
                For Each TextInputPart As String In TextInput.Split("|"c)
                    If FunktionTitle Then
                        Dim tControl As Object = Evaluate(TextInputPart)
                        ' False is the only Boolean that Evaluate returns, so this test means the
                        ' segment was not a known marker name.
                        If tControl.GetType Is (New Boolean).GetType Then
                            lControl.Controls.Add(MyText("|" & TextInputPart))
                        Else
                            ' With RemoveFunctions set, only results whose type is exactly Literal
                            ' are kept: page links, dates, print links and the cart text survive,
                            ' while empty flag controls, error labels and richer controls are
                            ' dropped. Script flags were already set by Evaluate either way.
                            If (RemoveFunctions = False) OrElse (tControl.GetType Is New Literal().GetType) Then
                                lControl.Controls.Add(tControl)
                            End If
                            ' Reset only after a recognised marker, so the segment after it is
                            ' treated as text again.
                            FunktionTitle = False
                        End If
                        tControl = Nothing
                    Else
                        lControl.Controls.Add(MyText(TextInputPart))
                        ' Set after every text segment, even an empty one, so a marker at the very
                        ' start works: '|date|' splits into '', 'date' and ''.
                        FunktionTitle = True
                    End If
                Next
                Return lControl
            End Get
        End Property
        ''' <summary>
        ''' Builds the control tree with RemoveFunctions set and joins the text of its Literals,
        ''' giving plain text plus the textual output of markers such as pagelink, date or print.
        ''' Evaluate still runs for every marker, so GlobalData flags are set just as when
        ''' rendering.
        ''' </summary>
        Public ReadOnly Property PlainText(ByVal TextInput As String) As String
            Get
                Dim tControl As Control = Text(TextInput, True)
                Dim CleanText As String = ""
                ' Only direct children are read, which is enough because Text adds every segment
                ' at the top level of its container.
                For Each lControl As Control In tControl.Controls
                    If lControl.GetType Is New Literal().GetType Then
                        CleanText &= DirectCast(lControl, Literal).Text
                    End If
                Next
                Return CleanText
            End Get
        End Property

        ''' <summary>
        ''' The regex matches a scheme and a host containing no slash, pipe, quote or whitespace,
        ''' followed directly by /systemsites/ in any casing, and replaces it with the canonical
        ''' /SystemSites/. The second, case-sensitive Replace then removes that prefix together with
        ''' the site's directory. Normalising the casing first lets the second step also catch
        ''' absolute links and lower-case paths. If SiteDir were 'demo/', an absolute link ending in
        ''' /systemsites/demo/logo.png would end as 'logo.png'.
        ''' </summary>
        Private Function LinkHandler(ByVal TextInput As String) As String
            TextInput = Regex.Replace(TextInput, "((https|http|ftp)://[^/|\""|\s]*(/systemsites/))", "/SystemSites/", RegexOptions.IgnoreCase)
            Return TextInput.Replace("/SystemSites/" & tSite.SiteDir, "")
        End Function
        ''' <summary>
        ''' Wraps the segment in a Literal without encoding it, so markup stored in the text reaches
        ''' the page as markup.
        ''' </summary>
        Private Function MyText(ByVal TextInput As String) As Control
            Dim docText As New Literal
            docText.Text = TextInput
            Return docText
        End Function
        ''' <summary>
        ''' The name is the text before the first semicolon, lower-cased but not trimmed, so ' date'
        ''' with a leading space is not recognised. Everything after it is left for the builder to
        ''' parse. Unknown names return the Boolean False rather than a control, which Text treats
        ''' as ordinary text. Any exception from a builder, including bad parameter syntax or a
        ''' missing GlobalData, becomes a Label with CSS class obs carrying the marker text and the
        ''' exception message.
        ''' </summary>
        Private Function Evaluate(ByVal TextInput As String, Optional ByVal CheckFunktionExist As Boolean = False) As Object
            Try
                Select Case TextInput.Split(";")(0).ToLower
                    ' These four names render nothing and only switch on page-wide flags in
                    ' GlobalData; returning an empty Control rather than False keeps them from
                    ' being printed back as text.
                    Case "jquery"
                        _GlobalData.jQuery = True
                        Return New Control
                    Case "jqueryui"
                        _GlobalData.jQueryUI = True
                        Return New Control
                    Case "fancybox"
                        _GlobalData.FancyBox = True
                        Return New Control
                    Case "tabs"
                        _GlobalData.Tabs = True
                        Return New Control
                    Case "currencyselector"
                        Return tcCurrencySelector()
                    Case "languageselect"
                        Return tcLanguageSelect(TextInput)
                    ' nomobile is routed to the same builder as pagelink, so both produce a URL
                    ' literal from the same parameters.
                    Case "nomobile"
                        Return tcPageLink(TextInput)
                    Case "pagelink"
                        Return tcPageLink(TextInput)
                    Case "breadcrums"
                        Return tcBreadcrums(TextInput)
                    Case "googlesearch"
                        Return tcGoogleSearch(TextInput)
                    Case "newsblog"
                        Return tcNewsBlog(TextInput)
                    Case "share"
                        Return tcShare(TextInput)
                    Case "slider"
                        Return tcSlider(TextInput)
                    Case "sliderv2"
                        Return tcSliderV2(TextInput)
                    Case "newsletteradd"
                        Return tcNewsletterAdd(TextInput)
                    Case "newsletterlist"
                        Return tcNewsletterList(TextInput)
                    Case "gallery"
                        Return tcGallery(TextInput)
                    Case "form"
                        Return tcForm(TextInput)
                    Case "modalpopup"
                        Return tcModalpopup(TextInput)
                    Case "modalpopupimage"
                        Return tcModalpopupImage(TextInput)
                    Case "login"
                        Return tcLogin(TextInput)
                    Case "special"
                        Return tcSpecial(TextInput)
                    Case "rss"
                        Return tcRss(TextInput)
                    Case "contactlist"
                        Return tcContactlist(TextInput)
                    Case "activity"
                        Return tcActivity(TextInput)
                    Case "forum"
                        Return tcForum(TextInput)
                    Case "bookingperson"
                        Return tcBookingPerson(TextInput)
                    Case "bookingplace"
                        Return tcBookingPlace(TextInput)
                    Case "bookingobject"
                        Return tcBookingObject(TextInput)
                    Case "productsearch"
                        Return tcProductSearch(TextInput)
                    Case "shoppingcart"
                        Return tcShoppingCart(TextInput)
                    Case "productfocus"
                        Return tcProductFocus(TextInput)
                    Case "pagesearch"
                        Return tcPageSearch(TextInput)
                    Case "textinsert"
                        Return tcTextInsert(TextInput)
                    Case "loginusers"
                        Return tcLoginUsers(TextInput)
                    Case "sitemap"
                        Return tcSitemap(TextInput)
                    Case "imageviewer"
                        Return tcImageViewer(TextInput)
                    Case "cookieinfo"
                        Return tcCookieInfo(TextInput)
                    Case "date"
                        Return tcDate(TextInput)
                    Case "print"
                        Return tcPrint(TextInput)
                    Case "smsphonenumberadd"
                        Return tcSmsPhonenumberAdd(TextInput)
                    Case "membercredit"
                        Return tcMemberCredit(TextInput)
                    Case "instagram"
                        Return tcInstagram(TextInput)
                    Case "manufacturer"
                        Return tcManufacturer(TextInput)
                    ' timeline sets three GlobalData flags and outputs the fixed word Timeline as
                    ' a Literal, which therefore also survives in PlainText.
                    Case "timeline"
                        _GlobalData.Modernizr = True
                        _GlobalData.verticalTimeline = True
                        _GlobalData.FontAwesome = True
                        Return New Literal With {.Text = "Timeline"}
                    Case "fontawesome"
                        _GlobalData.FontAwesome = True
                        Return New Control
                    Case "linkslist"
                        Return tcLinksList(TextInput)

                    ' False tells Text that the segment was not a marker; it is not a control and
                    ' must not be added as one.
                    Case Else
                        Return False
                End Select
            Catch ex As Exception
                Dim objLabel As New Label
                objLabel.CssClass = "obs"
                ' The raw marker text, parameters included, is echoed into the label, so it
                ' appears in the rendered page next to the exception message.
                objLabel.Text = "Unable to create control (Handlers.TextHandler.Evaluate) [" & TextInput & "] " & ex.Message
                Return objLabel
            End Try

        End Function
        ''' <summary>
        ''' Takes no parameters; only the request language is passed on, not GlobalData or IsMobile.
        ''' </summary>
        Private Function tcCurrencySelector() As Control
            Dim CurrencySelector As New QuasaDex.Handlers.Webshop.Controls.CurrencySelector
            CurrencySelector.LanguageId = _LanguageId
            Return CurrencySelector.Selector
        End Function
        ''' <summary>
        ''' The second semicolon segment, if present, is taken whole as the language tag; any later
        ''' segments are ignored.
        ''' </summary>
        Private Function tcLanguageSelect(ByVal TextInput As String) As Control
            Dim LanguageSelect As New QuasaDex.Handlers.SiteFunctions.Controls.LanguageSelect
            LanguageSelect.LanguageId = _LanguageId
            LanguageSelect.GlobalData = _GlobalData
            LanguageSelect.IsMobile = _IsMobile
            If TextInput.Split(";").Length > 1 Then
                LanguageSelect.LanguageTag = TextInput.Split(";")(1)
            End If
            Return LanguageSelect.LanguageControl
        End Function
        ''' <summary>
        ''' Segment 0 is the marker name, so parsing starts at 1. Each further segment must contain
        ''' '=': the key is matched regardless of case, the value is the text between the first and
        ''' second '=', and unknown keys are skipped. A segment without '=' throws
        ''' IndexOutOfRangeException, which Evaluate reports as an error label. For
        ''' 'pagelink;PageId=12;language=2' the URL creator gets PageId 12 and LanguageRequest 2.
        ''' Being Protected Friend, it can also be called directly with such a marker string.
        ''' </summary>
        Protected Friend Function tcPageLink(ByVal TextInput As String) As Control
            Dim PageLink As New QuasaDex.Handlers.SiteFunctions.UrlCreator
            PageLink.LanguageId = _LanguageId
            PageLink.GlobalData = _GlobalData
            PageLink.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "pageid" : PageLink.PageId = Value
                    Case "language" : PageLink.LanguageRequest = Value
                    Case "categoryid" : PageLink.CategoryId = Value
                    Case "productid" : PageLink.ProductId = Value
                End Select
            Next
            ' The URL is returned as a Literal, so it is kept when RemoveFunctions drops other
            ' controls.
            Return New Literal With {.Text = PageLink.GetUrl}
        End Function
        ''' <summary>
        ''' Uses the same key=value parsing as tcPageLink; keys other than separator and
        ''' alwaysfirstid are ignored, and their values go to the breadcrumb control as written.
        ''' </summary>
        Private Function tcBreadcrums(ByVal TextInput As String) As Control
            Dim Breadcrums As New QuasaDex.Handlers.SiteFunctions.Controls.Breadcrums
            Breadcrums.LanguageId = _LanguageId
            Breadcrums.GlobalData = _GlobalData
            Breadcrums.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "separator" : Breadcrums.Separator = Value
                    Case "alwaysfirstid" : Breadcrums.AlwaysFirstId = Value
                End Select
            Next
            Return Breadcrums.SiteControl()
        End Function
        ''' <summary>
        ''' Same parsing as tcPageLink; the three display settings are copied as text to the search
        ''' control before its SearchControl output is read.
        ''' </summary>
        Private Function tcGoogleSearch(ByVal TextInput As String) As Control
            Dim GoogleSearch As New QuasaDex.Handlers.SiteFunctions.Controls.GoogleSearch
            GoogleSearch.LanguageId = _LanguageId
            GoogleSearch.GlobalData = _GlobalData
            GoogleSearch.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "button" : GoogleSearch.ButtonShow = Value
                    Case "watermark" : GoogleSearch.WatermarkShow = Value
                    Case "watermarktext" : GoogleSearch.WatermarkText = Value
                End Select
            Next
            Return GoogleSearch.SearchControl
        End Function
        ''' <summary>
        ''' Same key=value parsing; category accepts either one id or a comma-separated list,
        ''' handled below.
        ''' </summary>
        Private Function tcNewsBlog(ByVal TextInput As String) As Control
            Dim NewsBlog As New QuasaDex.Handlers.SiteFunctions.Controls.NewsBlog
            NewsBlog.LanguageId = _LanguageId
            NewsBlog.GlobalData = _GlobalData
            NewsBlog.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "flow" : NewsBlog.NewsBlogId = Value
                    Case "posts" : NewsBlog.PostsNumber = Value
                    Case "category"
                        ' A single numeric value sets one category id. A value containing commas
                        ' fills CategoryList with each trimmed item that is numeric and drops the
                        ' rest: '3, x,5' adds 3 and 5. A single non-numeric value sets nothing.
                        If IsNumeric(Value.Trim) And Not Value.IndexOf(",") >= 0 Then
                            NewsBlog.CategoryId = Value
                        Else
                            If Value.IndexOf(",") >= 0 Then
                                For Each tI As String In Value.Split(",")
                                    If IsNumeric(tI.Trim) Then NewsBlog.CategoryList.Add(tI.Trim)
                                Next
                            End If
                        End If
                    Case "showfull" : NewsBlog.ShowAll = Value
                    Case "numberofchars" : NewsBlog.CharsNumber = Value
                    Case "removehtml" : NewsBlog.RemoveHTML = Value
                    Case "removelinebrake" : NewsBlog.RemoveLineBrake = Value
                    Case "dateexp" : NewsBlog.DateExp = Value
                End Select
            Next
            ' Runs after the loop, so unless showfull is set, HTML removal is forced on even when
            ' removehtml=false was given.
            If NewsBlog.ShowAll = False Then NewsBlog.RemoveHTML = True
            Return NewsBlog.ListControl
        End Function
        ''' <summary>
        ''' Share settings are read by prefix rather than by splitting on '=', and every other
        ''' segment is treated as a bare button name.
        ''' </summary>
        Private Function tcShare(ByVal TextInput As String) As Control
            Dim Share As New QuasaDex.Handlers.SiteFunctions.Controls.Share(DataTypes.SiteFunctions.Share.tShareType.TAG)
            Share.LanguageId = _LanguageId
            Share.GlobalData = _GlobalData
            Share.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Input As String = TextInput.Split(";")(Z)
                ' Values are cut with Substring after the prefix, so title, href, url and
                ' pinterestimageurl may contain '=' (a query string, for instance). href and url
                ' set the same link, and the later segment wins.
                If Input.ToLower.StartsWith("title=") Then
                    Share.ShareSettings.ShareTitle = Input.Substring("title=".Length)
                ElseIf Input.ToLower.StartsWith("href=") Then
                    Share.ShareSettings.LinkURL = Input.Substring("href=".Length)
                ElseIf Input.ToLower.StartsWith("url=") Then
                    Share.ShareSettings.LinkURL = Input.Substring("url=".Length)
                ElseIf Input.ToLower.StartsWith("pinterestimageurl=") Then
                    Share.ShareSettings.ImageURL = Input.Substring("pinterestimageurl=".Length)
                Else
                    ' Buttons are added in the order their names appear; google and googleplus are
                    ' aliases, and unknown names are ignored.
                    Select Case Input.ToLower
                        Case "facebook" : Share.ShareSettings.Buttons.Add(DataTypes.SiteFunctions.Share.tButtonsType.Facebook)
                        Case "twitter" : Share.ShareSettings.Buttons.Add(DataTypes.SiteFunctions.Share.tButtonsType.Twitter)
                        Case "mail" : Share.ShareSettings.Buttons.Add(DataTypes.SiteFunctions.Share.tButtonsType.Mail)
                        Case "linkedin" : Share.ShareSettings.Buttons.Add(DataTypes.SiteFunctions.Share.tButtonsType.LinkedIn)
                        Case "google", "googleplus" : Share.ShareSettings.Buttons.Add(DataTypes.SiteFunctions.Share.tButtonsType.GooglePlus)
                        Case "pinterest" : Share.ShareSettings.Buttons.Add(DataTypes.SiteFunctions.Share.tButtonsType.Pinterest)
                    End Select
                End If
            Next
            Return Share.SiteControl
        End Function
        ''' <summary>
        ''' The slider id is positional, as in 'slider;4'. A bare 'slider' throws
        ''' IndexOutOfRangeException, which Evaluate turns into an error label.
        ''' </summary>
        Private Function tcSlider(ByVal TextInput As String) As Control
            Dim Slider As New QuasaDex.Handlers.SiteFunctions.Controls.Slider
            Slider.SliderId = TextInput.Split(";")(1)
            Slider.LanguageId = _LanguageId
            Slider.GlobalData = _GlobalData
            Slider.IsMobile = _IsMobile
            Return Slider.Control
        End Function
        ''' <summary>
        ''' Unlike slider, the id is given as a key, id or sliderid; without one the control keeps
        ''' its default id.
        ''' </summary>
        Private Function tcSliderV2(ByVal TextInput As String) As Control
            Dim SliderV2 As New QuasaDex.Handlers.SiteFunctions.Controls.SliderV2
            SliderV2.LanguageId = _LanguageId
            SliderV2.GlobalData = _GlobalData
            SliderV2.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "id", "sliderid" : SliderV2.SliderId = Value
                End Select
            Next
            Return SliderV2.SliderControl
        End Function
        ''' <summary>
        ''' An optional positional language tag, empty by default, is passed to the Newsletter
        ''' default indexer; GlobalData and IsMobile are not set here.
        ''' </summary>
        Private Function tcNewsletterAdd(ByVal TextInput As String) As Control
            Dim LangTag As String = ""
            If TextInput.Split(";").Length > 1 Then
                LangTag = TextInput.Split(";")(1)
            End If
            Dim Newsletter As New QuasaDex.Handlers.SiteFunctions.Controls.Newsletter
            Newsletter.LanguageId = _LanguageId
            Return Newsletter(LangTag)
        End Function
        ''' <summary>
        ''' Parameters are ignored; only language and GlobalData configure the list.
        ''' </summary>
        Private Function tcNewsletterList(ByVal TextInput As String) As Control
            Dim Newsletter As New QuasaDex.Handlers.SiteFunctions.Controls.Newsletter
            Newsletter.LanguageId = _LanguageId
            Newsletter.GlobalData = _GlobalData
            Return Newsletter.NewsletterList
        End Function
        ''' <summary>
        ''' The only builder that checks GlobalData for Nothing before passing it on. It sets no
        ''' language, and all of its settings come from key=value segments.
        ''' </summary>
        Private Function tcGallery(ByVal TextInput As String) As Control
            Dim Gallery As New QuasaDex.Handlers.SiteFunctions.Controls.Gallery
            Gallery.IsMobile = _IsMobile
            If Not _GlobalData Is Nothing Then
                Gallery.GlobalData = _GlobalData
            End If
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "columns" : Gallery.Columns = Value
                    Case "rows" : Gallery.Rows = Value
                    Case "category" : Gallery.Category = Value
                    Case "allowpage" : Gallery.AllowPage = Value
                    Case "filter" : Gallery.Filter = Value
                    Case "notable" : Gallery.NoTable = Value
                    Case "maximages" : Gallery.maxImages = Value
                    Case "randomimages" : Gallery.randomImages = Value
                End Select
            Next
            Return Gallery.Control
        End Function
        Private Function tcForm(ByVal TextInput As String) As Control
            Dim Form As New QuasaDex.Handlers.SiteFunctions.Controls.Forms
            Form.LanguageId = _LanguageId
            Form.GlobalData = _GlobalData
            Form.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = ""
                Dim Value As String = ""
                ' A bare numeric segment is shorthand for the id, so 'form;7' and 'form;formid=7'
                ' configure the same form. A non-numeric segment without '=' still goes to Split
                ' and throws.
                If TextInput.Split(";")(Z).IndexOf("=") < 0 AndAlso IsNumeric(TextInput.Split(";")(Z)) Then
                    Variable = "id"
                    Value = TextInput.Split(";")(Z)
                Else
                    Variable = TextInput.Split(";")(Z).Split("=")(0)
                    Value = TextInput.Split(";")(Z).Split("=")(1)
                End If
                Select Case Variable.ToLower
                    Case "id", "formid", "formsid" : Form.FormsId = Value
                    Case "captcha" : Form.UseCaptcha = Value
                End Select
            Next
            Return Form.FormControl
        End Function
        ''' <summary>
        ''' The popup id is positional and required, as in tcSlider.
        ''' </summary>
        Private Function tcModalpopup(ByVal TextInput As String) As Control
            Dim Popup As New QuasaDex.Handlers.SiteFunctions.Controls.Modalpopup
            Popup.ModalPopupId = TextInput.Split(";")(1)
            Popup.GlobalData = _GlobalData
            Return Popup.PopupControl
        End Function
        ''' <summary>
        ''' Same positional id as modalpopup, using the image variant of the popup type.
        ''' </summary>
        Private Function tcModalpopupImage(ByVal TextInput As String) As Control
            Dim Popup As New QuasaDex.Handlers.SiteFunctions.Controls.Modalpopup.PopupImages
            Popup.ModalPopupId = TextInput.Split(";")(1)
            Popup.GlobalData = _GlobalData
            Return Popup.PopupControl
        End Function
        ''' <summary>
        ''' The parameter loop runs only when at least one segment follows the name, and reads the
        ''' usual key=value pairs.
        ''' </summary>
        Private Function tcLogin(ByVal TextInput As String) As Control
            Dim Login As New QuasaDex.Handlers.SiteFunctions.Controls.PasswordProtection
            Login.GlobalData = _GlobalData
            Login.LanguageId = _LanguageId
            Login.IsMobile = _IsMobile
            If TextInput.Split(";").Length > 1 Then
                For Z As Integer = 1 To TextInput.Split(";").Length - 1
                    Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                    Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                    Select Case Variable.ToLower
                        Case "reg" : Login.RegId = Value
                        Case "modalform" : Login.ModalForm = Value
                        Case "notloggedin" : Login.ShowForNotLoggedIn = Value
                        Case "loggedin" : Login.ShowForLoggedIn = Value
                        Case "returntothis" : Login.ReturnToThis = Value
                    End Select
                Next
            End If
            Return Login.LoginBoxControl
        End Function
        ''' <summary>
        ''' Both settings are positional: segment 1 is the trimmed id and segment 2 the variables
        ''' string. Variables are taken only when there are exactly three segments, so
        ''' 'special;5;a;b' sets the id but no variables, and 'special' alone sets neither.
        ''' </summary>
        Private Function tcSpecial(ByVal TextInput As String) As Control
            Dim Special As New QuasaDex.Handlers.SiteFunctions.Controls.Special
            Special.GlobalData = _GlobalData
            Special.LanguageId = _LanguageId
            If TextInput.Split(";").Length >= 2 Then
                Special.SpecialId = TextInput.Split(";")(1).Trim
            End If
            If TextInput.Split(";").Length = 3 Then
                Special.Variables = TextInput.Split(";")(2).ToString
            End If
            Return Special.SpecialControl
        End Function
        ''' <summary>
        ''' Same key=value parsing; id selects the feed and posts is passed through as text.
        ''' </summary>
        Private Function tcRss(ByVal TextInput As String) As Control
            Dim Rss As New QuasaDex.Handlers.SiteFunctions.Controls.RssReader
            Rss.LanguageId = _LanguageId
            Rss.GlobalData = _GlobalData
            Rss.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "id" : Rss.RssId = Value
                    Case "posts" : Rss.Posts = Value
                End Select
            Next
            Return Rss.RssControl
        End Function
        ''' <summary>
        ''' Same parsing; note that category sets CategoriesShow, while searchcategory configures
        ''' the search part of the control.
        ''' </summary>
        Private Function tcContactlist(ByVal TextInput As String) As Control
            Dim Contact As New QuasaDex.Handlers.SiteFunctions.Controls.Contactlist
            Contact.LanguageId = _LanguageId
            Contact.GlobalData = _GlobalData
            Contact.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "search" : Contact.Search = Value
                    Case "searchcategory" : Contact.SearchCategory = Value
                    Case "category" : Contact.CategoriesShow = Value
                    Case "hidedata" : Contact.HideData = Value
                    Case "hideimage" : Contact.HideImage = Value
                    Case "emailtext" : Contact.EmailText = Value
                End Select
            Next
            Return Contact.ContactControl
        End Function
        Private Function tcActivity(ByVal TextInput As String) As Control
            Dim Activity As New QuasaDex.Handlers.SiteFunctions.Controls.Activity
            Activity.LanguageId = _LanguageId
            Activity.GlobalData = _GlobalData
            Activity.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "flow" : Activity.ActivityId = Value
                    Case "category" : Activity.CategoryId = Value
                    ' The type value is upper-cased and trimmed, so 'type= list ' arrives as
                    ' 'LIST'; every other value is passed as written.
                    Case "type" : Activity.Type = Value.ToUpper.Trim
                    Case "posts" : Activity.PostsNumber = Value
                    Case "table" : Activity.UseTable = Value
                    Case "fullinfo" : Activity.FullInfo = Value
                    Case "showweekend" : Activity.ShowWeekend = Value
                    Case "monthselect" : Activity.MonthSelect = Value
                End Select
            Next
            Return Activity.ShowControl
        End Function
        ''' <summary>
        ''' Same key=value parsing; forum and category select what is shown, the rest set display
        ''' options.
        ''' </summary>
        Private Function tcForum(ByVal TextInput As String) As Control
            Dim Forum As New QuasaDex.Handlers.SiteFunctions.Controls.Forum
            Forum.LanguageId = _LanguageId
            Forum.GlobalData = _GlobalData
            Forum.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "forum" : Forum.ForumId = Value
                    Case "category" : Forum.CategoryId = Value
                    Case "displaythreads" : Forum.DisplayThreads = Value
                    Case "threadnumber" : Forum.ThreadNumber = Value
                    Case "alwaysshow" : Forum.AlwaysShow = Value
                End Select
            Next
            Return Forum.ShowControl
        End Function
        ''' <summary>
        ''' The three booking builders share one pattern: filters and display switches are copied
        ''' from key=value segments to the booking object, and its ShowControl output is returned.
        ''' </summary>
        Private Function tcBookingPerson(ByVal TextInput As String) As Control
            Dim Person As New QuasaDex.Handlers.Booking.Person.Person
            Person.LanguageId = _LanguageId
            Person.GlobalData = _GlobalData
            Person.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "categoryfilter" : Person.CategoryFilter = Value
                    Case "servicefilter" : Person.ServiceFilter = Value
                    Case "personfilter" : Person.PersonFilter = Value
                    Case "hideduplicatetimes" : Person.HideDuplicateTimes = Value
                End Select
            Next
            Return Person.ShowControl
        End Function
        ''' <summary>
        ''' Same booking pattern as tcBookingPerson, with place-specific display switches.
        ''' </summary>
        Private Function tcBookingPlace(ByVal TextInput As String) As Control
            Dim Place As New QuasaDex.Handlers.Booking.Place.Place
            Place.LanguageId = _LanguageId
            Place.GlobalData = _GlobalData
            Place.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "categoryfilter" : Place.CategoryFilter = Value
                    Case "servicefilter" : Place.ServiceFilter = Value
                    Case "hidefilled" : Place.HideFilled = Value
                    Case "showcalendar" : Place.ShowCalendar = Value
                    Case "selectplaces" : Place.SelectPlaces = Value
                    Case "listtimes" : Place.ListTimes = Value
                    Case "hideinfo" : Place.HideInfo = Value
                    Case "dropdownselect" : Place.DropdownSelect = Value
                End Select
            Next
            Return Place.ShowControl
        End Function
        ''' <summary>
        ''' Same booking pattern; categorysubfilter and objectfilter narrow the objects listed.
        ''' </summary>
        Private Function tcBookingObject(ByVal TextInput As String) As Control
            Dim Objects As New QuasaDex.Handlers.Booking.Objects.Objects
            Objects.LanguageId = _LanguageId
            Objects.GlobalData = _GlobalData
            Objects.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "categoryfilter" : Objects.CategoryFilter = Value
                    Case "categorysubfilter" : Objects.CategorySubFilter = Value
                    Case "objectfilter" : Objects.ObjectFilter = Value
                    Case "showtime" : Objects.ShowTime = Value
                End Select
            Next
            Return Objects.ShowControl
        End Function
        Private Function tcProductSearch(ByVal TextInput As String) As Control
            Dim ProductSearch As New QuasaDex.Handlers.Webshop.ProductSearch
            ProductSearch.LanguageId = _LanguageId
            ProductSearch.GlobalData = _GlobalData
            ProductSearch.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                ' The value is everything after the first '=', so values such as qstring may
                ' themselves contain '='. A segment without '=' makes Substring start past the end
                ' and throw ArgumentOutOfRangeException, which Evaluate catches.
                Dim Value As String = TextInput.Split(";")(Z).Substring(Variable.Length + 1)
                Select Case Variable.ToLower
                    Case "button" : ProductSearch.ButtonShow = Value
                    Case "watermark" : ProductSearch.WatermarkShow = Value
                    Case "watermarktext" : ProductSearch.WatermarkText = Value
                    Case "autosuggest" : ProductSearch.Autosuggest = Value
                    Case "qstring" : ProductSearch.qString = Value
                End Select
            Next
            Return ProductSearch.SearchboxControl
        End Function
        Private Function tcShoppingCart(ByVal TextInput As String) As Control
            Dim ShoppingCart As New QuasaDex.Handlers.Webshop.ShoppingCartHandler
            ShoppingCart.LanguageId = _LanguageId
            ShoppingCart.GlobalData = _GlobalData
            ShoppingCart.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                ' Every occurrence of key= is cut out instead of splitting, so other '='
                ' characters in the value survive. The key text is taken from the same segment, so
                ' the removal matches its casing.
                Dim Value As String = TextInput.Split(";")(Z).Replace(Variable & "=", "")
                Select Case Variable.ToLower
                    Case "buttonstext"
                        Dim tButtonText As New List(Of Webshop.ShoppingCartHandler.structText)
                        ' Each {...} group describes one button text, written as lang:N type:N
                        ' text:..., with text last because its match runs to the closing brace.
                        ' The text cannot contain ';' or '|', since the marker is split on those
                        ' first. With _LanguageId 2, '{lang:1 type:2 text:Buy}{type:3
                        ' text:Checkout}' skips the first group and adds type 3 with text
                        ' 'Checkout'.
                        For Each tmp As Object In Regex.Matches(Value, "(\{([^\}])+\})", RegexOptions.IgnoreCase)
                            ' The digits after lang: give the group's language; a group without
                            ' lang: counts as 0.
                            Dim cLangId As Integer = If(Regex.Matches(tmp.ToString, "(lang:\s*\d+)", RegexOptions.IgnoreCase).Count > 0, Regex.Replace(Regex.Match(tmp.ToString, "(lang:\s*\d+)", RegexOptions.IgnoreCase).ToString, "[\D]", "", RegexOptions.IgnoreCase), 0)
                            ' Language 0 applies to every language, so such groups are always
                            ' kept.
                            If cLangId = 0 Or cLangId = _LanguageId Then
                                tButtonText.Add(New Webshop.ShoppingCartHandler.structText With {.Type = Regex.Replace(Regex.Match(tmp.ToString, "(type:\s*\d+)", RegexOptions.IgnoreCase).ToString, "[\D]", "", RegexOptions.IgnoreCase), .Text = Regex.Replace(Regex.Match(tmp.ToString, "(text:\s*[^\}]+)", RegexOptions.IgnoreCase).ToString, "^(text:\s*)", "", RegexOptions.IgnoreCase)})
                            End If
                        Next
                        ' The cart's button texts are replaced only when at least one group
                        ' applied, so a list with no matching language leaves the defaults in
                        ' place.
                        If (tButtonText.Count > 0) Then ShoppingCart.buttonText = tButtonText
                    Case "advanced"
                        ' CBool accepts True, False or numbers; a false value leaves cartType
                        ' unchanged, and unparseable text throws into Evaluate's error label.
                        If CBool(Value) Then ShoppingCart.cartType = Webshop.ShoppingCartHandler.eCartType.Advanced
                End Select
            Next
            ' The cart's default indexer supplies text, which is wrapped in a Literal so it
            ' survives RemoveFunctions.
            Return New Literal With {.Text = ShoppingCart(True)}
        End Function
        ''' <summary>
        ''' Same parsing; each key maps onto the ProductInFocus property of similar name, with
        ''' extrafields going to ShowExtraFields.
        ''' </summary>
        Private Function tcProductFocus(ByVal TextInput As String) As Control
            Dim Focus As New QuasaDex.Handlers.Webshop.ProductInFocus
            Focus.LanguageId = _LanguageId
            Focus.GlobalData = _GlobalData
            Focus.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "showcount" : Focus.ShowCount = Value
                    Case "listtype" : Focus.ListType = Value
                    Case "buttontype" : Focus.ButtonType = Value
                    Case "shownews" : Focus.ShowNews = Value
                    Case "showoffer" : Focus.ShowOffer = Value
                    Case "showrecommend" : Focus.ShowRecommend = Value
                    Case "showdiscount" : Focus.ShowDiscount = Value
                    Case "showall" : Focus.ShowAll = Value
                    Case "showbestsellers" : Focus.ShowBestsellers = Value
                    Case "categoryid" : Focus.CategoryId = Value
                    Case "includesub" : Focus.IncludeSub = Value
                    Case "extrafields" : Focus.ShowExtraFields = Value
                End Select
            Next
            Return Focus.ListControl
        End Function
        ''' <summary>
        ''' Same three keys as the Google search builder, applied to the page search control.
        ''' </summary>
        Private Function tcPageSearch(ByVal TextInput As String) As Control
            Dim PageSearch As New QuasaDex.Handlers.SiteFunctions.Controls.PageSearch
            PageSearch.LanguageId = _LanguageId
            PageSearch.GlobalData = _GlobalData
            PageSearch.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "button" : PageSearch.ButtonShow = Value
                    Case "watermark" : PageSearch.WatermarkShow = Value
                    Case "watermarktext" : PageSearch.WatermarkText = Value
                End Select
            Next
            Return PageSearch.SearchboxControl
        End Function
        ''' <summary>
        ''' language and page go to LanguageRequest and PageRequest, which are separate from the
        ''' request language set above.
        ''' </summary>
        Private Function tcTextInsert(ByVal TextInput As String) As Control
            Dim textInsert As New QuasaDex.Handlers.SiteFunctions.Controls.TextInsert
            textInsert.LanguageId = _LanguageId
            textInsert.GlobalData = _GlobalData
            textInsert.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "textid" : textInsert.TextInsertId = Value
                    Case "language" : textInsert.LanguageRequest = Value
                    Case "page" : textInsert.PageRequest = Value
                End Select
            Next
            Return textInsert.InsertControl
        End Function
        ''' <summary>
        ''' Same parsing; search and logingroup are the only keys read.
        ''' </summary>
        Private Function tcLoginUsers(ByVal TextInput As String) As Control
            Dim LoginUsers As New QuasaDex.Handlers.SiteFunctions.Controls.PasswordProtection.LoginUsers
            LoginUsers.LanguageId = _LanguageId
            LoginUsers.GlobalData = _GlobalData
            LoginUsers.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "search" : LoginUsers.Search = Value
                    Case "logingroup" : LoginUsers.LoginGroup = Value
                End Select
            Next
            Return LoginUsers.LoginUsersList
        End Function
        ''' <summary>
        ''' Parameters are ignored. tcLinksList builds the same Sitemap type but reads pageid,
        ''' categoryid and levels and returns its LinksList output instead.
        ''' </summary>
        Private Function tcSitemap(ByVal TextInput As String) As Control
            Dim Sitemap As New QuasaDex.Handlers.SiteFunctions.Controls.Sitemap
            Sitemap.LanguageId = _LanguageId
            Sitemap.GlobalData = _GlobalData
            Sitemap.IsMobile = _IsMobile
            Return Sitemap.SiteControl
        End Function
        ''' <summary>
        ''' Protected Friend like tcPageLink, so it can be called directly with a marker string such
        ''' as 'linkslist;pageid=5;levels=2'.
        ''' </summary>
        Protected Friend Function tcLinksList(ByVal TextInput As String) As Control
            Dim LinksList As New QuasaDex.Handlers.SiteFunctions.Controls.Sitemap
            LinksList.LanguageId = _LanguageId
            LinksList.GlobalData = _GlobalData
            LinksList.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "pageid" : LinksList.PageId = Value
                    Case "categoryid" : LinksList.CategoryId = Value
                    Case "levels" : LinksList.Levels = Value
                End Select
            Next
            Return LinksList.LinksList
        End Function
        ''' <summary>
        ''' id and imageviewerid are aliases for the viewer id; the other keys set playback and
        ''' thumbnail display.
        ''' </summary>
        Private Function tcImageViewer(ByVal TextInput As String) As Control
            Dim ImageViewer As New QuasaDex.Handlers.SiteFunctions.Controls.ImageViewer
            ImageViewer.LanguageId = _LanguageId
            ImageViewer.GlobalData = _GlobalData
            ImageViewer.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "id", "imageviewerid" : ImageViewer.ImageViewerId = Value
                    Case "autoplay" : ImageViewer.autoPlay = Value
                    Case "textonthumbs" : ImageViewer.TextOnThumbs = Value
                    Case "thumbsposition" : ImageViewer.ThumbsPosition = Value
                End Select
            Next
            Return ImageViewer.ImageViewerControl
        End Function
        ''' <summary>
        ''' Same parsing; link and bar select the forms of the cookie notice.
        ''' </summary>
        Private Function tcCookieInfo(ByVal TextInput As String) As Control
            Dim CookieInfo As New QuasaDex.Handlers.SiteFunctions.Controls.CookieInfo
            CookieInfo.LanguageId = _LanguageId
            CookieInfo.GlobalData = _GlobalData
            CookieInfo.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "link" : CookieInfo.UseLink = Value
                    Case "bar" : CookieInfo.UseBar = Value
                End Select
            Next
            Return CookieInfo.PopupControl
        End Function
        ''' <summary>
        ''' exp is a .NET date format string applied to the server's current time in the thread
        ''' culture; without it the short date form is used. 'date;exp=yyyy' gives the four-digit
        ''' year. The format cannot contain ';', '=' or '|', since those split the marker before it
        ''' is read.
        ''' </summary>
        Private Function tcDate(ByVal TextInput As String) As Control
            Dim Exp As String = ""
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "exp" : Exp = Value.Trim
                End Select
            Next
            Return New Literal With {.Text = If(Exp.Length > 0, DateTime.Now.ToString(Exp), DateTime.Now.ToShortDateString)}
        End Function
        ''' <summary>
        ''' Parameters are ignored. The link label is the standard Print text in the request
        ''' language, and the anchor calls window.print in the browser.
        ''' </summary>
        Private Function tcPrint(ByVal TextInput As String) As Control
            Dim tStandard As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}
            Dim tLink As String = "<a href=""javascript://;"" onclick=""window.print();"" class=""link-print-page"">" & tStandard.Text(Functions3DG.TextsStandardEnum.Standard.Print, Nothing) & "</a>"
            Return New Literal With {.Text = tLink}
        End Function
        ''' <summary>
        ''' Only category is read, and it is passed to the SMS default indexer as the group; without
        ''' it the group is an empty string.
        ''' </summary>
        Private Function tcSmsPhonenumberAdd(ByVal TextInput As String) As Control
            Dim SMS As New QuasaDex.Handlers.SiteFunctions.Controls.SMS
            SMS.LanguageId = _LanguageId
            SMS.GlobalData = _GlobalData
            SMS.isMobile = _IsMobile
            Dim Group As String = ""
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "category" : Group = Value
                End Select
            Next
            Return SMS(Group)
        End Function
        ''' <summary>
        ''' Parameters are ignored; only language, GlobalData and the mobile flag configure the
        ''' control.
        ''' </summary>
        Private Function tcMemberCredit(ByVal TextInput As String) As Control
            Dim Credit As New QuasaDex.Handlers.Webshop.Payment.MemberCredit
            Credit.LanguageId = _LanguageId
            Credit.GlobalData = _GlobalData
            Credit.IsMobile = _IsMobile
            Return Credit.SiteControl
        End Function
        ''' <summary>
        ''' src and lwid feed lw_src and lw_id; caption, comments and likes set showCaption,
        ''' showComments and showLikes.
        ''' </summary>
        Private Function tcInstagram(TextInput As String) As Control
            Dim Instagram As New QuasaDex.Handlers.SiteFunctions.Controls.Instagram
            Instagram.LanguageId = _LanguageId
            Instagram.GlobalData = _GlobalData
            Instagram.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "src" : Instagram.lw_src = Value
                    Case "lwid" : Instagram.lw_id = Value
                    Case "username" : Instagram.Username = Value
                    Case "mediacount" : Instagram.MediaCount = Value
                    Case "resolution" : Instagram.Resolution = Value
                    Case "caption" : Instagram.showCaption = Value
                    Case "comments" : Instagram.showComments = Value
                    Case "likes" : Instagram.showLikes = Value
                End Select
            Next
            Return Instagram.SiteControl
        End Function
        Private Function tcManufacturer(TextInput As String) As Control
            Dim Manufacturer As New QuasaDex.Handlers.Webshop.CategoryHandler.ManufacturerCategory
            Manufacturer.LanguageId = _LanguageId
            Manufacturer.GlobalData = _GlobalData
            Manufacturer.IsMobile = _IsMobile
            For Z As Integer = 1 To TextInput.Split(";").Length - 1
                Dim Variable As String = TextInput.Split(";")(Z).Split("=")(0)
                Dim Value As String = TextInput.Split(";")(Z).Split("=")(1)
                Select Case Variable.ToLower
                    Case "sort"
                        ' Only name, count and sales are recognised, in any casing; any other sort
                        ' value leaves linksSort at its default.
                        Select Case Value.ToLower
                            Case "name" : Manufacturer.linksSort = Handlers.Webshop.CategoryHandler.ManufacturerCategory.sortType.name
                            Case "count" : Manufacturer.linksSort = Handlers.Webshop.CategoryHandler.ManufacturerCategory.sortType.count
                            Case "sales" : Manufacturer.linksSort = Handlers.Webshop.CategoryHandler.ManufacturerCategory.sortType.sales
                        End Select
                    ' The lists split on commas without trimming, so 'a, b' yields 'a' and ' b';
                    ' an empty value leaves the existing list unchanged.
                    Case "filteradd" : If Value.Length > 0 Then Manufacturer.linkFilterAdd = Value.Split(","c).ToList
                    Case "filterremove" : If Value.Length > 0 Then Manufacturer.linkFilterRemove = Value.Split(","c).ToList
                    ' count here is the number of links, distinct from sort=count, which orders
                    ' them.
                    Case "count" : Manufacturer.linkCount = Value
                End Select
            Next
            Return Manufacturer.ManufacturerLinksControl
        End Function
    End Class
End Namespace
