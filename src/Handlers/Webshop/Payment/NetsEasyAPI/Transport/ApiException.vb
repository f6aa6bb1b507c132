' WebException that also carries the HTTP status code and a parsed ErrorMessage; their setters are
' Friend, so only code in this assembly can fill them in.
Imports System
Imports System.Net
Imports System.Runtime.Serialization
Imports QuasaDex.Handlers.Webshop.Payment.NetsEasyAPI.Models

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Transport
    <Serializable()>
    Public Class ApiException
        Inherits WebException
        Public Sub New(message As String, statusCode As HttpStatusCode, errorMessage As ErrorMessage, innerException As Exception)
            MyBase.New(message, innerException)
            Me.StatusCode = statusCode
            Me.ErrorMessage = errorMessage
        End Sub

        ''' <summary>
        ''' Restores only the base WebException state; StatusCode and ErrorMessage are not read from
        ''' SerializationInfo, so they come back as their defaults.
        ''' </summary>
        Protected Sub New(serializationInfo As SerializationInfo, streamingContext As StreamingContext)
            MyBase.New(serializationInfo, streamingContext)
        End Sub

        Private m_StatusCode As HttpStatusCode
        Private m_ErrorMessage As ErrorMessage

        Public Property StatusCode As HttpStatusCode
            Get
                Return m_StatusCode
            End Get
            Friend Set(value As HttpStatusCode)
                m_StatusCode = value
            End Set
        End Property

        Public Property ErrorMessage As ErrorMessage
            Get
                Return m_ErrorMessage
            End Get
            Friend Set(value As ErrorMessage)
                m_ErrorMessage = value
            End Set
        End Property
    End Class
End Namespace
