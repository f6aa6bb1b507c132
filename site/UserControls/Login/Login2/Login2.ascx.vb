''' <summary>Login2.ascx: a link (FancyBox item PasswordID) that opens the Login1 box in a modal.</summary>
Public Class LoginLink
    Inherits UserControl

    Public Property LanguageId As Integer
    Public Property InfoText As String = ""
    Public Property RegisterURL As String = ""
    Public Property PasswordID As String = ""
    Protected Box As LoginBox

    Private Sub Link_Load(sender As Object, e As EventArgs) Handles Me.Load
        Box.LanguageId = LanguageId : Box.InfoText = InfoText : Box.RegisterURL = RegisterURL : Box.PasswordID = "forgot" & PasswordID
    End Sub
End Class
