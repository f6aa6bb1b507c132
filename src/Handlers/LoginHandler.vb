' Works out which user the current web request belongs to, and signs users in and out with a
' forms-authentication cookie. Login looks up the name and password, then writes a cookie whose
' encrypted ticket carries the user's LoginGUID. GetUserGUID reads that GUID back from the request
' cookie, unless an override GUID has been set. IsLogedIn and the default Item property use that
' GUID to find an active user and check the login type or group being asked for.
Imports System.Web
Imports System.Web.Security
Imports QuasaDex.DataTypes

Namespace Handlers
Public Class LoginHandler

    ''' <summary>
    ''' When this holds a non-empty string, GetUserGUID returns it and never looks at the request
    ''' cookies.
    ''' </summary>
    Protected Friend Property UserGuidOverride As String = Nothing

    Public ReadOnly Property GetUserGUID As String
        Get
            ' Each step sets ErrorState to a higher number, and that number goes into the wrapped
            ' exception message to show how far the lookup got.
            Dim ErrorState As Integer = 0
            Try
                ErrorState = 10
                If Not _UserGuidOverride Is Nothing Then
                    If _UserGuidOverride.Length > 0 Then Return _UserGuidOverride
                End If

                ErrorState = 15
                Dim CookieExists As Boolean = False
                Dim FormsCookie As HttpCookie = Nothing

                ErrorState = 20
                ' Only the first cookie with the forms-authentication name is used; when there is
                ' none the result is an empty string.
                For CookieIndex As Integer = 0 To HttpContext.Current.Request.Cookies.Count - 1
                    Dim thisCookie As HttpCookie = HttpContext.Current.Request.Cookies(CookieIndex)
                    If thisCookie.Name = FormsAuthentication.FormsCookieName Then
                        CookieExists = True
                        FormsCookie = thisCookie
                        Exit For
                    End If
                Next

                ErrorState = 50
                If CookieExists Then
                    ' UserData holds the LoginGUID that Login put into the ticket.
                    Return FormsAuthentication.Decrypt(FormsCookie.Value).UserData.ToString
                Else
                    Return ""
                End If
            Catch ex As Exception
                Throw New Exception("Unable to resolve loginguid (Handlers.LoginHandler.GetUserGUID) [" + ErrorState.ToString + "] " + ex.Message, ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsLogedIn(Optional ByVal LoginType As DataTypes.SiteFunctions.PasswordProtection.tFromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.None, Optional ByVal LoginGroup As Integer = 0) As Boolean
        Get
            Dim ErrorState As Integer = 0
            Try
                ErrorState = 10
                Dim thisUser As DataTypes.SiteFunctions.PasswordProtection = New DataTypes.SiteFunctions.PasswordProtection
                Dim UserGUID As String = GetUserGUID

                ErrorState = 20
                ' Only an active user whose LoginGUID matches is accepted; otherwise the answer is
                ' False before any type or group check.
                If thisUser.Users.Exists(Function(n) n.LoginGUID = UserGUID And n.Active) Then
                    thisUser = thisUser.Users.Find(Function(n) n.LoginGUID = UserGUID And n.Active)
                Else
                    Return False
                End If

                ErrorState = 30
                ' The checks run from most general to most specific. With no type and group 0, any
                ' active user counts, and a group alone must equal the user's own group.
                If LoginType = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.None And LoginGroup = 0 Then Return True

                ErrorState = 35
                If LoginType = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.None And thisUser.LoginGroup = LoginGroup Then Return True

                ErrorState = 40
                ' Example: for LoginType Forum, a user whose FromFunction is Forum passes here,
                ' while any other user passes only if their group has the Forum flag set.
                If LoginType <> 0 AndAlso thisUser.FromFunction = LoginType Then Return True

                ErrorState = 50
                If thisUser.LoginGroup > 0 Then
                    Dim thisGroup As New DataTypes.SiteFunctions.PasswordProtection.Groups
                    ' A group id that matches no entry in GroupsList means no access.
                    thisGroup = thisGroup.GroupsList.Find(Function(n) n.GroupId = thisUser.LoginGroup)
                    If thisGroup Is Nothing Then Return False
                    ' A login type with no Case below, such as None, falls through to False.
                    Select Case LoginType
                        Case DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember
                            If thisGroup.WebshopUsers Then Return True
                        Case DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Forum
                            If thisGroup.Forum Then Return True
                        Case DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking
                            If thisGroup.Booking Then Return True
                        Case DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Chat
                            If thisGroup.Chat Then Return True
                    End Select
                    thisGroup = Nothing
                End If

                thisUser = Nothing
                Return False
            Catch ex As Exception
                Throw New Exception("Unable to check if user is logged in (Handlers.LoginHandler.IsLogedIn) [" + ErrorState.ToString + "] " + ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Default indexer that hands both arguments to IsLogedIn without changing them.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal LoginType As DataTypes.SiteFunctions.PasswordProtection.tFromFunction, Optional ByVal LoginGroup As Integer = 0) As Boolean
        Get
            Return IsLogedIn(LoginType, LoginGroup)
        End Get
    End Property

    Public Function Login(ByVal UserName As String, ByVal Password As String, Optional NoReload As Boolean = False) As Boolean

        Dim Ticket As DataTypes.SiteFunctions.PasswordProtection = New DataTypes.SiteFunctions.PasswordProtection
        With Ticket
            .UserName = UserName
            .Password = Password
        End With
        If Ticket.LogIn Then
            ' Version-1 ticket that is not persistent and runs out 600 minutes after it is issued.
            ' Its UserData is the LoginGUID that GetUserGUID decrypts.
            Dim strUserName As String = FormsAuthentication.Encrypt(New FormsAuthenticationTicket(1, Ticket.UserName, DateTime.Now, DateTime.Now.AddMinutes(600), False, Ticket.LoginGUID))
            Dim AuthenticationCookie As New HttpCookie(FormsAuthentication.FormsCookieName, strUserName)
            AuthenticationCookie.Path = FormsAuthentication.FormsCookiePath
            HttpContext.Current.Response.Cookies.Add(AuthenticationCookie)
            ' Unless NoReload is set, the browser is sent back to the current full URL so the next
            ' request carries the new cookie.
            If Not NoReload Then HttpContext.Current.Response.Redirect(Functions3DG.URL.GetFullRawURL(True, True))
            Return True
        Else
            Return False
        End If
    End Function

    Public Function LogOut() As Boolean
        FormsAuthentication.SignOut()
        HttpContext.Current.Response.Redirect(Functions3DG.URL.GetFullRawURL(True, True))
        Return True
    End Function

    Public Function IsUsernameAvailable(ByVal Username As String) As Boolean
        Dim Ticket As DataTypes.SiteFunctions.PasswordProtection = New DataTypes.SiteFunctions.PasswordProtection
        ' Names are compared without regard to case, and the current user's own record is skipped,
        ' so a user's own name counts as available to them.
        If Ticket.Users.Exists(Function(n) n.UserName.ToLower = Username.ToLower And n.LoginGUID <> Me.GetUserGUID) Then Return False
        Return True
    End Function

End Class
End Namespace
