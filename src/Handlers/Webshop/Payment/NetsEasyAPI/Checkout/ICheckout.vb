' Marker interface for checkout resources that adds nothing to IResource.
Namespace Handlers.Webshop.Payment.NetsEasyAPI.Checkout


    Public Interface ICheckout
        Inherits IResource

    End Interface

End Namespace
