' Builds a block of social sharing buttons (Facebook, Twitter, Google+, LinkedIn, Pinterest and a
' mail form) as ASP.NET server controls for a page. The constructor picks a share configuration by
' type and copies it into _ShareSettings. The caller can then set GlobalData, LanguageId or
' ShareSettings. Reading SiteControl turns those settings into markup. While building, SiteControl
' fills missing link and title values back into _ShareSettings and switches on CSS, jQuery and
' FancyBox flags in the shared GlobalData object, so GlobalData must be assigned before
' SiteControl is read.
Imports System.Web
Imports System.Web.UI

Namespace Handlers.SiteFunctions.Controls
    <Serializable()> Public Class Share
        Inherits System.Web.UI.Page

#Region "Declarations"
        ''' <summary>
        ''' Page-wide data object that SiteControl writes into: it adds the icon stylesheet and sets
        ''' jQuery and FancyBox for the mail popup. It stays Nothing until the GlobalData setter is
        ''' called.
        ''' </summary>
        Private _GlobalData As DataTypes.GlobalData = Nothing
        ''' <summary>
        ''' Passed to MailSender and TextsStandard so the mail form and its texts use the page
        ''' language.
        ''' </summary>
        Private _LanguageId As Integer
        Private _IsMobile As Boolean = False
        ''' <summary>
        ''' The settings SiteControl renders from. SiteControl also changes this object in place by
        ''' filling in LinkURL and ShareTitle when they are too short.
        ''' </summary>
        Private _ShareSettings As QuasaDex.DataTypes.SiteFunctions.Share = Nothing
#End Region

#Region "New"
        ''' <summary>
        ''' Chooses settings in three steps: the first active entry of the requested type, otherwise
        ''' the first active Standard entry, otherwise a bare default that only sets CssClass. In
        ''' every case, if Buttons ends up Nothing, the six standard buttons are supplied.
        ''' </summary>
        Public Sub New(ByVal SettingsType As QuasaDex.DataTypes.SiteFunctions.Share.tShareType)
            ' Records the last step reached, so the wrapped exception shows where construction
            ' failed, for example "[25]" for a failure while copying the found entry.
            Dim CheckPoint As Integer = 0

            Try
                CheckPoint = 10
                ' A fresh Share instance, used only for its ShareList collection of configured
                ' entries. The variable is later reused to hold the matching entry.
                Dim ShareList As New QuasaDex.DataTypes.SiteFunctions.Share

                If ShareList.ShareList.Exists(Function(n) n.Active AndAlso n.ShareType = SettingsType) Then
                    CheckPoint = 20

                    ' Find returns the first match, so if several active entries share the same
                    ' type, the earlier one in the list wins.
                    ShareList = ShareList.ShareList.Find(Function(n) n.Active AndAlso n.ShareType = SettingsType)
                    CheckPoint = 25
                    ' Copies the chosen fields into a new Share object. Later assignments to
                    ' LinkURL and ShareTitle in SiteControl therefore land on this object, not on
                    ' the list entry.
                    _ShareSettings = New QuasaDex.DataTypes.SiteFunctions.Share With {.Buttons = ShareList.Buttons, .ShareTitle = ShareList.ShareTitle, .LinkURL = ShareList.LinkURL, .ImageURL = ShareList.ImageURL, .CssClass = ShareList.CssClass, .Custom = ShareList.Custom, .CustomFileSufix = ShareList.CustomFileSufix}
                Else
                    ' Fallback when no active entry has the requested type: use the active
                    ' Standard entry, if there is one.
                    If ShareList.ShareList.Exists(Function(n) n.Active AndAlso n.ShareType = DataTypes.SiteFunctions.Share.tShareType.Standard) Then
                        CheckPoint = 30

                        ShareList = ShareList.ShareList.Find(Function(n) n.Active AndAlso n.ShareType = DataTypes.SiteFunctions.Share.tShareType.Standard)
                        CheckPoint = 35
                        _ShareSettings = New QuasaDex.DataTypes.SiteFunctions.Share With {.Buttons = ShareList.Buttons, .ShareTitle = ShareList.ShareTitle, .LinkURL = ShareList.LinkURL, .ImageURL = ShareList.ImageURL, .CssClass = ShareList.CssClass, .Custom = ShareList.Custom, .CustomFileSufix = ShareList.CustomFileSufix}
                    Else
                        CheckPoint = 40
                        ' No usable entry at all. Only the CSS class is set; every other field
                        ' keeps whatever default a new Share gives it.
                        _ShareSettings = New QuasaDex.DataTypes.SiteFunctions.Share With {.CssClass = "share-icon share-size-24 share-box-color"}
                    End If
                End If

                CheckPoint = 100
                ' Only Nothing triggers the defaults. An empty list is kept as it is, and
                ' SiteControl then renders an empty ShareBox.
                If _ShareSettings.Buttons Is Nothing Then
                    CheckPoint = 110
                    Dim ActiveButtons As New List(Of DataTypes.SiteFunctions.Share.tButtonsType)

                    ActiveButtons.Add(DataTypes.SiteFunctions.Share.tButtonsType.Facebook)
                    ActiveButtons.Add(DataTypes.SiteFunctions.Share.tButtonsType.Twitter)
                    ActiveButtons.Add(DataTypes.SiteFunctions.Share.tButtonsType.GooglePlus)
                    ActiveButtons.Add(DataTypes.SiteFunctions.Share.tButtonsType.LinkedIn)
                    ActiveButtons.Add(DataTypes.SiteFunctions.Share.tButtonsType.Pinterest)
                    ActiveButtons.Add(DataTypes.SiteFunctions.Share.tButtonsType.Mail)
                    _ShareSettings.Buttons = ActiveButtons
                End If
            Catch ex As Exception
                ' Wraps the failure with the checkpoint number and keeps the original as
                ' InnerException.
                Throw New Exception("Unable to initiate class (Handlers.SiteFunctions.Controls.Share.New) [" & CheckPoint & "] " & ex.Message, ex)
            End Try
        End Sub
#End Region

#Region "Property"
        ''' <summary>
        ''' Write-only, so callers can hand in the page data but cannot read it back through this
        ''' class.
        ''' </summary>
        Public WriteOnly Property GlobalData() As DataTypes.GlobalData
            Set(ByVal value As DataTypes.GlobalData)
                _GlobalData = value
            End Set
        End Property

        Public Property LanguageId() As Integer
            Get
                Return _LanguageId
            End Get
            Set(value As Integer)
                _LanguageId = value
            End Set
        End Property

        Public Property IsMobile() As Boolean
            Get
                Return _IsMobile
            End Get
            Set(value As Boolean)
                _IsMobile = value
            End Set
        End Property

        ''' <summary>
        ''' Replaces the settings chosen by the constructor. SiteControl calls Buttons.Exists
        ''' without checking, so a replacement with Buttons set to Nothing fails at checkpoint 100.
        ''' </summary>
        Public Property ShareSettings() As QuasaDex.DataTypes.SiteFunctions.Share
            Get
                Return _ShareSettings
            End Get
            Set(value As QuasaDex.DataTypes.SiteFunctions.Share)
                _ShareSettings = value
            End Set
        End Property

        ''' <summary>
        ''' Builds a new control tree on every read. Each read also repeats the side effects on
        ''' _ShareSettings and _GlobalData. Buttons appear in the fixed code order (Facebook,
        ''' Twitter, Google+, LinkedIn, Pinterest, Mail), whatever their order in Buttons. A button
        ''' listed twice is still rendered once, because each one is only tested with Exists.
        ''' </summary>
        Protected Friend ReadOnly Property SiteControl() As System.Web.UI.Control
            Get
                Dim CheckPoint As Integer = 0

                Try
                    CheckPoint = 10
                    Dim ShareContainer As New HtmlControls.HtmlGenericControl("div")
                    ShareContainer.Attributes.Add("class", "ShareBox")

                    CheckPoint = 20
                    ' A link shorter than three characters counts as missing and is replaced by
                    ' the current request's full URL. For example, "" or "/a" is replaced, while
                    ' "/ab" is kept. Length is read directly, so LinkURL must not be Nothing.
                    If _ShareSettings.LinkURL.Length < 3 Then _ShareSettings.LinkURL = Functions3DG.URL.GetFullRawURL(True, True)

                    CheckPoint = 30
                    ' An empty title falls back to the Title of a DataTypes.Settings instance. As
                    ' with LinkURL, the value must be a string, not Nothing.
                    If _ShareSettings.ShareTitle.Length < 1 Then
                        Dim Text As New DataTypes.Settings(True)
                        _ShareSettings.ShareTitle = Text.Title
                        Text = Nothing
                    End If

                    CheckPoint = 40
                    ' The stylesheet is only needed for the CSS-class icons; custom mode uses PNG
                    ' images instead.
                    If _ShareSettings.Custom = False Then _GlobalData.CssFilesAdd(AppInfo.External & "share.icons/share-icons.css")

                    CheckPoint = 100
                    If _ShareSettings.Buttons.Exists(Function(n) n = DataTypes.SiteFunctions.Share.tButtonsType.Facebook) Then
                        Dim liShare As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("span")
                        liShare.Attributes.Add("class", "sharebutton ShareFacebook")

                        If _ShareSettings.Custom Then
                            ' Custom mode uses an image hyperlink. Its file name is the network
                            ' name plus CustomFileSufix, for example "/files/css/icon/facebook" &
                            ' "_32" & ".png". The link URL is URL-encoded into the query string.
                            liShare.Controls.Add(New WebControls.HyperLink With {.ImageUrl = "/files/css/icon/facebook" & _ShareSettings.CustomFileSufix & ".png", .ToolTip = "Facebook", .Target = "_blank", .NavigateUrl = "http://www.facebook.com/share.php?u=" & HttpContext.Current.Server.UrlEncode(_ShareSettings.LinkURL)})
                        Else
                            ' Standard mode writes raw HTML: a span whose class is CssClass plus a
                            ' per-network class, so the icon comes from the stylesheet. The
                            ' network name is kept in a hidden inner span.
                            liShare.Controls.Add(New WebControls.Literal() With {.Text = "<a href=""http://www.facebook.com/share.php?u=" & HttpContext.Current.Server.UrlEncode(_ShareSettings.LinkURL) & """ title=""Facebook"" target=""_blank""><span class=""" & _ShareSettings.CssClass & " share-button-facebook""><span style=""display:none;"">Facebook</span></span></a>"})
                        End If

                        ShareContainer.Controls.Add(liShare)
                    End If

                    CheckPoint = 200
                    If _ShareSettings.Buttons.Exists(Function(n) n = DataTypes.SiteFunctions.Share.tButtonsType.Twitter) Then
                        Dim liShare As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("span")
                        liShare.Attributes.Add("class", "sharebutton ShareTwitter")

                        If _ShareSettings.Custom Then
                            ' The tweet text is the encoded title, then ":+", then the encoded
                            ' link. The "+" decodes to a space, giving "Title: link".
                            liShare.Controls.Add(New WebControls.HyperLink With {.ImageUrl = "/files/css/icon/twitter" & _ShareSettings.CustomFileSufix & ".png", .ToolTip = "Twitter", .Target = "_blank", .NavigateUrl = "http://twitter.com/home?status=" & HttpContext.Current.Server.UrlEncode(_ShareSettings.ShareTitle) & ":+" & HttpContext.Current.Server.UrlEncode(_ShareSettings.LinkURL)})
                        Else
                            liShare.Controls.Add(New WebControls.Literal() With {.Text = "<a href=""http://twitter.com/home?status=" & HttpContext.Current.Server.UrlEncode(_ShareSettings.ShareTitle) & ":+" & HttpContext.Current.Server.UrlEncode(_ShareSettings.LinkURL) & """ title=""Twitter"" target=""_blank""><span class=""" & _ShareSettings.CssClass & " share-button-twitter""><span style=""display:none;"">Twitter</span></span></a>"})
                        End If

                        ShareContainer.Controls.Add(liShare)
                    End If

                    CheckPoint = 300
                    If _ShareSettings.Buttons.Exists(Function(n) n = DataTypes.SiteFunctions.Share.tButtonsType.GooglePlus) Then
                        Dim liShare As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("span")
                        liShare.Attributes.Add("class", "sharebutton ShareGooglePlus")

                        If _ShareSettings.Custom Then
                            liShare.Controls.Add(New WebControls.HyperLink With {.ImageUrl = "/files/css/icon/google" & _ShareSettings.CustomFileSufix & ".png", .ToolTip = "Google+", .Target = "_blank", .NavigateUrl = "https://plus.google.com/share?url=" & HttpContext.Current.Server.UrlEncode(_ShareSettings.LinkURL)})
                        Else
                            liShare.Controls.Add(New WebControls.Literal() With {.Text = "<a href=""https://plus.google.com/share?url=" & HttpContext.Current.Server.UrlEncode(_ShareSettings.LinkURL) & """ title=""Google+"" target=""_blank""><span class=""" & _ShareSettings.CssClass & " share-button-googleplus""><span style=""display:none;"">Google+</span></span></a>"})
                        End If

                        ShareContainer.Controls.Add(liShare)
                    End If

                    CheckPoint = 400
                    If _ShareSettings.Buttons.Exists(Function(n) n = DataTypes.SiteFunctions.Share.tButtonsType.LinkedIn) Then
                        Dim liShare As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("span")
                        liShare.Attributes.Add("class", "sharebutton ShareLinkedIn")

                        If _ShareSettings.Custom Then
                            ' LinkedIn receives both the page URL and the title, each encoded
                            ' separately and joined with "&".
                            liShare.Controls.Add(New WebControls.HyperLink With {.ImageUrl = "/files/css/icon/linkedin" & _ShareSettings.CustomFileSufix & ".png", .ToolTip = "LinkedIn", .Target = "_blank", .NavigateUrl = "http://www.linkedin.com/shareArticle?mini=true&url=" & HttpContext.Current.Server.UrlEncode(_ShareSettings.LinkURL) & "&title=" & HttpContext.Current.Server.UrlEncode(_ShareSettings.ShareTitle)})
                        Else
                            liShare.Controls.Add(New WebControls.Literal() With {.Text = "<a href=""http://www.linkedin.com/shareArticle?mini=true&url=" & HttpContext.Current.Server.UrlEncode(_ShareSettings.LinkURL) & "&title=" & HttpContext.Current.Server.UrlEncode(_ShareSettings.ShareTitle) & """ title=""LinkedIn"" target=""_blank""><span class=""" & _ShareSettings.CssClass & " share-button-linkedin""><span style=""display:none;"">LinkedIn</span></span></a>"})
                        End If

                        ShareContainer.Controls.Add(liShare)
                    End If

                    CheckPoint = 500
                    ' Pinterest also needs an image, so the button is skipped when ImageURL is
                    ' empty, even if Pinterest is listed in Buttons.
                    If _ShareSettings.Buttons.Exists(Function(n) n = DataTypes.SiteFunctions.Share.tButtonsType.Pinterest) AndAlso _ShareSettings.ImageURL.Length > 0 Then
                        Dim liShare As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("span")
                        liShare.Attributes.Add("class", "sharebutton SharePinterest")

                        If _ShareSettings.Custom Then
                            Dim a As WebControls.HyperLink
                            a = New WebControls.HyperLink With {.ImageUrl = "/files/css/icon/pinterest" & _ShareSettings.CustomFileSufix & ".png", .ToolTip = "Pinterest", .Target = "_blank", .NavigateUrl = "http://www.pinterest.com/pin/create/button/?url=" & HttpContext.Current.Server.UrlEncode(_ShareSettings.LinkURL) & "&media=" & HttpContext.Current.Server.UrlEncode(_ShareSettings.ImageURL) & "&description=" & HttpContext.Current.Server.UrlEncode(_ShareSettings.ShareTitle)}

                            ' Opens the pin dialog in a 700 by 300 window. The "return false"
                            ' stops the link from also navigating through its own href.
                            a.Attributes.Add("onClick", "window.open(this.href,'_blank', 'width=700, height=300');return false;")

                            liShare.Controls.Add(a)
                        Else
                            liShare.Controls.Add(New WebControls.Literal() With {.Text = "<a href=""http://www.pinterest.com/pin/create/button/?url=" & HttpContext.Current.Server.UrlEncode(_ShareSettings.LinkURL) & "&media=" & HttpContext.Current.Server.UrlEncode(_ShareSettings.ImageURL) & "&description=" & HttpContext.Current.Server.UrlEncode(_ShareSettings.ShareTitle) & """ onClick=""window.open(this.href,'_blank', 'width=700, height=300');return false;"" title=""Pinterest"" target=""_blank""><span class=""" & _ShareSettings.CssClass & " share-button-pinterest""><span style=""display:none;"">Pinterest</span></span></a>"})
                        End If

                        ShareContainer.Controls.Add(liShare)
                    End If

                    CheckPoint = 1000
                    If _ShareSettings.Buttons.Exists(Function(n) n = DataTypes.SiteFunctions.Share.tButtonsType.Mail) Then
                        Dim liShare As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("span")
                        liShare.Attributes.Add("class", "sharebutton ShareMail")
                        ' Derived from the encoded link, so the anchor id "link…" and the popup
                        ' div id "div…" stay paired for this URL.
                        Dim ObjectId As String = Functions3DG.URL.UrlFix(HttpContext.Current.Server.UrlEncode(_ShareSettings.LinkURL))

                        Dim ShareButton As New System.Web.UI.Control

                        ' The anchor is opened and closed by separate literals (here and after the
                        ' icon), so the icon control can sit between them.
                        ShareButton.Controls.Add(New WebControls.Literal() With {.Text = "<a id=""link" & ObjectId & """ href=""#div" & ObjectId & """>"})

                        Dim MailDiv As HtmlControls.HtmlGenericControl
                        Dim MailForm As MailSender
                        Dim MailTexts As DataTypes.TextsStandard

                        If _ShareSettings.Custom Then
                            Dim MailImage As New HtmlControls.HtmlImage With {.Src = "/files/css/icon/mail" & _ShareSettings.CustomFileSufix & ".png", .Alt = "Mail"}
                            MailImage.Style.Add("border-width", "0px")
                            MailImage.Attributes.Add("title", "Mail")
                            ShareButton.Controls.Add(MailImage)
                        Else
                            ShareButton.Controls.Add(New WebControls.Literal() With {.Text = "<span class=""" & _ShareSettings.CssClass & " share-button-mail""><span style=""display:none;"">Mail</span></span>"})
                        End If

                        ShareButton.Controls.Add(New WebControls.Literal() With {.Text = "</a>"})

                        MailDiv = New HtmlControls.HtmlGenericControl("div")
                        ' The outer div keeps the mail form hidden on the page. The inner div
                        ' carries the id that the anchor's "#div…" href points at.
                        MailDiv.Style.Add("display", "none")
                        MailDiv.Controls.Add(New WebControls.Literal() With {.Text = "<div id=""div" & ObjectId & """>"})
                        MailForm = New MailSender With {.LanguageId = _LanguageId}
                        MailTexts = New DataTypes.TextsStandard With {.LanguageId = _LanguageId}
                        ' Each Text call is given one key from the Standard group and one from the
                        ' Webshop group. The resulting text is followed by the share title.
                        MailForm.InfoText = MailTexts.Text(Functions3DG.TextsStandardEnum.Standard.MailSend_Text0, Functions3DG.TextsStandardEnum.Webshop.TextGeneral34) & " " & _ShareSettings.ShareTitle
                        MailForm.Subject = _ShareSettings.ShareTitle
                        ' The mail body is a leading space, the localized text, the title and the
                        ' full link, separated by spaces.
                        MailForm.Message = " " & MailTexts.Text(Functions3DG.TextsStandardEnum.Standard.TextGeneral36, Functions3DG.TextsStandardEnum.Webshop.TextGeneral0) & " " & _ShareSettings.ShareTitle & " " & _ShareSettings.LinkURL
                        MailDiv.Controls.Add(MailForm.Control)
                        MailDiv.Controls.Add(New WebControls.Literal() With {.Text = "</div>"})
                        ShareButton.Controls.Add(MailDiv)

                        ' Turns on jQuery and FancyBox for the page and gives FancyBox the anchor
                        ' id "link" plus ObjectId as the item to bind.
                        _GlobalData.jQuery = True
                        _GlobalData.FancyBox = True
                        _GlobalData.FancyBoxSingleItemName = "link" & ObjectId

                        liShare.Controls.Add(ShareButton)
                        ShareContainer.Controls.Add(liShare)
                    End If

                    CheckPoint = 1500
                    ' Only reached after every selected button has been appended to the ShareBox
                    ' div.
                    Return ShareContainer
                Catch ex As Exception
                    ' Same wrapping as in the constructor. The checkpoint shows which button
                    ' section failed, for example 1000 for the mail section.
                    Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.Share.SiteControl) [" & CheckPoint & "] " & ex.Message, ex)
                End Try
            End Get
        End Property

#End Region


    End Class
End Namespace
