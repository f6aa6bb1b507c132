' Stands in for the maker's library Functions3DG (not available here); written from the project's callers in src/.
Imports System.Web

Namespace Functions3DG
    Public NotInheritable Class URL
        Private Sub New()
        End Sub

        ''' <summary>The host of the current request, e.g. "https://www.example.se" (no trailing slash).
        ''' IncludeScheme adds "scheme://"; IncludePort adds ":port" when it is not the scheme's default.</summary>
        Public Shared Function GetFullHost(Optional ByVal IncludeScheme As Boolean = True, Optional ByVal IncludePort As Boolean = True) As String
            Dim u As Uri = HttpContext.Current.Request.Url
            Return If(IncludeScheme, u.Scheme & "://", "") & u.Host & If(IncludePort AndAlso Not u.IsDefaultPort, ":" & u.Port, "")
        End Function

        ''' <summary>The URL the browser asked for (before any rewrite): the root-relative path,
        ''' with "?query" when IncludeQuery, prefixed with GetFullHost(True, True) when IncludeHost.</summary>
        Public Shared Function GetFullRawURL(Optional ByVal IncludeQuery As Boolean = False, Optional ByVal IncludeHost As Boolean = False) As String
            Dim raw As String = HttpContext.Current.Request.RawUrl
            If Not IncludeQuery AndAlso raw.IndexOf("?"c) >= 0 Then raw = raw.Substring(0, raw.IndexOf("?"c))
            Return If(IncludeHost, GetFullHost(True, True), "") & raw
        End Function

        ''' <summary>A URL-safe slug, mapped the same way as Conversion.UrlCharFix.</summary>
        Public Shared Function UrlFix(ByVal Text As String) As String
            Return Conversion.UrlCharFix(Text)
        End Function
    End Class
End Namespace
