' Stands in for the maker's library Functions3DG (not available here); written from the project's callers in src/.
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Functions3DG.Mail
    ''' <summary>The stored mail-server type (tbl_Page_Settings.MailMasterType); 0 = none configured.</summary>
    Public Enum Type As Integer
        NotSet = 0
    End Enum

    ''' <summary>An SMTP account. An empty Account means no authentication; an empty Server means the
    ''' web.config &lt;system.net&gt;&lt;mailSettings&gt; (e.g. a pickup folder).</summary>
    Public Class SMTP
        Public Property Address As String = ""
        Public Property Account As String = ""
        Public Property Password As String = ""
        Public Property Server As String = ""
        Public Property SSL As Boolean = False
        Public Property Port As Integer = 25
    End Class

    Public Class SharedFunctions
        ''' <summary>Syntax check of an e-mail address: local@domain.tld.</summary>
        Public Shared Function IsEmail(ByVal Address As String) As Boolean
            If String.IsNullOrEmpty(Address) Then Return False
            Return Regex.IsMatch(Address.Trim, "^[\w.!#$%&'*+/=?^`{|}~-]+@[\w-]+(\.[\w-]+)*\.[\w-]{2,}$") AndAlso Not Address.Contains("..")
        End Function
    End Class

    ''' <summary>Builds a mail (optionally wrapped in the site's header, CSS and footer) and sends it through System.Net.Mail.</summary>
    Public Class Sender
        Public Enum tAddressType As Integer
            [To] = 0
            SendTo = 0
            AddTo = 0
            Primary = 0
            TO_ADDRESS = 0
            all = 0
            CC = 1
            BCC = 2
            ReplyTo = 3
        End Enum

        ''' <summary>Send through the system account (appSettings Admin3DG.SystemSMTP.*) instead of SMTP_Account.</summary>
        Public Property UseSystemAddress As Boolean = False
        Public Property IsHTML As Boolean = True
        Public Property Priority As MailPriority = MailPriority.Normal
        Public Property FromName As String = ""
        Public Property Subject As String = ""
        Public Property Message As String = ""
        Public Property AddHTML As Boolean = False
        Public Property Header As String = ""
        Public Property CSS As String = ""
        Public Property Footer As String = ""
        ''' <summary>When Nothing, the system account is used.</summary>
        Public Property SMTP_Account As SMTP
        ''' <summary>Physical paths of the files to attach.</summary>
        Public Property FileAttachment As String()
        Public ReadOnly Property ToMail As New MailAddressCollection
        Public ReadOnly Property ToMailCC As New MailAddressCollection
        Private ReadOnly _BCC As New MailAddressCollection
        Private ReadOnly _ReplyTo As New MailAddressCollection

        Public Sub AddAddress(ByVal Address As String, Optional ByVal Name As String = "", Optional ByVal Type As tAddressType = tAddressType.[To])
            Dim a As New MailAddress(Address.Trim, If(Name, "").Trim)
            Select Case Type
                Case tAddressType.CC : ToMailCC.Add(a)
                Case tAddressType.BCC : _BCC.Add(a)
                Case tAddressType.ReplyTo : _ReplyTo.Add(a)
                Case Else : ToMail.Add(a)
            End Select
        End Sub

        Public Sub ClearAddress()
            ToMail.Clear() : ToMailCC.Clear() : _BCC.Clear() : _ReplyTo.Clear()
        End Sub

        Public Function IsEmail(ByVal Address As String) As Boolean
            Return SharedFunctions.IsEmail(Address)
        End Function

        ''' <summary>The whole HTML document that is mailed when AddHTML is set.</summary>
        Public Function TaggFixedMessage() As String
            Return "<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"" /><style type=""text/css"">" & CSS & "</style></head><body>" & Header & Message & Footer & "</body></html>"
        End Function

        ''' <summary>Sends the mail; False when it could not be sent.</summary>
        Public Function SendMail() As Boolean
            Try
                Dim acc As SMTP = If(UseSystemAddress OrElse SMTP_Account Is Nothing, SystemAccount(), SMTP_Account)
                ' web.config <system.net><mailSettings><smtp>: its from address and pickup folder are applied here too (Mono's SmtpClient ignores them).
                Dim cfg = TryCast(System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp"), Configuration.SmtpSection)
                Using msg As New MailMessage()
                    Dim from As String = If(String.IsNullOrEmpty(acc.Address) AndAlso cfg IsNot Nothing, cfg.From, acc.Address)
                    If Not String.IsNullOrEmpty(from) Then msg.From = New MailAddress(from, If(FromName, ""))
                    For Each a As MailAddress In ToMail : msg.To.Add(a) : Next
                    For Each a As MailAddress In ToMailCC : msg.CC.Add(a) : Next
                    For Each a As MailAddress In _BCC : msg.Bcc.Add(a) : Next
                    For Each a As MailAddress In _ReplyTo : msg.ReplyToList.Add(a) : Next
                    If _ReplyTo.Count > 0 Then msg.Headers("Reply-To") = _ReplyTo.ToString ' Mono writes no Reply-To from ReplyToList
                    msg.Subject = Subject
                    msg.SubjectEncoding = Encoding.UTF8
                    msg.Body = If(AddHTML, TaggFixedMessage(), Message)
                    msg.BodyEncoding = Encoding.UTF8
                    msg.IsBodyHtml = IsHTML OrElse AddHTML
                    msg.Priority = Priority
                    If FileAttachment IsNot Nothing Then
                        For Each f As String In FileAttachment
                            msg.Attachments.Add(New Attachment(f))
                        Next
                    End If
                    Using client As SmtpClient = If(String.IsNullOrEmpty(acc.Server), New SmtpClient(), New SmtpClient(acc.Server, If(acc.Port > 0, acc.Port, 25)))
                        If Not String.IsNullOrEmpty(acc.Server) Then
                            client.EnableSsl = acc.SSL
                            If Not String.IsNullOrEmpty(acc.Account) Then client.Credentials = New NetworkCredential(acc.Account, acc.Password)
                        End If
                        If cfg IsNot Nothing AndAlso cfg.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
                            client.DeliveryMethod = cfg.DeliveryMethod
                            client.PickupDirectoryLocation = cfg.SpecifiedPickupDirectory.PickupDirectoryLocation
                        End If
                        client.Send(msg)
                    End Using
                End Using
                Return True
            Catch ex As Exception
                Diagnostics.Trace.TraceError("Functions3DG.Mail.Sender.SendMail: " & ex.ToString)
                Return False
            End Try
        End Function

        ' The system account from appSettings Admin3DG.SystemSMTP.{Server,Port,SSL,Address,Account,Password}.
        Private Shared Function SystemAccount() As SMTP
            Dim s As System.Collections.Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings
            Dim p As String = "Admin3DG.SystemSMTP."
            Return New SMTP With {.Server = If(s(p & "Server"), ""), .Port = If(String.IsNullOrEmpty(s(p & "Port")), 25, CInt(s(p & "Port"))),
                                  .SSL = Not String.IsNullOrEmpty(s(p & "SSL")) AndAlso CBool(s(p & "SSL")),
                                  .Address = If(s(p & "Address"), ""), .Account = If(s(p & "Account"), ""), .Password = If(s(p & "Password"), "")}
        End Function
    End Class
End Namespace
