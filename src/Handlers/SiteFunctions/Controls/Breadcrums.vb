' Builds an HTML breadcrumb trail for the current request as a control holding a chain of Literal
' controls. SiteControl creates a MainHandler to read the current CategoryId and PageId. It walks
' from each up through ParentId links, collecting the texts for LanguageId, then may add the
' AlwaysFirstId page at the front. LanguageId, IsMobile, Separator and AlwaysFirstId must be set
' before SiteControl is read, because they decide which texts, URLs and markup are produced.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Namespace Handlers.SiteFunctions.Controls
    Public Class Breadcrums
        ''' <summary>
        ''' One crumb: the link target and the visible text. Crumbs are kept in display order, from
        ''' the root to the current item.
        ''' </summary>
        Private Structure tInfoList
            Public Property URL As String
            Public Property Name As String
        End Structure
        Private _GlobalData As DataTypes.GlobalData = Nothing
        Public WriteOnly Property GlobalData As DataTypes.GlobalData
            Set(value As DataTypes.GlobalData)
                Me._GlobalData = value
            End Set
        End Property
        Private _LanguageId As Integer
        Private _IsMobile As Boolean = False
        ''' <summary>
        ''' Written between crumbs verbatim, without encoding, so it may contain HTML such as an
        ''' entity.
        ''' </summary>
        Private _Separator As String = "/"
        Public Property LanguageId As Integer
            Get
                Return _LanguageId
            End Get
            Set(value As Integer)
                _LanguageId = value
            End Set
        End Property
        Public Property IsMobile As Boolean
            Get
                Return _IsMobile
            End Get
            Set(value As Boolean)
                _IsMobile = value
            End Set
        End Property
        Public Property Separator As String
            Get
                Return _Separator
            End Get
            Set(value As String)
                _Separator = value
            End Set
        End Property
        ''' <summary>
        ''' A page id put at the start of the trail when greater than 0; 0 disables it.
        ''' </summary>
        Private _AlwaysFirstId As Integer = 0
        Public Property AlwaysFirstId As Integer
            Get
                Return _AlwaysFirstId
            End Get
            Set(value As Integer)
                _AlwaysFirstId = value
            End Set
        End Property
        Protected Friend ReadOnly Property SiteControl As Control
            Get
                ' Records the last step reached, so the wrapped exception names where building
                ' failed.
                Dim intErrNr As Integer = 0
                Try
                    intErrNr = 10
                    Dim Control As New Web.UI.Control
                    Control.Controls.Add(New Literal With {.Text = "<div id=""Breadcrums"">"})
                    Dim InfoList As New List(Of tInfoList)

                    intErrNr = 20
                    Dim MainHandler As New MainHandler

                    intErrNr = 50
                    If MainHandler.CategoryId > 0 Then
                        Dim CurrentCategoryId As Integer = MainHandler.CategoryId
                        Dim ParentCategory As New DataTypes.Webshop.Category
                        Dim CategoryInfo As New DataTypes.Webshop.Category.CategoryText

                        intErrNr = 100
                        ' ParentCategory serves both as the source of the Categories list and as
                        ' the current node. The loop stops when an id is not found, for example a
                        ' root whose ParentId matches no category. Categories with no text in the
                        ' language are skipped, but the walk still goes on to their parent.
                        While ParentCategory.Categories.Exists(Function(n) n.CategoryId = CurrentCategoryId)
                            ParentCategory = ParentCategory.Categories.Find(Function(n) n.CategoryId = CurrentCategoryId)
                            If CategoryInfo.CategoryTexts.Exists(Function(n) n.CategoryId = ParentCategory.CategoryId And n.Language = Me._LanguageId) Then
                                CategoryInfo = CategoryInfo.CategoryTexts.Find(Function(n) n.CategoryId = ParentCategory.CategoryId And n.Language = Me._LanguageId)
                                ' Inserting at index 0 reverses the upward walk. For current 12
                                ' under 5 under an unmatched ParentId, the list ends as [5, 12].
                                InfoList.Insert(0, New tInfoList With {.URL = CategoryInfo(Me._IsMobile).Replace("~", "") & "." & AppInfo.TopLevelExtensionPrimary, .Name = CategoryInfo.Name})
                            End If
                            CurrentCategoryId = ParentCategory.ParentId
                        End While
                        ParentCategory = Nothing
                        CategoryInfo = Nothing
                    End If

                    intErrNr = 199

                    ' This runs after the category walk and also inserts at index 0, so page
                    ' crumbs come before any category crumbs.
                    If MainHandler.PageId > 0 Then
                        Dim CurrentPageId As Integer = MainHandler.PageId
                        Dim ParentPage As New DataTypes.Page
                        Dim PageInfo As New DataTypes.PageText

                        intErrNr = 200
                        While ParentPage.Pages.Exists(Function(n) n.PageId = CurrentPageId)
                            ParentPage = ParentPage.Pages.Find(Function(n) n.PageId = CurrentPageId)
                            If PageInfo.PageTexts.Exists(Function(n) n.PageId = ParentPage.PageId And n.Language = Me._LanguageId) Then
                                PageInfo = PageInfo.PageTexts.Find(Function(n) n.PageId = ParentPage.PageId And n.Language = Me._LanguageId)
                                Dim PageUrl As String = ""
                                ' Link pages keep their stored URL unchanged. Other types have "~"
                                ' removed and the primary top-level extension appended.
                                Select Case ParentPage.TypeID
                                    Case DataTypes.Page.tType.LinkInternal
                                        PageUrl = PageInfo.URL
                                    Case DataTypes.Page.tType.LinkExternal
                                        PageUrl = PageInfo.URL
                                    Case Else
                                        PageUrl = PageInfo.URL.Replace("~", "") & "." & AppInfo.TopLevelExtensionPrimary
                                End Select

                                InfoList.Insert(0, New tInfoList With {.URL = PageUrl, .Name = PageInfo.Name})
                            End If
                            CurrentPageId = ParentPage.ParentId
                        End While

                        ' This is only reached when PageId is greater than 0, so AlwaysFirstId has
                        ' no effect on category-only requests.
                        If Me.AlwaysFirstId > 0 Then
                            intErrNr = 250
                            If PageInfo.PageTexts.Exists(Function(n) n.PageId = AlwaysFirstId And n.Language = Me._LanguageId) Then
                                PageInfo = PageInfo.PageTexts.Find(Function(n) n.PageId = AlwaysFirstId And n.Language = Me._LanguageId)
                                Dim PageUrl As String = PageInfo.URL
                                ParentPage = ParentPage.Pages.Find(Function(n) n.PageId = AlwaysFirstId)
                                If Not (ParentPage.TypeID = DataTypes.Page.tType.LinkExternal Or ParentPage.TypeID = DataTypes.Page.tType.LinkInternal) Then
                                    PageUrl = PageUrl.Replace("~", "") & "." & AppInfo.TopLevelExtensionPrimary
                                End If
                                ' Skips the insert when the trail already starts with the same URL
                                ' and name, so the page is not shown twice.
                                If InfoList.Count = 0 OrElse Not (InfoList.First.URL.Equals(PageUrl) AndAlso InfoList.First.Name.Equals(PageInfo.Name)) Then
                                    InfoList.Insert(0, New tInfoList With {.URL = PageUrl, .Name = PageInfo.Name})
                                End If
                            End If
                        End If


                        ParentPage = Nothing
                        PageInfo = Nothing
                    End If
                    MainHandler = Nothing

                    intErrNr = 300
                    ' Crumbs are numbered from 1 to give per-position CSS classes such as
                    ' BreadcrumsLink1. A separator follows every crumb except the last, so 3
                    ' crumbs get 2 separators.
                    Dim intCount As Integer = 0
                    For Each lstItem In InfoList
                        intCount += 1
                        ' The URL and name are HTML-encoded here, unlike the separator.
                        Control.Controls.Add(New Literal With {.Text = "<span class=""BreadcrumsLink BreadcrumsLink" & intCount & """><a href=""" & HttpUtility.HtmlAttributeEncode(lstItem.URL) & """>" & HttpUtility.HtmlEncode(lstItem.Name) & "</a></span>"})
                        If intCount < InfoList.Count Then
                            Control.Controls.Add(New Literal With {.Text = " <span class=""BreadcrumsSeparator"">" & Me._Separator & "</span> "})
                        End If
                    Next
                    ' With an empty list the output is still the empty Breadcrums div.
                    Control.Controls.Add(New Literal With {.Text = "</div>"})
                    Return Control
                Catch ex As Exception
                    ' Keeps the original exception as the inner exception and adds the step number
                    ' to the message.
                    Throw New Exception("Unable to create breadcrums (Handlers.SiteFunctions.Controls.Breadcrums.SiteControl) [" & intErrNr & "] " & ex.Message, ex)
                End Try

            End Get
        End Property
    End Class
End Namespace
