' Builds the server-side markup and inline script for a Jssor image slider chosen by SliderId.
' SliderControl drives the work: it sets the jQuery and Jssor flags on the shared GlobalData,
' finds the active slider record and registers navigator skin stylesheets. It then returns one
' container holding two Literal children: first the initialisation script, then the slide markup.
' The script embeds the caption transition table from CaptionTransitions and the options object
' from Options, which calls SlideshowTransitions. All of these read the GlobalData field, so it
' must be assigned before SliderControl is read; otherwise the first step fails and is rethrown as
' a wrapped exception.
Imports System.Web.UI.WebControls
Imports QuasaDex.Functions



Namespace Handlers.SiteFunctions.Controls

    Public Class SliderV2

        ''' <summary>
        ''' Assigned only through the write-only GlobalData property, and read by SliderControl,
        ''' Options and CaptionTransitions; if it is never set, the first dereference throws inside
        ''' their Try blocks and surfaces as a wrapped exception at step 10.
        ''' </summary>
        Private _GlobalData As DataTypes.GlobalData = Nothing
        Public WriteOnly Property GlobalData As DataTypes.GlobalData
            Set(value As DataTypes.GlobalData)
                _GlobalData = value
            End Set
        End Property

        Private _LanguageId As Integer
        Public Property LanguageId() As Integer
            Get
                Return _LanguageId
            End Get
            Set(ByVal Value As Integer)
                _LanguageId = Value
            End Set
        End Property

        ''' <summary>
        ''' Passed on to the TextHandler that renders each caption's HTML, so caption rendering can
        ''' differ for mobile requests.
        ''' </summary>
        Private _IsMobile As Boolean = False
        Public Property IsMobile() As Boolean
            Get
                Return _IsMobile
            End Get
            Set(ByVal Value As Boolean)
                _IsMobile = Value
            End Set
        End Property

        ''' <summary>
        ''' Selects the slider record to render and is also built into generated ids and script
        ''' names; for example, SliderId 7 yields the container id "slider7_container", the wrapper
        ''' id "jssor-wrapper-7" and the script variable "jssor_slider7".
        ''' </summary>
        Private _SliderId As Integer
        Public Property SliderId() As Integer
            Get
                Return _SliderId
            End Get
            Set(ByVal Value As Integer)
                _SliderId = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns a plain Control whose first child is the init script literal and whose second is
        ''' the slider markup, or a lone HTML comment literal when no active slider matches.
        ''' </summary>
        Protected Friend ReadOnly Property SliderControl As System.Web.UI.Control
            Get
                Dim sReturn As System.Web.UI.Control
                ' Holds the last step number reached, so a wrapped exception message shows roughly
                ' where in the build the failure happened.
                Dim iErrLine As Integer = 0
                Try
                    iErrLine = 10
                    ' These flags are set before the slider lookup, so they stay set on GlobalData
                    ' even when the slider turns out to be missing or inactive.
                    _GlobalData.jQuery = True
                    _GlobalData.Jssor = True

                    iErrLine = 20
                    ' A fresh data object is created only to reach its SliderList; Find returns
                    ' the first entry that matches the id and is active, or Nothing, and that
                    ' result replaces the variable.
                    Dim oSliderV2 As New DataTypes.SiteFunctions.SliderV2
                    oSliderV2 = oSliderV2.SliderList.Find(Function(n) n.SliderId = _SliderId And n.Active = True)
                    If oSliderV2 Is Nothing Then
                        ' A missing or inactive slider produces an HTML comment instead of an
                        ' exception, so the rest of the page still renders; Exit Try jumps
                        ' straight to the Return with this literal.
                        sReturn = New Literal With {.Text = "<!-- SliderV2 " & _SliderId & " not found -->"}
                        Exit Try
                    End If
                    Dim CreateDiv As New System.Web.UI.Control

                    iErrLine = 30
                    ' A stylesheet is registered only when the skin number is above zero; D2
                    ' zero-pads it, so skin 5 gives "a05.css". With skin 0 no stylesheet is added,
                    ' but the navigator markup is still emitted later because that check is only
                    ' for Nothing.
                    If oSliderV2.NavigatorArrow IsNot Nothing AndAlso oSliderV2.NavigatorArrow.Skin > 0 Then _GlobalData.CssFilesAdd(AppInfo.External & "jssor.slider/skin/arrow/a" & oSliderV2.NavigatorArrow.Skin.ToString("D2") & ".css")
                    If oSliderV2.NavigatorBullet IsNot Nothing AndAlso oSliderV2.NavigatorBullet.Skin > 0 Then _GlobalData.CssFilesAdd(AppInfo.External & "jssor.slider/skin/bullet/b" & oSliderV2.NavigatorBullet.Skin.ToString("D2") & ".css")
                    If oSliderV2.NavigatorThumbnail IsNot Nothing AndAlso oSliderV2.NavigatorThumbnail.Skin > 0 Then _GlobalData.CssFilesAdd(AppInfo.External & "jssor.slider/skin/thumbnail/t" & oSliderV2.NavigatorThumbnail.Skin.ToString("D2") & ".css")

                    ' OPTIONS //========================================================================
                    Dim sInit As String

                    iErrLine = 40
                    ' Order matters inside the script. The empty _CaptionTransitions array is
                    ' declared first, then filled by the CaptionTransitions text, and only then
                    ' referenced by name inside options. The slider is constructed against
                    ' 'sliderN_container', which must match the id written into sMainSlider below.
                    ' Everything runs inside jQuery's ready callback, so the container element
                    ' exists by then.
                    sInit = "<script>" & vbCrLf &
                        "$(document).ready(function ($) {" & vbCrLf &
                        "var _CaptionTransitions = [];" & vbCrLf &
                        CaptionTransitions & vbCrLf &
                        "var options = { " & Options(oSliderV2) & " };" & vbCrLf &
                        "var jssor_slider" & oSliderV2.SliderId & " = new $JssorSlider$('slider" & oSliderV2.SliderId & "_container', options);" & vbCrLf &
                        ""

                    ' Scalable 0 emits no resize code. Values 1 to 4 pick a sizing strategy, and
                    ' any other positive value produces a ScaleSlider with an empty try body that
                    ' is still called and bound.
                    If oSliderV2.Scalable > 0 Then
                        sInit &=
                            "//responsive code begin" & vbCrLf &
                            "function ScaleSlider() {try{" & vbCrLf
                        Select Case oSliderV2.Scalable
                            Case 1
                                ' Mode 1 scales to the parent's width, capped at the configured
                                ' Width. With Width 960, a 500px parent gives 500 and a 1200px
                                ' parent gives 960. A zero width, meaning the element is not laid
                                ' out yet, retries after 30 ms.
                                sInit &= "var parentWidth = jssor_slider" & oSliderV2.SliderId & ".$Elmt.parentNode.clientWidth;" & vbCrLf &
                                    "if (parentWidth)" & vbCrLf &
                                    "jssor_slider" & oSliderV2.SliderId & ".$ScaleWidth(Math.min(parentWidth, " & oSliderV2.Width & "));" & vbCrLf &
                                    "else" & vbCrLf &
                                    "window.setTimeout(ScaleSlider, 30);" & vbCrLf &
                                    ""
                            Case 2
                                ' Mode 2 measures the jssor-wrapper-N div, which is emitted only
                                ' for modes 2 and 3. It scales along the axis with the smaller
                                ' ratio, so the slider covers the wrapper. For a 960x400 slider in
                                ' an 800x300 wrapper, 1.2 > 1.333 is false, so it scales width to
                                ' 800, giving a height of about 333, and the overflow is clipped
                                ' by the wrapper's overflow:hidden div.
                                sInit &=
                                    "var windowWidth = $('#jssor-wrapper-" & oSliderV2.SliderId & "').width();" & vbCrLf &
                                    "if (windowWidth) {" & vbCrLf &
                                    "var windowHeight = $('#jssor-wrapper-" & oSliderV2.SliderId & "').height();" & vbCrLf &
                                    "var originalWidth = jssor_slider" & oSliderV2.SliderId & ".$OriginalWidth();" & vbCrLf &
                                    "var originalHeight = jssor_slider" & oSliderV2.SliderId & ".$OriginalHeight();" & vbCrLf &
                                    "if (originalWidth / windowWidth > originalHeight / windowHeight) {" & vbCrLf &
                                    "jssor_slider" & oSliderV2.SliderId & ".$ScaleHeight(windowHeight);" & vbCrLf &
                                    "}else{" & vbCrLf &
                                    "jssor_slider" & oSliderV2.SliderId & ".$ScaleWidth(windowWidth);" & vbCrLf &
                                    "}" & vbCrLf &
                                    "}else{" & vbCrLf &
                                    "window.setTimeout(ScaleSlider, 30);" & vbCrLf &
                                    "}"
                            Case 3
                                ' Mode 3 uses the same cover calculation as mode 2 but measures
                                ' the browser window instead of the wrapper div.
                                sInit &=
                                    "var windowWidth = $(window).width();" & vbCrLf &
                                    "if (windowWidth) {" & vbCrLf &
                                    "var windowHeight = $(window).height();" & vbCrLf &
                                    "var originalWidth = jssor_slider" & oSliderV2.SliderId & ".$OriginalWidth();" & vbCrLf &
                                    "var originalHeight = jssor_slider" & oSliderV2.SliderId & ".$OriginalHeight();" & vbCrLf &
                                    "if (originalWidth / windowWidth > originalHeight / windowHeight) {" & vbCrLf &
                                    "jssor_slider" & oSliderV2.SliderId & ".$ScaleHeight(windowHeight);" & vbCrLf &
                                    "}else{" & vbCrLf &
                                    "jssor_slider" & oSliderV2.SliderId & ".$ScaleWidth(windowWidth);" & vbCrLf &
                                    "}" & vbCrLf &
                                    "}else{" & vbCrLf &
                                    "window.setTimeout(ScaleSlider, 30);" & vbCrLf &
                                    "}"
                            Case 4
                                ' Mode 4 follows the parent width with no cap, so the slider can
                                ' grow beyond its configured Width.
                                sInit &= "var parentWidth = jssor_slider" & oSliderV2.SliderId & ".$Elmt.parentNode.clientWidth;" & vbCrLf &
                                    "if (parentWidth)" & vbCrLf &
                                    "jssor_slider" & oSliderV2.SliderId & ".$ScaleWidth(parentWidth);" & vbCrLf &
                                    "else" & vbCrLf &
                                    "window.setTimeout(ScaleSlider, 30);" & vbCrLf &
                                    ""
                        End Select
                        ' ScaleSlider swallows its own errors, runs once immediately and is
                        ' rebound to load, resize and orientationchange. Because it is declared
                        ' inside this slider's ready callback, several sliders on one page each
                        ' keep their own ScaleSlider and _CaptionTransitions.
                        sInit &=
                            "}catch(err){}}" & vbCrLf &
                            "ScaleSlider();" & vbCrLf &
                            "try{" & vbCrLf &
                            "$(window).bind('load', ScaleSlider);" & vbCrLf &
                            "$(window).bind('resize', ScaleSlider);" & vbCrLf &
                            "$(window).bind('orientationchange', ScaleSlider);" & vbCrLf &
                            "}catch(err){}" & vbCrLf &
                            "//responsive code end" & vbCrLf &
                            ""
                    End If
                    sInit &=
                        "});" & vbCrLf &
                        "</script>" & vbCrLf &
                        ""

                    iErrLine = 80
                    ' The script literal is added before the markup literal; it still finds its
                    ' elements because its body only runs on document ready.
                    CreateDiv.Controls.Add(New Literal With {.Text = sInit})


                    ' Main Slider //====================================================================
                    Dim Panels As String

                    iErrLine = 100
                    Panels = ""
                    ' One TextHandler is shared by every caption of every panel and released after
                    ' the loop.
                    Dim oTextHandler As New QuasaDex.Handlers.TextHandler With {.GlobalData = _GlobalData, .IsMobile = IsMobile}
                    ' Hidden panels are skipped entirely; each visible panel becomes one top-level
                    ' slide div in the slides container.
                    For Each oPanel In oSliderV2.PanelsList.FindAll(Function(n) n.Hide = False)
                        Panels &= "<div>"
                        ' LinkURL and Image are checked through .Length, so an empty string means
                        ' no link or no image; the anchor opens before the image and closes after
                        ' the captions, so captions sit inside the link.
                        If oPanel.LinkURL.Length > 0 Then Panels &= "<a href=""" & oPanel.LinkURL & """" & If(oPanel.LinkNewWindow = True, " target=""_blank""", "") & " style=""position:absolute;"">"
                        ' The image path is ImageFolder plus Image plus ".jpg"; for example,
                        ' "/img/" and "hero" give "/img/hero.jpg", and the thumbnail variants
                        ' below use "/img/hero_tn.jpg".
                        If oPanel.Image.Length > 0 Then Panels &= "<img class=""jssor_slider-slide-img"" data-u=""image"" src=""" & oPanel.ImageFolder & oPanel.Image & ".jpg"" alt=""" & oPanel.Name & """ title=""" & oPanel.Name & """ />"
                        ' Counts this panel's visible captions; the count both triggers the
                        ' caption wrapper and numbers each caption's position class.
                        Dim intSlideNumber As Integer = 0

                        For Each oCaption In oPanel.CaptionsList.FindAll(Function(n) n.Hide = False)
                            ' The wrapper div is opened only before the first visible caption and
                            ' closed after the loop only if the count is above zero, so panels
                            ' without captions get no empty wrapper.
                            If intSlideNumber = 0 Then
                                Panels &= "<div class=""jssor_slider-slide-wrap"">"
                            End If
                            intSlideNumber += 1
                            ' CaptionId is zero-padded into the element id, and the running count
                            ' goes into a per-panel class, so the third visible caption gets
                            ' "jssor_slider-slide-caption-03". StyleCSS is appended after
                            ' position: absolute, so it can add offsets and sizes.
                            Panels &= "<div id=""jssor-caption-" & oCaption.CaptionId.ToString("D2") & """ class=""jssor_slider-slide-caption jssor_slider-slide-caption-" & intSlideNumber.ToString("D2") & """ data-u=""caption"" data-t=""" & oCaption.TransitionIn & """ data-t2=""" & oCaption.TransitionOut & """ style=""position: absolute; " & oCaption.StyleCSS & """>" 'NOTE: data-t = Transition In, data-t2 = Transition Out
                            ' When rendering through TextHandler fails, the raw ContentHTML is
                            ' emitted with the error message in an HTML comment, so one bad
                            ' caption does not abort the whole slider.
                            Try
                                Panels &= Functions.Rendering.RenderControlToHtml(oTextHandler.Text(oCaption.ContentHTML, False))
                            Catch ex As Exception
                                Panels &= oCaption.ContentHTML & vbCrLf & "<!-- Error rendering: " & ex.Message & " -->"
                            End Try
                            Panels &= "</div>"
                        Next
                        If intSlideNumber > 0 Then Panels &= "</div>"

                        If oPanel.LinkURL.Length > 0 Then Panels &= "</a>"
                        ' Per-panel thumbnail markup depends on TypeShow: an image only, an image
                        ' with a title overlay using ThumbText, or text only. Any other value
                        ' emits nothing for that panel.
                        If oSliderV2.NavigatorThumbnail IsNot Nothing Then
                            Select Case oSliderV2.NavigatorThumbnail.TypeShow
                                Case DataTypes.SiteFunctions.SliderV2.ThumbnailNavigatorOptions.tTypeShow.Image
                                    Panels &= "<img data-u=""thumb"" src=""" & oPanel.ImageFolder & oPanel.Image & "_tn.jpg"" />"
                                Case DataTypes.SiteFunctions.SliderV2.ThumbnailNavigatorOptions.tTypeShow.ImageAndText
                                    Panels &= "<div data-u=""thumb""><img src=""" & oPanel.ImageFolder & oPanel.Image & "_tn.jpg"" /><div class=""title_back""></div><div class=""title"">" & oPanel.ThumbText & "</div></div>"
                                Case DataTypes.SiteFunctions.SliderV2.ThumbnailNavigatorOptions.tTypeShow.Text
                                    Panels &= "<div data-u=""thumb"">" & oPanel.ThumbText & "</div>"
                            End Select
                        End If
                        Panels &= "</div>" & vbCrLf
                    Next
                    oTextHandler = Nothing

                    iErrLine = 150
                    Dim sMainSlider As String = ""
                    ' Modes 2 and 3 nest the slider in three divs: an outer id that mode 2
                    ' measures, a full-width div that hides overflow, and a 5000px-wide div
                    ' centred with left 50% and margin-left -2500px. The three closing tags are
                    ' added after the container, when the same condition is checked again.
                    If oSliderV2.Scalable = 2 Or oSliderV2.Scalable = 3 Then
                        iErrLine = 160
                        sMainSlider &=
                            "<div id=""jssor-wrapper-" & oSliderV2.SliderId & """ class=""jssor-wrapper"">" & vbCrLf &
                            "<div style=""position: relative; width: 100%; overflow: hidden;"">" & vbCrLf &
                            "<div style=""position: relative; left: 50%; width: 5000px; text-align: center; margin-left: -2500px;"">" & vbCrLf
                    End If
                    iErrLine = 170
                    ' Width and Height give the slider's original pixel size, which the scaling
                    ' script reads back through $OriginalWidth and $OriginalHeight. For modes 2
                    ' and 3 the container is also centred inside the wide div.
                    sMainSlider &=
                        "<div id=""slider" & oSliderV2.SliderId & "_container"" style=""position: relative; width: " & oSliderV2.Width & "px; height: " & oSliderV2.Height & "px;" & If(oSliderV2.Scalable = 2 Or oSliderV2.Scalable = 3, " margin: 0 auto; top: 0px; left: 0px;", "") & """>" & vbCrLf &
                        ""
                    sMainSlider &=
                        "<!-- Loading Screen -->" & vbCrLf &
                        "<div data-u=""loading"" style=""position: absolute; top: 0px; left: 0px;"">" & vbCrLf &
                        "<div style=""filter: alpha(opacity=70); opacity: 0.7; position: absolute; display: block; top: 0px; left: 0px; width: 100%; height: 100%;""> </div>" & vbCrLf &
                        "<div style=""position: absolute; display: block; background: url('" & AppInfo.External & "jssor.slider/skin/img/loading.gif') no-repeat center center; top: 0px; left: 0px; width: 100%; height: 100%;""> </div>" & vbCrLf &
                        "</div>" & vbCrLf &
                        ""
                    ' The slides container repeats the same pixel size and holds every panel built
                    ' above.
                    sMainSlider &=
                        "<!-- Slides Container -->" & vbCrLf &
                        "<div data-u=""slides"" style=""cursor: move; position: absolute; overflow: hidden; left: 0px; top: 0px; width: " & oSliderV2.Width & "px; height: " & oSliderV2.Height & "px;"">" & vbCrLf &
                        Panels & vbCrLf &
                        "</div>" & vbCrLf
                    ' The arrow class names use the same zero-padded skin as the a##.css
                    ' stylesheet registered earlier, such as "jssora05l" and "jssora05r".
                    If oSliderV2.NavigatorArrow IsNot Nothing Then
                        sMainSlider &=
                            "<!-- Arrow Navigator -->" & vbCrLf &
                            "<span data-u=""arrowleft"" class=""jssora" & oSliderV2.NavigatorArrow.Skin.ToString("D2") & "l""> </span>" & vbCrLf &
                            "<span data-u=""arrowright"" class=""jssora" & oSliderV2.NavigatorArrow.Skin.ToString("D2") & "r""> </span>" & vbCrLf &
                            ""
                    End If
                    ' The bullet navigator holds one prototype element filled from templateHTML,
                    ' under a class named from the bullet skin.
                    If oSliderV2.NavigatorBullet IsNot Nothing Then
                        sMainSlider &=
                            "<!-- Bullet Navigator -->" & vbCrLf &
                            "<div data-u=""navigator"" class=""jssorb" & oSliderV2.NavigatorBullet.Skin.ToString("D2") & """>" & vbCrLf &
                            "<div data-u=""prototype"">" & oSliderV2.NavigatorBullet.templateHTML & "</div>" & vbCrLf &
                            "</div>" & vbCrLf &
                            ""
                    End If
                    ' The thumbnail strip is sized by ContainerWidth and ContainerHeight and
                    ' anchored bottom-left, while each prototype thumbnail is sized by the
                    ' navigator's Width and Height.
                    If oSliderV2.NavigatorThumbnail IsNot Nothing Then
                        sMainSlider &=
                            "<!-- Thumbnail Navigator -->" & vbCrLf &
                            "<div data-u=""thumbnavigator"" class=""jssort" & oSliderV2.NavigatorThumbnail.Skin.ToString("D2") & """ style=""position: absolute; width: " & oSliderV2.NavigatorThumbnail.ContainerWidth & "px; height: " & oSliderV2.NavigatorThumbnail.ContainerHeight & "px; left: 0px; bottom: 0px;"">" & vbCrLf &
                            "<div class=""tnb""></div>" & vbCrLf &
                            "<div data-u=""slides"" style=""cursor: move;"">" & vbCrLf &
                            "<div data-u=""prototype"" class=""p"" style=""position: absolute; width: " & oSliderV2.NavigatorThumbnail.Width & "px; height: " & oSliderV2.NavigatorThumbnail.Height & "px; top: 0; left: 0;"">" & vbCrLf &
                            oSliderV2.NavigatorThumbnail.templateHTML & "</div>" & vbCrLf &
                            "</div>" & vbCrLf &
                            "</div>" & vbCrLf &
                            "<!-- Thumbnail Navigator END -->" & vbCrLf
                    End If
                    ' Closes the sliderN_container div opened above; the navigators must come
                    ' before it so they stay inside the slider.
                    sMainSlider &=
                        "</div>" & vbCrLf

                    iErrLine = 180
                    If oSliderV2.Scalable = 2 Or oSliderV2.Scalable = 3 Then
                        iErrLine = 190
                        sMainSlider &=
                            "</div>" & vbCrLf &
                            "</div>" & vbCrLf &
                            "</div>" & vbCrLf
                    End If
                    iErrLine = 200
                    CreateDiv.Controls.Add(New Literal With {.Text = sMainSlider})

                    sReturn = CreateDiv
                Catch ex As Exception
                    ' Rethrows with the step number and original message, and keeps the original
                    ' exception as the inner exception.
                    Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.SliderV2.SliderControl) [" & iErrLine & "] " & ex.Message, ex)
                End Try
                Return sReturn
            End Get
        End Property

        ''' <summary>
        ''' Returns only the body of the JavaScript options object; SliderControl adds the
        ''' surrounding braces. Each optional section ends with "}, " so later entries follow it,
        ''' and the final top-level entry has no trailing comma. When JssorDebug is on, n1 adds a
        ''' line break and tab after each entry for readability; otherwise the output is one line.
        ''' </summary>
        Protected Friend ReadOnly Property Options(tSlider As DataTypes.SiteFunctions.SliderV2) As String
            Get
                Dim sReturn As String
                Dim iErrLine As Integer = 0
                Try
                    iErrLine = 10
                    Dim n1 As String = If(_GlobalData.JssorDebug = True, vbCrLf & vbTab, "")
                    Dim sOptions As String = n1
                    If sOptions Is Nothing Then sOptions = ""

                    iErrLine = 20
                    If tSlider.NavigatorBullet IsNot Nothing Then
                        sOptions &= "$BulletNavigatorOptions: {" & n1
                        sOptions &= "$Class: $JssorBulletNavigator$, " & n1
                        ' Values are concatenated with VB string conversion, while Boolean
                        ' settings go through ToString().ToLower(), because VB renders True and
                        ' False and JavaScript needs true and false.
                        sOptions &= "$ChanceToShow : " & tSlider.NavigatorBullet.ChanceToShow & ", " & n1
                        sOptions &= "$ActionMode : " & tSlider.NavigatorBullet.ActionMode & ", " & n1
                        sOptions &= "$AutoCenter : " & tSlider.NavigatorBullet.AutoCenter & ", " & n1
                        sOptions &= "$Lanes : " & tSlider.NavigatorBullet.Lanes & ", " & n1
                        sOptions &= "$SpacingX : " & tSlider.NavigatorBullet.SpacingX & ", " & n1
                        sOptions &= "$SpacingY : " & tSlider.NavigatorBullet.SpacingY & ", " & n1
                        sOptions &= "$Orientation : " & tSlider.NavigatorBullet.Orientation & ", " & n1
                        sOptions &= "$Scale : " & tSlider.NavigatorBullet.Scale.ToString().ToLower() & " " & n1
                        sOptions &= "}, " & n1
                    End If

                    iErrLine = 30
                    If tSlider.NavigatorArrow IsNot Nothing Then
                        sOptions &= "$ArrowNavigatorOptions: {" & n1
                        sOptions &= "$Class: $JssorArrowNavigator$, " & n1
                        sOptions &= "$ChanceToShow: " & tSlider.NavigatorArrow.ChanceToShow & ", " & n1
                        sOptions &= "$AutoCenter : " & tSlider.NavigatorArrow.AutoCenter & ", " & n1
                        sOptions &= "$Scale : " & tSlider.NavigatorArrow.Scale.ToString().ToLower() & " " & n1
                        sOptions &= "}, " & n1
                    End If

                    iErrLine = 40
                    If tSlider.NavigatorThumbnail IsNot Nothing Then
                        sOptions &= "$ThumbnailNavigatorOptions: {" & n1
                        sOptions &= "$Class: $JssorThumbnailNavigator$, " & n1
                        sOptions &= "$ChanceToShow: " & tSlider.NavigatorThumbnail.ChanceToShow & ", " & n1
                        sOptions &= "$Loop: " & tSlider.NavigatorThumbnail.LoopThumbs & ", " & n1
                        sOptions &= "$ActionMode: " & tSlider.NavigatorThumbnail.ActionMode & ", " & n1
                        sOptions &= "$AutoCenter: " & tSlider.NavigatorThumbnail.AutoCenter & ", " & n1
                        sOptions &= "$Lanes: " & tSlider.NavigatorThumbnail.Lanes & ", " & n1
                        sOptions &= "$SpacingX : " & tSlider.NavigatorThumbnail.SpacingX & ", " & n1
                        sOptions &= "$SpacingY : " & tSlider.NavigatorThumbnail.SpacingY & ", " & n1
                        sOptions &= "$DisplayPieces : " & tSlider.NavigatorThumbnail.DisplayPieces & ", " & n1
                        sOptions &= "$ParkingPosition : " & tSlider.NavigatorThumbnail.ParkingPosition & ", " & n1
                        sOptions &= "$Orientation : " & tSlider.NavigatorThumbnail.Orientation & ", " & n1
                        sOptions &= "$Scale : " & tSlider.NavigatorThumbnail.Scale.ToString().ToLower() & ", " & n1
                        sOptions &= "$DisableDrag : " & tSlider.NavigatorThumbnail.DisableDrag.ToString().ToLower() & " " & n1
                        sOptions &= "}, " & n1
                    End If

                    iErrLine = 50
                    ' The slideshow section appears only when a transition type is set;
                    ' SlideDuration is passed so the transition's duration can follow the slider's
                    ' own value.
                    If tSlider.Transition <> DataTypes.SiteFunctions.SliderV2.TransitionsType.NONE Then
                        sOptions &= "$SlideshowOptions: {" & n1
                        sOptions &= "$Class: $JssorSlideshowRunner$, " & n1
                        sOptions &= "$Transitions : [" & SlideshowTransitions(tSlider.Transition, tSlider.SlideDuration) & "], " & n1
                        sOptions &= "$TransitionsOrder : " & tSlider.TransitionsOrder & ", " & n1
                        sOptions &= "$ShowLink : false " & n1
                        sOptions &= "}, " & n1
                    End If

                    iErrLine = 60
                    ' The caption slider section is always written and refers to
                    ' _CaptionTransitions by name, relying on the script declaring and filling
                    ' that array before the options line.
                    sOptions &= "$CaptionSliderOptions: {" & n1
                    sOptions &= "$Class: $JssorCaptionSlider$, " & n1
                    sOptions &= "$CaptionTransitions: _CaptionTransitions, " & n1
                    sOptions &= "$PlayInMode: " & tSlider.CaptionPlayInMode & ", " & n1
                    sOptions &= "$PlayOutMode: " & tSlider.CaptionPlayOutMode & " " & n1
                    sOptions &= "}, " & n1

                    iErrLine = 70
                    sOptions &= "$FillMode: " & tSlider.FillMode & ", " & n1
                    sOptions &= "$StartIndex: " & tSlider.StartIndex & ", " & n1
                    sOptions &= "$AutoPlay: " & tSlider.AutoPlay.ToString().ToLower() & ", " & n1
                    sOptions &= "$Loop: " & tSlider.LoopSlides & ", " & n1
                    sOptions &= "$HWA: false, " & n1 'sliding image distorted in Firefox
                    sOptions &= "$AutoPlayInterval: " & tSlider.AutoPlayInterval & ", " & n1
                    sOptions &= "$PauseOnHover: " & tSlider.PauseOnHover & ", " & n1
                    sOptions &= "$SlideDuration: " & tSlider.SlideDuration & ", " & n1
                    sOptions &= "$SlideSpacing: " & tSlider.SlideSpacing & ", " & n1
                    sOptions &= "$DisplayPieces: " & tSlider.DisplayPieces & ", " & n1
                    sOptions &= "$ParkingPosition: " & tSlider.ParkingPosition & ", " & n1
                    sOptions &= "$PlayOrientation: " & tSlider.PlayOrientation & ", " & n1
                    ' DragOrientation is the last property and so has no trailing comma, keeping
                    ' the object literal valid in older browsers.
                    sOptions &= "$DragOrientation: " & tSlider.DragOrientation & " " & n1
                    sReturn = sOptions
                Catch ex As Exception
                    Throw New Exception("Unable to set options (Handlers.SiteFunctions.Controls.SliderV2.Options) [" & iErrLine & "] " & ex.Message, ex)
                End Try
                Return sReturn
            End Get
        End Property

        ''' <summary>
        ''' Builds one slideshow transition object. A positive Duration replaces the default, so
        ''' FADE with Duration 500 gives "{ $Duration: 500, $Opacity: 2 }", and FADE with 0 falls
        ''' back to 1200. Types other than FADE and NONE ignore Duration and always return a fixed
        ''' 700.
        ''' </summary>
        Private Function SlideshowTransitions(Transition As DataTypes.SiteFunctions.SliderV2.TransitionsType, Optional Duration As Integer = 0) As String
            Select Case Transition
                Case DataTypes.SiteFunctions.SliderV2.TransitionsType.FADE
                    Return "{ $Duration: " & If(Duration > 0, Duration.ToString, "1200") & ", $Opacity: 2 }"
                Case DataTypes.SiteFunctions.SliderV2.TransitionsType.NONE
                    Return "{$Duration:" & If(Duration > 0, Duration.ToString, "700") & ",$FlyDirection:1,$Brother:{$Duration:" & If(Duration > 0, Duration.ToString, "700") & ",$FlyDirection:2}}"
                Case Else
                    Return "{$Duration:700}"
            End Select
        End Function

        ''' <summary>
        ''' Returns script statements that fill _CaptionTransitions with a fixed table of named
        ''' caption effects. The caption markup's data-t and data-t2 values, taken from TransitionIn
        ''' and TransitionOut, are looked up by these names.
        ''' </summary>
        Private ReadOnly Property CaptionTransitions() As String
            Get
                Dim sReturn As String
                Dim iErrLine As Integer = 0
                Try
                    iErrLine = 10
                    Dim n1 As String = If(_GlobalData.JssorDebug = True, vbCrLf & vbTab, "")
                    Dim sTransitions As String = n1
                    If sTransitions Is Nothing Then sTransitions = ""

                    iErrLine = 20
                    ' The text begins with n1 and puts n1 after every entry. Nothing here depends
                    ' on the slider record, so every slider gets the same table, and only the
                    ' whitespace changes with JssorDebug.
                    Dim sReturn1 As String = sTransitions & "_CaptionTransitions['FADE'] = { $Duration: 900, $Opacity: 2 };" & n1 &
                        "_CaptionTransitions['L'] = { $Duration: 800, $FlyDirection: 1, $Easing: $JssorEasing$.$EaseInCubic };" & n1 &
                        "_CaptionTransitions['R'] = { $Duration: 800, $FlyDirection: 2, $Easing: $JssorEasing$.$EaseInCubic };" & n1 &
                        "_CaptionTransitions['T'] = { $Duration: 800, $FlyDirection: 4, $Easing: $JssorEasing$.$EaseInCubic };" & n1 &
                        "_CaptionTransitions['B'] = { $Duration: 800, $FlyDirection: 8, $Easing: $JssorEasing$.$EaseInCubic };" & n1 &
                        "_CaptionTransitions['TL'] = { $Duration: 800, $FlyDirection: 5, $Easing: $JssorEasing$.$EaseInCubic };" & n1 &
                        "_CaptionTransitions['TR'] = { $Duration: 800, $FlyDirection: 6, $Easing: $JssorEasing$.$EaseInCubic };" & n1 &
                        "_CaptionTransitions['BL'] = { $Duration: 800, $FlyDirection: 9, $Easing: $JssorEasing$.$EaseInCubic };" & n1 &
                        "_CaptionTransitions['BR'] = { $Duration: 800, $FlyDirection: 10, $Easing: $JssorEasing$.$EaseInCubic };" & n1 &
                        "_CaptionTransitions['WAVE|L'] = { $Duration: 1500, $FlyDirection: 5, $Easing: { $Left: $JssorEasing$.$EaseLinear, $Top: $JssorEasing$.$EaseOutWave }, $ScaleVertical: 0.4, $Round: { $Top: 2.5} };" & n1 &
                        "_CaptionTransitions['WAVE|R'] = { $Duration: 1500, $FlyDirection: 6, $Easing: { $Left: $JssorEasing$.$EaseLinear, $Top: $JssorEasing$.$EaseOutWave }, $ScaleVertical: 0.4, $Round: { $Top: 2.5} };" & n1 &
                        "_CaptionTransitions['MCLIP|L'] = { $Duration: 600, $Clip: 1, $Move: true, $Easing: $JssorEasing$.$EaseOutExpo };" & n1 &
                        "_CaptionTransitions['MCLIP|R'] = { $Duration: 600, $Clip: 2, $Move: true, $Easing: $JssorEasing$.$EaseOutExpo };" & n1 &
                        "_CaptionTransitions['MCLIP|T'] = { $Duration: 600, $Clip: 4, $Move: true, $Easing: $JssorEasing$.$EaseOutExpo };" & n1 &
                        "_CaptionTransitions['MCLIP|B'] = { $Duration: 600, $Clip: 8, $Move: true, $Easing: $JssorEasing$.$EaseOutExpo };" & n1 &
                        "_CaptionTransitions['MCLIP|TL'] = { $Duration: 600, $Clip: 5, $Move: true, $Easing: $JssorEasing$.$EaseOutExpo };" & n1 &
                        "_CaptionTransitions['MCLIP|TR'] = { $Duration: 600, $Clip: 6, $Move: true, $Easing: $JssorEasing$.$EaseOutExpo };" & n1 &
                        "_CaptionTransitions['MCLIP|BL'] = { $Duration: 600, $Clip: 9, $Move: true, $Easing: $JssorEasing$.$EaseOutExpo };" & n1 &
                        "_CaptionTransitions['MCLIP|BR'] = { $Duration: 600, $Clip: 10, $Move: true, $Easing: $JssorEasing$.$EaseOutExpo };" & n1 &
                        ""

                    iErrLine = 30
                    sReturn = sReturn1
                Catch ex As Exception
                    ' Wraps failures the same way as the other builders, keeping the step number
                    ' and the inner exception.
                    Throw New Exception("Unable to set captiontransitions (Handlers.SiteFunctions.Controls.SliderV2.CaptionTransitions) [" & iErrLine & "] " & ex.Message, ex)
                End Try
                Return sReturn
            End Get
        End Property

    End Class

End Namespace
