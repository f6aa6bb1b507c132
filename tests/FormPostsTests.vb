Imports System.Collections.Specialized
Imports QuasaDex.Functions
Imports Xunit

Public Class FormPostsTests
    <Fact>
    Public Sub PostToList_JoinsRepeatedKeyOnce()
        ' The repeated choice key checks that PostToList keeps one entry per key, in first-seen
        ' order, with the values comma-joined: a then b gives a,b.
        Dim form As New NameValueCollection From {{"name", "Anna"}, {"choice", "a"}, {"choice", "b"}}
        Dim list = New FormPosts().PostToList(form)
        Assert.Equal(2, list.Count)
        Assert.Equal("name", list(0).Key)
        Assert.Equal("a,b", list(1).Value)
    End Sub
End Class
