' Builds Web Forms controls that show activity posts: a compact list, a full-info list, a table or
' calendar user control, or a single-post page with sharing, comments and a follow-up list.
' Callers set the configuration properties and then read ShowControl or ShowPage. ShowPage finds
' the post named by the PostId query value and switches ActivityId to that post's activity. It
' then overwrites settings from the activity's SettingsForListOnPost string and reads ShowControl,
' so the appended list uses those new values. Child .ascx controls are configured by setting their
' properties by name through reflection, and every failure is rethrown with the last step number
' reached.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QuasaDex.DataTypes.SiteFunctions
Imports Functions3DG.Dates

Namespace Handlers.SiteFunctions.Controls
''' <summary>
''' Inheriting Page gives access to LoadControl for the .ascx controls. The fields below are
''' configuration that ShowControl reads and that ShowPage may overwrite on the same instance.
''' </summary>
<Serializable()> _
Public Class Activity
    Inherits System.Web.UI.Page

#Region "Variables"
    ''' <summary>
    ''' ShowPage writes the page title into this object and passes it to TextHandler and Share. If
    ''' it was never set, ShowPage fails at step 30.
    ''' </summary>
    Private _GlobalData As DataTypes.GlobalData = Nothing

    ''' <summary>
    ''' When CategoryId is 0, this is the category language a post must have to be listed. It is
    ''' also passed to child controls and to the standard text lookups.
    ''' </summary>
    Private _LanguageId As Integer
    Property LanguageId As Integer
        Get
            LanguageId = _LanguageId
        End Get
        Set(value As Integer)
            _LanguageId = value
        End Set
    End Property

    Private _IsMobile As Boolean = False
    Property IsMobile As Boolean
        Get
            IsMobile = _IsMobile
        End Get
        Set(value As Boolean)
            _IsMobile = value
        End Set
    End Property
    WriteOnly Property GlobalData As DataTypes.GlobalData
        Set(value As DataTypes.GlobalData)
            _GlobalData = value
        End Set
    End Property

    ''' <summary>
    ''' Selects whose posts are listed. ShowPage replaces it with the viewed post's activity, and
    ''' the "flow" setting can replace it again before the list is built.
    ''' </summary>
    Private _ActivityId As Integer
    Property ActivityId As Integer
        Get
            ActivityId = _ActivityId
        End Get
        Set(value As Integer)
            _ActivityId = value
        End Set
    End Property
    ''' <summary>
    ''' Zero means any category whose language equals LanguageId. Any other value requires an exact
    ''' category match and skips the language test.
    ''' </summary>
    Private _CategoryId As Integer = 0
    Property CategoryId As Integer
        Get
            CategoryId = _CategoryId
        End Get
        Set(value As Integer)
            _CategoryId = value
        End Set
    End Property
    ''' <summary>
    ''' Compared upper-cased in ShowControl: "LST" gives a list or table, "CAL" a calendar, and
    ''' "NONE" an empty control. Any other value produces a visible error label rather than an
    ''' exception.
    ''' </summary>
    Private _Type As String = "LST"
    Property Type As String
        Get
            Type = _Type
        End Get
        Set(value As String)
            _Type = value
        End Set
    End Property
    ''' <summary>
    ''' Applies only to type LST. Zero or a negative number leaves the list uncut.
    ''' </summary>
    Private _PostsNumber As Integer = 0
    Property PostsNumber As Integer
        Get
            PostsNumber = _PostsNumber
        End Get
        Set(value As Integer)
            _PostsNumber = value
        End Set
    End Property
    ''' <summary>
    ''' Applies only to type LST. True hands the posts to the ListTable01 control; False builds the
    ''' markup here.
    ''' </summary>
    Private _UseTable As Boolean = True
    Property UseTable As Boolean
        Get
            UseTable = _UseTable
        End Get
        Set(value As Boolean)
            _UseTable = value
        End Set
    End Property
    ''' <summary>
    ''' Applies only to LST without a table. It chooses the headed, labelled layout over the compact
    ''' date-and-title one.
    ''' </summary>
    Private _FullInfo As Boolean = False
    Property FullInfo As Boolean
        Get
            FullInfo = _FullInfo
        End Get
        Set(value As Boolean)
            _FullInfo = value
        End Set
    End Property
    ''' <summary>
    ''' Passed only to the calendar control (type CAL).
    ''' </summary>
    Private _ShowWeekend As Boolean = True
    Property ShowWeekend As Boolean
        Get
            ShowWeekend = _ShowWeekend
        End Get
        Set(value As Boolean)
            _ShowWeekend = value
        End Set
    End Property
    ''' <summary>
    ''' Passed only to the calendar control (type CAL).
    ''' </summary>
    Private _MonthSelect As Boolean = True
    Property MonthSelect As Boolean
        Get
            MonthSelect = _MonthSelect
        End Get
        Set(value As Boolean)
            _MonthSelect = value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Rebuilds the control on every read: it filters the posts for the current activity, then
    ''' branches on Type. Each branch assigns the result and leaves with Exit Property.
    ''' </summary>
    Protected Friend ReadOnly Property ShowControl As Control
        Get
            ' Updated as the getter progresses and included in the wrapped exception message. For
            ' example, "[120]" means the failure happened while loading or configuring the table
            ' control.
            Dim xStep As Integer = 0
            Try
                xStep = 10

                Dim PostList As New List(Of DataTypes.SiteFunctions.Activity.Post)

                'Get Activity with ActivityId
                xStep = 20
                ' A post is kept only if it is active, not hidden, not past, and has a non-empty
                ' non-mobile link. VB's And does not short-circuit, so UrlLink(False) is evaluated
                ' for every post. The category null check uses AndAlso, so a post without a
                ' category is rejected before its Language is read.
                If _CategoryId = 0 Then
                    xStep = 30
                    PostList.AddRange((New DataTypes.SiteFunctions.Activity.Post).Posts.FindAll(Function(n As DataTypes.SiteFunctions.Activity.Post) n.ActivityId = _ActivityId And (n.Category IsNot Nothing AndAlso n.Category.Language = _LanguageId) And n.Active = True And n.Hidden = False And n.DatePassed = False And n.UrlLink(False).Length > 0))
                Else
                    xStep = 40
                    PostList.AddRange((New DataTypes.SiteFunctions.Activity.Post).Posts.FindAll(Function(n As DataTypes.SiteFunctions.Activity.Post) n.ActivityId = _ActivityId And n.CategoryId = _CategoryId And n.Active = True And n.Hidden = False And n.DatePassed = False And n.UrlLink(False).Length > 0))
                End If

                xStep = 50
                Select Case _Type.ToUpper
                    Case "LST"
                        xStep = 100
                        ' Example: with PostsNumber 5 and 12 matching posts, RemoveRange(5, 7)
                        ' keeps the first five, in the order the Posts list supplied them.
                        If _PostsNumber > 0 AndAlso PostList.Count > _PostsNumber Then
                            PostList.RemoveRange(_PostsNumber, PostList.Count - _PostsNumber)
                        End If

                        xStep = 110
                        If _UseTable = True Then
                            xStep = 120
                            Dim RA As New UserControl

                            'ListTable01
                            RA = LoadControl("~/UserControls/SiteFunctions/Activity/ListTable01/ListTable01.ascx")
                            ' GetProperty returns Nothing when the loaded control lacks a property
                            ' of that name. The SetValue call then throws, and the exception is
                            ' wrapped with step 120.
                            RA.GetType.GetProperty("LanguageId").SetValue(RA, _LanguageId, Nothing)
                            RA.GetType.GetProperty("IsMobile").SetValue(RA, _IsMobile, Nothing)
                            ' Find returns Nothing when no activity has this ActivityId, and
                            ' reading Categories then throws. The activity's Categories value
                            ' decides whether the table shows categories.
                            RA.GetType.GetProperty("ShowCategory").SetValue(RA, (New DataTypes.SiteFunctions.Activity).ActivityList.Find(Function(n As DataTypes.SiteFunctions.Activity) n.ActivityId = _ActivityId).Categories, Nothing)
                            RA.GetType.GetProperty("ActivityList").SetValue(RA, PostList, Nothing)

                            xStep = 150
                            ShowControl = RA

                            Exit Property
                        Else
                            xStep = 200
                            ' Provides standard texts in the current language. LSTText is passed
                            ' to every DateDisplay call in both list layouts.
                            Dim TS As New DataTypes.TextsStandard, LSTText As String
                            TS.LanguageId = _LanguageId
                            LSTText = TS.Text(Functions3DG.TextsStandardEnum.Standard.LST, Nothing)

                            xStep = 210
                            Dim RV As New System.Web.UI.HtmlControls.HtmlGenericControl("div")

                            If _FullInfo = False Then
                                RV.Attributes.Add("class", "ListDivActivity")
                                ' The activity's DateDisplay setting decides how every start and
                                ' stop date in this list is formatted.
                                Dim DateDisplay As tDisplayType = (New DataTypes.SiteFunctions.Activity).ActivityList.Find(Function(n As DataTypes.SiteFunctions.Activity) n.ActivityId = _ActivityId).DateDisplay

                                xStep = 220
                                For Each Post As DataTypes.SiteFunctions.Activity.Post In PostList
                                    Dim RD As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                                    RD.Attributes.Add("class", "ListDivActivityItem")

                                    Dim RD2 As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                                    RD2.Attributes.Add("class", "ListDivActivityItemDate")
                                    ' The date markup is assembled as an HTML string and placed in
                                    ' a Label's Text.
                                    Dim ActivityItemDateText As String = "<span class=""ActivityDateFrom"">" & Functions3DG.Dates.DateDisplay(Post.DateStart, DateDisplay, LSTText, Nothing) & "</span>"
                                    ' Dates are compared by short date string, so only the
                                    ' calendar day matters. A post running from 10:00 to 18:00 on
                                    ' one day shows just its start; one ending the next day also
                                    ' gets a " - stop" span.
                                    If Post.DateStart.ToShortDateString = Post.DateStop.ToShortDateString Then
                                    Else
                                        ActivityItemDateText = ActivityItemDateText & "<span class=""ActivityDateTo""> - " & Functions3DG.Dates.DateDisplay(Post.DateStop, DateDisplay, LSTText, Nothing) & "</span>"
                                    End If
                                    RD2.Controls.Add(New Label With {.Text = ActivityItemDateText})
                                    RD.Controls.Add(RD2)

                                    Dim RD3 As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                                    RD3.Attributes.Add("class", "ListDivActivityItemTitle")
                                    ' The link uses the mobile or desktop URL according to
                                    ' IsMobile. The filter above checked only the non-mobile URL.
                                    RD3.Controls.Add(New HyperLink With {.Text = Post.Title, .NavigateUrl = Post.UrlLink(_IsMobile)})
                                    RD.Controls.Add(RD3)

                                    RV.Controls.Add(RD)
                                Next
                                xStep = 250
                            Else
                                xStep = 300
                                RV.Attributes.Add("class", "activity-list")
                                Dim DateDisplay As tDisplayType = (New DataTypes.SiteFunctions.Activity).ActivityList.Find(Function(n As DataTypes.SiteFunctions.Activity) n.ActivityId = _ActivityId).DateDisplay
                                ' This one flag adds the category column both to the header and to
                                ' every row, which keeps the two aligned.
                                Dim ShowCategory As Boolean = (New DataTypes.SiteFunctions.Activity).ActivityList.Find(Function(n As DataTypes.SiteFunctions.Activity) n.ActivityId = _ActivityId).Categories

                                Dim RH As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                                RH.Attributes.Add("class", "activity-list-head")

                                ' The header row's labels come from the same standard texts that
                                ' label each value inside the rows below.
                                RH.Controls.Add(New Literal With {.Text = "<div class=""activity-list-head-item activity-list-head-item-start"">" & TS.Text(Functions3DG.TextsStandardEnum.Standard.ActivityStartDate, Nothing) & "</div>"})
                                RH.Controls.Add(New Literal With {.Text = "<div class=""activity-list-head-item activity-list-head-item-stop"">" & TS.Text(Functions3DG.TextsStandardEnum.Standard.ActivityStopDate, Nothing) & "</div>"})
                                RH.Controls.Add(New Literal With {.Text = "<div class=""activity-list-head-item activity-list-head-item-title"">" & TS.Text(Functions3DG.TextsStandardEnum.Standard.ActivityTitle, Nothing) & "</div>"})
                                If ShowCategory Then RH.Controls.Add(New Literal With {.Text = "<div class=""activity-list-head-item activity-list-head-item-category"">" & TS.Text(Functions3DG.TextsStandardEnum.Standard.ActivityCategory, Nothing) & "</div>"})
                                RV.Controls.Add(RH)

                                xStep = 310
                                For Each Post As DataTypes.SiteFunctions.Activity.Post In PostList
                                    Dim RB As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                                    RB.Attributes.Add("class", "activity-list-item")
                                    ' Each row repeats its label next to its value, so the row
                                    ' stays readable when the header is hidden or the layout
                                    ' stacks.
                                    RB.Controls.Add(New Literal With {.Text = "<div class=""activity-list-item-object activity-list-item-object-start"">" & "<div class=""activity-list-item-object-label"">" & TS.Text(Functions3DG.TextsStandardEnum.Standard.ActivityStartDate, Nothing) & "</div>" & "<div class=""activity-list-item-object-value"">" & Functions3DG.Dates.DateDisplay(Post.DateStart, DateDisplay, LSTText, Nothing) & "</div>" & "</div>"})
                                    RB.Controls.Add(New Literal With {.Text = "<div class=""activity-list-item-object activity-list-item-object-stop"">" & "<div class=""activity-list-item-object-label"">" & TS.Text(Functions3DG.TextsStandardEnum.Standard.ActivityStopDate, Nothing) & "</div>" & "<div class=""activity-list-item-object-value"">" & Functions3DG.Dates.DateDisplay(Post.DateStop, DateDisplay, LSTText, Nothing) & "</div>" & "</div>"})
                                    RB.Controls.Add(New Literal With {.Text = "<div class=""activity-list-item-object activity-list-item-object-title"">" & "<div class=""activity-list-item-object-label"">" & TS.Text(Functions3DG.TextsStandardEnum.Standard.ActivityTitle, Nothing) & "</div>" & "<div class=""activity-list-item-object-value""><a href=""" & Post.UrlLink(_IsMobile) & """>" & Post.Title & "</a></div>" & "</div>"})
                                    If ShowCategory Then
                                        ' The category name is read from the post's Category
                                        ' object for every row when ShowCategory is on.
                                        RB.Controls.Add(New Literal With {.Text = "<div class=""activity-list-item-object activity-list-item-object-category"">" & "<div class=""activity-list-item-object-label"">" & TS.Text(Functions3DG.TextsStandardEnum.Standard.ActivityCategory, Nothing) & "</div>" & "<div class=""activity-list-item-object-value"">" & Post.Category.Name & "</div>" & "</div>"})
                                    End If

                                    RV.Controls.Add(RB)
                                Next
                            End If
                            TS = Nothing

                            ShowControl = RV
                            Exit Property
                        End If
                    Case "CAL"
                        ' No PostsNumber cut is applied here, so the calendar receives every post
                        ' that passed the filter.
                        xStep = 300
                        Dim RC As New UserControl()

                        'Calendar01
                        RC = LoadControl("~/UserControls/SiteFunctions/Activity/Calendar01/Calendar01.ascx")
                        RC.GetType.GetProperty("LanguageId").SetValue(RC, _LanguageId, Nothing)
                        RC.GetType.GetProperty("IsMobile").SetValue(RC, _IsMobile, Nothing)
                        RC.GetType.GetProperty("ShowWeekend").SetValue(RC, _ShowWeekend, Nothing)
                        RC.GetType.GetProperty("MonthSelect").SetValue(RC, _MonthSelect, Nothing)
                        RC.GetType.GetProperty("ActivityList").SetValue(RC, PostList, Nothing)

                        xStep = 150
                        ShowControl = RC

                        Exit Property
                    Case "NONE"
                        ' An empty Control renders nothing, so the caller can add it without any
                        ' special case.
                        ShowControl = New Control
                        Exit Property
                    Case Else
                        ' An unknown Type is reported on the page with CSS class "obs" instead of
                        ' throwing, so the surrounding page still renders.
                        ShowControl = New Label With {.Text = "Error: Wrong type (" & _Type & ")", .CssClass = "obs"}
                        Exit Property
                End Select
            Catch ex As Exception
                ' The original exception is kept as InnerException, and the message is prefixed
                ' with the property name and the step number.
                Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.Activity.ShowControl) [" & xStep & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Composes a single post's page in this order: post body control, optional share block,
    ''' optional comments, then a list from ShowControl. The list follows the post settings, which
    ''' may change this instance's configuration fields.
    ''' </summary>
    Protected Friend ReadOnly Property ShowPage As Control
        Get
            Dim xStep As Integer = 0
            Try
                xStep = 10
                Dim ReturnValue As New Control

                'PostId
                Dim Post As New DataTypes.SiteFunctions.Activity.Post
                xStep = 20
                ' If no post matches the PostId query value, Find returns Nothing. The next line
                ' then throws, and the failure is reported with step 30.
                Post = Post.Posts.Find(Function(n As DataTypes.SiteFunctions.Activity.Post) n.PostId = Web.HttpContext.Current.Request.QueryString("PostId"))
                xStep = 30
                ' Replaces whatever title GlobalData held with the post title followed by " - ".
                _GlobalData.Title = Post.Title & " - "
                ' Makes the trailing list show posts from the same activity as the viewed post,
                ' unless a "flow" setting changes it.
                _ActivityId = Post.ActivityId

                'Post
                Dim R As New UserControl
                ' Supplies the category, date format, share, comment and list settings used for
                ' the rest of this page.
                Dim A As DataTypes.SiteFunctions.Activity = (New DataTypes.SiteFunctions.Activity).ActivityList.Find(Function(n As DataTypes.SiteFunctions.Activity) n.ActivityId = _ActivityId)

                xStep = 40
                R = LoadControl("~/UserControls/SiteFunctions/Activity/Page01/Page01.ascx")
                R.GetType.GetProperty("LanguageId").SetValue(R, _LanguageId, Nothing)
                R.GetType.GetProperty("Category").SetValue(R, A.Categories, Nothing)
                R.GetType.GetProperty("Activity").SetValue(R, Post, Nothing)
                ' Sets TextControl to the result of a TextHandler that shares this page's
                ' GlobalData and IsMobile, called with Post.Post and False.
                R.GetType.GetProperty("TextControl").SetValue(R, (New TextHandler With {.GlobalData = _GlobalData, .IsMobile = _IsMobile})(Post.Post, False), Nothing)
                R.GetType.GetProperty("DateDisplay").SetValue(R, A.DateDisplay, Nothing)
                ReturnValue.Controls.Add(R)

                'Share
                xStep = 100
                ' The share block appears only when both the activity and the individual post
                ' allow sharing.
                If A.Share AndAlso Post.Share Then
                    xStep = 110
                    Dim RS As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                    RS.Attributes.Add("class", "ActivityPageShare")

                    Dim Share As New Share(QuasaDex.DataTypes.SiteFunctions.Share.tShareType.Activity) With {
                        .LanguageId = _LanguageId,
                        .GlobalData = _GlobalData,
                        .IsMobile = _IsMobile
                    }
                    ' The share title is the post title, which matches the page title set above.
                    Share.ShareSettings.ShareTitle = Post.Title
                    RS.Controls.Add(Share.SiteControl)
                    Share = Nothing

                    ReturnValue.Controls.Add(RS)
                End If

                'Comments
                xStep = 200
                ' The comments control appears only when both the activity and the post allow
                ' comments. It receives only the active comments belonging to this post.
                If A.Comments AndAlso Post.Comments Then
                    xStep = 210
                    Dim RC As New UserControl
                    RC = LoadControl("~/UserControls/SiteFunctions/Activity/Comments01/Comments01.ascx")
                    RC.GetType.GetProperty("LanguageId").SetValue(RC, _LanguageId, Nothing)
                    RC.GetType.GetProperty("PostId").SetValue(RC, Post.PostId, Nothing)
                    RC.GetType.GetProperty("Comments").SetValue(RC, (New DataTypes.SiteFunctions.Activity.Comment).Comments.FindAll(Function(n As DataTypes.SiteFunctions.Activity.Comment) n.Active = True And n.PostId = Post.PostId), Nothing)
                    ReturnValue.Controls.Add(RC)
                End If

                'List
                xStep = 300
                ' The format is name=value pairs separated by ";", for example
                ' "flow=3;type=cal;showweekend=false". Names are case-insensitive and unknown
                ' names are ignored. An entry without "=", such as the empty one left by a
                ' trailing ";", is skipped. Values that CInt or CBool cannot convert throw.
                If A.SettingsForListOnPost.Length > 0 Then
                    ' The setting string is split again on each access, and entry i is selected by
                    ' position.
                    For i As Integer = 0 To A.SettingsForListOnPost.Split(";").Length - 1
                        If Not A.SettingsForListOnPost.Split(";")(i).Contains("=") Then Continue For
                        ' Only the text between the first and second "=" becomes the value, so
                        ' "a=b=c" yields "b". Names are not trimmed, so " type=cal" would not
                        ' match any name below.
                        Dim Name As String = A.SettingsForListOnPost.Split(";")(i).Split("=")(0), Value As String = A.SettingsForListOnPost.Split(";")(i).Split("=")(1)
                        Select Case Name.ToLower
                            ' These assignments overwrite this instance's fields. For example,
                            ' "type=cal;showweekend=false" turns the list after the post into a
                            ' calendar without weekends.
                            Case "flow" : _ActivityId = CInt(Value)
                            Case "category" : _CategoryId = CInt(Value)
                            Case "type" : _Type = Value.ToUpper.Trim
                            Case "posts" : _PostsNumber = CInt(Value)
                            Case "table" : _UseTable = CBool(Value)
                            Case "fullinfo" : _FullInfo = CBool(Value)
                            Case "showweekend" : _ShowWeekend = CBool(Value)
                            Case "monthselect" : _MonthSelect = CBool(Value)
                        End Select
                    Next
                End If
                ' ShowControl is read only after the settings above have been applied, so the list
                ' uses the overridden activity, type and flags.
                ReturnValue.Controls.Add(ShowControl)

                xStep = 400
                ShowPage = ReturnValue
            Catch ex As Exception
                Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.Activity.ShowPage) [" & xStep & "] " & ex.Message, ex)
            End Try
        End Get
    End Property


#End Region

End Class
End Namespace
