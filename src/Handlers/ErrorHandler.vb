Imports Functions3DG.Files
Imports System.Web.HttpContext

Namespace Handlers
Public Class ErrorHandler

    ''' <summary>
    ''' The error message that can be sent to the user when the bot test fails for some reason.
    ''' </summary>
    ''' <param name="state">The reason the bot test failed</param>
    Default Public ReadOnly Property NoBotError(ByVal state As AjaxControlToolkit.NoBotState) As String
        Get
            ' Any state not listed here, including a state that is not a failure, falls through to
            ' the unknown reason.
            Dim reason As String = ""
            Select Case state
                Case AjaxControlToolkit.NoBotState.InvalidBadResponse
                    reason = "Bad response"
                Case AjaxControlToolkit.NoBotState.InvalidResponseTooSoon
                    reason = "Response too soon"
                Case AjaxControlToolkit.NoBotState.InvalidAddressTooActive
                    reason = "Too active to be human"
                Case AjaxControlToolkit.NoBotState.InvalidBadSession
                    reason = "Bad session"
                Case Else
                    reason = "Unkown"
            End Select
            ' Being the Default property, this is read by indexing an ErrorHandler instance with a
            ' NoBotState.
            Return "Error! Your post was blocked as spam. Reason: " + reason
        End Get
    End Property


    ''' <summary>
    ''' The error message that can be sent to the user when email is not valid.
    ''' </summary>
    ''' <param name="Address">Error address</param>
    Public ReadOnly Property MailInvalid(ByVal Address As String) As String
        Get
            Return "Error! E-mail address (" + Address + ") is not valid."
        End Get
    End Property
    ''' <summary>
    ''' The error message that can be sent to the user when an error occurs during mail send
    ''' </summary>
    Public ReadOnly Property MailSendError() As String
        Get
            Return "Error! An error occurred while trying to send the email message."
        End Get
    End Property
    ''' <summary>
    ''' The error message that can be sent to the user when field data is missing.
    ''' </summary>
    Public ReadOnly Property FieldDataMissing() As String
        Get
            Return "Error! Fielddata is missing."
        End Get
    End Property
    ''' <summary>
    ''' The error message that can be sent to the user when an uncontrolled error occurs. 
    ''' </summary>
    Public ReadOnly Property ErrorOccurred() As String
        Get
            Return "Error! An unidenitfied error occurred."
        End Get
    End Property
    Public ReadOnly Property MailAddressMissing() As String
        Get
            Return "Error! Mail address is missing."
        End Get
    End Property
    Public ReadOnly Property ReportError() As String
        Get
            Return "Error! Could not display the report."
        End Get
    End Property


    ''' <summary>
    ''' Log error to a logfile
    ''' </summary>
    ''' <param name="ex">The exeption to be logged</param>
    ''' <param name="AddOnText">Possible adon code that can be added to description</param>
    Public Sub ErrorLog(ByVal ex As Exception, Optional ByVal AddOnText As String = "")
        ' Every failure while building or writing the entry is caught and dropped, so ErrorLog
        ' never throws to its caller.
        Try
            ' App-relative folder, resolved to a physical path by MapPath below.
            Dim FilePath As String = "~/" + BaseFolderName + "/" + Functions3DG.Files.ErrorLog
            ' The timestamp and the file name below are both formatted with the current culture.
            Dim strError As String = Date.Now + vbNewLine
            strError += Current.Request.Path + vbNewLine
            If AddOnText.Length > 0 Then
                strError += AddOnText + vbNewLine
            End If
            ' The labels are Swedish: message, type, source and stack trace.
            strError += "Felmeddelande: " + ex.Message + vbNewLine
            strError += "Typ: " + ex.GetType.ToString + vbNewLine
            strError += "Källa: " + ex.Source + vbNewLine
            strError += "Spårning: " + ex.StackTrace + vbNewLine
            ' The separator line marks where one entry ends in the day's file.
            strError &= "####################################" & vbNewLine
            ' One file per day, for example "error_" plus the short date (any "/" written as "-")
            ' plus ".txt", so entries from the same day are added to the same file.
            Dim ErrFilePath As String = Current.Server.MapPath(FilePath + "/error_" + Date.Now.ToShortDateString.Replace("/", "-") + ".txt")
            ' A new file is created on the first error of the day, and later errors are appended
            ' to it.
            If Not IO.File.Exists(ErrFilePath) Then
                Dim oWrite As IO.StreamWriter
                Dim oStream As New IO.FileStream(ErrFilePath, IO.FileMode.Create, IO.FileAccess.Write)
                oWrite = New IO.StreamWriter(oStream)
                oWrite.BaseStream.Seek(0, IO.SeekOrigin.End)
                oWrite.WriteLine(strError)
                oWrite.Close()
            Else
                Dim oWrite As IO.StreamWriter
                Dim oStream As New IO.FileStream(ErrFilePath, IO.FileMode.Append, IO.FileAccess.Write)
                oWrite = New IO.StreamWriter(oStream)
                oWrite.BaseStream.Seek(0, IO.SeekOrigin.End)
                oWrite.WriteLine(strError)
                oWrite.Close()
            End If
        Catch ex1 As Exception
        End Try
    End Sub

End Class
End Namespace
