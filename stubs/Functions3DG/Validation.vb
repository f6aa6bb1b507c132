' Stands in for the maker's library Functions3DG (not available here); written from the project's callers in src/.
Imports System.Text.RegularExpressions

Namespace Functions3DG
    Public NotInheritable Class Validation
        Private Sub New()
        End Sub

        ''' <summary>Which Swedish numbers isValidPnoOrg accepts: personal number (Pno), one of a person aged 18 or more (Pno18),
        ''' organisation number (Org), or either of a personal and an organisation number.</summary>
        Public Enum tPnoOrgCheck As Integer
            Pno = 0
            Pno18 = 1
            PnoAndOrg = 2
            Pno18AndOrg = 3
            Org = 4
            PnoOrOrgNo = 5
        End Enum

        ''' <summary>Checks a Swedish personnummer/samordningsnummer ([CC]YYMMDD[-+]NNNC) or organisationsnummer
        ''' ([16]NNNNNN-NNNC, third digit 2 or more): length, date, Luhn check digit.</summary>
        Public Shared Function isValidPnoOrg(ByVal Number As String, ByVal CheckType As tPnoOrgCheck) As Boolean
            If Number Is Nothing Then Return False
            Dim d As String = Regex.Replace(Number, "[\s\-+]", "")
            If Not Regex.IsMatch(d, "^(\d{10}|\d{12})$") Then Return False
            Dim ten As String = d.Substring(d.Length - 10)
            If Not Luhn(ten) Then Return False
            Dim isOrg As Boolean = (d.Length = 10 OrElse d.StartsWith("16")) AndAlso ten(2) >= "2"c
            Dim birth As Date? = BirthDate(d, Number.Contains("+"))
            Dim isPno As Boolean = birth.HasValue
            Dim isPno18 As Boolean = isPno AndAlso birth.Value.AddYears(18) <= Date.Today
            Select Case CheckType
                Case tPnoOrgCheck.Pno : Return isPno
                Case tPnoOrgCheck.Pno18 : Return isPno18
                Case tPnoOrgCheck.Org : Return isOrg
                Case tPnoOrgCheck.Pno18AndOrg : Return isPno18 OrElse isOrg
                Case Else : Return isPno OrElse isOrg
            End Select
        End Function

        ''' <summary>The script function ValidMail(source, args) for a CustomValidator's ClientValidationFunction: valid when the
        ''' value is an e-mail address, or, unless Required, empty.</summary>
        Public Shared Function jsFuncValidMail(ByVal Required As Boolean) As String
            Return "function ValidMail(source, args) { var v = String(args.Value).trim(); args.IsValid = " &
                If(Required, "", "v.length == 0 || ") & "/^[^\s@]+@[^\s@]+\.[^\s@]+$/.test(v); }"
        End Function

        Private Shared Function Luhn(ByVal Digits As String) As Boolean
            Dim sum As Integer = 0
            For i As Integer = 0 To Digits.Length - 1
                Dim n As Integer = (AscW(Digits(i)) - 48) * If(i Mod 2 = 0, 2, 1)
                sum += If(n > 9, n - 9, n)
            Next
            Return sum Mod 10 = 0
        End Function

        ' The birth date of a personal number; a "+" marks a person of 100 or more. Day 61-91 is a samordningsnummer.
        Private Shared Function BirthDate(ByVal d As String, ByVal Plus As Boolean) As Date?
            Dim year As Integer
            Dim rest As String = d.Substring(d.Length - 10)
            If d.Length = 12 Then
                year = CInt(d.Substring(0, 4))
            Else
                year = (Date.Today.Year \ 100) * 100 + CInt(rest.Substring(0, 2))
                If year > Date.Today.Year Then year -= 100
                If Plus Then year -= 100
            End If
            Dim month As Integer = CInt(rest.Substring(2, 2)), day As Integer = CInt(rest.Substring(4, 2))
            If day > 60 Then day -= 60
            If year < 1800 OrElse month < 1 OrElse month > 12 OrElse day < 1 OrElse day > Date.DaysInMonth(year, month) Then Return Nothing
            Dim b As New Date(year, month, day)
            If b > Date.Today Then Return Nothing
            Return b
        End Function
    End Class
End Namespace
