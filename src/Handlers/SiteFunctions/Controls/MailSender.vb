' Bridges a mail form user control and outgoing mail. Inheriting Page gives access to LoadControl,
' which Control uses to load MailSender01.ascx and copy this object's values into it by
' reflection. Send validates the sender and recipient addresses and builds an HTML message from
' the sender details, message text, client IP and time. It then sends the message with the site's
' mail extras and SMTP settings and returns a localized reply text alongside the result.
#Region " Imports "

Imports QuasaDex.Provider
Imports QuasaDex.DataTypes
Imports QuasaDex.Functions
Imports QuasaDex.DataTypes.SiteFunctions
Imports System.Web.UI
Imports System.Web

#End Region '" Imports "

Namespace Handlers.SiteFunctions.Controls

#Region " Begin Class "

    <Serializable()> _
    Public Class MailSender : Inherits System.Web.UI.Page

#Region " Declarations "

        Private tData As New DataProvider

#End Region '" Declarations "

#Region " Properties "

        Public Property LanguageId As Integer
        Public Property InfoText As String = ""
        Public Property Subject As String = ""
        Public Property FromMail As String = ""
        Public Property FromName As String = ""
        Public Property ToMail As String = ""
        Public Property ToName As String = ""
        Public Property Message As String = ""

#End Region '" Properties "

#Region " Readonly Properties "

        ''' <summary>
        ''' Each read loads a new control instance. The reflection calls expect the .ascx to expose
        ''' public properties with exactly these names; GetProperty returns Nothing for a missing
        ''' one, and the SetValue call then fails.
        ''' </summary>
        Public ReadOnly Property Control As System.Web.UI.Control
            Get
                Dim tControl As New UserControl

                tControl = LoadControl("~/UserControls/SiteFunctions/MailSender01/MailSender01.ascx")
                tControl.GetType.GetProperty("LanguageId").SetValue(tControl, _LanguageId, Nothing)
                tControl.GetType.GetProperty("InfoText").SetValue(tControl, _InfoText, Nothing)
                tControl.GetType.GetProperty("FromMail").SetValue(tControl, _FromMail, Nothing)
                tControl.GetType.GetProperty("FromName").SetValue(tControl, _FromName, Nothing)
                tControl.GetType.GetProperty("ToMail").SetValue(tControl, _ToMail, Nothing)
                tControl.GetType.GetProperty("ToName").SetValue(tControl, _ToName, Nothing)

                tControl.GetType.GetProperty("Subject").SetValue(tControl, _Subject, Nothing)
                tControl.GetType.GetProperty("Message").SetValue(tControl, _Message, Nothing)

                Return tControl
            End Get
        End Property

#End Region '" Readonly Properties "

#Region " Functions "

        Public Function Send(ByRef Reply As String) As Boolean
            Dim tPos As Integer = 0

            Try
                tPos = 10

                ' Send overwrites _Message with the formatted body, so a second Send on the same
                ' instance wraps and appends the footer again. Only the name, address and message
                ' pass through SafeHTML; the IP and timestamp are appended afterwards.
                _Message = Functions3DG.Security.SafeHTML(_FromName & " (" & _FromMail & ") " & _Message, True, False) _
                    & "<br />" & "<br />" _
                    & "<hr />" & "<br />" _
                    & HttpContext.Current.Request.UserHostAddress & "<br />" _
                    & Date.Now.ToString

                Dim Mail As New Functions3DG.Mail.Sender
                Dim Err As New ErrorHandler

                tPos = 20

                ' Validation failures return False with an explanation in Reply instead of
                ' throwing.
                If Not Mail.IsEmail(_FromMail) Then
                    Reply = Err.MailInvalid(_FromMail)
                    Return False
                End If

                tPos = 30

                If Not Mail.IsEmail(_ToMail) Then
                    Reply = Err.MailInvalid(_ToMail)
                    Return False
                End If

                tPos = 40

                Dim tTS As New TextsStandard With {.LanguageId = _LanguageId}
                Dim tS As New Settings

                tPos = 50

                Mail.UseSystemAddress = False
                Mail.IsHTML = True
                Mail.Priority = Net.Mail.MailPriority.Normal

                ' The visible sender name is the site title, while the visitor is added as
                ' Reply-To, so a reply goes back to the visitor.
                Mail.FromName = tS.Title

                tPos = 60

                Mail.AddAddress(_ToMail, _ToName, Functions3DG.Mail.Sender.tAddressType.Primary)

                tPos = 70

                Mail.AddAddress(_FromMail, _FromName, Functions3DG.Mail.Sender.tAddressType.ReplyTo)

                tPos = 80

                Mail.Subject = _Subject

                tPos = 90

                Mail.Message = _Message

                tPos = 100

                Dim tM As New Functions.Mail

                ' Header, CSS, footer and SMTP account all come from the site's mail configuration
                ' in Functions.Mail.
                Mail.AddHTML = tM.HasMailextras
                Mail.Header = tM.MailHeader
                Mail.CSS = tM.MailCSS
                Mail.Footer = tM.MailFooter
                Mail.SMTP_Account = tM.MailSettings

                tM = Nothing

                tPos = 110

                ' On success, Reply gets the localized confirmation text; on failure, it gets the
                ' error handler's send-error text. Exceptions are wrapped with the step position.
                If Mail.SendMail Then
                    Reply = tTS.Text(Functions3DG.TextsStandardEnum.Standard.ConfirmationMailHasBeenSend)
                    Return True
                Else
                    Reply = Err.MailSendError
                    Return False
                End If
            Catch ex As Exception
                Throw New Exception("Unable to send mail (Handlers.SiteFunctions.Controls.MailSender.Send) [" & tPos & "] " & ex.Message, ex)
            End Try
        End Function

#End Region '" Functions "

    End Class

#End Region '" End Class "

End Namespace
