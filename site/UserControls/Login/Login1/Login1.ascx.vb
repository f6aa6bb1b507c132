''' <summary>
''' The login box of Login1.ascx (inline) and Login2.ascx (link + box): logs in through LoginHandler.Login
''' (which sets the forms cookie and reloads) and sends a forgotten password through PasswordProtection.SendLogin.
''' </summary>
Public Class LoginBox
    Inherits UserControl

    Public Property LanguageId As Integer
    Public Property InfoText As String = ""
    Public Property RegisterURL As String = ""
    Public Property PasswordID As String = ""
    Protected Info As Literal, UserName As TextBox, Password As TextBox, ForgotMail As TextBox, Message As Label, Register As HyperLink

    Protected Sub DoLogin(sender As Object, e As EventArgs)
        If Not New QuasaDex.Handlers.LoginHandler().Login(UserName.Text, Password.Text) Then Message.Text = "Wrong user name or password."
    End Sub

    Protected Sub DoSendLogin(sender As Object, e As EventArgs)
        Dim Sent As Boolean = New QuasaDex.Handlers.SiteFunctions.Controls.PasswordProtection With {.LanguageId = LanguageId}.SendLogin(ForgotMail.Text)
        Message.Text = If(Sent, "Your login has been sent to " & Server.HtmlEncode(ForgotMail.Text) & ".", "No active account has that mail address.")
    End Sub

    Private Sub Box_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        Info.Text = InfoText
        Register.NavigateUrl = RegisterURL
        Register.Visible = RegisterURL.Length > 0
    End Sub
End Class
