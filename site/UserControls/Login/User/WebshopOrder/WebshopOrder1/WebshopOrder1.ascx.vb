''' <summary>WebshopOrder1.ascx: the logged-in member's orders, each with a link to its order report.</summary>
Public Class MemberOrders
    Inherits UserControl

    Public Property LanguageId As Integer
    Protected Orders As Repeater

    Private Sub Orders_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim LoginGUID As String = New QuasaDex.Handlers.LoginHandler().GetUserGUID
        Orders.DataSource = New QuasaDex.DataTypes.Webshop.Order().OrderList.FindAll(Function(n) n.LoginGUID = LoginGUID)
        Orders.DataBind()
    End Sub
End Class
