''' <summary>Forum01.ascx: the forum member's avatar, uploaded through Forum.Member.AddAvatar.</summary>
Public Class ForumSettings
    Inherits UserControl

    Public Property LanguageId As Integer
    Public Property IsMobile As Boolean
    Public Property Member As QuasaDex.DataTypes.SiteFunctions.Forum.Member
    Protected Avatar As Image, AvatarFile As FileUpload, Message As Label

    Protected Sub DoUpload(sender As Object, e As EventArgs)
        ' Without a file, only the message is set and nothing is saved.
        If Not AvatarFile.HasFile Then Message.Text = "Choose an image first." : Return
        ' The upload is decoded as an image first, so a non-image file throws here and the success
        ' message is never set.
        Member.AddAvatar(Drawing.Image.FromStream(AvatarFile.PostedFile.InputStream))
        Message.Text = "Your avatar has been saved."
    End Sub

    Private Sub Forum_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Every ~ is removed from the folder path, so ~/a/ becomes /a/ ahead of the file name. The
        ' image is hidden while Avatar is empty.
        Avatar.ImageUrl = New QuasaDex.Functions.Files().Folder_ForumAvatar.Replace("~", "") & Member.Avatar
        Avatar.Visible = Member.Avatar.Length > 0
    End Sub
End Class
