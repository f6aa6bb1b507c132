Imports ActivityComment = QuasaDex.DataTypes.SiteFunctions.Activity.Comment

''' <summary>An activity post's comments and the form adding one.</summary>
Public Class Comments01
    Inherits CommentForm
    Public Property LanguageId As Integer
    Public Property PostId As Integer
    Public Property Comments As List(Of ActivityComment)
    Protected Form As PlaceHolder

    ''' <summary>
    ''' The inherited fields are placed during Init, so they exist before posted values and the Send
    ''' click are processed.
    ''' </summary>
    Private Sub Me_Init(sender As Object, e As EventArgs) Handles Me.Init
        AddForm(Form)
    End Sub

    Protected Function CommentsHtml() As String
        Return String.Concat(Comments.Select(Function(c) CommentHtml(c.Name, c.Title, c.Comment, c.DateComment)))
    End Function

    ''' <summary>
    ''' Runs only after the base class has found name and text non-blank. The comment is saved
    ''' active under PostId, and the base then reloads the page.
    ''' </summary>
    Protected Overrides Sub SaveComment()
        Call New ActivityComment With {.PostId = PostId, .Name = CommentName.Text, .Mail = CommentMail.Text,
            .Title = CommentTitle.Text, .Comment = CommentText.Text, .Active = True}.Save()
    End Sub
End Class
