' Builds an ASP.NET control holding the cookie-notice markup and scripts, and serves the cookie
' information text on request. The caller sets GlobalData and the options, then reads
' PopupControl, which flags the client libraries it needs on the shared GlobalData and returns
' literals for an optional link, an optional top bar and a hidden placeholder. Both the link and
' the bar scripts fill that placeholder on first click by fetching the text with a language
' parameter, which is the parameter name that Feeds.CookieInfoText reads.
Namespace Handlers.SiteFunctions.Controls
Public Class CookieInfo
    ''' <summary>
    ''' Must be assigned before PopupControl is read, since the getter sets flags on it directly; if
    ''' it is unset, the failure is rethrown with step marker 100.
    ''' </summary>
    Private _GlobalData As DataTypes.GlobalData = Nothing
    Private _LanguageId As Integer
    Private _IsMobile As Boolean = False
    ''' <summary>
    ''' The link is on by default and the bar is off, so an unconfigured instance emits only the
    ''' link and the placeholder.
    ''' </summary>
    Private _UseLink As Boolean = True
    Private _UseBar As Boolean = False

    WriteOnly Property GlobalData() As DataTypes.GlobalData
        Set(ByVal value As DataTypes.GlobalData)
            _GlobalData = value
        End Set
    End Property
    Public Property LanguageId() As Integer
        Get
            Return _LanguageId
        End Get
        Set(ByVal value As Integer)
            _LanguageId = value
        End Set
    End Property
    Public Property IsMobile() As Boolean
        Get
            Return _IsMobile
        End Get
        Set(ByVal value As Boolean)
            _IsMobile = value
        End Set
    End Property
    Public Property UseLink() As Boolean
        Get
            Return _UseLink
        End Get
        Set(ByVal value As Boolean)
            _UseLink = value
        End Set
    End Property
    Public Property UseBar() As Boolean
        Get
            Return _UseBar
        End Get
        Set(ByVal value As Boolean)
            _UseBar = value
        End Set
    End Property

    Protected Friend ReadOnly Property PopupControl() As System.Web.UI.Control
        Get
            ' rowIndex records the last step reached so the rethrown message shows where it
            ' failed, for example [140] if building the bar throws.
            Dim rowIndex As Integer = 0
            Try
                rowIndex = 10

                rowIndex = 100
                Dim popup As New System.Web.UI.Control

                ' Load texts used
                Dim _texts As New QuasaDex.DataTypes.TextsStandard With {.LanguageId = _LanguageId}

                ' Using external java-script
                _GlobalData.jQuery = True
                ' The scripts below call jQuery and StartFancybox, so these flags are set before
                ' any markup is added.
                _GlobalData.FancyBox = True


                rowIndex = 110
                ' Link to read text
                If (_UseLink = True) Then
                    rowIndex = 120
                    ' When both the link and the bar are used, this name is overwritten by the
                    ' bar's name below, so the bar's name wins.
                    _GlobalData.FancyBoxSingleItemName = "linkCookieInfo"

                    popup.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<a id=""linkCookieInfo"" href=""#textCookieInfo"">" & _texts.Text(BrireVio.TextsStandardEnum.Standard.CookieInfo_Link_Read_About_Cookies) & "</a>"})

                    ' The click handler loads the text synchronously and only while the
                    ' placeholder is empty, so repeat clicks reuse the loaded content.
                    popup.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "
<script type=""text/javascript"">
	$(document).ready(function(){" & _
    "$('#linkCookieInfo').click(function(e){var _obj = $($(this).attr('href'));if($(_obj).html().length==0){console.log('Load cookie-information link');try {$.ajax({url: '/cookie.system.htm', dataType: 'text', async: false, data: {language: " & LanguageId & "}, success: function(doc) {$(_obj).html(doc);}, error: function(jqXHR, textStatus, errorThrown) { alert('Unable to load information: ' + textStatus + ' ' + errorThrown); }});}catch(err) {alert('Unable to load information: ' + err.message);}}});" & _
	"StartFancybox();" & _
"});
</script>
"})
                End If

                rowIndex = 130
                ' Cookie Info Bar
                If (_UseBar = True) Then
                    rowIndex = 140
                    ' The bar depends on the jQuery cookie plugin to check and store the dismissal
                    ' cookie.
                    _GlobalData.jQueryCookies = True
                    _GlobalData.FancyBoxSingleItemName = "linkCookieInfoBar"
                    _GlobalData.CssFilesAdd(AppInfo.External & "css/cookie-info-bar.css")
                    ' The bar appears only while no hide_cookieinfo_bar cookie exists. It pushes
                    ' the body background down by the bar's height, and Accept stores the cookie
                    ' for 365 days on path / and restores the saved position. Texts are
                    ' JavaScript-string-encoded because they sit inside quoted script literals.
                    popup.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "
<script type=""text/javascript"">
	$(document).ready(function(){" & _
		"if($.cookie('hide_cookieinfo_bar') == undefined){" & _
			"var bgPosInit = $('body').css('background-position');" & _
			"$('body').prepend($('<div></div>').attr('id','cookieinfo-bar-wrapper').append($('<div></div>').attr('id','cookieinfo-bar').append($('<div></div>').attr('id','cookieinfo-bar-text').append($('<span></span>').attr('id','cookieinfo-bar-text-1').text('" & HttpUtility.JavaScriptStringEncode(_texts.Text(BrireVio.TextsStandardEnum.Standard.CookieInfo_Bar_Message)) & "')).append($('<span></span>').attr('id','cookieinfo-bar-text-2').append($('<a></a>').attr('id','linkCookieInfoBar').attr('href','#textCookieInfo').text('" & HttpUtility.JavaScriptStringEncode(_texts.Text(BrireVio.TextsStandardEnum.Standard.CookieInfo_Link_Read_About_Cookies)) & "').click(function(e){var _obj = $($(this).attr('href'));if($(_obj).html().length==0){console.log('Load cookie-information');try {$.ajax({url: '/cookie.system.htm', dataType: 'text', async: false, data: {language: " & LanguageId & "}, success: function(doc) {$(_obj).html(doc);}, error: function(jqXHR, textStatus, errorThrown) { alert('Unable to load information: ' + textStatus + ' ' + errorThrown); }});}catch(err) {alert('Unable to load information: ' + err.message);}}})))).append($('<div></div>').attr('id','cookieinfo-bar-button').append($('<button />').text('" & HttpUtility.JavaScriptStringEncode(_texts.Text(BrireVio.TextsStandardEnum.Standard.CookieInfo_Bar_Button_Accept)) & "').click(function(){$.cookie('hide_cookieinfo_bar', 'yes', { expires: 365, path: '/' });$('#cookieinfo-bar-wrapper').hide();$('body').css('background-position',bgPosInit);})))));" & _
			"StartFancybox();" & _
			"$('body').css('background-position',bgPosInit.split(' ')[0] + ' ' + (parseInt(bgPosInit.split(' ')[1]) + $('#cookieinfo-bar-wrapper').height()) + 'px');" & _
		"}" & _
	"});
</script>
"})
                End If

                rowIndex = 150
                ' Add placeholder for cookie text
                popup.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div style=""display:none;""><div id=""textCookieInfo""></div></div>"})

                _texts = Nothing
                Return popup
            Catch ex As Exception
                ' The original exception is kept as InnerException, and the step marker is
                ' prefixed to its message.
                Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.CookieInfo.PopupControl) [" & rowIndex & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    Protected Friend Class Feeds
        Protected Friend Sub CookieInfoText(ByRef context As System.Web.HttpContext)
            ' A request without a language parameter gets language 6.
            Dim requestedLanguageId As Integer = 6
            If (Not context.Request.QueryString("language") Is Nothing) Then
                requestedLanguageId = context.Request.QueryString("language")
            End If

            Dim _texts As New QuasaDex.DataTypes.TextsStandard With {.LanguageId = requestedLanguageId}
            context.Response.Write(_texts.Text(BrireVio.TextsStandardEnum.Standard.CookieInfo_Text))

            ' Klarna is special (according to Klarna specifications), therefore adding this separately
            Dim _klarnaCheckout As New QuasaDex.Handlers.Webshop.Payment.KlarnaCheckout
            ' The extra paragraph is written only when that payment handler reports it is in use,
            ' and it follows the general text.
            If (_klarnaCheckout.IsInUse) Then
                context.Response.Write(String.Format("<p>{0}</p>", _texts.Text(BrireVio.TextsStandardEnum.Standard.CookieInfo_Text_Klarna)))
            End If

            _texts = Nothing
        End Sub
    End Class
End Class
End Namespace
