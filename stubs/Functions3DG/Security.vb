' Stands in for the maker's library Functions3DG (not available here); written from the project's callers in src/.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Functions3DG
    Public NotInheritable Class Security
        Private Sub New()
        End Sub

        ''' <summary>Removes markup that could run in a browser. Plain text comes back unchanged (no entity encoding).
        ''' KeepLineBreaks turns CR/LF into &lt;br /&gt;; AllowHTML keeps tags but drops scripts, event handlers and javascript: links;
        ''' without it every tag goes but a bare &lt;br /&gt; or &lt;hr /&gt;.</summary>
        Public Shared Function SafeHTML(ByVal Text As String, Optional ByVal KeepLineBreaks As Boolean = False, Optional ByVal AllowHTML As Boolean = False) As String
            If String.IsNullOrEmpty(Text) Then Return ""
            Dim s As String = Regex.Replace(Text, "<(script|style|iframe|object|embed)\b.*?</\1\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If AllowHTML Then
                s = Regex.Replace(s, "</?(script|style|iframe|object|embed|link|meta|base|form)\b[^>]*>", "", RegexOptions.IgnoreCase)
                s = Regex.Replace(s, "\son\w+\s*=\s*(""[^""]*""|'[^']*'|[^\s>]+)", "", RegexOptions.IgnoreCase)
                s = Regex.Replace(s, "(href|src)\s*=\s*([""']?)\s*javascript:", "$1=$2#", RegexOptions.IgnoreCase)
            Else
                s = Regex.Replace(s, "<(?!(br|hr)\s*/?>)[a-zA-Z/!?][^>]*>?", "", RegexOptions.IgnoreCase)
            End If
            If KeepLineBreaks Then s = s.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, "<br />")
            Return s
        End Function

        ''' <summary>Strips tags to plain text. KeepLineBreaks turns &lt;br&gt; and block ends into CR/LF;
        ''' DecodeEntities also turns HTML entities into characters.</summary>
        Public Shared Function RemoveHTML(ByVal Text As String, Optional ByVal KeepLineBreaks As Boolean = False, Optional ByVal DecodeEntities As Boolean = False) As String
            If String.IsNullOrEmpty(Text) Then Return ""
            Dim s As String = Regex.Replace(Text, "<(script|style)\b.*?</\1\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If KeepLineBreaks Then s = Regex.Replace(s, "<br\s*/?>|</(p|div|li|h[1-6]|tr)\s*>", vbCrLf, RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "<[a-zA-Z/!?][^>]*>?", "")
            If DecodeEntities Then s = Web.HttpUtility.HtmlDecode(s)
            Return s
        End Function

        ''' <summary>Cleans a short technical value (ids, GUIDs, addresses, codes) before it is stored: drops quotes and angle brackets.</summary>
        Public Shared Function DataSafePage(ByVal Text As String) As String
            If String.IsNullOrEmpty(Text) Then Return ""
            Return Regex.Replace(Text, "[""'`<>]", "")
        End Function

        ''' <summary>Deterministic AES-256 encryption (the IV is derived from the key), Base64 output.
        ''' The key is the appSettings value "Security.EncryptionKey".</summary>
        Public Shared Function Encrypt(ByVal Text As String) As String
            If String.IsNullOrEmpty(Text) Then Return ""
            Using a As Aes = CreateAes(), t As ICryptoTransform = a.CreateEncryptor()
                Dim b As Byte() = Encoding.UTF8.GetBytes(Text)
                Return Convert.ToBase64String(t.TransformFinalBlock(b, 0, b.Length))
            End Using
        End Function

        Public Shared Function Decrypt(ByVal Text As String) As String
            If String.IsNullOrEmpty(Text) Then Return ""
            Using a As Aes = CreateAes(), t As ICryptoTransform = a.CreateDecryptor()
                Dim b As Byte() = Convert.FromBase64String(Text)
                Return Encoding.UTF8.GetString(t.TransformFinalBlock(b, 0, b.Length))
            End Using
        End Function

        Private Shared Function CreateAes() As Aes
            Dim setting As String = System.Configuration.ConfigurationManager.AppSettings("Security.EncryptionKey")
            If String.IsNullOrEmpty(setting) Then Throw New System.Configuration.ConfigurationErrorsException("appSettings key 'Security.EncryptionKey' is not set.")
            Dim a As Aes = Aes.Create()
            Using sha As SHA256 = SHA256.Create()
                a.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(setting))
                Dim iv(15) As Byte
                Array.Copy(sha.ComputeHash(a.Key), iv, 16)
                a.IV = iv
            End Using
            a.Mode = CipherMode.CBC
            a.Padding = PaddingMode.PKCS7
            Return a
        End Function
    End Class
End Namespace
