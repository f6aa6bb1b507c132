''' <summary>
''' The site's one page: MainHandler picks the layout and builds the content for the rewritten request.
''' </summary>
Public Class DefaultPage
    Inherits Page

    Private h As QuasaDex.Handlers.MainHandler

    Private Sub Page_PreInit(sender As Object, e As EventArgs) Handles Me.PreInit
        h = New QuasaDex.Handlers.MainHandler()
        h.IsPostBack = IsPostBack
        MasterPageFile = h.MasterPageFile
    End Sub

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Place("ContainerContents", h.ContainerContents)
        Place("ContainerHeader", h.ContainerHeader)
        Place("ContainerExtra", h.ContainerExtra)
        Place("ContainerFooter", h.ContainerFooter)
        Place("NavigateMain", h.NavigateMain)
        Place("NavigateSub", h.NavigateSub)
        Place("NavigateShop", h.NavigateShop)
        Place("NavigateShopCart1", h.NavigateShopCart1)
        Place("NavigateShopCart2", h.NavigateShopCart2)
        For i As Integer = 1 To 6
            Place("Extradiv" & i, h.Extradiv(i))
        Next
        Place("NavigateExtra", h.NavigateExtra)
    End Sub

    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        Header.Title = h.Title
        Form.Action = Request.RawUrl
        Place("HeadContent", New Literal With {.Text = h.Meta_Top & h.Meta_Keywords & h.Meta_Description & h.CSSfiles & h.CSSspecific & h.Head & h.JavascriptFunctions & h.NavigateJavaScript})
        Place("Tracker", New Literal With {.Text = h.Tracker})
    End Sub

    Private Sub Place(Name As String, Content As Control)
        Dim Holder As Control = Master.FindControl(Name)
        If Holder IsNot Nothing AndAlso Content IsNot Nothing Then Holder.Controls.Add(Content)
    End Sub
End Class
