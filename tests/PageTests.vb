Imports Xunit

''' <summary>Jobs 1, 2, 9, 10 and 17: friendly URLs, the site root, a CMS page with its menu and tags.</summary>
Public Class PageTests
    ''' <summary>Adds a visible page with an English text; returns its friendly URL.</summary>
    Friend Shared Function AddPage(Name As String, Description As String, Optional Title As String = "",
                                   Optional MetaKeywords As String = "") As String
        Dim id = Sql(SiteDb, "INSERT INTO tbl_Sites (ParentId, NodeLevel, NodePosition, TypeID, Active) VALUES (0, 1, 50, 1, true) RETURNING id")
        Sql(SiteDb, "INSERT INTO tbl_Sites_Text (Site, Language, Name, Description, Title, MetaKeywords) VALUES (@p0, 6, @p1, @p2, @p3, @p4)",
            id, Name, Description, Title, MetaKeywords)
        Changed("DataTypes.Page", "DataTypes.PageTexts")
        Return "/en/" & Name.ToLower & ".htm"
    End Function

    <Fact>
    Public Sub CmsPage_ShowsTitleMetaMenuAndExpandedTags()
        Dim name = Unique("page")
        Dim url = AddPage(name, "<p>Body of " & name & " in |date;exp=yyyy|</p>", "Title " & name, "kw-" & name)
        Dim r = Request(url)
        Assert.Equal(200, r.Status)
        Assert.Contains("<title>" & vbCrLf & vbTab & "Title " & name, r.Body.Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf))
        Assert.Contains("kw-" & name, r.Body)
        Assert.Contains("Body of " & name & " in " & Date.Now.Year, r.Body)
        Assert.Contains("href=""" & url & """", r.Body)
    End Sub

    <Fact>
    Public Sub SiteRoot_RedirectsToFirstPage()
        Dim r = Request("/")
        Assert.Equal(301, r.Status)
        Assert.EndsWith("/en/home.htm", r.Location)
    End Sub

    <Fact>
    Public Sub UnknownUrl_IsNotFound()
        Assert.Equal(404, Request("/en/" & Unique("none") & ".htm").Status)
    End Sub
End Class
