Namespace Handlers.Webshop.Payment.NetsEasyAPI.Transport
    ''' <summary>
    ''' Own enum: System.Net.Http.HttpMethod on .NET Framework has no Patch.
    ''' </summary>
    Public Enum HttpMethod
        [Get]
        Post
        Patch
    End Enum
End Namespace
