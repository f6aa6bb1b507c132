''' <summary>Membernavigation01.ascx: the logged-in box, links to the member pages that are set and a logout.</summary>
Public Class MemberNavigation
    Inherits UserControl

    ''' <summary>
    ''' Each Url property feeds the link of the same name in Nav_PreRender.
    ''' </summary>
    Public Property LanguageId As Integer
    Public Property UrlSettings As String = ""
    Public Property UrlBooking As String = ""
    Public Property UrlOrder As String = ""
    Public Property UrlWishlist As String = ""
    Public Property UrlBonus As String = ""
    Protected Settings, Booking, Order, Wishlist, Bonus As HyperLink

    Protected Sub DoLogOut(sender As Object, e As EventArgs)
        Call New QuasaDex.Handlers.LoginHandler().LogOut()
    End Sub

    Private Sub Nav_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Links and Urls pair by index, so both arrays must keep the same order. An empty URL
        ' hides its link; for example, an empty UrlOrder hides Order.
        Dim Links = {Settings, Booking, Order, Wishlist, Bonus}, Urls = {UrlSettings, UrlBooking, UrlOrder, UrlWishlist, UrlBonus}
        For i = 0 To Links.Length - 1
            Links(i).NavigateUrl = Urls(i) : Links(i).Visible = Urls(i).Length > 0
        Next
    End Sub
End Class
