Imports System.Net
Imports QuasaDex.Handlers.Webshop.Payment.NetsEasyAPI.Models

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Transport
    ''' <summary>
    ''' Fluent checks on a reply. A failed check throws ApiException with the provider's error
    ''' message when the body holds one.
    ''' </summary>
    Public Class ResponseValidator
        Public Sub New(response As ConnectorResponse)
            Me.Response = response
        End Sub

        Public ReadOnly Property Response As ConnectorResponse

        ''' <summary>
        ''' It returns Me, so checks chain, for example
        ''' .Status(HttpStatusCode.OK).ContentType("application/json"). The first check that fails
        ''' throws, and the later ones do not run.
        ''' </summary>
        Public Function Status(expected As HttpStatusCode) As ResponseValidator
            If Response.Status <> expected Then Fail(String.Format("Unexpected HTTP status {0}, expected {1}", CInt(Response.Status), CInt(expected)))
            Return Me
        End Function

        Public Function ContentType(expected As String) As ResponseValidator
            ' The check is a case-insensitive prefix match. "application/json; charset=utf-8"
            ' passes an expected "application/json", while a reply with no content type always
            ' fails.
            If Response.ContentType Is Nothing OrElse Not Response.ContentType.StartsWith(expected, StringComparison.OrdinalIgnoreCase) Then Fail(String.Format("Unexpected content type '{0}', expected {1}", Response.ContentType, expected))
            Return Me
        End Function

        ''' <summary>
        ''' Fail always throws. The body is parsed as ErrorMessage only to enrich the exception.
        ''' </summary>
        Private Sub Fail(message As String)
            Dim errorMessage As ErrorMessage = Nothing
            Try
                ' A body that is not valid ErrorMessage JSON is ignored and leaves errorMessage as
                ' Nothing. That way a parse error never replaces the status or content-type
                ' message.
                errorMessage = Response.Data(Of ErrorMessage)()
            Catch
            End Try
            Throw New ApiException(message, Response.Status, errorMessage, Nothing)
        End Sub
    End Class
End Namespace
