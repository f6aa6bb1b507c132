Imports NewsBlogItem = QuasaDex.Handlers.SiteFunctions.Controls.NewsBlog

''' <summary>
''' News/blog page (NewsBlogNews01 and NewsBlogBlog01): the menu, then the selected post with its comments and comment
''' form, or (no post selected) every post of the list, each shown by NewsBlogPost01.
''' </summary>
Public Class NewsBlogPage
    Inherits CommentForm
    Public Property NewsBlogId As Integer
    Public Property ShowCategories As Boolean
    Public Property PostId As Integer
    Public Property PostList As List(Of NewsBlogItem)
    Public Property MenuControl As Control
    Protected Menu, Posts, CommentsArea, Form As PlaceHolder

    ''' <summary>
    ''' Searched anew on every access. It is Nothing when no post matches PostId (for example 0),
    ''' and that means list mode.
    ''' </summary>
    Private ReadOnly Property Selected As NewsBlogItem
        Get
            Return PostList.Find(Function(p) p.PostId = PostId)
        End Get
    End Property

    Private Sub Me_Init(sender As Object, e As EventArgs) Handles Me.Init
        If MenuControl IsNot Nothing Then Menu.Controls.Add(MenuControl)
        ' Shows the selected post alone, else every post, each in a NewsBlogPost01 loaded at run
        ' time. LoadControl returns a Control, so Post is set by reflection.
        For Each p In If(Selected Is Nothing, PostList, New List(Of NewsBlogItem) From {Selected})
            Dim c = LoadControl("~/UserControls/SiteFunctions/NewsBlogPost01/NewsBlogPost01.ascx")
            c.GetType.GetProperty("Post").SetValue(c, p, Nothing)
            Posts.Controls.Add(c)
        Next
        ' Comments show only for a selected post whose NewsBlogPost.Comments flag is on.
        CommentsArea.Visible = Selected IsNot Nothing AndAlso Selected.NewsBlogPost.Comments
        AddForm(Form)
    End Sub

    ''' <summary>
    ''' Expects a selected post, because Selected is Nothing in list mode.
    ''' </summary>
    Protected Function CommentsHtml() As String
        Return String.Concat(Selected.Comments.Select(Function(c) CommentHtml(c.Name, c.Title, c.Comment, c.DateComment)))
    End Function

    Protected Overrides Sub SaveComment()
        Call New QuasaDex.DataTypes.SiteFunctions.NewsBlog.NewsBlogComment With {.PostId = PostId, .Name = CommentName.Text, .Mail = CommentMail.Text,
            .Title = CommentTitle.Text, .Comment = CommentText.Text, .Active = True}.Save()
    End Sub
End Class
