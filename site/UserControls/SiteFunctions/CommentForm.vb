''' <summary>
''' Comment list and form of a post (news/blog and activity pages): the visitor's name, mail, title and comment
''' are handed to SaveComment, then the page is shown again with the new comment.
''' </summary>
Public MustInherit Class CommentForm
    Inherits UserControl
    Protected CommentName As New TextBox With {.ID = "CommentName"}, CommentMail As New TextBox With {.ID = "CommentMail"},
        CommentTitle As New TextBox With {.ID = "CommentTitle"}, CommentText As New TextBox With {.ID = "CommentText", .TextMode = TextBoxMode.MultiLine}
    Protected WithEvents CommentSend As New Button With {.ID = "CommentSend", .Text = "Send"}

    ''' <summary>Puts the form's fields into Holder.</summary>
    Protected Sub AddForm(Holder As Control)
        For Each c As Control In {CommentName, CommentMail, CommentTitle, CommentText, CommentSend}
            Holder.Controls.Add(c)
        Next
    End Sub

    Protected MustOverride Sub SaveComment()

    Private Sub CommentSend_Click(sender As Object, e As EventArgs) Handles CommentSend.Click
        If CommentName.Text.Trim = "" OrElse CommentText.Text.Trim = "" Then Return
        SaveComment()
        Response.Redirect(Request.RawUrl)
    End Sub

    ''' <summary>One shown comment.</summary>
    Protected Shared Function CommentHtml(Name As String, Title As String, Comment As String, Written As Date) As String
        Return String.Format("<div class=""comment""><div class=""comment-head""><b>{0}</b> {1:g}</div><div class=""comment-title"">{2}</div><div class=""comment-text"">{3}</div></div>",
                             HttpUtility.HtmlEncode(Name), Written, HttpUtility.HtmlEncode(Title), Comment)
    End Function
End Class
