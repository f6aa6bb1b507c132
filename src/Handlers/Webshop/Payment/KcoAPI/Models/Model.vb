Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.KcoAPI.Models
    ''' <summary>
    ''' Base of the models. Names are the API's snake_case; unset (Nothing) members are left out,
    ''' also when a model is serialized directly with JsonConvert.
    ''' </summary>
    <JsonObject(ItemNullValueHandling:=NullValueHandling.Ignore)>
    Public MustInherit Class Model
        Public Overridable Function ConvertToJson() As String
            Return JsonConvert.SerializeObject(Me)
        End Function
    End Class
End Namespace
