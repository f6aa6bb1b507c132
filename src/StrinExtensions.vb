''' <summary>
''' Extension telling whether a string is Nothing, empty or only whitespace.
''' </summary>
Module StrinExtensions
    <System.Runtime.CompilerServices.Extension>
    Public Function IsNullOrWhiteSpace(value As String) As Boolean
        Return value Is Nothing OrElse String.IsNullOrEmpty(value.Trim())
    End Function
End Module
