' Base for API resources: a subclass supplies Path and calls Get, Patch or Post. All three go
' through Request, which serializes the model to JSON, has the connector build and send the
' request, and wraps the reply in a ResponseValidator for the caller's checks.
Imports QuasaDex.Handlers.Webshop.Payment.NetsEasyAPI.Models
Imports QuasaDex.Handlers.Webshop.Payment.NetsEasyAPI.Transport
Imports System
Imports System.IO
Imports System.Net

Namespace Handlers.Webshop.Payment.NetsEasyAPI
    Friend MustInherit Class Resource
        Implements IResource


        Public Sub New(connector As IConnector)
            Me.Connector = connector
        End Sub

        Public Property Location As Uri Implements IResource.Location
        Friend MustOverride ReadOnly Property Path As String

        Private m_Connector As IConnector

        Protected Property Connector As IConnector
            Get
                Return m_Connector
            End Get
            Private Set(value As IConnector)
                m_Connector = value
            End Set
        End Property

        Protected Function [Get](url As String) As ResponseValidator
            Return Me.Request(url, Nothing, HttpMethod.[Get])
        End Function

        Protected Function Patch(url As String, data As Model) As ResponseValidator
            Return Me.Request(url, data, HttpMethod.Patch)
        End Function

        Protected Function Post(url As String, data As Model) As ResponseValidator
            Return Me.Request(url, data, HttpMethod.Post)
        End Function

        Private Function Request(url As String, data As Model, httpMethod As HttpMethod) As ResponseValidator
            ' Get passes Nothing, so its request carries an empty string as content.
            Dim contentData = If(Not data Is Nothing, data.ConvertToJson(), String.Empty)
            Dim webRequest = Me.Connector.CreateRequest(url, httpMethod, contentData)

            ' The JSON content type is set only when a model is sent.
            If Not data Is Nothing Then
                ' We send content only if we have to because of varius things
                webRequest.ContentType = "application/json"
            End If

            Return New ResponseValidator(Me.Connector.[Send](webRequest, contentData))
        End Function
    End Class
End Namespace
