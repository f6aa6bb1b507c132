' Holds one slider's display settings and its content panels, loaded from the Customer database
' and kept in the ASP.NET application cache. SliderList reads every row of tbl_Slider into Slider
' objects, and Panel.PanelsList reads every active, non-hidden row of tbl_Slider_Panels into Panel
' objects. Each list is built only when its cache key is empty, then stored with a sliding
' expiration, so later calls reuse the same list until it expires. Panels connects the two by
' filtering the cached panel list down to the current slider's id. Both loaders need a live
' HttpContext, because they read and write HttpContext.Current.Cache.
Imports QuasaDex.Provider

Namespace DataTypes.SiteFunctions
<Serializable()> _
Public Class Slider

    ''' <summary>
    ''' Per-instance data provider; SliderList uses it to open the Customer connection, so each
    ''' Slider carries its own connection object.
    ''' </summary>
    Dim tData As New DataProvider

    Private _SliderId As Integer
    Private _Name As String
    Private _TransitionType As Integer
    Private _Speed As Long
    Private _ScrollDirection As Integer
    Private _TimeBetweenPanels As Long
    Private _Width As String
    Private _Height As String
    Private _AutoChangerOn As Boolean
    Private _ManualChanger As Boolean
    Private _StyleType As Integer
    Private _StyleFolder As String
    Private _ChangerArrowType As Integer
    Private _ChangerType As Integer
    Private _ChangerPosition As Integer
    Private _ChangerHorizontalAlign As Integer
    Private _ChangerWidth As Integer
    Private _ChangerHeight As Integer
    Private _ChangerAllowAbsolutePosition As Boolean
    Private _Active As Boolean
    ''' <summary>
    ''' The text-float settings start at zero and False, so an object built by hand without these
    ''' properties set still has defined values.
    ''' </summary>
    Private _TextFloatRows As Integer = 0
    Private _TextFloatPosTop As Integer = 0
    Private _TextFloatPosLeft As Integer = 0
    Private _TextFloatAllowPosChange As Boolean = False

    ''' <summary>
    ''' The enum properties below keep their values in Integer fields, so reading or writing them
    ''' converts implicitly between the enum and its number.
    ''' </summary>
    Enum tTransitionType
        None = 0
        Fading = 1
        Scrolling = 2
        QuickScroll = 3
    End Enum

    Enum tScrollDirection
        Left = 0
        Right = 1
        Top = 2
        Bottom = 3
    End Enum

    ''' <summary>
    ''' Manual is 1000, well away from the numbered styles 0 to 22, so the two ranges cannot
    ''' overlap.
    ''' </summary>
    Enum tStyleType
        [Manual] = 1000
        DefaultStyle = 0
        Style1 = 1
        Style2 = 2
        Style3 = 3
        Style4 = 4
        Style5 = 5
        Style6 = 6
        Style7 = 7
        Style8 = 8
        Style9 = 9
        Style10 = 10
        Lite_earth = 11
        Lite_sky = 12
        Vista_beige = 13
        Vista_blue = 14
        Vista_gray = 15
        Vista_green = 16
        Vista_purple = 17
        Xp_beige = 18
        Xp_blue_dark = 19
        Xp_gray_dark = 20
        Xp_green_dark = 21
        Xp_purple_dark = 22
    End Enum

    Enum tChangerArrowType
        Side1 = 0
        Side2 = 1
        BothSides = 2
    End Enum

    Enum tChangerType
        Arrow = 0
        Number = 1
        Both = 2
    End Enum

    Enum tChangerPosition
        Top = 0
        Bottom = 1
        Left = 2
        Right = 3
    End Enum

    Enum tChangerHorizontalAlign
        Left = 0
        Right = 1
        Center = 2
    End Enum

    ''' <summary>
    ''' Runs CheckCache on a new Functions.Control each time a Slider is constructed, including once
    ''' per row while SliderList builds its list.
    ''' </summary>
    Public Sub New()
        Dim tCache As New Functions.Control
        tCache.CheckCache()
    End Sub

    Public Property SliderId() As Integer
        Get
            Return _SliderId
        End Get
        Set(ByVal Value As Integer)
            _SliderId = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    ''' <summary>
    ''' A database number with no matching member, such as 7, is stored and returned unchanged,
    ''' because the Integer field does not check the enum range.
    ''' </summary>
    Public Property TransitionType() As tTransitionType
        Get
            Return _TransitionType
        End Get
        Set(ByVal Value As tTransitionType)
            _TransitionType = Value
        End Set
    End Property

    ''' <summary>
    ''' Speed and TimeBetweenPanels are Long and are passed through without any scaling; the code
    ''' does not fix their unit.
    ''' </summary>
    Public Property Speed() As Long
        Get
            Return _Speed
        End Get
        Set(ByVal Value As Long)
            _Speed = Value
        End Set
    End Property

    Public Property ScrollDirection() As tScrollDirection
        Get
            Return _ScrollDirection
        End Get
        Set(ByVal Value As tScrollDirection)
            _ScrollDirection = Value
        End Set
    End Property

    Public Property TimeBetweenPanels() As Long
        Get
            Return _TimeBetweenPanels
        End Get
        Set(ByVal Value As Long)
            _TimeBetweenPanels = Value
        End Set
    End Property

    ''' <summary>
    ''' Width and Height are strings, so they can hold values such as "100%" as well as plain
    ''' numbers.
    ''' </summary>
    Public Property Width() As String
        Get
            Return _Width
        End Get
        Set(ByVal Value As String)
            _Width = Value
        End Set
    End Property

    Public Property Height() As String
        Get
            Return _Height
        End Get
        Set(ByVal Value As String)
            _Height = Value
        End Set
    End Property

    Public Property AutoChangerOn() As Boolean
        Get
            Return _AutoChangerOn
        End Get
        Set(ByVal Value As Boolean)
            _AutoChangerOn = Value
        End Set
    End Property

    Public Property ManualChanger() As Boolean
        Get
            Return _ManualChanger
        End Get
        Set(ByVal Value As Boolean)
            _ManualChanger = Value
        End Set
    End Property

    Public Property StyleType() As tStyleType
        Get
            Return _StyleType
        End Get
        Set(ByVal Value As tStyleType)
            _StyleType = Value
        End Set
    End Property

    Public Property StyleFolder() As String
        Get
            Return _StyleFolder
        End Get
        Set(ByVal Value As String)
            _StyleFolder = Value
        End Set
    End Property

    Public Property ChangerArrowType() As tChangerArrowType
        Get
            Return _ChangerArrowType
        End Get
        Set(ByVal Value As tChangerArrowType)
            _ChangerArrowType = Value
        End Set
    End Property

    Public Property ChangerType() As tChangerType
        Get
            Return _ChangerType
        End Get
        Set(ByVal Value As tChangerType)
            _ChangerType = Value
        End Set
    End Property

    Public Property ChangerPosition() As tChangerPosition
        Get
            Return _ChangerPosition
        End Get
        Set(ByVal Value As tChangerPosition)
            _ChangerPosition = Value
        End Set
    End Property

    Public Property ChangerHorizontalAlign() As tChangerHorizontalAlign
        Get
            Return _ChangerHorizontalAlign
        End Get
        Set(ByVal Value As tChangerHorizontalAlign)
            _ChangerHorizontalAlign = Value
        End Set
    End Property

    Public Property ChangerWidth() As Integer
        Get
            Return _ChangerWidth
        End Get
        Set(ByVal Value As Integer)
            _ChangerWidth = Value
        End Set
    End Property

    Public Property ChangerHeight() As Integer
        Get
            Return _ChangerHeight
        End Get
        Set(ByVal Value As Integer)
            _ChangerHeight = Value
        End Set
    End Property

    Public Property ChangerAllowAbsolutePosition() As Boolean
        Get
            Return _ChangerAllowAbsolutePosition
        End Get
        Set(ByVal Value As Boolean)
            _ChangerAllowAbsolutePosition = Value
        End Set
    End Property

    Public Property Active() As Boolean
        Get
            Return _Active
        End Get
        Set(ByVal Value As Boolean)
            _Active = Value
        End Set
    End Property

    Public Property TextFloatRows() As Integer
        Get
            Return _TextFloatRows
        End Get
        Set(ByVal Value As Integer)
            _TextFloatRows = Value
        End Set
    End Property

    Public Property TextFloatPosTop() As Integer
        Get
            Return _TextFloatPosTop
        End Get
        Set(ByVal Value As Integer)
            _TextFloatPosTop = Value
        End Set
    End Property

    Public Property TextFloatPosLeft() As Integer
        Get
            Return _TextFloatPosLeft
        End Get
        Set(ByVal Value As Integer)
            _TextFloatPosLeft = Value
        End Set
    End Property

    Public Property TextFloatAllowPosChange() As Boolean
        Get
            Return _TextFloatAllowPosChange
        End Get
        Set(ByVal Value As Boolean)
            _TextFloatAllowPosChange = Value
        End Set
    End Property

    ''' <summary>
    ''' One panel of a slider. SliderId links it to Slider.SliderId, and Sort sets its place among
    ''' its slider's panels in the loaded list.
    ''' </summary>
    <Serializable()> Public Class Panel

        ''' <summary>
        ''' Own provider, which PanelsList uses to open the Customer connection for the panel query.
        ''' </summary>
        Dim tData As New DataProvider

        Private _SliderId As Integer
        Private _PanelId As Integer
        Private _Name As String
        Private _InnerHTML As String
        Private _Sort As Integer
        Private _Active As Boolean
        ''' <summary>
        ''' TextFloat defaults to an empty string rather than Nothing, so a panel built without a
        ''' value can still be concatenated into markup.
        ''' </summary>
        Private _TextFloat As String = ""
        Private _TextFloatPosTop As Integer = 0
        Private _TextFloatPosLeft As Integer = 0

        Public Sub New()
            Dim tCache As New Functions.Control
            tCache.CheckCache()
        End Sub

        Public Property SliderId() As Integer
            Get
                Return _SliderId
            End Get
            Set(ByVal Value As Integer)
                _SliderId = Value
            End Set
        End Property

        Public Property PanelId() As Integer
            Get
                Return _PanelId
            End Get
            Set(ByVal Value As Integer)
                _PanelId = Value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property
        Public Property InnerHTML() As String
            Get
                Return _InnerHTML
            End Get
            Set(ByVal Value As String)
                _InnerHTML = Value
            End Set
        End Property
        Public Property Sort() As Integer
            Get
                Return _Sort
            End Get
            Set(ByVal Value As Integer)
                _Sort = Value
            End Set
        End Property
        Public Property Active() As Boolean
            Get
                Return _Active
            End Get
            Set(ByVal Value As Boolean)
                _Active = Value
            End Set
        End Property

        Public Property TextFloat() As String
            Get
                Return _TextFloat
            End Get
            Set(ByVal Value As String)
                _TextFloat = Value
            End Set
        End Property

        Public Property TextFloatPosTop() As Integer
            Get
                Return _TextFloatPosTop
            End Get
            Set(ByVal Value As Integer)
                _TextFloatPosTop = Value
            End Set
        End Property

        Public Property TextFloatPosLeft() As Integer
            Get
                Return _TextFloatPosLeft
            End Get
            Set(ByVal Value As Integer)
                _TextFloatPosLeft = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns all active, non-hidden panels of every slider, not only this instance's. It is
        ''' an instance property only because it needs tData. The returned list is the cached
        ''' object, so changes made to it reach every later caller.
        ''' </summary>
        Public ReadOnly Property PanelsList() As List(Of Panel)
            Get
                ' Records how far the load got, so the error message shows the failing stage: 0
                ' for the cache lookup, 1 for opening the connection, 2 for the query, 3 for
                ' building the objects, and 4 for the cache insert. For example, a failed Fill
                ' reports [2].
                Dim Count As Integer = 0
                Try
                    ' With no current request, HttpContext.Current is Nothing, and this line
                    ' throws while Count is still 0.
                    Dim cCached As Object = System.Web.HttpContext.Current.Cache("DataTypes.SiteFunctions.Slider.Panel")
                    If cCached Is Nothing Then
                        Count = 1
                        tData.SetConnection(DataProvider.ConnectionType.Customer)

                        tData.objConn.Open()
                        Count = 2

                        ' Rows come out grouped by SliderId and then by Sort, with id breaking
                        ' ties, so the panels of each slider keep that order after Panels filters
                        ' them.
                        Dim StrSQL As String = "SELECT id, SliderId, Name, InnerHTML, Sort, Active, Hidden, TextFloat, TextFloatPosX, TextFloatPosY FROM tbl_Slider_Panels WHERE Active = 1 AND Hidden = 0 ORDER BY SliderId, Active, Sort, id"

                        Dim myCommand As New SqlClient.SqlDataAdapter(StrSQL, tData.objConn)
                        Dim myDataSet As New DataSet

                        myCommand.Fill(myDataSet, "tblResult")
                        ' The data is already in the DataSet, so the adapter and the connection
                        ' can be released before the objects are built.
                        myCommand.Dispose()

                        tData.objConn.Close()
                        Count = 3
                        Dim cList As New List(Of Panel)
                        ' A NULL column arrives as DBNull, and assigning DBNull to these String,
                        ' Integer or Boolean properties throws; the catch reports that as stage 3.
                        For Each myDR As DataRow In myDataSet.Tables(0).Rows

                            Dim tItem As New Panel
                            tItem.PanelId = myDR.Item("id")
                            tItem.SliderId = myDR.Item("SliderId")
                            tItem.Name = myDR.Item("Name")
                            tItem.InnerHTML = myDR.Item("InnerHTML")
                            tItem.Sort = myDR.Item("Sort")
                            tItem.Active = myDR.Item("Active")
                            tItem.TextFloat = myDR.Item("TextFloat")
                            ' The TextFloatPosX column fills TextFloatPosTop, and the
                            ' TextFloatPosY column fills TextFloatPosLeft.
                            tItem.TextFloatPosTop = myDR.Item("TextFloatPosX")
                            tItem.TextFloatPosLeft = myDR.Item("TextFloatPosY")

                            cList.Add(tItem)
                        Next
                        Count = 4

                        ' Cached with no absolute expiry and with Functions.Control.CacheExpire as
                        ' the sliding window, so each read within that window keeps the list
                        ' alive. Database changes stay invisible until the entry drops out.
                        System.Web.HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Slider.Panel", cList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        cCached = cList

                    End If

                    ' cCached is typed Object, so the return converts it to List(Of Panel) at run
                    ' time, whether it came from the cache or was just built.
                    Return cCached

                Catch ex As Exception
                    ' Wraps every failure with the stage number and the original message, and
                    ' keeps the original exception as InnerException.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Slider.Panel.PanelsList) [" & Count & "] " & ex.Message, ex)
                Finally
                    ' Runs on success and on failure alike, so the connection is closed even when
                    ' the query or the mapping throws.
                    tData.objConn.Close()
                End Try
            End Get
        End Property


    End Class

    ''' <summary>
    ''' Panels of this slider only, in the cached order. A new Panel is made just to reach
    ''' PanelsList, which also runs that Panel's constructor.
    ''' </summary>
    Public ReadOnly Property Panels() As List(Of Panel)
        Get
            Dim b As List(Of Panel) = New Slider.Panel().PanelsList()
            ' FindAll returns a new list, but it holds the same cached Panel objects. The Active
            ' test always passes for rows from PanelsList, whose query already demands Active = 1.
            Return b.FindAll(Function(n As Panel) _
                   n.SliderId = _SliderId And n.Active = True)

        End Get
    End Property

    ''' <summary>
    ''' Returns every slider in tbl_Slider, active or not, as one cached list shared by all callers.
    ''' Like PanelsList, it is an instance property only because it needs tData.
    ''' </summary>
    Public ReadOnly Property SliderList() As List(Of Slider)
        Get
            ' Same staging as in PanelsList: 0 for lookup, 1 for opening, 2 for the query, 3 for
            ' mapping rows and 4 for the cache insert.
            Dim Count As Integer = 0
            Try
                ' The key differs from the panel key, so sliders and panels are cached and expire
                ' separately.
                Dim cCached As Object = System.Web.HttpContext.Current.Cache("DataTypes.SiteFunctions.Slider")
                If cCached Is Nothing Then
                    Count = 1
                    tData.SetConnection(DataProvider.ConnectionType.Customer)

                    tData.objConn.Open()
                    Count = 2

                    ' With no WHERE and no ORDER BY, inactive sliders are included, and the order
                    ' is whatever the database returns; callers must check Active themselves.
                    Dim StrSQL As String = "SELECT id, Name, TransitionType, Speed, ScrollDirection, TimeBetweenPanels, Width, Height,AutoChangerOn, ManualChanger, StyleType, StyleFolder, ChangerArrowType, ChangerType, ChangerPosition, ChangerHorizontalAlign, ChangerWidth, ChangerHeight, ChangerAllowAbsolutePosition, Active, TextFloatRows, TextFloatPosX, TextFloatPosY, TextFloatAllowPosChange FROM tbl_Slider"

                    Dim myCommand As New SqlClient.SqlDataAdapter(StrSQL, tData.objConn)
                    Dim myDataSet As New DataSet

                    myCommand.Fill(myDataSet, "tblResult")
                    myCommand.Dispose()

                    tData.objConn.Close()
                    Count = 3
                    Dim cList As New List(Of Slider)
                    For Each myDR As DataRow In myDataSet.Tables(0).Rows

                        ' Each row becomes a new Slider, so CheckCache runs once for every slider
                        ' row during a reload.
                        Dim tItem As New Slider
                        tItem.SliderId = myDR.Item("id")
                        tItem.Name = myDR.Item("Name")
                        ' The numeric column is converted to the enum here; an unknown number is
                        ' kept as it is.
                        tItem.TransitionType = myDR.Item("TransitionType")
                        tItem.Speed = myDR.Item("Speed")
                        tItem.ScrollDirection = myDR.Item("ScrollDirection")
                        tItem.TimeBetweenPanels = myDR.Item("TimeBetweenPanels")
                        tItem.Width = myDR.Item("Width")
                        tItem.Height = myDR.Item("Height")
                        tItem.AutoChangerOn = myDR.Item("AutoChangerOn")
                        tItem.ManualChanger = myDR.Item("ManualChanger")
                        tItem.StyleType = myDR.Item("StyleType")
                        tItem.StyleFolder = myDR.Item("StyleFolder")
                        tItem.ChangerArrowType = myDR.Item("ChangerArrowType")
                        tItem.ChangerType = myDR.Item("ChangerType")
                        tItem.ChangerPosition = myDR.Item("ChangerPosition")
                        tItem.ChangerHorizontalAlign = myDR.Item("ChangerHorizontalAlign")
                        tItem.ChangerWidth = myDR.Item("ChangerWidth")
                        tItem.ChangerHeight = myDR.Item("ChangerHeight")
                        tItem.ChangerAllowAbsolutePosition = myDR.Item("ChangerAllowAbsolutePosition")
                        tItem.Active = myDR.Item("Active")
                        tItem.TextFloatRows = myDR.Item("TextFloatRows")
                        ' The TextFloatPosX column fills TextFloatPosTop, and the TextFloatPosY
                        ' column fills TextFloatPosLeft, matching the panel mapping.
                        tItem.TextFloatPosTop = myDR.Item("TextFloatPosX")
                        tItem.TextFloatPosLeft = myDR.Item("TextFloatPosY")
                        tItem.TextFloatAllowPosChange = myDR.Item("TextFloatAllowPosChange")

                        cList.Add(tItem)
                    Next
                    Count = 4

                    ' Same sliding expiry as the panel cache. Only after this entry expires will a
                    ' change to tbl_Slider be read again.
                    System.Web.HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Slider", cList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                    cCached = cList

                End If

                Return cCached

            Catch ex As Exception
                ' The message names SliderList and the stage, and the original exception is kept
                ' as InnerException.
                Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Slider.SliderList) [" & Count & "] " & ex.Message, ex)
            Finally
                ' Closes the connection whether loading succeeded or failed.
                tData.objConn.Close()
            End Try
        End Get
    End Property


End Class
End Namespace
