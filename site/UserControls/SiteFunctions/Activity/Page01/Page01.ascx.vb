''' <summary>An activity's page: title, dates, category (when Category) and the expanded text.</summary>
Public Class Page01
    Inherits UserControl
    Public Property LanguageId As Integer
    Public Property Category As Boolean
    Public Property Activity As QuasaDex.DataTypes.SiteFunctions.Activity.Post
    Public Property TextControl As Control
    Public Property DateDisplay As Functions3DG.Dates.tDisplayType
    Protected Body As PlaceHolder

    Private Sub Me_Init(sender As Object, e As EventArgs) Handles Me.Init
        Body.Controls.Add(TextControl)
    End Sub
End Class
