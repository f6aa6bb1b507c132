Namespace Handlers.Webshop.Payment
Module AmountExtensions
    <System.Runtime.CompilerServices.Extension>
    Public Function ToKlarnaZeroDecimalFormat(InputValue As Double) As Integer
        'Converts from value in svenska kronor like 123,45kr to the klarna format with last two digits as decimals like: 12345 
        Return CType(InputValue * 100, Integer)
    End Function
    <System.Runtime.CompilerServices.Extension>
    Public Function ToKlarnaZeroDecimalFormat(InputValue As Integer) As Integer
        'Converts from value in svenska kronor like 123kr to the klarna format with last two digits as decimals like: 12300
        Return InputValue * 100
    End Function
End Module
End Namespace
