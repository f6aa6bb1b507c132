' Multiplies a Double by 100 and converts it with CInt, so 12.5 becomes 1250.
Namespace Handlers.Webshop.Payment.NetsEasyAPI.Extensions
    Friend Module DoubleExtensions
        <System.Runtime.CompilerServices.Extension>
        Public Function ToNetsZeroDecimalFormat(InputValue As Double) As Integer
            Return CInt(InputValue * 100)
        End Function
    End Module
End Namespace
