' Stands in for the maker's library Functions3DG (not available here); written from the project's callers in src/.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Functions3DG
    Public NotInheritable Class Conversion
        Private Sub New()
        End Sub

        ''' <summary>One URL path segment: accents dropped (å/ä to a, ö to o), whitespace to "-", every other
        ''' character but letters a-z, digits, "-" and "_" removed, runs of "-" collapsed. Idempotent; keeps case.</summary>
        Public Shared Function UrlCharFix(ByVal Text As String) As String
            If String.IsNullOrEmpty(Text) Then Return ""
            Dim sb As New StringBuilder
            For Each c As Char In Text.Normalize(NormalizationForm.FormD)
                If (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse c = "-"c OrElse c = "_"c Then
                    sb.Append(c)
                ElseIf Char.IsWhiteSpace(c) Then
                    sb.Append("-"c)
                End If
            Next
            Return Regex.Replace(sb.ToString, "-{2,}", "-")
        End Function

        ''' <summary>A link for the browser: an app-relative "~/" becomes "/"; appends "." and the first of the comma-separated extensions unless the last segment already has one.</summary>
        Public Shared Function UrlLinkFix(ByVal Url As String, ByVal TopLevelExtensions As String) As String
            If String.IsNullOrEmpty(Url) Then Return ""
            If Url.StartsWith("~/") Then Url = Url.Substring(1)
            If Url.Substring(Url.LastIndexOf("/"c) + 1).Contains(".") OrElse String.IsNullOrEmpty(TopLevelExtensions) Then Return Url
            Return Url & "." & TopLevelExtensions.Split(","c)(0).Trim
        End Function

        Public Shared Function BooleanToInt(ByVal Value As Boolean) As Integer
            Return If(Value, 1, 0)
        End Function

        Public Shared Function IntToBoolean(ByVal Value As Integer) As Boolean
            Return Value <> 0
        End Function

        Public Shared Function BooleanReverse(ByVal Value As Boolean) As Boolean
            Return Not Value
        End Function

        ''' <summary>Zero-padded to Length digits: IntToString(5, 2) = "05".</summary>
        Public Shared Function IntToString(ByVal Value As Integer, ByVal Length As Integer) As String
            Return Value.ToString(CultureInfo.InvariantCulture).PadLeft(Length, "0"c)
        End Function

        ''' <summary>Cuts Text to MaxLength characters (at the last space when there is one) and marks the cut with "...".
        ''' MaxLength 0 or less means no limit.</summary>
        Public Shared Function ShortenText(ByVal Text As String, ByVal MaxLength As Integer) As String
            If Text Is Nothing Then Return ""
            If MaxLength <= 0 OrElse Text.Length <= MaxLength Then Return Text
            Dim s As String = Text.Substring(0, MaxLength)
            If s.LastIndexOf(" "c) > 0 Then s = s.Substring(0, s.LastIndexOf(" "c))
            Return s.TrimEnd & "..."
        End Function

        Public Shared Function RemoveLineBrakes(ByVal Text As String) As String
            If Text Is Nothing Then Return ""
            Return Text.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
        End Function

        ''' <summary>Drops the characters that XML 1.0 does not allow.</summary>
        Public Shared Function XmlRemoveIllegalCharacters(ByVal Text As String) As String
            If Text Is Nothing Then Return ""
            Dim sb As New StringBuilder(Text.Length)
            For i As Integer = 0 To Text.Length - 1
                If Xml.XmlConvert.IsXmlChar(Text(i)) Then
                    sb.Append(Text(i))
                ElseIf i + 1 < Text.Length AndAlso Xml.XmlConvert.IsXmlSurrogatePair(Text(i + 1), Text(i)) Then
                    sb.Append(Text(i)).Append(Text(i + 1))
                    i += 1
                End If
            Next
            Return sb.ToString
        End Function

        ''' <summary>A hex string ("0a1B...") to its bytes.</summary>
        Public Shared Function StringToByteArray(ByVal Text As String) As Byte()
            Dim b(Text.Length \ 2 - 1) As Byte
            For i As Integer = 0 To b.Length - 1
                b(i) = Convert.ToByte(Text.Substring(i * 2, 2), 16)
            Next
            Return b
        End Function
    End Class
End Namespace
