Namespace Handlers.Webshop.Payment.NetsEasyAPI
    ''' <summary>
    ''' An API resource; Location is its address, Nothing when it has none.
    ''' </summary>
    Public Interface IResource
        Property Location As Uri
    End Interface
End Namespace
