' Base class that gives request and error models one shared JSON serialization.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models

Public MustInherit Class Model

    ''' <summary>
    ''' Writes indented JSON that skips Nothing and default values such as 0 and False, and writes
    ''' dates in the quoted pattern, so a time of 14:05:09.5 appears as 14:05:09.500 followed by a
    ''' literal Z.
    ''' </summary>
    Public Overridable Function ConvertToJson() As String
        Return JsonConvert.SerializeObject(Me, Formatting.Indented, New JsonSerializerSettings() With {
                .NullValueHandling = NullValueHandling.Ignore,
                .DefaultValueHandling = DefaultValueHandling.Ignore,
                .Converters = New List(Of JsonConverter) From {
                    New Converters.IsoDateTimeConverter() With {.DateTimeFormat = "yyyy'-'MM'-'dd'T'HH':'mm':'ss.fff'Z'"}
                }
            })
    End Function

End Class

End Namespace
