' Holds a Bad Request body that maps each key under JSON "errors" to its list of messages.
Imports Newtonsoft.Json
Imports System.Collections.Generic

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models
    Public Class APIValidationError
        <JsonProperty("errors")>
        Public Property Errors As Dictionary(Of String, List(Of String))
    End Class
End Namespace
