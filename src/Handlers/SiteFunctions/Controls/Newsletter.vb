Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions
Imports System
Imports QuasaDex.DataTypes

Namespace Handlers.SiteFunctions.Controls
''' <summary>
''' Builds the newsletter sign-up and archive controls for site pages, and writes a standalone
''' newsletter page straight to the response. The default property turns a comma-separated category
''' string into either a hidden field or a drop-down. It then loads the sign-up user control and
''' hands it that field and the language id by reflection. NewsletterList passes the visible
''' newsletters, newest first, to a list user control and sets script flags on the shared
''' GlobalData, which must be assigned first. GetNewsletterPage either deletes a subscriber address
''' or renders one newsletter by GUID. Every member records a Debuginfo step number and puts it in
''' the exception it rethrows.
''' </summary>
<Serializable()> _
Public Class Newsletter
    Inherits System.Web.UI.Page

    Private _LanguageId As Integer
    ''' <summary>
    ''' Stays Nothing until the write-only GlobalData property is set, and NewsletterList
    ''' dereferences it after loading its control.
    ''' </summary>
    Private _GlobalData As DataTypes.GlobalData = Nothing

    Public Property LanguageId() As Integer
        Get
            Return _LanguageId
        End Get
        Set(value As Integer)
            _LanguageId = value
        End Set
    End Property

    Public WriteOnly Property GlobalData() As GlobalData
        Set(ByVal value As GlobalData)
            _GlobalData = value
        End Set
    End Property

    ''' <summary>
    ''' Because this is the default property, indexing an instance with a string such as x("3,5")
    ''' returns the sign-up control.
    ''' </summary>
    Default Public ReadOnly Property NewsletterAdd(ByVal Categories As String) As Control
        Get
            Dim Debuginfo As Integer = 0
            Try
                Debuginfo = 10

                ' Keeps only digits and commas, so "3, 5a" becomes "3,5" and an empty string stays
                ' empty.
                Categories = Regex.Replace(Categories, "[^0-9\,]", "")
                Debuginfo = 20

                Dim Categorylist As New DataTypes.SiteFunctions.Newsletter.Category
                Dim Category As New Web.UI.Control
                Debuginfo = 30
                ' Branch order matters: when no category is visible, the hidden value 0 is used
                ' whatever was requested.
                If Not Categorylist.CategoryList.Exists(Function(n As DataTypes.SiteFunctions.Newsletter.Category) (Not n.Hide)) Then
                    Debuginfo = 40
                    Category = New HiddenField() With {.ID = "cCategory", .Value = 0}
                ElseIf Categories.Length > 0 AndAlso Categories.Split(","c).Length = 1 Then
                    Debuginfo = 50
                    Category = New HiddenField() With {.ID = "cCategory", .Value = CType(Categories, Integer)}
                ElseIf Categorylist.CategoryList.FindAll(Function(n As DataTypes.SiteFunctions.Newsletter.Category) (Not n.Hide)).Count = 1 Then
                    Debuginfo = 60
                    Category = New HiddenField() With {.ID = "cCategory", .Value = Categorylist.CategoryList.Find(Function(n As DataTypes.SiteFunctions.Newsletter.Category) (Not n.Hide)).CategoryId}
                ElseIf Categories.Split(","c).Length > 1 Then
                    Debuginfo = 70
                    Category = New DropDownList() With {.ID = "cCategory"}
                    For Each item As String In Categories.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                        Debuginfo = 80
                        Dim ID As Integer = item
                        If Categorylist.CategoryList.Exists(Function(n As DataTypes.SiteFunctions.Newsletter.Category) (Not n.Hide And n.CategoryId = ID)) Then
                            ' Categorylist is reused to hold the match, and its Name and
                            ' CategoryId become the list item's text and value.
                            Categorylist = Categorylist.CategoryList.Find(Function(n As DataTypes.SiteFunctions.Newsletter.Category) n.CategoryId = ID)
                            CType(Category, DropDownList).Items.Add(New ListItem(Categorylist.Name, Categorylist.CategoryId))
                        End If
                    Next
                Else
                    ' For empty input with several visible categories, all visible categories are
                    ' bound, showing Name and posting CategoryId.
                    Debuginfo = 90
                    Category = New DropDownList() With {.ID = "cCategory"}
                    CType(Category, DropDownList).DataSource = Categorylist.CategoryList.FindAll(Function(n As DataTypes.SiteFunctions.Newsletter.Category) (Not n.Hide))
                    CType(Category, DropDownList).DataTextField = "Name"
                    CType(Category, DropDownList).DataValueField = "CategoryId"
                    CType(Category, DropDownList).DataBind()
                End If

                Debuginfo = 100

                Dim oControl As New System.Web.UI.UserControl
                oControl = LoadControl("~/UserControls/SiteFunctions/NewsletterAdd01/NewsletterAdd01.ascx")

                ' Both properties are set by reflection, so the loaded control must expose public
                ' LanguageId and Category properties; otherwise GetProperty returns Nothing and
                ' the call fails at step 100.
                oControl.GetType().GetProperty("LanguageId").SetValue(oControl, _LanguageId, Nothing)
                oControl.GetType().GetProperty("Category").SetValue(oControl, Category, Nothing)

                Return oControl
            Catch ex As Exception
                ' The step number in brackets shows how far the code got; for example, "[50]"
                ' means converting a single id failed.
                Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.Newsletter.NewsletterAdd) [" & Debuginfo & "] " & ex.Message, ex)
            End Try

        End Get
    End Property

    Public ReadOnly Property NewsletterList() As Control
        Get
            Dim Debuginfo As Integer = 0
            Try
                Debuginfo = 10
                Dim Total As New List(Of DataTypes.SiteFunctions.Newsletter)
                Debuginfo = 20
                ' Keeps non-hidden newsletters whose DateSent is later than a fixed cutoff; the
                ' string literal is converted for the comparison.
                Total = (New DataTypes.SiteFunctions.Newsletter).NewsletterList.FindAll(Function(n As DataTypes.SiteFunctions.Newsletter) (Not n.Hide And n.DateSent > "2011-01-01"))
                Debuginfo = 30
                ' Comparing b with a gives a descending order, newest first.
                Total.Sort(Function(a, b) b.DateSent.CompareTo(a.DateSent))

                Debuginfo = 40

                Dim oControl As New System.Web.UI.UserControl
                oControl = LoadControl("~/UserControls/SiteFunctions/NewsletterList01/NewsletterList01.ascx")

                oControl.GetType().GetProperty("Newsletters").SetValue(oControl, Total, Nothing)

                ' These flags tell the page to include jQuery and FancyBox for the list control.
                _GlobalData.jQuery = True
                _GlobalData.FancyBox = True
                For Each Letter As DataTypes.SiteFunctions.Newsletter In Total
                    _GlobalData.FancyBoxSingleItemName = "NewsletterList" & Letter.LetterGUID
                Next

                Return oControl
            Catch ex As Exception
                Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.Newsletter.NewsletterAdd) [" & Debuginfo & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The m query value takes precedence over g; with neither present, the page is written with an
    ''' empty title and body.
    ''' </summary>
    Protected Friend Sub GetNewsletterPage(ByRef context As HttpContext)
        Dim Debuginfo As Integer = 0
        Try
            Debuginfo = 10
            Dim Title As String = ""
            Dim Content As String = ""

            Debuginfo = 20

            ' Supplies the site title and the fallback mail CSS, header and footer used below.
            Dim [Setting] As New QuasaDex.DataTypes.Settings(True)

            Debuginfo = 30

            If context.Request.QueryString("m") IsNot Nothing Then
                Dim Mail As String = context.Request.QueryString("m").ToString()
                Debuginfo = 100


                Dim Address As New DataTypes.SiteFunctions.Newsletter.Address
                Debuginfo = 110
                ' Deletes every stored address that equals the query value exactly; if none
                ' matches, the page still reports the address as removed.
                For Each item As DataTypes.SiteFunctions.Newsletter.Address In Address.AddressList.FindAll(Function(n As DataTypes.SiteFunctions.Newsletter.Address) n.Mail = Mail)
                    Debuginfo = 120
                    item.Delete()
                Next
                Debuginfo = 130
                Address = Nothing
                Title = "Remove address from newsletter"
                ' The address comes from the query string and is echoed back, so it is
                ' HTML-encoded.
                Content = HttpUtility.HtmlEncode(Mail) & " borttagen/removed."
            ElseIf context.Request.QueryString("g") IsNot Nothing Then
                Dim Letter As String = context.Request.QueryString("g").ToString()
                Debuginfo = 200
                Dim Newsletter As New DataTypes.SiteFunctions.Newsletter
                Debuginfo = 210
                ' Only a GUID that matches a non-hidden entry produces content; otherwise the page
                ' is written empty. Find then takes the first entry with that GUID.
                If Newsletter.NewsletterList.Exists(Function(n As DataTypes.SiteFunctions.Newsletter) (n.LetterGUID = Letter And Not n.Hide)) Then
                    Debuginfo = 220
                    Newsletter = Newsletter.NewsletterList.Find(Function(n As DataTypes.SiteFunctions.Newsletter) n.LetterGUID = Letter)
                    Dim Settings As New DataTypes.SiteFunctions.Newsletter.Settings(True)
                    Debuginfo = 230
                    Title = Newsletter.Title
                    ' The newsletter's own CSS, header and footer are used when HasMailextras is
                    ' true, otherwise the site-wide mail master ones. The letter text goes through
                    ' TextHandler.PlainText and sits between header and footer.
                    Content = "<style type=""text/css"">" & vbCr & vbLf &
                                    If(Settings.HasMailextras, Settings.Css, [Setting].MailMasterCSS) & vbCr & vbLf &
                              "</style>" & vbCr & vbLf &
                              If(Settings.HasMailextras, Settings.Head, [Setting].MailMasterHeader) & vbCr & vbLf &
                              (New TextHandler).PlainText(Newsletter.Lettertext) & vbCr & vbLf &
                              If(Settings.HasMailextras, Settings.Foot, [Setting].MailMasterFooter) & vbCr & vbLf
                    Settings = Nothing
                End If
                Newsletter = Nothing
            End If
            Debuginfo = 300

            context.Response.Write("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCr & vbLf)
            context.Response.Write("<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCr & vbLf)
            context.Response.Write("<head>" & vbCr & vbLf)
            ' The site title is appended after " - " only when it is non-empty, so "Issue" plus a
            ' site title "News" gives "Issue - News".
            context.Response.Write("<title>" & Title & If([Setting].Title.Length > 0, " - " & [Setting].Title, "") & "</title>" & vbCr & vbLf)
            context.Response.Write("</head>" & vbCr & vbLf)
            context.Response.Write("<body>" & vbCr & vbLf)
            context.Response.Write("<div>" & vbCr & vbLf & Content & vbCr & vbLf & "</div>" & vbCr & vbLf)
            context.Response.Write("</body>" & vbCr & vbLf)
            context.Response.Write("</html>" & vbCr & vbLf)

            Debuginfo = 350

            [Setting] = Nothing
        Catch ex As Exception
            ' As in the properties, the step number locates the failure; step 300 means writing
            ' the response failed.
            Throw New Exception("Unable to create HTML (Handlers.SiteFunctions.Controls.Newsletter.GetNewsletterPage) [" & Debuginfo & "] " & ex.Message, ex)
        End Try
    End Sub

End Class
End Namespace
