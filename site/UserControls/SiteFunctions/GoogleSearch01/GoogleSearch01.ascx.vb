''' <summary>Search box that opens Google limited to this site's host (site:DomainSearch).</summary>
Public Class GoogleSearch01
    Inherits UserControl
    Public Property LanguageId As Integer
    Public Property ButtonShow As Boolean
    Public Property WatermarkShow As Boolean
    Public Property WatermarkText As String
    Public Property DomainSearch As String
End Class
