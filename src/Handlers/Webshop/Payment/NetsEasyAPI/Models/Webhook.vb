Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models
    ''' <summary>
    ''' Represents a web hook object, which is used when creating a web hook against the web hooks API.
    ''' </summary>
    Public Class WebHook
        ''' <summary>
        ''' string of predefined events, more info on this can be found in the web hooks API
        ''' string (? - ?)
        ''' </summary>
        <JsonProperty("eventName")>
        Public Property EventName As String
        ''' <summary>
        ''' Url that the checkout party will post data to
        ''' string
        ''' </summary>
        <JsonProperty("url")>
        Public Property Url As String
        ''' <summary>
        ''' An optional authorization header which will be included in the checkout callbacks from the checkout party
        ''' string
        ''' </summary>
        <JsonProperty("authorization")>
        Public Property Authorization As String
        ''' <summary>
        ''' Optional list of header elements to be included in the checkout callbacks from the checkout party
        ''' object (key -> value)
        ''' </summary>
        <JsonProperty("headers")>
        Public Property Headers As Dictionary(Of String, String)
    End Class
End Namespace
