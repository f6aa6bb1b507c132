' Renders a web control's HTML output into a string through an HtmlTextWriter backed by a
' StringBuilder.
Imports System.Web.UI
Imports System.IO
Imports System.Text

Namespace Functions
    Public Class Rendering

        Protected Friend Shared Function RenderControlToHtml(ByVal ControlToRender As System.Web.UI.Control) As String
            Dim builder As New StringBuilder()

            Dim writer As New StringWriter(builder)
            Dim textWriter As New HtmlTextWriter(writer)


            ' The control writes through the writer chain into the builder, whose contents are
            ' returned once rendering ends.
            ControlToRender.RenderControl(textWriter)
            Return builder.ToString()
        End Function
    End Class
End Namespace
