''' <summary>Share-by-mail form: the visitor's name/mail, the friend's name/mail and a message, sent through MailSender.Send.</summary>
Public Class MailSender01
    Inherits UserControl
    Public Property LanguageId As Integer
    Public Property InfoText As String
    Public Property FromMail As String
    Public Property FromName As String
    Public Property ToMail As String
    Public Property ToName As String
    Public Property Subject As String
    Public Property Message As String
    Protected WithEvents FromNameBox, FromMailBox, ToNameBox, ToMailBox, MessageBox As TextBox
    Protected WithEvents SendButton As Button
    Protected ReplyLabel As Label

    ''' <summary>
    ''' Fills the boxes from the properties only on the first request, so a postback keeps the
    ''' visitor's edits.
    ''' </summary>
    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If IsPostBack Then Return
        FromNameBox.Text = FromName : FromMailBox.Text = FromMail
        ToNameBox.Text = ToName : ToMailBox.Text = ToMail
        MessageBox.Text = Message
    End Sub

    ''' <summary>
    ''' Sender and recipient values come from the boxes, while Subject and LanguageId come from the
    ''' properties. Whatever text reply holds after Send is shown in the label.
    ''' </summary>
    Private Sub SendButton_Click(sender As Object, e As EventArgs) Handles SendButton.Click
        Dim reply As String = ""
        Dim m As New QuasaDex.Handlers.SiteFunctions.Controls.MailSender With {.LanguageId = LanguageId, .Subject = Subject,
            .FromName = FromNameBox.Text, .FromMail = FromMailBox.Text, .ToName = ToNameBox.Text, .ToMail = ToMailBox.Text, .Message = MessageBox.Text}
        m.Send(reply)
        ReplyLabel.Text = reply
    End Sub
End Class
