Imports QuasaDex.DataTypes.Logging
Imports QuasaDex.Provider
Imports QuasaDex.Handlers
Imports System.Data.SqlClient
Imports System.Web
Imports Functions3DG

Namespace Functions

    ''' <summary>
    ''' Mail settings from the stored settings, shaped for Functions3DG mail.
    ''' </summary>
    Public Class Mail

#Region " Declarations "
        ' ##################################################################################

#Region " NonSerialized "
        ' ##################################################################################
        Private tSettings As New QuasaDex.DataTypes.Settings(True)
        ' ##################################################################################
#End Region

        ' ##################################################################################
#End Region

#Region " Constructors "
        ' ##################################################################################
        Public Sub New()
            ' The tSettings field initialiser runs with each new instance, so every Mail reads
            ' from its own Settings(True) object.
            MyBase.New()
        End Sub
        ' ##################################################################################
#End Region

#Region " Protected Friend Properties / Methods "
        ' ##################################################################################
        Protected Friend ReadOnly Property MailSettings() As Functions3DG.Mail.SMTP
            Get
                ' Callers must handle Nothing, which means no mail type is configured.
                If tSettings.MailMasterType = Functions3DG.Mail.Type.NotSet Then
                    ' Only the type is checked. When a type is set, an object is still built even
                    ' if the address, server, account or port are empty, with the stored values
                    ' copied as they are.
                    Return Nothing
                Else
                    ' Built anew on each read, so callers may change the returned object without
                    ' affecting the settings.
                    Return New Functions3DG.Mail.SMTP With {.Address = tSettings.MailMasterAddress, .Account = tSettings.MailMasterAccount,
                                                            .Password = tSettings.MailMasterPassword, .Server = tSettings.MailMasterServer,
                                                            .SSL = tSettings.MailMasterSSL, .Port = tSettings.MailMasterPort}
                End If
            End Get
        End Property
        ''' <summary>
        ''' Read from tSettings on each access; no copy is kept in this class.
        ''' </summary>
        Protected Friend ReadOnly Property MailHeader() As String
            Get
                ' Passed through unchanged. HasMailextras treats an empty header as not set.
                Return tSettings.MailMasterHeader
            End Get
        End Property
        ''' <summary>
        ''' Read from tSettings on each access, with the same empty-string rule as the header.
        ''' </summary>
        Protected Friend ReadOnly Property MailCSS() As String
            Get
                ' Passed through unchanged, like the header and footer.
                Return tSettings.MailMasterCSS
            End Get
        End Property
        ''' <summary>
        ''' Read from tSettings on each access, like the header and CSS.
        ''' </summary>
        Protected Friend ReadOnly Property MailFooter() As String
            Get
                Return tSettings.MailMasterFooter
            End Get
        End Property
        ''' <summary>
        ''' True as soon as any one of the three has text. For example, with header "", CSS "" and
        ''' footer "&lt;p&gt;x&lt;/p&gt;", the third test passes and the property returns True.
        ''' </summary>
        Protected Friend ReadOnly Property HasMailextras() As Boolean
            Get
                ' Expects header, CSS and footer to be non-null strings. An empty string counts as
                ' not set.
                If tSettings.MailMasterHeader.Length > 0 OrElse tSettings.MailMasterCSS.Length > 0 OrElse tSettings.MailMasterFooter.Length > 0 Then
                    ' OrElse stops at the first non-empty part, so the remaining lengths are not
                    ' read once one has text.
                    Return True
                Else
                    ' Reached only when header, CSS and footer all have length zero.
                    Return False
                End If
            End Get
        End Property
        ' ##################################################################################
#End Region

    End Class

End Namespace
