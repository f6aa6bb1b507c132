' Stands in for the AjaxControlToolkit library (not served by NuGet here). Written from the
' project's callers (MenuHandler.vb, Webshop/ProductHandler_Details.vb,
' SiteFunctions/Controls/Forms.vb, ErrorHandler.vb): only the types and members they use, rendered
' as plain HTML and inline script.
Imports System.Web
Imports System.Web.UI

Namespace AjaxControlToolkit

    Public Enum HorizontalSide
        Left
        Center
        Right
    End Enum

    Public Enum VerticalSide
        Top
        Bottom
    End Enum

    Public Enum CalendarPosition
        BottomLeft
    End Enum

    Public Enum NoBotState
        Valid
        InvalidBadResponse
        InvalidResponseTooSoon
        InvalidAddressTooActive
        InvalidBadSession
        InvalidUnknown
    End Enum

    Friend Module Extender
        ''' <summary>The client id of the control named id in the extender's naming container.</summary>
        Function TargetClientId(extender As Control, id As String) As String
            Dim t As Control = If(extender.NamingContainer Is Nothing, Nothing, extender.NamingContainer.FindControl(id))
            Return If(t Is Nothing, id, t.ClientID)
        End Function
    End Module

    ''' <summary>
    ''' Pins the target control at a corner or edge of the viewport (position:fixed keeps it there
    ''' while scrolling, so ScrollEffectDuration has no movement to animate).
    ''' </summary>
    Public Class AlwaysVisibleControlExtender
        Inherits Control
        Public Property TargetControlID As String
        Public Property VerticalOffset As Integer
        Public Property HorizontalOffset As Integer
        Public Property VerticalSide As VerticalSide
        Public Property HorizontalSide As HorizontalSide
        Public Property ScrollEffectDuration As Single

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim css As String = "position:fixed;z-index:1000;" & If(VerticalSide = AjaxControlToolkit.VerticalSide.Top, "top:", "bottom:") & VerticalOffset & "px;"
            Select Case HorizontalSide
                Case AjaxControlToolkit.HorizontalSide.Left : css &= "left:" & HorizontalOffset & "px"
                Case AjaxControlToolkit.HorizontalSide.Right : css &= "right:" & HorizontalOffset & "px"
                Case Else : css &= "left:50%;transform:translateX(-50%)"
            End Select
            writer.Write("<script>(function(e){if(e)e.style.cssText+=';" & css & "';})(document.getElementById('" & TargetClientId(Me, TargetControlID) & "'));</script>")
        End Sub
    End Class

    ''' <summary>Turns the target text box into the browser's own date picker.</summary>
    Public Class CalendarExtender
        Inherits Control
        Public Property TargetControlID As String
        Public Property PopupPosition As CalendarPosition

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<script>(function(e){if(e)e.type='date';})(document.getElementById('" & TargetClientId(Me, TargetControlID) & "'));</script>")
        End Sub
    End Class

    ''' <summary>Tab headers over the panels; a click on a header shows its panel only.</summary>
    Public Class TabContainer
        Inherits Control

        Public ReadOnly Property Tabs As ControlCollection
            Get
                Return Controls
            End Get
        End Property

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<div id=""" & ClientID & """ class=""ajax__tab_container""><div class=""ajax__tab_header"">")
            For Each t As TabPanel In Tabs
                writer.Write("<span class=""ajax__tab_tab""><a href=""#" & t.ClientID & """>" & HttpUtility.HtmlEncode(t.HeaderText) & "</a></span>")
            Next
            writer.Write("</div><div class=""ajax__tab_body"">")
            RenderChildren(writer)
            writer.Write("</div></div><script>(function(c){var h=c.children[0].children,p=c.children[1].children;" &
                "function s(i){for(var j=0;j<p.length;j++){p[j].style.display=j==i?'':'none';h[j].className=j==i?'ajax__tab_tab ajax__tab_active':'ajax__tab_tab';}}" &
                "for(var k=0;k<h.length;k++)h[k].firstChild.onclick=(function(i){return function(){s(i);return false;};})(k);s(0);" &
                "})(document.getElementById('" & ClientID & "'));</script>")
        End Sub
    End Class

    Public Class TabPanel
        Inherits Control
        Public Property HeaderText As String = ""

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<div id=""" & ClientID & """ class=""ajax__tab_panel"">")
            RenderChildren(writer)
            writer.Write("</div>")
        End Sub
    End Class

End Namespace
