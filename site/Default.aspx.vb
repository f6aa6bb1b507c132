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
        Form.Action = Request.RawUrl ' post back to the friendly URL, not to the rewrite target
        SetPage(Form) ' again for the controls the handlers' controls added after they were placed
        Place("HeadContent", New Literal With {.Text = h.Meta_Top & h.Meta_Keywords & h.Meta_Description & h.CSSfiles & h.CSSspecific & h.Head & h.JavascriptFunctions & h.NavigateJavaScript})
        Place("Tracker", New Literal With {.Text = h.Tracker})
    End Sub

    ''' <summary>A handler's Response.Redirect ends the request by aborting it; the redirect stands, the abort is no error.</summary>
    Private Sub Page_Error(sender As Object, e As EventArgs) Handles Me.Error
        If Response.IsRequestBeingRedirected Then Server.ClearError()
    End Sub

    Private Sub Place(Name As String, Content As Control)
        Dim Holder As Control = Master.FindControl(Name)
        If Holder IsNot Nothing AndAlso Content IsNot Nothing Then SetPage(Content) : Holder.Controls.Add(Content)
    End Sub

    ''' <summary>Controls that a handler loaded through its own Page object render, post back and register scripts on this page.</summary>
    Private Sub SetPage(Content As Control)
        Content.Page = Me
        For Each Child As Control In Content.Controls
            SetPage(Child)
        Next
    End Sub
End Class
