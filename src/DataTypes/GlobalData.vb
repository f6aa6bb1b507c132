' Holds a set of page-level switches and strings: many boolean flags, a title, meta values, two
' FancyBox name lists and a list of CSS file names. Nearly every member is a plain get/set over a
' private field or an auto-property, defaulting to False or an empty string. The exceptions are
' the two FancyBox name setters, which merge the assigned name into a semicolon-separated list
' without duplicates, and CssFilesAdd, which adds a file name only if no entry matches it ignoring
' case. Callers set only what they need and leave the rest at their defaults.
Namespace DataTypes
Public Class GlobalData
    Private _jQuery As Boolean = False
    Private _jQueryUI As Boolean = False
    Private _Datejs As Boolean = False
    Private _FancyBox As Boolean = False
    ''' <summary>
    ''' Semicolon-separated list of names, filled only through the FancyBoxGalleryName setter, so it
    ''' only grows during the object's life.
    ''' </summary>
    Private _FancyBoxGalleryName As String = ""
    ''' <summary>
    ''' Separate semicolon-separated list for single items, kept apart from the gallery list and
    ''' merged the same way.
    ''' </summary>
    Private _FancyBoxSingleItemName As String = ""
    Private _Fluidbar As Boolean = False
    Private _FluidbarVertical As Boolean = False
    Private _Title As String = ""
    Private _Meta_Keywords As String = ""
    Private _Meta_Description As String = ""
    ''' <summary>
    ''' Auto-property with no backing field of its own; it defaults to an empty string like the
    ''' other text values.
    ''' </summary>
    Public Property Meta_Image As String = ""
    Private _ShoppingCartJavascript As Boolean = False
    Public Property ShoppingCartJavascriptAdvanced As Boolean = False
    Private _jQueryHistory As Boolean = False
    Private _jNotify As Boolean = False
    Private _SuperFish As Boolean = False
    Private _MegaFish As Boolean = False
    Private _SpinJs As Boolean = False
    Private _PopoutScript As Boolean = False
    Private _PikaChoose As Boolean = False
    Private _jCarousel As Boolean = False
    Private _Touchwipe As Boolean = False

    ''' <summary>
    ''' Created once with the object and never replaced; CssFiles exposes it and CssFilesAdd fills
    ''' it.
    ''' </summary>
    Private _CssFiles As New List(Of String)

    Public Property HeadScript As String = ""
    Private _ElevateZoom As Boolean = False
    Private _MenuContentTop As String = ""
    Private _Jssor As Boolean = False
    Private _JssorDebug As Boolean = False
    Private _meanMenu As Boolean = False
    ''' <summary>
    ''' Unlike the other strings, this one starts with a non-empty default, which is kept until a
    ''' caller assigns a new value.
    ''' </summary>
    Private _meanMenuObject As String = "#mainnav nav"
    Private _jQueryCookies As Boolean = False
    Public Property jQuerypImage As Boolean = False
    Public Property jQuerypImageObject As String = ""
    Public Property lightwidget As Boolean = False
    Public Property instagram_zenvelio As Boolean = False
    Public Property checkoutPayson As Boolean = False
    Public Property checkoutPaysonDebug As Boolean = False
    Public Property Modernizr As Boolean = False
    Public Property verticalTimeline As Boolean = False
    Public Property FontAwesome As Boolean = False
    Public Property GalleryFilter As Boolean = False
    Public Property AnalyticsAddon As String = ""
    Public Property AnalyticsDebug As Boolean = False
    Public Property KlarnaScript As Boolean = False
    Public Property checkoutKlarnaCo As Boolean = False
    Public Property checkoutKlarnaPyaments As Boolean = False
    Public Property Tabs As Boolean = False
    Public Property Swipe As Boolean = False
    
    ''' <summary>
    ''' Protected Friend, so only code in the same assembly or in derived classes can read or set
    ''' it.
    ''' </summary>
    Protected Friend Property useCaptcha As Boolean = False


    Public Property jQuery() As Boolean
        Get
            Return _jQuery
        End Get
        Set(value As Boolean)
            _jQuery = value
        End Set
    End Property

    Public Property jQueryUI() As Boolean
        Get
            Return _jQueryUI
        End Get
        Set(value As Boolean)
            _jQueryUI = value
        End Set
    End Property

    Public Property Datejs() As Boolean
        Get
            Return _Datejs
        End Get
        Set(value As Boolean)
            _Datejs = value
        End Set
    End Property

    Public Property FancyBox() As Boolean
        Get
            Return _FancyBox
        End Get
        Set(value As Boolean)
            _FancyBox = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning merges rather than replaces. Starting from "", setting "a" gives "a", then "b"
    ''' gives "a;b", and setting "a" again leaves "a;b".
    ''' </summary>
    Public Property FancyBoxGalleryName() As String
        Get
            Return _FancyBoxGalleryName
        End Get
        Set(value As String)
            _FancyBoxGalleryName = AddFancyBoxGallery(value)
        End Set
    End Property

    Public Property FancyBoxSingleItemName() As String
        Get
            Return _FancyBoxSingleItemName
        End Get
        Set(value As String)
            _FancyBoxSingleItemName = AddFancyBoxSingleItem(value)
        End Set
    End Property

    ''' <summary>
    ''' Returns the new value of the whole list. An empty list becomes just the value, with no
    ''' leading semicolon. Otherwise the current text is split on ";" and each part is compared with
    ''' the value. A match returns the list unchanged; with no match the value is appended after a
    ''' semicolon.
    ''' </summary>
    Private Function AddFancyBoxGallery(value As String) As String
        If Me._FancyBoxGalleryName.Length = 0 Then
            Return value
        Else
            ' The split is recomputed on each pass; the loop runs once per existing entry.
            For i As Integer = 0 To Me._FancyBoxGalleryName.Split(";").Length - 1
                If Me._FancyBoxGalleryName.Split(";")(i) = value Then
                    Return Me._FancyBoxGalleryName
                End If
            Next
            Return Me._FancyBoxGalleryName & ";" & value
        End If
    End Function

    ''' <summary>
    ''' Same merge rule as AddFancyBoxGallery, applied to the single-item list. Setting "x" on "x;y"
    ''' keeps "x;y", and setting "z" gives "x;y;z".
    ''' </summary>
    Private Function AddFancyBoxSingleItem(value As String) As String
        If Me._FancyBoxSingleItemName.Length = 0 Then
            Return value
        Else
            For i As Integer = 0 To Me._FancyBoxSingleItemName.Split(";").Length - 1
                If Me._FancyBoxSingleItemName.Split(";")(i) = value Then
                    Return Me._FancyBoxSingleItemName
                End If
            Next
            Return Me._FancyBoxSingleItemName & ";" & value
        End If
    End Function

    Public Property Fluidbar() As Boolean
        Get
            Return _Fluidbar
        End Get
        Set(value As Boolean)
            _Fluidbar = value
        End Set
    End Property

    Public Property FluidbarVertical() As Boolean
        Get
            Return _FluidbarVertical
        End Get
        Set(value As Boolean)
            _FluidbarVertical = value
        End Set
    End Property
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(value As String)
            _Title = value
        End Set
    End Property
    Public Property Meta_Keywords() As String
        Get
            Return _Meta_Keywords
        End Get
        Set(value As String)
            _Meta_Keywords = value
        End Set
    End Property
    Public Property Meta_Description() As String
        Get
            Return _Meta_Description
        End Get
        Set(value As String)
            _Meta_Description = value
        End Set
    End Property

    Public Property ShoppingCartJavascript() As Boolean
        Get
            Return _ShoppingCartJavascript
        End Get
        Set(value As Boolean)
            _ShoppingCartJavascript = value
        End Set
    End Property
    Public Property jQueryHistory() As Boolean
        Get
            Return _jQueryHistory
        End Get
        Set(value As Boolean)
            _jQueryHistory = value
        End Set
    End Property
    Public Property jNotify() As Boolean
        Get
            Return _jNotify
        End Get
        Set(value As Boolean)
            _jNotify = value
        End Set
    End Property
    Public Property SuperFish() As Boolean
        Get
            Return _SuperFish
        End Get
        Set(value As Boolean)
            _SuperFish = value
        End Set
    End Property
    Public Property MegaFish() As Boolean
        Get
            Return _MegaFish
        End Get
        Set(value As Boolean)
            _MegaFish = value
        End Set
    End Property
    Public Property SpinJs() As Boolean
        Get
            Return _SpinJs
        End Get
        Set(value As Boolean)
            _SpinJs = value
        End Set
    End Property
    Public Property PopoutScript() As Boolean
        Get
            Return _PopoutScript
        End Get
        Set(value As Boolean)
            _PopoutScript = value
        End Set
    End Property
    Public Property PikaChoose() As Boolean
        Get
            Return _PikaChoose
        End Get
        Set(value As Boolean)
            _PikaChoose = value
        End Set
    End Property
    Public Property jCarousel() As Boolean
        Get
            Return _jCarousel
        End Get
        Set(value As Boolean)
            _jCarousel = value
        End Set
    End Property
    Public Property Touchwipe() As Boolean
        Get
            Return _Touchwipe
        End Get
        Set(value As Boolean)
            _Touchwipe = value
        End Set
    End Property
    ''' <summary>
    ''' ReadOnly only stops the list from being replaced. Callers get the same instance and can add
    ''' to it directly, which skips the duplicate check in CssFilesAdd.
    ''' </summary>
    Public ReadOnly Property CssFiles() As List(Of String)
        Get
            Return _CssFiles
        End Get
    End Property
    ''' <summary>
    ''' Both sides are lowercased before comparing, so the first spelling added wins. Adding
    ''' "Site.css" and then "site.CSS" keeps only "Site.css". It returns True whether or not
    ''' anything was added.
    ''' </summary>
    Public Function CssFilesAdd(CssFile As String) As Boolean
        If Not _CssFiles.Exists(Function(n) n.ToLower = CssFile.ToLower) Then
            _CssFiles.Add(CssFile)
        End If
        Return True
    End Function
    Public Property ElevateZoom() As Boolean
        Get
            Return _ElevateZoom
        End Get
        Set(value As Boolean)
            _ElevateZoom = value
        End Set
    End Property
    Public Property MenuContentTop() As String
        Get
            Return _MenuContentTop
        End Get
        Set(value As String)
            _MenuContentTop = value
        End Set
    End Property
    Public Property Jssor() As Boolean
        Get
            Return _Jssor
        End Get
        Set(value As Boolean)
            _Jssor = value
        End Set
    End Property
    Public Property JssorDebug() As Boolean
        Get
            Return _JssorDebug
        End Get
        Set(value As Boolean)
            _JssorDebug = value
        End Set
    End Property
    Public Property meanMenu() As Boolean
        Get
            Return _meanMenu
        End Get
        Set(value As Boolean)
            _meanMenu = value
        End Set
    End Property
    ''' <summary>
    ''' Plain replacement, unlike the FancyBox name setters: assigning here discards the "#mainnav
    ''' nav" default.
    ''' </summary>
    Public Property meanMenuObject() As String
        Get
            Return _meanMenuObject
        End Get
        Set(value As String)
            _meanMenuObject = value
        End Set
    End Property

    Public Property jQueryCookies() As Boolean
        Get
            Return _jQueryCookies
        End Get
        Set(value As Boolean)
            _jQueryCookies = value
        End Set
    End Property

End Class

End Namespace
