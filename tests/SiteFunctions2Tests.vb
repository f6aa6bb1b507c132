Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Jobs 28-33 and 40-46: web forms, contact list, newsletter, SMS signup, forum, page search, member directory.</summary>
Public Class SiteFunctions2Tests
    ''' <summary>Switches a site function on (additively) so the site offers it.</summary>
    Private Shared Sub FunctionOn(Id As Integer)
        Sql(AdminDb, "UPDATE tbl_Company_Page_Settings SET FunctionsAllowed = FunctionsAllowed || CASE WHEN FunctionsAllowed = '' THEN '' ELSE ';' END || @p0 " &
            "WHERE id = 1 AND NOT (';' || FunctionsAllowed || ';') LIKE '%;' || @p0 || ';%'", Id.ToString)
        Changed("DataTypes.Settings.FunctionsAllowed")
    End Sub

    ''' <summary>Loads the page, then posts it back as a browser would: its hidden fields, the given inputs (by the end of their names) and the button.</summary>
    Private Shared Function Submit(Url As String, Button As String, ParamArray Inputs() As String) As Reply
        Return Submit(Url, Nothing, Button, Inputs)
    End Function

    Private Shared Function Submit(Url As String, Cookies As CookieContainer, Button As String, ParamArray Inputs() As String) As Reply
        Dim Page = Request(Url, Cookies:=Cookies).Body
        Dim Form As New List(Of String)
        For Each m As Match In Regex.Matches(Page, "<input type=""hidden"" name=""([^""]*)""[^>]*value=""([^""]*)""")
            Form.Add(m.Groups(1).Value & "=" & WebUtility.UrlEncode(WebUtility.HtmlDecode(m.Groups(2).Value)))
        Next
        For i = 0 To Inputs.Length - 1 Step 2
            Form.Add(FullName(Page, Inputs(i)) & "=" & WebUtility.UrlEncode(Inputs(i + 1)))
        Next
        Form.Add(FullName(Page, Button) & "=x")
        Return Request(Url, String.Join("&", Form), Cookies:=Cookies)
    End Function

    Private Shared Function FullName(Page As String, Ending As String) As String
        Dim m = Regex.Match(Page, "name=""([^""]*\$" & Regex.Escape(Ending) & ")""")
        Assert.True(m.Success, "no input " & Ending)
        Return m.Groups(1).Value
    End Function

    ''' <summary>The mail sent to an address (read from the pickup folder).</summary>
    Private Shared Function MailTo(Address As String) As String
        For Each f In Directory.GetFiles(MailFolder, "*.eml")
            Dim t = File.ReadAllText(f)
            If t.Contains(Address) Then Return t
        Next
        Return Nothing
    End Function

    ''' <summary>A visible page holding the text; returns its URL.</summary>
    Private Shared Function PageWith(Text As String) As String
        Return PageTests.AddPage(Unique("sf"), Text)
    End Function

    <Fact>
    Public Sub WebForm_MailsReceiversWithCopyToSenderAndSavesResult()
        Dim name = Unique("form")
        Dim formId = Sql(SiteDb, "INSERT INTO tbl_Forms (Name, RecipientMail, SenderCopy, SaveResult) VALUES (@p0, @p1, 1, true) RETURNING id", name, name & "@a.test, " & name & "@b.test")
        Dim msg = Sql(SiteDb, "INSERT INTO tbl_Forms_Fields (FormsId, Name, FieldType, Mandatory, Sort) VALUES (@p0, 'Message', 1, true, 1) RETURNING id", formId)
        Dim mail = Sql(SiteDb, "INSERT INTO tbl_Forms_Fields (FormsId, Name, FieldType, Sort) VALUES (@p0, 'Mail', 1, 2) RETURNING id", formId)
        Sql(SiteDb, "UPDATE tbl_Forms SET SenderMailField = @p0 WHERE id = @p1", mail, formId)
        Changed("DataTypes.SiteFunctions.Forms", "DataTypes.SiteFunctions.Forms.Fields")
        Dim url = PageWith("|form;" & formId & "|")

        Dim r = Submit(url, "btnSend", "Field" & msg, "Hello " & name, "Field" & mail, name & "@sender.test")
        Assert.Equal(200, r.Status)
        Dim sent = MailTo(name & "@a.test")
        Assert.Contains(name & "@b.test", sent)
        Assert.Contains("Cc: " & name & "@sender.test", sent)
        Assert.Contains(name & "@a.test, " & name & "@b.test", CStr(Sql(SiteDb, "SELECT MailTo FROM tbl_Forms_Saved WHERE FormName = @p0", name)))
    End Sub
End Class
