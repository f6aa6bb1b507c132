' Declares the enumerations the product handler page class uses to choose VAT treatment, price
' control kind and image size.
Namespace Handlers.Webshop

    Partial Public Class ProductHandler
        Inherits System.Web.UI.Page

        Protected Friend Enum tVAT
            Standard    ' 0
            Include     ' 1
            Exclude     ' 2
        End Enum

        Private Enum TypePriceControlValues
            PriceInclVAT
            PriceExclVAT
            DiscountPriceInclVAT
            DiscountPriceExclVAT
        End Enum
        ''' <summary>
        ''' Members number from zero in declaration order, so inserting or reordering members shifts
        ''' every later numeric value.
        ''' </summary>
        Public Enum tImageType
            Tiny        ' 0
            Thumb       ' 1
            Base        ' 2
            Mobile      ' 3
            Full        ' 4
        End Enum

    End Class

End Namespace
