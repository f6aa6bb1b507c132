' An ASP.NET HTTP module hooks BeginRequest and decides, for each request, whether to redirect or
' rewrite it, with the rules supplied by a UrlEvaluate instance. OnBeginRequest builds the
' evaluator from the full URL and the app-relative path with its query. It filters the path
' through CheckAllowed, then hands the first matching check in each ElseIf group to PreformAction.
' PreformAction either sends a 301 or 302 with a Location header and ends the response, or
' rewrites the path internally.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions

Namespace HttpModule
	Public Class UrlRewrite
		Implements IHttpModule

#Region " Const "
		Private Const m_strSystemRedirectHeader As String = "Location"
		Private Const m_iPermanentRedirect As Integer = 301
		Private Const m_iTemporaryRedirect As Integer = 302
#End Region

#Region " Destructor implementation "
		Public Sub Dispose() Implements IHttpModule.Dispose

		End Sub
#End Region

#Region " Initialize implementation "
		Public Sub Init(ByVal context As HttpApplication) Implements IHttpModule.Init
			AddHandler context.BeginRequest, AddressOf OnBeginRequest
		End Sub
#End Region


#Region " OnBeginRequest. Perform redirect or rewrite if required "
		Private Sub OnBeginRequest(ByVal sender As Object, ByVal e As EventArgs)
			' iStep records the last step reached, so the rethrown exception message shows where
			' evaluation failed.
			Dim iStep As Integer = 0
			Try

				iStep = 10
				Dim app As HttpApplication = DirectCast(sender, HttpApplication)

				iStep = 20
				Dim oHttpEval As New UrlEvaluate With {
					.UrlFromFull = GetIncomingPath(app, False),
					.UrlFrom = GetIncomingPath(app, True),
					.App = app
				}

				iStep = 30
				' These checks pass False, so they skip the top-level extension filter and apply
				' to any path that isn't a static or ".system" file; both redirect with the target
				' used as given.
				If CheckAllowed(app.Request.Url.LocalPath, False) AndAlso oHttpEval.RedirectionServiceCheck() = True Then
					iStep = 50
					PreformAction(app, oHttpEval, True)
				ElseIf CheckAllowed(app.Request.Url.LocalPath, False) AndAlso oHttpEval.RedirectionSyncCheck() = True Then
					iStep = 60
					PreformAction(app, oHttpEval, True)
				End If

				' This group requires a matching top-level extension. Host redirects use the
				' target as given, while first-page and general results get the current scheme,
				' host and port prepended when they redirect.
				If CheckAllowed(app.Request.Url.LocalPath, True) Then

					iStep = 90
					If oHttpEval.HostCheck() Then
						iStep = 100
						PreformAction(app, oHttpEval, True)
					ElseIf oHttpEval.FirstPageCheck() = True Then
						iStep = 110
						PreformAction(app, oHttpEval, False)
					ElseIf oHttpEval.Evaluate() Then
						iStep = 120
						PreformAction(app, oHttpEval, False)
					End If
				End If

			Catch ex As Exception
				Dim strMessage As String = "Error evaluating site url (HttpModule.UrlRewrite.OnBeginRequest) [" & iStep & "] " & ex.Message
				Throw New Exception(strMessage, ex)
			End Try
		End Sub
#End Region

#Region " Preform redirect or rewrite "
		Private Sub PreformAction(ByVal app As HttpApplication, ByVal HttpEvaluate As UrlEvaluate, Optional ByVal AbsoluteUrlTo As Boolean = False)
			' An empty target means nothing is done; redirect actions send a status and Location
			' header, and any other action rewrites.
			If HttpEvaluate.UrlTo.Length = 0 Then
			ElseIf HttpEvaluate.Action = UrlEvaluate.ActionType.RedirectPermanent Or HttpEvaluate.Action = UrlEvaluate.ActionType.RedirectTemporary Then

				Select Case HttpEvaluate.Action
					Case UrlEvaluate.ActionType.RedirectPermanent
						app.Response.StatusCode = m_iPermanentRedirect
					Case UrlEvaluate.ActionType.RedirectTemporary
						app.Response.StatusCode = m_iTemporaryRedirect
				End Select

				If AbsoluteUrlTo = False Then

					' A target with no dot gets the first configured extension, e.g. "~/about"
					' with the list "aspx, htm" becomes "~/about.aspx".
					If HttpEvaluate.UrlTo.IndexOf(".") < 0 Then
						HttpEvaluate.UrlTo &= "." & CreateTopLevelExtensionList()(0)
					End If

					Dim strHostUrlTo As String = HttpContext.Current.Server.UrlDecode(Functions3DG.URL.GetFullHost(False, False)).ToLower
					' A host containing å, ä or ö is converted to its ASCII (IDN) form before it
					' goes into the Location header.
					If strHostUrlTo.IndexOf("å") >= 0 Or strHostUrlTo.IndexOf("ä") >= 0 Or strHostUrlTo.IndexOf("ö") >= 0 Then
						Dim oIdn As New System.Globalization.IdnMapping
						strHostUrlTo = oIdn.GetAscii(strHostUrlTo)
					End If

					strHostUrlTo = HttpContext.Current.Request.Url.Scheme & "://" & strHostUrlTo
					If HttpContext.Current.Request.Url.IsDefaultPort = False Then
						strHostUrlTo &= ":" & HttpContext.Current.Request.Url.Port
					End If

					HttpEvaluate.UrlTo = strHostUrlTo & HttpEvaluate.UrlTo.Replace("~", "")
				End If

				app.Response.AppendHeader(m_strSystemRedirectHeader, HttpEvaluate.UrlTo)
				app.Response.End()
			Else
				' For a rewrite the incoming query is carried over, e.g. "~/a.aspx?x=1" rewritten
				' to "~/b.aspx?y=2" becomes "~/b.aspx?y=2&x=1".
				If HttpEvaluate.UrlFrom.IndexOf("?") > 0 Then
					If HttpEvaluate.UrlTo.IndexOf("?") > 0 Then
						HttpEvaluate.UrlTo &= "&"
					Else
						HttpEvaluate.UrlTo &= "?"
					End If
					HttpEvaluate.UrlTo &= HttpEvaluate.UrlFrom.Substring(HttpEvaluate.UrlFrom.IndexOf("?") + 1)
				End If

				app.Context.RewritePath(HttpEvaluate.UrlTo, True)
			End If
		End Sub
#End Region

#Region " Allowed check "
		Private Function CheckAllowed(ByVal UrlFrom As String, Optional ByVal CheckIsMatchingTopLevelExtension As Boolean = True) As Boolean
			UrlFrom = UrlFrom.ToLower

			' Matching is on the lowercased path, and these suffixes are rejected whatever the
			' extension flag says.
			If UrlFrom.EndsWith(".system.htm") Or UrlFrom.EndsWith(".system.xml") Then
				Return False
			ElseIf UrlFrom.EndsWith(".css") Or UrlFrom.EndsWith(".js") Or UrlFrom.EndsWith(".jpeg") Or UrlFrom.EndsWith(".png") Or UrlFrom.EndsWith(".jpg") Or UrlFrom.EndsWith(".bmp") Or UrlFrom.EndsWith(".gif") Then
				Return False
			End If

			If CheckIsMatchingTopLevelExtension = False OrElse IsMatchingTopLevelExtension(UrlFrom.Replace("~", "")) Then
				Return True
			End If
			Return False
		End Function
#End Region

#Region " Create Toplevel List "
		Private Function CreateTopLevelExtensionList() As List(Of String)
			Dim result As New List(Of String)

			' Reads the comma-separated AppInfo.TopLevelExtensions setting; order matters because
			' entry 0 is the default extension added to relative redirect targets.
			Dim adomains() As String = AppInfo.TopLevelExtensions.Split(","c)
			For Each domain As String In adomains
				domain = domain.Trim
				result.Add(domain)
			Next

			Return result
		End Function
#End Region

#Region " Is Matching toplevel "
		Private Function IsMatchingTopLevelExtension(ByVal strLocalPath As String) As Boolean
			' Root and two-letter paths such as "/sv" or "/sv/" always pass, and a "*" entry
			' accepts every path; only the path is lowercased, not the list entries.
			If strLocalPath = "/" Or strLocalPath.Length = 0 Then Return True
			If Regex.IsMatch(strLocalPath, "(^\/[a-z]{2}$|^\/[a-z]{2}\/$)") Then Return True

			Dim alstTopLevelExtensions As List(Of String) = CreateTopLevelExtensionList()
			For Each strTopLevelExtension As String In alstTopLevelExtensions
				If strTopLevelExtension = "*" Then
					Return True
				End If

				If strLocalPath.ToLower.EndsWith("." & strTopLevelExtension) Then
					Return True
				End If
			Next

			Return False
		End Function
#End Region


#Region " Get incoming path "
		Private Function GetIncomingPath(ByVal app As HttpApplication, ByVal bRelativeURL As Boolean) As String
			If bRelativeURL Then
				' The relative form is the app-relative file path, e.g. "~/page.aspx", plus the
				' query taken from AbsoluteUri with its leading "?".
				Dim strIncomingPath As String = app.Request.AppRelativeCurrentExecutionFilePath
				Dim iQueryStringIndex As Integer = app.Request.Url.AbsoluteUri.IndexOf("?")
				If iQueryStringIndex > -1 Then
					strIncomingPath &= app.Request.Url.AbsoluteUri.Substring(iQueryStringIndex)
				End If

				Return strIncomingPath
			End If

			Return app.Request.Url.AbsoluteUri
		End Function
#End Region

	End Class
End Namespace
