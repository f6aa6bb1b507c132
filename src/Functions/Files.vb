' Builds application-relative folder paths, each starting with "~/" and ending in "/", under one
' base folder for webshop images, invoices, temp files, forum avatars and mail files. The folder
' names come from the shared Files settings. ClearTemp maps the temp folder to a physical path and
' clears it: subfolders are removed with all their contents, and loose files only once they are
' older than a day. All errors during clearing are swallowed.
Imports QuasaDex.DataTypes
Imports QuasaDex.Provider
Imports Functions3DG
Imports System.Data.SqlClient
Imports System.Web
Imports System.IO

Namespace Functions
    Public Class Files

#Region " Local Values "
        ' #############################################################
        Private ReadOnly Property SystemFolder() As String
            Get
                ' Every folder property is built on this prefix, so changing the base folder name
                ' moves all of them together.
                Return "~/" & Functions3DG.Files.BaseFolderName & "/"
            End Get
        End Property
        Public ReadOnly Property Folder_Webshop_ProductImages() As String
            Get
                Return SystemFolder & Functions3DG.Files.WebshopFolderName & "/" & Functions3DG.Files.WebshopProductFolderName & "/"
            End Get
        End Property
        Public ReadOnly Property Folder_Webshop_Invoice() As String
            Get
                Return SystemFolder & Functions3DG.Files.WebshopFolderName & "/" & Functions3DG.Files.WebshopInvoiceFolder & "/"
            End Get
        End Property
        Public ReadOnly Property Folder_Webshop() As String
            Get
                Return SystemFolder & Functions3DG.Files.WebshopFolderName & "/"
            End Get
        End Property
        Public ReadOnly Property Folder_Temp(Optional ByVal LocalPath As Boolean = False) As String
            Get
                Return SystemFolder & Functions3DG.Files.TempFolderName & "/"
            End Get
        End Property
        ''' <summary>
        ''' Default property that returns the temp folder path, passing LocalPath on to Folder_Temp.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal LocalPath As Boolean) As String
            Get
                Return Folder_Temp(LocalPath)
            End Get
        End Property
        Public ReadOnly Property Folder_ForumAvatar() As String
            Get
                Return SystemFolder & Functions3DG.Files.ForumAvatarFolderName & "/"
            End Get
        End Property
        Public ReadOnly Property Folder_MailFiles() As String
            Get
                Return SystemFolder & Functions3DG.Files.MailFiles & "/"
            End Get
        End Property
        ' #############################################################
#End Region

#Region " Methods "
        ' #############################################################
        Public Sub ClearTemp()
            Try
                ' get all files and folder in webserver folder and delete
                Dim tFolder As String = HttpContext.Current.Server.MapPath(Folder_Temp)
                For Each sDir As String In Directory.GetDirectories(tFolder)
                    ' Subfolders are deleted recursively, without the age check that applies to
                    ' files.
                    DeleteIt(sDir, True)
                Next
                For Each sFile As String In Directory.GetFiles(tFolder)
                    DeleteIt(sFile, False)
                Next
            Catch ex As Exception
            End Try
        End Sub
        Private Sub DeleteIt(ByVal sPath As String, ByVal Dir As Boolean)
            Try
                If Dir Then
                    Directory.Delete(sPath, True)
                Else
                    Dim iFile As New FileInfo(sPath)
                    ' Both times must be more than a day old: a file created three days ago but
                    ' written two hours ago is kept. A failure on one entry is ignored, so the
                    ' rest are still tried.
                    If iFile.CreationTime < Date.Now.AddDays(-1) And iFile.LastWriteTime < Date.Now.AddDays(-1) Then
                        File.Delete(sPath)
                    End If
                    iFile = Nothing
                End If
            Catch ex As Exception
            End Try
        End Sub
        ' #############################################################
#End Region

    End Class
End Namespace
