' Renders an Instagram feed in one of two ways. With a Username, it emits an empty div plus a
' script that calls the instagram3dg plugin with options built from the properties. Without one,
' it emits a LightWidget iframe from lw_src and lw_id. Either branch sets the matching library
' flag on the GlobalData object set by the caller. The nested Feeds class serves each username's
' JSON from a file cache in the site temp folder, downloading it again when it is older than
' twelve hours, with reads and refreshes serialized by one shared lock.
#Region " Imports "

Imports System.Net
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

#End Region ' Imports

Namespace Handlers.SiteFunctions.Controls
    Public Class Instagram

#Region " Declarations "

        ''' <summary>
        ''' Only the write-only GlobalData property sets this. It must be set before SiteControl is
        ''' read, because both branches dereference it.
        ''' </summary>
        Private _GlobalData As QuasaDex.DataTypes.GlobalData = Nothing

#End Region ' Declarations

#Region " Properties "

        Public WriteOnly Property GlobalData As QuasaDex.DataTypes.GlobalData
            Set(value As QuasaDex.DataTypes.GlobalData)
                _GlobalData = value
            End Set
        End Property

        Public Property LanguageId As Integer
        Public Property IsMobile As Boolean = False

        Protected Friend Property lw_src As String = ""
        Protected Friend Property lw_id As String = ""
        Protected Friend Property Username As String = ""
        Protected Friend Property MediaCount As Integer = 12
        ''' <summary>
        ''' A width in pixels; only 150, 240, 320, 480 and 640 are passed on to the plugin, and any
        ''' other value leaves the option out.
        ''' </summary>
        Protected Friend Property Resolution As Integer = 0
        Protected Friend Property showCaption As Boolean = False
        Protected Friend Property showComments As Boolean = False
        Protected Friend Property showLikes As Boolean = False

#End Region ' Properties


#Region " Readonly Properties "

        Protected Friend ReadOnly Property SiteControl As Control
            Get
                Dim tPos As Integer = 0
                Try
                    tPos = 10
                    ' A username alone is enough; otherwise both the widget source and the widget
                    ' id are required.
                    If Me.Username.Length = 0 Then
                        If Me.lw_src.Length = 0 OrElse Me.lw_id.Length = 0 Then
                            Throw New Exception("Username or source and ID must be set!")
                        End If
                    End If

                    If Me.Username.Length > 0 Then
                        tPos = 100
                        _GlobalData.jQuery = True
                        _GlobalData.instagram_zenvelio = True

                        tPos = 110
                        Dim tResolution As Integer = -1
                        ' Maps the pixel width to the plugin's index. For example, 320 gives 2 and
                        ' emits ", resolution: 2", while 300 stays -1 and the option is left out.
                        Select Case Me.Resolution
                            Case 150
                                tResolution = 0
                            Case 240
                                tResolution = 1
                            Case 320
                                tResolution = 2
                            Case 480
                                tResolution = 3
                            Case 640
                                tResolution = 4
                        End Select

                        tPos = 120
                        Dim tOptions As String = $"username: '{Me.Username}', mediacount: {MediaCount}{If(tResolution > -1, ", resolution: " & tResolution.ToString, "")}, caption: {showCaption.ToString.ToLower}, comments_count: {showComments.ToString.ToLower}, likes_count: {showLikes.ToString.ToLower}"

                        tPos = 150

                        Return New Literal With {.Text = "<div id=""instagram""></div>" &
                                                    "<script>" &
                                                        "$(document).ready(function(){" &
                                                            "$('#instagram').instagram3dg({" & tOptions & "});" &
                                                        "});" &
                                                    "</script>"}
                    Else
                        tPos = 1000

                        _GlobalData.lightwidget = True

                        ' The same lw_id value fills both the id and the name attribute.
                        Return New Literal With {.Text = String.Format("<iframe src=""{0}"" id=""{1}"" name=""{1}""  scrolling=""no"" allowtransparency=""true"" class=""lightwidget-widget"" style=""width: 100%; border: 0; overflow: hidden;""></iframe>", Me.lw_src, Me.lw_id)}
                    End If
                Catch ex As Exception
                    Throw New Exception($"Unable to create Instagramcontrol (Handlers.SiteFunctions.Controls.Instagram.SiteControl) [{tPos}] {ex.Message}", ex)
                End Try
            End Get
        End Property

#End Region ' Readonly Properties


        Protected Friend Class Feeds
            ''' <summary>
            ''' Shared across all requests, so one request's download cannot interleave with another
            ''' request's read of the same cache file.
            ''' </summary>
            Private Shared ReadOnly _FileLock As New Object

            Protected Friend Sub InstagramData(ByRef context As HttpContext)
                ' The cache key is the trimmed, lowercased username query value, so differently
                ' cased requests share one file.
                Dim tFilename As String = $"instagram.{context.Request.QueryString("username").Trim.ToLower}.json"
                ' The folder is normalized to end in exactly one separator, which the prefix test
                ' below depends on.
                Dim tFolder As String = Path.GetFullPath(context.Server.MapPath($"~/{Functions3DG.Files.BaseFolderName}/{Functions3DG.Files.TempFolderName}/")).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                Dim tFile As String = Path.GetFullPath(Path.Combine(tFolder, tFilename))
                ' Accepts only a file directly inside the temp folder. For example, username a/b
                ' gives instagram.a/b.json, which has a separator after the folder prefix and is
                ' rejected.
                Dim tInFolder As Boolean = tFile.StartsWith(tFolder, StringComparison.OrdinalIgnoreCase) AndAlso tFile.IndexOf(Path.DirectorySeparatorChar, tFolder.Length) < 0

                SyncLock _FileLock
                ' Refreshes when the file is missing or was last written over 12 hours ago.
                ' Download errors are swallowed, so after the delete a failed download leaves no
                ' file, and the read below reports an error instead.
                If tInFolder AndAlso (Not File.Exists(tFile) OrElse New FileInfo(tFile).LastWriteTime < Date.Now.AddHours(-12)) Then
                    Try
                        If File.Exists(tFile) Then File.Delete(tFile)

                        Using wc As New WebClient
                            ' The request URL is the Instagram.BaseUrl app setting, then the
                            ' URL-encoded trimmed username, then "/?__a=1".
                            wc.DownloadFile(Global.System.Configuration.ConfigurationManager.AppSettings("Instagram.BaseUrl") & context.Server.UrlEncode(context.Request.QueryString("username").Trim.ToString) & "/?__a=1", tFile)
                        End Using
                    Catch ex As Exception

                    End Try
                End If
                End SyncLock

                ' Headers stop clients and proxies from caching the reply; freshness comes from
                ' the file cache alone.
                context.Response.Clear()
                context.Response.AddHeader("Cache-Control", "no-cache")
                context.Response.Expires = 0
                context.Response.Cache.SetNoStore()
                context.Response.AddHeader("Pragma", "no-cache")
                context.Response.ContentType = "application/json"

                ' A rejected path gets an error body, and the cache is never touched.
                If Not tInFolder Then
                    context.Response.Write("{Error: 'Invalid username'}")
                    Return
                End If

                Try
                    ' The same lock as the refresh, so a file still being downloaded is not read
                    ' halfway.
                    SyncLock _FileLock
                        context.Response.Write(File.ReadAllText(tFile))
                    End SyncLock
                Catch ex As Exception
                    context.Response.Write("{Error: 'Unable to read file: " & ex.Message & "'}")
                End Try
            End Sub
        End Class
    End Class
End Namespace
