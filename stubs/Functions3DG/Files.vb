' Stands in for the maker's library Functions3DG (not available here); written from the project's callers in src/.
Namespace Functions3DG
    ''' <summary>Names of the site's content folders: ~/files/ and the folders below it.</summary>
    Public NotInheritable Class Files
        Private Sub New()
        End Sub

        Public Const BaseFolderName As String = "files"
        Public Const CSS As String = "css"
        Public Const WebshopFolderName As String = "webshop"
        Public Const WebshopProductFolderName As String = "products"
        Public Const WebshopInvoiceFolder As String = "invoices"
        Public Const TempFolderName As String = "temp"
        Public Const ForumAvatarFolderName As String = "avatars"
        Public Const MailFiles As String = "mailfiles"
        Public Const BookingFolderName As String = "booking"
        Public Const ErrorLog As String = "errorlog"
        Public Const Special As String = "special"
        Public Const ShopStatus As String = "shopstatus"
    End Class
End Namespace
