Imports Functions3DG.Strings
Imports System.Web
Imports System.Web.UI
Imports QuasaDex.Handlers.SiteFunctions
Imports QuasaDex.Handlers
Imports QuasaDex.DataTypes
Imports QuasaDex.DataTypes.SiteFunctions
Imports QuasaDex.Functions
Imports System.Web.HttpContext
Imports Functions3DG
Imports System.Web.UI.Control
Imports System.Web.UI.UserControl

Namespace Handlers.SiteFunctions.Controls
    ''' <summary>
    ''' Builds the member-area controls (login form, member navigation, account pages) and sends the
    ''' mails that follow a login request or a registration. Inheriting Page supplies LoadControl,
    ''' which each control-building method uses to instantiate .ascx user controls. Request data is
    ''' read through HttpContext.Current (imported as Current) rather than through the page's own
    ''' Request. The caller sets LanguageId, GlobalData, RegId and the flags before reading any
    ''' control-building member.
    ''' </summary>
    Public Class PasswordProtection
        Inherits System.Web.UI.Page

#Region "Properties"
        ''' <summary>
        ''' Language used for each text lookup and for the language tag at the start of every URL
        ''' built here. It is also passed on to each loaded user control.
        ''' </summary>
        Private _LanguageId As Integer
        Public Property LanguageId() As Integer
            Get
                Return _LanguageId
            End Get
            Set
                _LanguageId = Value
            End Set
        End Property
        ''' <summary>
        ''' Write-only shared page state. LoginControl, MyPages and LoginUsersList set its jQuery,
        ''' FancyBox and SpinJs flags, and it is handed to TextHandler and MyBookings. It must be
        ''' assigned before those members run, because a Nothing value raises a
        ''' NullReferenceException that is rethrown as a control creation error.
        ''' </summary>
        Private _GlobalData As GlobalData = Nothing
        Public WriteOnly Property GlobalData() As GlobalData
            Set
                _GlobalData = Value
            End Set
        End Property
        ''' <summary>
        ''' Login group id, where 0 means no group. LoginControl may fill it in from an auto-connect
        ''' group. The value also appears in the register link and in the non-modal container id.
        ''' </summary>
        Private _RegId As Integer = 0
        Public Property RegId() As Integer
            Get
                Return _RegId
            End Get
            Set
                _RegId = Value
            End Set
        End Property
        ''' <summary>
        ''' False loads the Login1 user control and True loads Login2. It also switches the
        ''' container id from the fixed "forgotpass" form to a unique "openlogin" form.
        ''' </summary>
        Private _ModalForm As Boolean = False
        Protected Friend Property ModalForm() As Boolean
            Get
                Return _ModalForm
            End Get
            Set
                _ModalForm = Value
            End Set
        End Property
        ''' <summary>
        ''' Read only by LoginBoxControl. When False, a visitor who fails the login check gets an
        ''' empty Control instead of the login form.
        ''' </summary>
        Private _ShowForNotLoggedIn As Boolean = True
        Protected Friend Property ShowForNotLoggedIn() As Boolean
            Get
                Return _ShowForNotLoggedIn
            End Get
            Set
                _ShowForNotLoggedIn = Value
            End Set
        End Property
        ''' <summary>
        ''' Read only by LoginBoxControl. When False, a visitor who passes the login check gets an
        ''' empty Control instead of member navigation.
        ''' </summary>
        Private _ShowForLoggedIn As Boolean = True
        Protected Friend Property ShowForLoggedIn() As Boolean
            Get
                Return _ShowForLoggedIn
            End Get
            Set
                _ShowForLoggedIn = Value
            End Set
        End Property
        ''' <summary>
        ''' When True, the register link carries a ReturnUrl holding the URL-encoded full raw URL of
        ''' the current request.
        ''' </summary>
        Private _ReturnToThis As Boolean = False
        Protected Friend Property ReturnToThis() As Boolean
            Get
                Return _ReturnToThis
            End Get
            Set
                _ReturnToThis = Value
            End Set
        End Property
        ''' <summary>
        ''' Site function the login was requested from. LoginControl can overwrite it, either with a
        ''' function deduced from the site settings or by switching to WebshopReseller. The changed
        ''' value stays on this instance and is sent as the f parameter of the register link.
        ''' </summary>
        Private _FromFunction As DataTypes.SiteFunctions.PasswordProtection.tFromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.None
        Public Property FromFunction() As DataTypes.SiteFunctions.PasswordProtection.tFromFunction
            Get
                Return _FromFunction
            End Get
            Set
                _FromFunction = Value
            End Set
        End Property
        ''' <summary>
        ''' Forwarded to the forum settings control and to MyBookings.
        ''' </summary>
        Private _IsMobile As Boolean = False
        Public Property IsMobile() As Boolean
            Get
                Return _IsMobile
            End Get
            Set
                _IsMobile = Value
            End Set
        End Property
        ''' <summary>
        ''' Casts the memtype query value straight to tMemType. The cast does not check the range,
        ''' so a number outside 0 to 5 reaches the Case Else in MyPages and is reported as an
        ''' unrecognized page type.
        ''' </summary>
        Protected Friend ReadOnly Property ThisMemType() As tMemType
            Get
                Return CType(CInt(Current.Request.QueryString("memtype")), PasswordProtection.tMemType)
            End Get
        End Property
#End Region
#Region "Functions"
        ''' <summary>
        ''' Mails the account details of each active user whose main or alternative address equals
        ''' the given address, and returns the send result. It returns False without sending when
        ''' the address is shorter than 6 characters, matches no active user, or fails IsEmail. Any
        ''' exception is rethrown with iStep in brackets; iStep is the last checkpoint reached, so
        ''' the message shows the failing stage. The other methods here follow the same pattern.
        ''' </summary>
        Public Function SendLogin(ByVal ToMail As String) As Boolean
            Dim iStep As Integer = 0
            Try
                iStep = 10
                If ToMail.Length < 6 Then Return False
                ' The address is lowercased before matching, so stored addresses are compared
                ' against its lowercase form.
                ToMail = ToMail.ToLower

                Dim Message As String = ""
                Dim TextHandler As New TextsStandard : TextHandler.LanguageId = _LanguageId

                iStep = 20
                ' Each matching user adds one block, so an address shared by several accounts
                ' yields a single mail listing all of them, separated by rules.
                For Each MemberData In (New DataTypes.SiteFunctions.PasswordProtection).Users.FindAll(Function(n) (n.Mail = ToMail Or n.MailAlternative = ToMail) And n.Active)
                    iStep = 30
                    Message &= "<div><strong>" & TextHandler.Text(38) & ":</strong> " & MemberData.UserName & "</div>" & _
                            "<div><strong>" & TextHandler.Text(39) & ":</strong> " & MemberData.Password & "</div>" & _
                            "<br /><br /><hr /><br />"
                Next

                iStep = 40
                ' With no match, Message is still empty, so requests for unknown addresses end
                ' here and nothing is sent.
                If Message.Length = 0 Then Return False
                ' Appended only after at least one match, so each sent mail ends with the
                ' requester's host address and the server time.
                Message &= Current.Request.UserHostAddress & "<br />" & (DateTime.Now).ToString

                iStep = 50
                Dim Mail As New Functions3DG.Mail.Sender
                ' The format check runs after the user lookup, so an address that matches a user
                ' but fails IsEmail still returns False.
                If Mail.IsEmail(ToMail) = False Then Return False

                ' The sender name is the site title. The header, CSS, footer and SMTP account come
                ' from the Mail helper, the same way RegistrationNotifyAndCheck sets up its mail.
                Dim Settings As New DataTypes.Settings(True)
                Mail.UseSystemAddress = False : Mail.IsHTML = True
                Mail.Priority = Net.Mail.MailPriority.Normal : Mail.FromName = Settings.Title
                Mail.AddAddress(ToMail, "", Functions3DG.Mail.Sender.tAddressType.AddTo)
                Mail.Subject = TextHandler.Text(44)
                Mail.Message = Message
                Dim oMail As New QuasaDex.Functions.Mail
                Mail.AddHTML = oMail.HasMailextras
                Mail.Header = oMail.MailHeader
                Mail.CSS = oMail.MailCSS
                Mail.Footer = oMail.MailFooter
                Mail.SMTP_Account = oMail.MailSettings : oMail = Nothing

                ' The Boolean from SendMail goes straight to the caller, unlike
                ' RegistrationNotifyAndCheck, which ignores send failures.
                Return Mail.SendMail
            Catch ex As Exception
                Throw New Exception("Unable to send login (Handlers.SiteFunctions.Controls.PasswordProtection.SendLogin) [" & iStep & "] " & ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Returns a box-sized login area. When the LoginHandler check for the current RegId with
        ''' no function is False, it returns the compact login form; otherwise it returns member
        ''' navigation. In either branch a False Show flag yields an empty Control, so callers
        ''' always receive a control.
        ''' </summary>
        Public ReadOnly Property LoginBoxControl() As System.Web.UI.Control
            Get
                Dim iStep As Integer = 0
                Try
                    iStep = 10
                    If (New LoginHandler)(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.None, _RegId) = False Then
                        If _ShowForNotLoggedIn = False Then Return New System.Web.UI.Control
                        Return LoginControl(True)
                    End If
                    iStep = 20
                    If _ShowForLoggedIn = False Then Return New System.Web.UI.Control
                    Return MemberNavigationControl()
                Catch ex As Exception
                    Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.PasswordProtection.LoginBoxControl) [" & iStep & "] " & ex.Message, ex)
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Returns the full-page login form. MyPages returns this whenever a page needs a login the
        ''' visitor lacks.
        ''' </summary>
        Public ReadOnly Property LoginSiteControl() As System.Web.UI.Control
            Get
                Dim iStep As Integer = 0
                Try
                    iStep = 10
                    Return LoginControl(False)
                Catch ex As Exception
                    Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.PasswordProtection.LoginSiteControl) [" & iStep & "] " & ex.Message, ex)
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Builds a container with optional group login text followed by the login user control. It
        ''' first works out which group and site function apply, then decides whether on-site
        ''' registration is offered (LoginRegOnSite). That decision controls whether the login
        ''' control gets a RegisterURL. CompactControl=True, used for the box form, skips the group
        ''' login text.
        ''' </summary>
        Protected Friend Function LoginControl(ByVal CompactControl As Boolean) As System.Web.UI.Control
            Dim iStep As Integer = 0
            Try
                iStep = 10
                Dim oControl As New System.Web.UI.Control
                Dim LoginRegOnSite As Boolean = False
                Dim InfoText As String = ""
                Dim TextHandler As New TextsStandard : TextHandler.LanguageId = _LanguageId
                ' Starts as the container of all groups for lookups, and is replaced by the single
                ' matching group record at step 30.
                Dim GroupData As New DataTypes.SiteFunctions.PasswordProtection.Groups

                iStep = 15
                ' When a function is given but no group, the first group flagged for that function
                ' and for AutoConnect is adopted by writing _RegId. If none matches, _RegId stays
                ' 0 and the no-group branch below runs. WebshopMember matches on WebshopUsers and
                ' WebshopReseller on WebshopResellers.
                If _FromFunction <> DataTypes.SiteFunctions.PasswordProtection.tFromFunction.None AndAlso _RegId = 0 Then
                    Select Case _FromFunction
                        Case DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking : If GroupData.GroupsList.Exists(Function(n) n.Booking And n.AutoConnect) = True Then _RegId = GroupData.GroupsList.Find(Function(n) n.Booking And n.AutoConnect).GroupId
                        Case DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Chat : If GroupData.GroupsList.Exists(Function(n) n.Chat And n.AutoConnect) = True Then _RegId = GroupData.GroupsList.Find(Function(n) n.Chat And n.AutoConnect).GroupId
                        Case DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Forum : If GroupData.GroupsList.Exists(Function(n) n.Forum And n.AutoConnect) = True Then _RegId = GroupData.GroupsList.Find(Function(n) n.Forum And n.AutoConnect).GroupId
                        Case DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember : If GroupData.GroupsList.Exists(Function(n) n.WebshopUsers And n.AutoConnect) = True Then _RegId = GroupData.GroupsList.Find(Function(n) n.WebshopUsers And n.AutoConnect).GroupId
                        Case DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller
                            If GroupData.GroupsList.Exists(Function(n) n.WebshopResellers And n.AutoConnect) = True Then _RegId = GroupData.GroupsList.Find(Function(n) n.WebshopResellers And n.AutoConnect).GroupId
                    End Select
                End If

                ' Reads the same field, so a group adopted at step 15 is handled exactly like one
                ' set by the caller.
                If RegId > 0 Then
                    iStep = 20
                    ' An unknown group id returns a visible error label instead of throwing, so
                    ' the page still renders.
                    If GroupData.GroupsList.Exists(Function(n) n.GroupId = RegId) = False Then Return New System.Web.UI.WebControls.Label With {.Text = "Error! Groupid not found"}
                    iStep = 30
                    GroupData = GroupData.GroupsList.Find(Function(n) n.GroupId = RegId)

                    iStep = 40
                    ' A group that registers OnSite or OnSiteVerify offers the register link,
                    ' except when the login is for webshop resellers.
                    If (GroupData.Registration = DataTypes.SiteFunctions.PasswordProtection.Groups.tRegistration.OnSite Or GroupData.Registration = DataTypes.SiteFunctions.PasswordProtection.Groups.tRegistration.OnSiteVerify) AndAlso _FromFunction <> DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller Then LoginRegOnSite = True
                Else
                    iStep = 100
                    ' With neither group nor function, a function is deduced only when exactly one
                    ' of the five IsFunctionAllowed checks passes. With none or several passing,
                    ' _FromFunction stays None.
                    If _FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.None Then
                        iStep = 110
                        Dim RegBooking As Boolean = False
                        Dim RegChat As Boolean = False
                        Dim RegForum As Boolean = False
                        Dim RegWebshopMember As Boolean = False
                        Dim RegBroker As Boolean = False
                        Dim SiteFunctions As New DataTypes.Settings.SiteFunctions(False)
                        RegBooking = SiteFunctions.IsFunctionAllowed(9)
                        RegWebshopMember = SiteFunctions.IsFunctionAllowed(1)
                        RegForum = SiteFunctions.IsFunctionAllowed(8)
                        RegBroker = SiteFunctions.IsFunctionAllowed(7)
                        RegChat = SiteFunctions.IsFunctionAllowed(27)

                        Dim Allowed As Integer = 0
                        If RegBooking = True Then Allowed += 1
                        If RegWebshopMember = True Then Allowed += 1
                        If RegForum = True Then Allowed += 1
                        If RegBroker = True Then Allowed += 1
                        If RegChat = True Then Allowed += 1
                        ' Example: if only the check for 8 passes, Allowed is 1 and the function
                        ' becomes Forum. If the checks for 8 and 27 both pass, Allowed is 2 and
                        ' the function stays None.
                        If Allowed = 1 Then
                            If RegWebshopMember = True Then _FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember
                            If RegForum = True Then _FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Forum
                            If RegBroker = True Then _FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking
                            If RegChat = True Then _FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Chat
                        End If
                    End If

                    iStep = 200
                    ' A webshop of type Normal, MixShop or Reseller turns a member login into a
                    ' reseller login and sets text 0/55 as the info text. The reseller value then
                    ' keeps the step 250 block from offering registration.
                    If _FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember Then
                        iStep = 210
                        Dim WebshopSettings As New DataTypes.Webshop.Settings(True)
                        iStep = 220
                        If WebshopSettings.Type = DataTypes.Webshop.Settings.tType.Normal Or WebshopSettings.Type = DataTypes.Webshop.Settings.tType.MixShop Or WebshopSettings.Type = DataTypes.Webshop.Settings.tType.Reseller Then
                            InfoText = TextHandler.Text(0, 55)
                            _FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller
                        End If
                        WebshopSettings = Nothing
                    End If
                    iStep = 250
                    ' Any remaining function other than None and WebshopReseller starts with
                    ' registration allowed, then narrows it per function. Chat, and a Forum
                    ' request without a positive ForumId, keep True.
                    If LoginRegOnSite = False AndAlso (CInt(_FromFunction) <> 0 And (_FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller) = False) Then
                        iStep = 255
                        LoginRegOnSite = True
                        ' The forum's own RegisterOnSite applies only when an active forum with
                        ' that id exists. Otherwise the True set above stands.
                        If _FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Forum AndAlso Current.Request.QueryString("ForumId") IsNot Nothing AndAlso CInt(Current.Request.QueryString("ForumId")) > 0 Then
                            iStep = 260
                            Dim _ForumId As Integer = CInt(Current.Request.QueryString("ForumId"))
                            Dim _Forum As New DataTypes.SiteFunctions.Forum
                            If _Forum.ForumList.Exists(Function(n) n.ForumId = _ForumId And n.Active) Then LoginRegOnSite = _Forum.ForumList.Find(Function(n) n.ForumId = _ForumId And n.Active).RegisterOnSite
                            _Forum = Nothing
                        ElseIf _FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking Then
                            iStep = 270
                            Dim BookingSettings As New DataTypes.Booking.Settings(True)
                            LoginRegOnSite = BookingSettings.MemberRegOnSite
                        ElseIf _FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember Then
                            iStep = 280
                            Dim WebshopSettings As New DataTypes.Webshop.Settings(True)
                            LoginRegOnSite = WebshopSettings.MemberRegOnSite
                        End If
                    End If
                End If

                iStep = 300
                ' Only the full-page form shows group texts. The OnSite check repeats the step 40
                ' rule with resellers excluded. OnSiteVerify is not rechecked here, so its result
                ' from step 40 stands.
                If CompactControl = False AndAlso _RegId > 0 Then
                    If _FromFunction <> DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller Then
                        If GroupData.GroupsList.Exists(Function(n) n.GroupId = _RegId And n.Registration = DataTypes.SiteFunctions.PasswordProtection.Groups.tRegistration.OnSite) = True Then LoginRegOnSite = True
                    End If
                    Dim TextControl As New TextHandler : TextControl.GlobalData = _GlobalData
                    ' The group's login text for the current language is rendered through
                    ' TextHandler and added before the login control.
                    If GroupData.Texts.Exists(Function(x) x.Language = _LanguageId) Then oControl.Controls.Add(TextControl(GroupData.GroupsList.Find(Function(n) n.GroupId = _RegId).Texts.Find(Function(x) x.Language = _LanguageId).LoginText, False))
                End If

                iStep = 400
                Dim LoginBox As New UserControl
                If _ModalForm = False Then
                    LoginBox = Me.LoadControl("~/UserControls/Login/Login1/Login1.ascx")
                Else
                    LoginBox = Me.LoadControl("~/UserControls/Login/Login2/Login2.ascx")
                End If
                ' Values are set by reflection on property names. LanguageId, InfoText,
                ' RegisterURL and PasswordID must therefore exist as public properties on the
                ' loaded control's class. A missing property makes GetProperty return Nothing, and
                ' SetValue then throws.
                LoginBox.GetType.GetProperty("LanguageId").SetValue(LoginBox, _LanguageId, Nothing)
                LoginBox.GetType.GetProperty("InfoText").SetValue(LoginBox, InfoText, Nothing)
                ' The register link is the register page URL with a fresh GUID in s, the group in
                ' g and the function's number in f. For example, RegId 5 gives ?s=<new
                ' guid>&g=5&f=<function number>. IsRegistrationAllowed reads g and f back from
                ' this query.
                If LoginRegOnSite = True Then LoginBox.GetType.GetProperty("RegisterURL").SetValue(LoginBox, URL(PasswordProtection.tMemType.Register) & "?s=" & Guid.NewGuid.ToString & "&g=" & _RegId & "&f=" & CInt(_FromFunction) & If(_ReturnToThis = True, "&ReturnUrl=" & Current.Server.UrlEncode(Functions3DG.URL.GetFullRawURL(True, False)), ""), Nothing)
                ' The non-modal id is "forgotpass" followed by RegId and the function number, so
                ' RegId 5 with function value 0 gives "forgotpass50" on every request. The modal
                ' id is "openlogin" plus a GUID with its dashes removed, so it differs on each
                ' call.
                Dim _ContainerId As String = If(ModalForm = False, "forgotpass" & _RegId.ToString & CInt(_FromFunction).ToString, "openlogin" & Guid.NewGuid.ToString.Replace("-", ""))
                ' The same id becomes the FancyBox single-item name and the control's PasswordID,
                ' so both refer to one element.
                _GlobalData.jQuery = True : _GlobalData.FancyBox = True : _GlobalData.FancyBoxSingleItemName = _ContainerId
                LoginBox.GetType.GetProperty("PasswordID").SetValue(LoginBox, _ContainerId, Nothing)
                oControl.Controls.Add(LoginBox)

                Return oControl
            Catch ex As Exception
                Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.PasswordProtection.LoginControl) [" & iStep & "] " & ex.Message, ex)
            End Try
        End Function
        ''' <summary>
        ''' Builds member navigation with links only to areas the visitor can use. The settings link
        ''' is always set; each other link needs its IsFunctionAllowed check and the matching
        ''' LoginHandler check to pass. Properties left unset keep the control's own defaults.
        ''' </summary>
        Private Function MemberNavigationControl() As System.Web.UI.Control
            Dim iStep As Integer = 0
            Try
                iStep = 10
                Dim LoginHandler As New LoginHandler
                Dim NavControl As New UserControl
                NavControl = Me.LoadControl("~/UserControls/Login/User/Membernavigation01/Membernavigation01.ascx")
                NavControl.GetType.GetProperty("LanguageId").SetValue(NavControl, _LanguageId, Nothing)
                NavControl.GetType.GetProperty("UrlSettings").SetValue(NavControl, URL(PasswordProtection.tMemType.Settings), Nothing)

                Dim SiteFunctions As New DataTypes.Settings.SiteFunctions(False)
                ' The bookings link needs function 2 allowed and a passing Booking login check.
                If SiteFunctions.IsFunctionAllowed(2) = True AndAlso LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking, 0) = True Then NavControl.GetType.GetProperty("UrlBooking").SetValue(NavControl, URL(PasswordProtection.tMemType.Booking), Nothing)

                ' The order link is shown to a webshop member or reseller. The wishlist and bonus
                ' links are shown only to members, and each also needs its webshop setting.
                If SiteFunctions.IsFunctionAllowed(1) = True Then
                    If LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) = True OrElse LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) = True Then
                        NavControl.GetType.GetProperty("UrlOrder").SetValue(NavControl, URL(PasswordProtection.tMemType.Order), Nothing)
                        Dim WebshopSettings As New DataTypes.Webshop.Settings(True)
                        If LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) = True And WebshopSettings.Wishlist = True Then NavControl.GetType.GetProperty("UrlWishlist").SetValue(NavControl, URL(PasswordProtection.tMemType.Wishlist), Nothing)
                        If LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) = True And WebshopSettings.MemberBonus = True Then NavControl.GetType.GetProperty("UrlBonus").SetValue(NavControl, URL(PasswordProtection.tMemType.Bonus), Nothing)
                    End If
                End If
                Return NavControl
            Catch ex As Exception
                Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.PasswordProtection.MemberNavigationControl) [" & iStep & "] " & ex.Message, ex)
            End Try
        End Function
        ''' <summary>
        ''' Builds a site-relative account URL: "/" + GlobalTag of the current language + "/" +
        ''' AccountCatalog + "/" + the page segment for MemType + "." + the first entry of
        ''' TopLevelExtensions. A LanguageId missing from the language list makes Find return
        ''' Nothing, and the resulting exception is rethrown as a URL error. As the Default
        ''' property, it is also reachable as Me(MemType).
        ''' </summary>
        Protected Friend Default ReadOnly Property URL(ByVal MemType As tMemType) As String
            Get
                Try
                    Dim l_URL As New URLStandard : l_URL.LanguageId = _LanguageId
                    Dim myUrl As String = "/" & (New Language).Languages.Find(Function(n) n.LanguageId = _LanguageId).GlobalTag & "/" & l_URL.AccountCatalog & "/"
                    Select Case MemType
                        Case PasswordProtection.tMemType.Register : myUrl &= l_URL.Register
                        Case PasswordProtection.tMemType.Settings : myUrl &= l_URL.Settings
                        Case PasswordProtection.tMemType.Order : myUrl &= l_URL.Order
                        Case PasswordProtection.tMemType.Wishlist : myUrl &= l_URL.Wishlist
                        Case PasswordProtection.tMemType.Bonus : myUrl &= l_URL.Bonus
                        Case PasswordProtection.tMemType.Booking : myUrl &= l_URL.MyBookings
                    End Select
                    ' Split(",")(0) takes the text before the first comma. For example, extensions
                    ' listed as "aspx,html" give the suffix ".aspx", and a list without a comma is
                    ' used whole.
                    myUrl &= "." & AppInfo.TopLevelExtensions.Split(",")(0)
                    Return myUrl
                Catch ex As Exception
                    Throw New Exception("Unable to calculate URL (Handlers.SiteFunctions.Controls.PasswordProtection.URL) " & ex.Message, ex)
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Returns the account page named by the memtype query value. Every page except Register
        ''' first needs the general login check and otherwise returns the full login form. Booking,
        ''' Order, Wishlist and Bonus then apply their own function-specific check with the same
        ''' fallback.
        ''' </summary>
        Protected Friend ReadOnly Property MyPages() As System.Web.UI.Control
            Get
                Dim iStep As Integer = 0
                Try
                    iStep = 10
                    Dim LoginHandler As New LoginHandler
                    ' A local copy, so switching Register to Settings below does not depend on the
                    ' query string.
                    Dim MemType As tMemType = ThisMemType

                    iStep = 20
                    If MemType <> PasswordProtection.tMemType.Register AndAlso LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.None, 0) = False Then Return Me.LoginSiteControl

                    iStep = 30
                    Select Case MemType
                        Case PasswordProtection.tMemType.Register, PasswordProtection.tMemType.Settings
                            _GlobalData.jQuery = True
                            ' A logged-in visitor who asks for Register gets the Settings page
                            ' instead, and the control receives the changed MemType.
                            If MemType = PasswordProtection.tMemType.Register AndAlso LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.None, 0) = True Then MemType = PasswordProtection.tMemType.Settings

                            Dim SettingsBox As New System.Web.UI.Control

                            Dim SettingsControl As New UserControl
                            SettingsControl = Me.LoadControl("~/UserControls/Login/User/Settings/Settings1/Settings1.ascx")
                            ' MemType is passed as its integer. The username and password minimum
                            ' lengths are fixed here at 3 and 5 characters.
                            SettingsControl.GetType.GetProperty("MemType").SetValue(SettingsControl, CInt(MemType), Nothing)
                            SettingsControl.GetType.GetProperty("LanguageId").SetValue(SettingsControl, _LanguageId, Nothing)
                            SettingsControl.GetType.GetProperty("MinLengthUsername").SetValue(SettingsControl, 3, Nothing)
                            SettingsControl.GetType.GetProperty("MinLengthPassword").SetValue(SettingsControl, 5, Nothing)
                            SettingsControl.GetType.GetProperty("UrlSettings").SetValue(SettingsControl, URL(PasswordProtection.tMemType.Settings), Nothing)
                            If MemType = PasswordProtection.tMemType.Settings Then
                                ' The current user is looked up by the login GUID from
                                ' LoginHandler and becomes the control's MyUser.
                                Dim MyUser As New DataTypes.SiteFunctions.PasswordProtection : MyUser = MyUser.Users.Find(Function(n) n.LoginGUID = LoginHandler.GetUserGUID)
                                SettingsControl.GetType.GetProperty("MyUser").SetValue(SettingsControl, MyUser, Nothing)
                                SettingsBox.Controls.Add(SettingsControl)

                                ' A visitor who passes the Forum login check may also get the
                                ' forum settings control, added after the settings control. Before
                                ' that, an empty forum LoginGUID is filled from the user.
                                If LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Forum, 0) = True Then
                                    Dim MyForumData = MyUser.ForumData
                                    If MyForumData.LoginGUID.Length = 0 Then MyForumData.LoginGUID = MyUser.LoginGUID
                                    Dim _ForumId As Integer = 0
                                    ' The first of the user's forums, in the order GetUserForum
                                    ' returns them, that exists with Avatar set is used. If there
                                    ' is none, _ForumId stays 0 and no forum control is added.
                                    Dim _Forums As New DataTypes.SiteFunctions.Forum : For Each UserForum In (New Forum).GetUserForum(MyUser.LoginGUID)
                                        If _Forums.ForumList.Exists(Function(n) n.ForumId = UserForum And n.Avatar) Then _ForumId = UserForum : Exit For
                                    Next

                                    If _ForumId > 0 Then
                                        Dim FroumControl As New UserControl
                                        FroumControl = Me.LoadControl("~/UserControls/Login/User/Settings/Forum01/Forum01.ascx")
                                        FroumControl.GetType.GetProperty("LanguageId").SetValue(FroumControl, _LanguageId, Nothing)
                                        FroumControl.GetType.GetProperty("IsMobile").SetValue(FroumControl, _IsMobile, Nothing)
                                        FroumControl.GetType.GetProperty("Member").SetValue(FroumControl, MyForumData, Nothing)
                                        SettingsBox.Controls.Add(FroumControl)
                                    End If
                                End If
                            Else
                                ' On the registration path, a positive g query value selects a
                                ' group, accepted only if it registers OnSite or OnSiteVerify. If
                                ' that group has non-empty registration terms for the current
                                ' language, they are rendered and passed to the control, and
                                ' FancyBox is bound to "LinkRegistrationterms".
                                If CInt(Current.Request.QueryString("g").ToString) > 0 Then
                                    Dim LoginGroup As New DataTypes.SiteFunctions.PasswordProtection.Groups : LoginGroup = LoginGroup.GroupsList.Find(Function(n) n.GroupId = CInt(Current.Request.QueryString("g").ToString) AndAlso (n.Registration = DataTypes.SiteFunctions.PasswordProtection.Groups.tRegistration.OnSite Or n.Registration = DataTypes.SiteFunctions.PasswordProtection.Groups.tRegistration.OnSiteVerify))

                                    If LoginGroup IsNot Nothing AndAlso LoginGroup.Texts.Exists(Function(n) n.Language = _LanguageId) AndAlso LoginGroup.Texts.Find(Function(n) n.Language = _LanguageId).RegistrationTerms.Length > 0 Then
                                        Dim TextControl As New TextHandler : TextControl.GlobalData = _GlobalData
                                        SettingsControl.GetType.GetProperty("RegistrationTerms").SetValue(SettingsControl, TextControl(LoginGroup.Texts.Find(Function(n) n.Language = _LanguageId).RegistrationTerms, False), Nothing)

                                        _GlobalData.jQuery = True : _GlobalData.FancyBox = True : _GlobalData.FancyBoxSingleItemName = "LinkRegistrationterms"
                                    End If
                                End If
                                SettingsBox.Controls.Add(SettingsControl)
                            End If
                            Return SettingsBox

                        Case PasswordProtection.tMemType.Booking
                            ' The bookings page is built by MyBookings, which receives the
                            ' language, the shared page state and the mobile flag.
                            If LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking, 0) = False Then Return Me.LoginSiteControl

                            Dim BookingControl As New Booking.MyBookings
                            BookingControl.LanguageId = _LanguageId : BookingControl.GlobalData = _GlobalData : BookingControl.IsMobile = _IsMobile
                            Return BookingControl.PageControl

                        Case PasswordProtection.tMemType.Order
                            ' Orders are open to webshop members and resellers alike; Wishlist and
                            ' Bonus below are for members only.
                            If LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) = False AndAlso LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) = False Then Return Me.LoginSiteControl

                            Dim OrderControl As New UserControl
                            OrderControl = Me.LoadControl("~/UserControls/Login/User/WebshopOrder/WebshopOrder1/WebshopOrder1.ascx")
                            OrderControl.GetType.GetProperty("LanguageId").SetValue(OrderControl, _LanguageId, Nothing)
                            _GlobalData.jQuery = True : _GlobalData.FancyBox = True : _GlobalData.FancyBoxSingleItemName = "LinkOrder"
                            Return OrderControl

                        Case PasswordProtection.tMemType.Wishlist
                            If LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) = False Then Return Me.LoginSiteControl
                            Dim ProductList As New List(Of QuasaDex.Handlers.Webshop.ProductHandler)
                            Dim MyWishlist As New DataTypes.Webshop.MemberWishlist
                            ' Each wishlist entry of the current user becomes a ProductHandler,
                            ' kept in the order FindAll returns them.
                            For Each Item In MyWishlist.Wishlist.FindAll(Function(n) n.LoginGUID = LoginHandler.GetUserGUID)
                                ProductList.Add(New QuasaDex.Handlers.Webshop.ProductHandler With {.ProductId = Item.ProductId, .LanguageId = _LanguageId})
                            Next
                            Dim WishlistBox As New System.Web.UI.UserControl
                            WishlistBox = Me.LoadControl("~/UserControls/Login/User/WebshopWishlist/WebshopWishlist1/WebshopWishlist1.ascx")
                            WishlistBox.GetType.GetProperty("LanguageId").SetValue(WishlistBox, _LanguageId, Nothing)
                            WishlistBox.GetType.GetProperty("ProductList").SetValue(WishlistBox, ProductList, Nothing)
                            Return WishlistBox

                        Case PasswordProtection.tMemType.Bonus
                            If LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) = False Then Return Me.LoginSiteControl
                            Dim MemberBonus As Integer = 0
                            ' A user with no bonus record is shown 0 points.
                            Dim Bonus As New DataTypes.Webshop.BonusMembers : If Bonus.Bonus.Exists(Function(n) n.LoginGUID = LoginHandler.GetUserGUID) = True Then MemberBonus = Bonus.Bonus.Find(Function(n) n.LoginGUID = LoginHandler.GetUserGUID).Points
                            Dim BonusBox As New UserControl
                            BonusBox = Me.LoadControl("~/UserControls/Login/User/WebshopBonus/WebshopBonus1/WebshopBonus1.ascx")
                            BonusBox.GetType.GetProperty("LanguageId").SetValue(BonusBox, _LanguageId, Nothing)
                            BonusBox.GetType.GetProperty("MemberBonus").SetValue(BonusBox, MemberBonus, Nothing)
                            Return BonusBox

                        Case Else ' Alert missing type
                            ' This exception is caught by the outer Catch and rethrown with step
                            ' 30.
                            Throw New Exception("Unrecognized type of my page [" & CInt(MemType) & "]")
                    End Select
                Catch ex As Exception
                    Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.PasswordProtection.MyPages) [" & iStep & "] " & ex.Message, ex)
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Checks the g and f query values of the register link built in LoginControl, and returns
        ''' False when both are 0. A positive group decides alone: the result is True only if that
        ''' group exists with OnSite or OnSiteVerify registration, whatever f says. Otherwise the
        ''' function decides: webshop member and booking follow their MemberRegOnSite settings,
        ''' forum is allowed, and every other value, including Chat and WebshopReseller, is refused.
        ''' Example: g=0 with f set to the Forum value returns True.
        ''' </summary>
        Public Function IsRegistrationAllowed() As Boolean
            Dim iStep As Integer = 0
            Try
                iStep = 10
                Dim GroupId As Integer = CInt(Current.Request.QueryString("g")) : Dim FromFunction As Integer = CInt(Current.Request.QueryString("f"))
                If GroupId = 0 And FromFunction = 0 Then Return False

                If GroupId > 0 Then Return (New DataTypes.SiteFunctions.PasswordProtection.Groups).GroupsList.Exists(Function(n) n.GroupId = GroupId AndAlso (n.Registration = DataTypes.SiteFunctions.PasswordProtection.Groups.tRegistration.OnSite Or n.Registration = DataTypes.SiteFunctions.PasswordProtection.Groups.tRegistration.OnSiteVerify))

                Select Case CType(FromFunction, DataTypes.SiteFunctions.PasswordProtection.tFromFunction)
                    Case DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember : Return (New DataTypes.Webshop.Settings(True)).MemberRegOnSite
                    Case DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking : Return (New DataTypes.Booking.Settings(True)).MemberRegOnSite
                    Case DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Forum : Return True ' Has accepted registration through form submit
                    Case Else : Return False
                End Select
            Catch ex As Exception
                Throw New Exception("Unable to check validity (Handlers.SiteFunctions.Controls.PasswordProtection.IsRegistrationAllowed) [" & iStep & "] " & ex.Message, ex)
            End Try
        End Function
        ''' <summary>
        ''' Runs after a registration. For a user in an OnSiteVerify group, it deactivates and saves
        ''' the user. If the group has a valid notification address, it mails that address an HTML
        ''' summary of the registration. It returns False only for OnSiteVerify groups, and True
        ''' otherwise, including for users with no group. An unknown group id leaves GroupData as
        ''' Nothing, and the exception at step 30 is rethrown.
        ''' </summary>
        Public Function RegistrationNotifyAndCheck(ByVal tUser As DataTypes.SiteFunctions.PasswordProtection) As Boolean
            Dim iStep As Integer = 0
            Try
                iStep = 10
                If tUser.LoginGroup > 0 Then
                    iStep = 20
                    Dim GroupData As New DataTypes.SiteFunctions.PasswordProtection.Groups : GroupData = GroupData.GroupsList.Find(Function(n) n.GroupId = tUser.LoginGroup)
                    iStep = 30
                    If GroupData.Registration = DataTypes.SiteFunctions.PasswordProtection.Groups.tRegistration.OnSiteVerify Then
                        iStep = 40
                        ' The deactivation is saved before the notification mail, so the account
                        ' stays inactive even if a later step throws.
                        tUser.Active = False : tUser.Save()
                        iStep = 50
                    End If

                    iStep = 100
                    If GroupData.Mail.Length > 0 AndAlso Functions3DG.Mail.SharedFunctions.IsEmail(GroupData.Mail) = True Then
                        iStep = 110
                        Dim TextHandler As New TextsStandard : TextHandler.LanguageId = _LanguageId
                        ' Text 323 is the heading and also the subject. The line under it is text
                        ' 325 for OnSiteVerify groups and 324 otherwise, followed by the site host
                        ' and a table of the user's fields. The country name comes from the
                        ' country list, so a country id not in the list throws here at step 110.
                        Dim Message As String = "<h1>" & TextHandler.Text(323) & "</h1>" & _
                                "<div>" & If(GroupData.Registration = DataTypes.SiteFunctions.PasswordProtection.Groups.tRegistration.OnSiteVerify, TextHandler.Text(325), TextHandler.Text(324)) & "</div>" & _
                                "<br />" & _
                                "<div>" & Functions3DG.Url.GetFullHost(True, True) & "</div>" & _
                                "<hr />" & _
                                "<div><table border=""0"">" & _
                                "<tr><th>" & TextHandler.Text(38) & "<th><td>" & tUser.UserName & "</td></tr>" & _
                                "<tr><th>" & TextHandler.Text(189) & "<th><td>" & tUser.FirstName & "</td></tr>" & _
                                "<tr><th>" & TextHandler.Text(190) & "<th><td>" & tUser.LastName & "</td></tr>" & _
                                "<tr><th>" & TextHandler.Text(104) & "<th><td>" & tUser.Company & "</td></tr>" & _
                                "<tr><th>" & TextHandler.Text(105) & "<th><td>" & tUser.OrgNo & "</td></tr>" & _
                                "<tr><th>" & TextHandler.Text(106) & "<th><td>" & tUser.PostAdress1 & "</td></tr>" & _
                                "<tr><th>" & TextHandler.Text(106) & " 2<th><td>" & tUser.PostAdress2 & "</td></tr>" & _
                                "<tr><th>" & TextHandler.Text(107) & "<th><td>" & tUser.PostZip & "</td></tr>" & _
                                "<tr><th>" & TextHandler.Text(108) & "<th><td>" & tUser.PostCity & "</td></tr>" & _
                                "<tr><th>" & TextHandler.Text(109) & "<th><td>" & (New Country).Countries.Find(Function(n) n.CountryId = tUser.Country).Name & "</td></tr>" & _
                                "<tr><th>" & TextHandler.Text(111) & "<th><td>" & tUser.PhoneNo & "</td></tr>" & _
                                "<tr><th>" & TextHandler.Text(191) & "<th><td>" & tUser.MobileNo & "</td></tr>" & _
                                "<tr><th>" & TextHandler.Text(112) & "<th><td>" & tUser.FaxNo & "</td></tr>" & _
                                "<tr><th>" & TextHandler.Text(110) & "<th><td>" & tUser.Mail & "</td></tr>" & _
                                "</table></div>" & _
                                "<hr />"

                        iStep = 150
                        Dim Mail As New Functions3DG.Mail.Sender
                        Mail.UseSystemAddress = False : Mail.IsHTML = True : Mail.Priority = Net.Mail.MailPriority.Normal : Mail.FromName = (New DataTypes.Settings(True)).Title
                        Mail.AddAddress(GroupData.Mail, "", Functions3DG.Mail.Sender.tAddressType.AddTo)
                        Mail.Subject = TextHandler.Text(323) : Mail.Message = Message
                        Dim oMail As New QuasaDex.Functions.Mail
                        Mail.AddHTML = oMail.HasMailextras : Mail.Header = oMail.MailHeader : Mail.CSS = oMail.MailCSS : Mail.Footer = oMail.MailFooter
                        Mail.SMTP_Account = oMail.MailSettings : oMail = Nothing

                        ' Send errors are discarded, so a mail failure does not change the result
                        ' or stop the registration flow.
                        Try
                            Mail.SendMail()
                        Catch ex As Exception
                        End Try

                        Mail = Nothing : TextHandler = Nothing
                    End If

                    ' False tells the caller that the verify rule left the user inactive.
                    If GroupData.Registration = DataTypes.SiteFunctions.PasswordProtection.Groups.tRegistration.OnSiteVerify Then Return False
                    GroupData = Nothing

                End If

                Return True
            Catch ex As Exception
                Throw New Exception("Unable to preform check after registration (Handlers.SiteFunctions.Controls.PasswordProtection.RegistrationNotifyAndCheck) [" & iStep & "] " & ex.Message, ex)
            End Try
        End Function
#End Region
#Region "Sub Classes"
        ''' <summary>
        ''' Feed endpoints that write directly to the HTTP response instead of returning controls.
        ''' </summary>
        Protected Friend Class Feeds

            Protected Friend Sub GetUsernameCheck(ByRef context As HttpContext)
                Dim iStep As Integer = 0
                Try
                    iStep = 10
                    context.Response.Clear()
                    context.Response.AddHeader("Cache-Control", "no-cache")
                    context.Response.Expires = 0
                    context.Response.Cache.SetNoStore()
                    context.Response.AddHeader("Pragma", "no-cache")
                    context.Response.ContentType = "application/xml"

                    Dim httpWriter = New System.Xml.XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)
                    httpWriter.WriteStartDocument()

                    httpWriter.WriteStartElement("username")
                    httpWriter.WriteElementString("input", If(context.Request.Form("username") IsNot Nothing, context.Request.Form("username"), ""))
                    ' Boolean.ToString gives "True" or "False", lowercased here to "true" or
                    ' "false".
                    httpWriter.WriteElementString("available", If(context.Request.Form("username") IsNot Nothing, (New LoginHandler).IsUsernameAvailable(context.Request.Form("username")).ToString.ToLower, "false"))
                    httpWriter.WriteEndElement()

                    httpWriter.WriteEndDocument()
                    ' Closing the writer flushes the finished document to the response stream.
                    httpWriter.Close()
                Catch ex As Exception
                    Throw New Exception("Unable to create XML (Handlers.SiteFunctions.Controls.PasswordProtection.Feeds.GetUsernameCheck) [" & iStep & "] " & ex.Message, ex)
                End Try
            End Sub

        End Class

        ''' <summary>
        ''' Page subclass that builds the member list. Like the outer class, it uses LoadControl and
        ''' takes its settings from properties set by the caller.
        ''' </summary>
        Protected Friend Class LoginUsers
            Inherits System.Web.UI.Page

            Private _LanguageId As Integer
            Public Property LanguageId() As Integer
                Get
                    Return _LanguageId
                End Get
                Set
                    _LanguageId = Value
                End Set
            End Property
            Private _GlobalData As GlobalData = Nothing
            Public WriteOnly Property GlobalData() As GlobalData
                Set
                    _GlobalData = Value
                End Set
            End Property
            Private _IsMobile As Boolean = False
            Public Property IsMobile() As Boolean
                Get
                    Return _IsMobile
                End Get
                Set
                    _IsMobile = Value
                End Set
            End Property
            ''' <summary>
            ''' When True, LoginUsersList enables jQuery and SpinJs on the shared page state and
            ''' tells the list control to offer search.
            ''' </summary>
            Private _Search As Boolean = False
            Public Property Search() As Boolean
                Get
                    Return _Search
                End Get
                Set
                    _Search = Value
                End Set
            End Property
            ''' <summary>
            ''' Group filter for the list. A value of 0 lists active users from every group.
            ''' </summary>
            Private _LoginGroup As Integer = 0
            Public Property LoginGroup() As Integer
                Get
                    Return _LoginGroup
                End Get
                Set
                    _LoginGroup = Value
                End Set
            End Property

            Protected Friend ReadOnly Property LoginUsersList() As System.Web.UI.Control
                Get
                    Dim iStep As Integer = 0
                    Try
                        iStep = 10
                        ' Both assignments after the colon belong to the single-line If, so
                        ' neither runs without search. GlobalData must be set whenever Search is
                        ' True.
                        If _Search = True Then _GlobalData.jQuery = True : _GlobalData.SpinJs = True

                        iStep = 20
                        Dim UsersControl As New UserControl
                        UsersControl = Me.LoadControl("~/UserControls/SiteFunctions/LoginUsersList01/LoginUsersList01.ascx")
                        UsersControl.GetType.GetProperty("LanguageId").SetValue(UsersControl, _LanguageId, Nothing)
                        UsersControl.GetType.GetProperty("IsMobile").SetValue(UsersControl, _IsMobile, Nothing)
                        UsersControl.GetType.GetProperty("Search").SetValue(UsersControl, _Search, Nothing)

                        iStep = 30
                        ' Only active users are listed. With LoginGroup 0, the OrElse
                        ' short-circuits and every active user passes.
                        UsersControl.GetType.GetProperty("UserList").SetValue(UsersControl, (New DataTypes.SiteFunctions.PasswordProtection).Users.FindAll(Function(n) n.Active And (_LoginGroup = 0 OrElse n.LoginGroup = _LoginGroup)), Nothing)

                        iStep = 40
                        Return UsersControl
                    Catch ex As Exception
                        Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.PasswordProtection.LoginUsers.LoginUsersList) [" & iStep & "] " & ex.Message, ex)
                    End Try
                End Get
            End Property

        End Class
#End Region
        ''' <summary>
        ''' The numeric values are the contract for the memtype query value and for the MemType
        ''' integer passed to the settings control. Renumbering them changes what existing links and
        ''' that control receive.
        ''' </summary>
        Protected Friend Enum tMemType
            Register = 0
            Settings = 1
            Order = 2
            Wishlist = 3
            Bonus = 4
            Booking = 5
        End Enum
    End Class
End Namespace
