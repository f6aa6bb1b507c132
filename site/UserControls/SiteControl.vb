''' <summary>
''' Base of the site's user controls. The handlers load them through their own Page objects; under Mono a control keeps
''' that Page after it is added to the request's page, so Page (Request, IsPostBack, the server-form check) is the request's.
''' </summary>
Public Class SiteControl
    Inherits UserControl

    Public Overrides Property Page As Page
        Get
            Return If(TryCast(HttpContext.Current.Handler, Page), MyBase.Page)
        End Get
        Set(value As Page)
            MyBase.Page = value
        End Set
    End Property
End Class
