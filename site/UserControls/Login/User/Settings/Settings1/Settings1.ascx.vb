Imports QuasaDex.Handlers

''' <summary>
''' Settings1.ascx: registration (MemType 0) and the member's own settings (MemType 1). Registration checks
''' PasswordProtection.IsRegistrationAllowed, saves the user in group g / function f, sends the registration
''' notice and logs in unless the group verifies new members first.
''' </summary>
Public Class MemberSettings
    Inherits UserControl

    Public Property MemType As Integer
    Public Property LanguageId As Integer
    Public Property MinLengthUsername As Integer = 3
    Public Property MinLengthPassword As Integer = 5
    Public Property UrlSettings As String = ""
    Public Property MyUser As QuasaDex.DataTypes.SiteFunctions.PasswordProtection
    Public Property RegistrationTerms As Control
    Protected UserName, Password, FirstName, LastName, Company, PostAdress1, PostZip, PostCity, PhoneNo, Mail As TextBox
    Protected Message As Label, Form, TermsBox As Panel, Terms As PlaceHolder, TermsAccepted As CheckBox

    ''' <summary>
    ''' Each read creates a new handler carrying the current LanguageId.
    ''' </summary>
    Private ReadOnly Property Handler As SiteFunctions.Controls.PasswordProtection
        Get
            Return New SiteFunctions.Controls.PasswordProtection With {.LanguageId = LanguageId}
        End Get
    End Property

    Private Sub Settings_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' When terms are given, they are placed on every load and make TermsBox visible, and
        ' DoSave then requires them to be accepted.
        If RegistrationTerms IsNot Nothing Then Terms.Controls.Add(RegistrationTerms) : TermsBox.Visible = True
        ' In registration mode with registration closed, the form is hidden. In settings mode,
        ' fields are filled from MyUser only on first display, so posted edits are kept.
        If MemType = 0 AndAlso Not Handler.IsRegistrationAllowed() Then
            Form.Visible = False : Message.Text = "Registration is not open here."
        ElseIf MemType = 1 AndAlso Not IsPostBack Then
            UserName.Text = MyUser.UserName : FirstName.Text = MyUser.FirstName : LastName.Text = MyUser.LastName
            Company.Text = MyUser.Company : PostAdress1.Text = MyUser.PostAdress1 : PostZip.Text = MyUser.PostZip
            PostCity.Text = MyUser.PostCity : PhoneNo.Text = MyUser.PhoneNo : Mail.Text = MyUser.Mail
        End If
    End Sub

    Protected Sub DoSave(sender As Object, e As EventArgs)
        ' The checks run in order, and the first failure sets its message and stops the save.
        If UserName.Text.Trim.Length < MinLengthUsername Then
            Message.Text = "The user name needs at least " & MinLengthUsername & " characters." : Return
        ElseIf Not New LoginHandler().IsUsernameAvailable(UserName.Text.Trim) Then
            Message.Text = "The user name is taken." : Return
        ElseIf (MemType = 0 OrElse Password.Text.Length > 0) AndAlso Password.Text.Length < MinLengthPassword Then
            Message.Text = "The password needs at least " & MinLengthPassword & " characters." : Return
        ElseIf TermsBox.Visible AndAlso Not TermsAccepted.Checked Then
            Message.Text = "Please accept the registration terms." : Return
        End If
        ' Settings mode edits MyUser. Registration builds an active user whose group and function
        ' come from the g and f query keys.
        Dim User = If(MemType = 1, MyUser, New QuasaDex.DataTypes.SiteFunctions.PasswordProtection With {.Active = True,
                      .LoginGroup = CInt(Request.QueryString("g")), .FromFunction = CInt(Request.QueryString("f"))})
        User.UserName = UserName.Text.Trim : User.FirstName = FirstName.Text : User.LastName = LastName.Text
        User.Company = Company.Text : User.PostAdress1 = PostAdress1.Text : User.PostZip = PostZip.Text
        User.PostCity = PostCity.Text : User.PhoneNo = PhoneNo.Text : User.Mail = Mail.Text
        If Password.Text.Length > 0 Then User.Password = Password.Text
        User.Save()
        If MemType = 1 Then
            Message.Text = "Your settings have been saved."
        ElseIf Handler.RegistrationNotifyAndCheck(User) Then
            Call New LoginHandler().Login(User.UserName, Password.Text, True)
            Response.Redirect(If(Request.QueryString("ReturnUrl"), UrlSettings))
        Else
            Form.Visible = False : Message.Text = "Thank you for registering. Your account will be opened once it has been verified."
        End If
    End Sub
End Class
