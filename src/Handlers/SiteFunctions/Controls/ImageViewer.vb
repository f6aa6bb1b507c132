' Builds the markup for one stored image gallery, shown with the jQuery PikaChoose plugin. The
' caller sets GlobalData, LanguageId and ImageViewerId, and may set any of the three display
' options, before reading ImageViewerControl. The getter checks that the function is enabled and
' sets the library flags on the shared GlobalData. It then loads the gallery record, fills in any
' option the caller left unset, and emits a script block, an optional style block and one list
' item per image. The option getters read Nullable.Value, so they throw if read before either the
' caller or ImageViewerControl has given them a value.
#Region " Imports "

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QuasaDex.DataTypes.SiteFunctions.ImageViewer

#End Region

Namespace Handlers.SiteFunctions.Controls

    Public Class ImageViewer

#Region " Declarations "

        ''' <summary>
        ''' Nothing here means the caller has not overridden the option. ImageViewerControl then
        ''' copies the stored record's value in, and the value stays for later reads on the same
        ''' instance.
        ''' </summary>
        Private _autoPlay As Boolean? = Nothing
        Private _TextOnThumbs As Boolean? = Nothing
        Private _ThumbsPosition As DataTypes.SiteFunctions.ImageViewer.tThumbsPosition? = Nothing

#End Region ' Declarations

#Region " Properties "

        Public Property GlobalData As DataTypes.GlobalData
        Public Property LanguageId As Integer
        Public Property IsMobile As Boolean = False

        ''' <summary>
        ''' Selects the stored gallery record. It is also built into the element ids ImageViewer{id}
        ''' and pikame{id} and the script variable name, so two viewers with different ids do not
        ''' collide in one page.
        ''' </summary>
        Protected Friend Property ImageViewerId As Integer = 0

        Public Property autoPlay As Boolean
            Get
                Return _autoPlay.Value
            End Get
            Set(value As Boolean)
                _autoPlay = value
            End Set
        End Property

        Public Property TextOnThumbs As Boolean
            Get
                Return _TextOnThumbs.Value
            End Get
            Set(value As Boolean)
                _TextOnThumbs = value
            End Set
        End Property

        Public Property ThumbsPosition As DataTypes.SiteFunctions.ImageViewer.tThumbsPosition
            Get
                Return _ThumbsPosition.Value
            End Get
            Set(value As DataTypes.SiteFunctions.ImageViewer.tThumbsPosition)
                _ThumbsPosition = value
            End Set
        End Property

#End Region ' Properties

#Region " Readonly Properties "

        ''' <summary>
        ''' tPos records how far the build got; the catch block puts it into the wrapped exception
        ''' message.
        ''' </summary>
        Protected Friend ReadOnly Property ImageViewerControl As Control
            Get
                Dim tPos As Integer = 0

                Try
                    tPos = 10

                    Dim tS As New DataTypes.Settings.SiteFunctions(False)
                    ' When the function is disabled, the result is a visible error label rather
                    ' than an exception, and no library flags are set.
                    If Not tS.IsFunctionAllowed(SiteFunctionType.ImageViewer) Then
                        Return New Label() With {.Text = "Error: Function not active!", .CssClass = "obs"}
                    End If

                    ' The emitted script calls $(...).PikaChoose and uses the jcarousel-skin-pika
                    ' class, so these flags are set on GlobalData before any markup is built.
                    GlobalData.jQuery = True
                    GlobalData.jCarousel = True
                    GlobalData.PikaChoose = True

                    tPos = 20

                    Dim tTS As New DataTypes.TextsStandard With {.LanguageId = LanguageId}
                    ' Produces a script object literal of the form {previous: "...", next: "..."}
                    ' with the localized button texts, which goes into the plugin's text option.
                    Dim tPrevNext As String = "{previous: """ & tTS.Text(Functions3DG.TextsStandardEnum.Standard.Previous, Nothing) & """, next: """ & tTS.Text(Functions3DG.TextsStandardEnum.Standard.Next, Nothing) & """}"

                    tPos = 100

                    Dim tImageViewer As New DataTypes.SiteFunctions.ImageViewer
                    ' List.Find returns Nothing when no record has this id, so the next
                    ' dereference throws and is reported with position 120.
                    tImageViewer = tImageViewer.ImageViewerList.Find(Function(n) n.ImageViewerId = ImageViewerId)

                    tPos = 120

                    ' Values set by the caller win; only unset options take the stored defaults.
                    If Not _autoPlay.HasValue Then _autoPlay = tImageViewer.autoPlay
                    If Not _TextOnThumbs.HasValue Then _TextOnThumbs = tImageViewer.TextOnThumbs
                    If Not _ThumbsPosition.HasValue Then _ThumbsPosition = tImageViewer.ThumbsPosition

                    tPos = 200

                    If tImageViewer.UseFancybox Then GlobalData.FancyBox = True

                    ' Thumbnails on the Left or Right call for a vertical carousel, but only when
                    ' the record enables the carousel. For example, Right with carousel on gives
                    ' true, and Right with carousel off gives False.
                    Dim tCarouselVertical As Boolean? = (_ThumbsPosition = DataTypes.SiteFunctions.ImageViewer.tThumbsPosition.Right OrElse _ThumbsPosition = DataTypes.SiteFunctions.ImageViewer.tThumbsPosition.Left)
                    tCarouselVertical = If(tImageViewer.carousel, tCarouselVertical, False)
                    Dim tCarVert As Boolean = tCarouselVertical.GetValueOrDefault
                    ' Circular wrapping is only emitted for an active carousel.
                    Dim tCirc As Boolean = If(tImageViewer.carousel, tImageViewer.carouselCircular, False)

                    tPos = 300

                    ' The lowercased theme name picks the stylesheet folder, and the same name is
                    ' reused in the container's CSS class.
                    GlobalData.CssFilesAdd(AppInfo.External & "jquery.pikachoose/theme/" & tImageViewer.Themes.ToString.ToLower & "/style.css")

                    tPos = 400

                    ' A plain Control is used only as a container, so the Literals below render in
                    ' the order they are added.
                    Dim ReturnValue As New Control

                    ' With Fancybox, pika_fancy is defined and passed as the buildFinished
                    ' callback so the plugin's anchors open in Fancybox. thumbOpacity has its
                    ' comma replaced so a culture with a decimal comma still yields a valid
                    ' number, for example 0,5 becomes 0.5.
                    ReturnValue.Controls.Add(New Literal() With {.Text = vbCrLf & "<script type=""text/javascript"">" & vbCrLf &
                                                                          vbTab & "$(document).ready(function(){" &
                                                                          If(tImageViewer.UseFancybox, "var pika_fancy = function(self) {" &
                                                                                                       "self.anchor.fancybox({" &
                                                                                                       "'transitionIn': 'elastic', " &
                                                                                                       "'transitionOut': 'elastic', " &
                                                                                                       "'speedIn': 300, " &
                                                                                                       "'speedOut': 200," &
                                                                                                       "'titlePosition': 'inside'" &
                                                                                                       "});" &
                                                                                                       "};", "") &
                                                                          "var pikachoose" & ImageViewerId & " = $(""#pikame" & ImageViewerId & """).PikaChoose({" &
                                                                              "showCaption: " & tImageViewer.showCaption.ToString.ToLower & ", " &
                                                                              "transition: " & tImageViewer.transition & ", " &
                                                                              "autoPlay: " & _autoPlay.ToString.ToLower & ", " &
                                                                              "hoverPause: " & tImageViewer.hoverPause.ToString.ToLower & ", " &
                                                                              "speed: " & tImageViewer.speed & ", " &
                                                                              "text: " & tPrevNext & ", " &
                                                                              "showTooltips: " & tImageViewer.showTooltips.ToString.ToLower & ", " &
                                                                              "thumbOpacity: " & tImageViewer.thumbOpacity.ToString.Replace(",", ".") & ", " &
                                                                              "animationSpeed:" & tImageViewer.animationSpeed & ", " &
                                                                              "carousel: " & tImageViewer.carousel.ToString.ToLower & ", " &
                                                                              "carouselVertical: " & tCarVert.ToString.ToLower & ", " &
                                                                              If(tCirc, "carouselOptions:{wrap:'circular'}, ", "") &
                                                                              "fadeThumbsIn: " & tImageViewer.fadeThumbsIn.ToString.ToLower &
                                                                              If(tImageViewer.UseFancybox, ", buildFinished:pika_fancy", "") &
                                                                          "});" &
                                                                      "});" & vbCrLf & "</script>" & vbCrLf})

                    ' Thumbs that fade in start hidden. The rule is scoped to this viewer's div
                    ' id, so other viewers are not affected.
                    If tImageViewer.fadeThumbsIn Then
                        ReturnValue.Controls.Add(New Literal() With {.Text = "<style type=""text/css"">" & vbCrLf &
                                                    vbTab & "#ImageViewer" & ImageViewerId & " ul.pika-thumbs {display:none;}" & vbCrLf &
                                                "</style>"})
                    End If

                    ' The carousel flag is appended straight after the position name with no
                    ' separator, for example pikachoose-thumbtype-rightcarousel. The ul id must
                    ' match the #pikame selector in the script above.
                    ReturnValue.Controls.Add(New Literal() With {.Text = "<div id=""ImageViewer" & ImageViewerId & """ class=""pikachoose pikachoose-theme-" & tImageViewer.Themes.ToString.ToLower & " pikachoose-thumbtype-" & _ThumbsPosition.ToString.ToLower & If(tImageViewer.carousel, "carousel", "") & """>" & vbCrLf &
                                     vbTab & "<ul id=""pikame" & ImageViewerId & """" & If(tImageViewer.carousel, " class=""jcarousel-skin-pika""", "") & ">"})

                    For Each tI As DataTypes.SiteFunctions.ImageViewer.Images In tImageViewer.ImagesList
                        ' Uses the text for the current language, or a new empty ImageText when
                        ' that language has none.
                        Dim tIT As DataTypes.SiteFunctions.ImageViewer.Images.ImageText = If(tI.ImageTextList.Exists(Function(n) n.LanguageId = LanguageId), tI.ImageTextList.Find(Function(n) n.LanguageId = LanguageId), New DataTypes.SiteFunctions.ImageViewer.Images.ImageText)
                        Dim tUrl As String = "<li>"

                        ' With Fancybox, the link targets the full image {folder}{file}.jpg while
                        ' the img shows the _m.jpg variant, and the description becomes the title.
                        ' Without Fancybox, a link is made only when a URL exists; URLs starting
                        ' with http open in a new window.
                        If tImageViewer.UseFancybox Then
                            tUrl = tUrl & "<a href=""" & tI.ImageFolder & tI.FileName & ".jpg"" title=""" & System.Web.HttpUtility.HtmlEncode(tIT.Description) & """>"
                        Else
                            If tIT.URL.Length > 0 Then tUrl = tUrl & "<a href=""" & System.Web.HttpUtility.HtmlEncode(tIT.URL) & """ target=""" & If(tIT.URL.StartsWith("http"), "_blank", "_self") & """>"
                        End If

                        tUrl = tUrl & "<img src=""" & tI.ImageFolder & tI.FileName & "_m.jpg"" />"
                        ' The closing tag uses the same condition as the two opening branches
                        ' above, so the anchor is always balanced.
                        If tImageViewer.UseFancybox OrElse tIT.URL.Length > 0 Then tUrl = tUrl & "</a>"

                        tUrl = tUrl & "<span>" & System.Web.HttpUtility.HtmlEncode(tIT.Description) & "</span>"
                        ' The extra div repeats the description on the thumbnail only when
                        ' TextOnThumbs resolved to true.
                        If _TextOnThumbs.GetValueOrDefault Then tUrl = tUrl & "<div><span>" & System.Web.HttpUtility.HtmlEncode(tIT.Description) & "</span></div>"
                        tUrl &= "</li>"

                        ReturnValue.Controls.Add(New Literal() With {.Text = tUrl})
                    Next

                    ReturnValue.Controls.Add(New Literal() With {.Text = "</ul>" & vbCrLf & "</div>" & vbCrLf})

                    tImageViewer = Nothing
                    tTS = Nothing

                    Return ReturnValue
                Catch ex As Exception
                    ' The original exception is kept as InnerException, and the position shows
                    ' which step failed.
                    Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.ImageViewer.ImageViewerControl) [" & tPos & "] " & ex.Message, ex)
                End Try
            End Get
        End Property

#End Region ' Readonly Properties

    End Class

End Namespace
