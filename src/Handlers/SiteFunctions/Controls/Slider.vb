' Builds a slideshow control for the active slider whose id is SliderId. It copies the slider's
' transition, speed, size, changer and style settings onto an OboutInc.Show.Show. Each slider
' panel becomes a Show panel containing the panel's HTML, rendered through a TextHandler that
' receives GlobalData and IsMobile. When float rows are configured, absolutely positioned float
' text blocks are added to the panel. If no active slider matches, an HTML comment Literal is
' returned instead.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Handlers.SiteFunctions.Controls
<Serializable()>
Public Class Slider
  Inherits Page

#Region "Properties"
	Private _GlobalData As DataTypes.GlobalData = Nothing
	Public WriteOnly Property GlobalData As DataTypes.GlobalData
		Set(value As DataTypes.GlobalData)
			_GlobalData = value
		End Set
	End Property

	Private _LanguageId As Integer
  Public Property LanguageId As Integer
		Get
			Return _LanguageId
		End Get
		Set(value As Integer)
      _LanguageId = value
    End Set
  End Property
	Private _IsMobile As Boolean = False
	Public Property IsMobile As Boolean
		Get
			Return _IsMobile
		End Get
		Set(value As Boolean)
			_IsMobile = value
		End Set
	End Property

	Private _SliderId As Integer
  Public Property SliderId As Integer
    Get
      Return _SliderId
    End Get
    Set(value As Integer)
      _SliderId = value
    End Set
  End Property
#End Region

#Region "Controls"
	Public ReadOnly Property Control As Web.UI.Control
    Get
      Dim [Step] As Integer = 0
      Try
        [Step] = 10
        Dim liSliders As New DataTypes.SiteFunctions.Slider() 'listItems
        ' Find returns the first slider that matches the id and is marked Active. Inactive sliders
        ' are treated like missing ones.
        Dim liSlider As DataTypes.SiteFunctions.Slider = liSliders.SliderList.Find(Function(n) n.SliderId = _SliderId And n.Active = True)
        If liSlider Is Nothing Then
          Return New Web.UI.WebControls.Literal() With {
            .Text = "<!-- Slider " & _SliderId & " not found -->"
          }
        End If
        'Create holder
        [Step] = 20
        Dim Slider As New OboutInc.Show.Show()
        [Step] = 30
        Slider.EnableViewState = False
        Slider.TransitionType = liSlider.TransitionType
        ' Only one speed property is set. Fading transitions use FadingSpeed, and all other
        ' transition types use ScrollingSpeed.
        If liSlider.TransitionType = DataTypes.SiteFunctions.Slider.tTransitionType.Fading Then
          Slider.FadingSpeed = liSlider.Speed
        Else
          Slider.ScrollingSpeed = liSlider.Speed
        End If
        Slider.ScrollDirection = liSlider.ScrollDirection
        Slider.TimeBetweenPanels = liSlider.TimeBetweenPanels
        Slider.Width = liSlider.Width
        Slider.Height = liSlider.Height
        ' ShowType 0 is used when the automatic changer is on, and 1 otherwise.
        If liSlider.AutoChangerOn = True Then
          Slider.ShowType = 0
        Else
          Slider.ShowType = 1
        End If
        Slider.ManualChanger = liSlider.ManualChanger
        'load style
        Select Case liSlider.StyleType
          Case DataTypes.SiteFunctions.Slider.tStyleType.DefaultStyle
            Slider.StyleFolder = ""
          Case DataTypes.SiteFunctions.Slider.tStyleType.Manual
            Slider.StyleFolder = liSlider.StyleFolder
          Case Else
            ' The enum member's name becomes the last segment of the style folder path under
            ' AppInfo.External/Obout/ShowStyles. DefaultStyle uses an empty folder, and Manual
            ' uses the slider's own StyleFolder.
            Slider.StyleFolder = AppInfo.External & "/Obout/ShowStyles/" & System.Enum.GetName(GetType(DataTypes.SiteFunctions.Slider.tStyleType), liSlider.StyleType)
        End Select
        'Changer options
        Slider.Changer.ArrowType = liSlider.ChangerArrowType
        Slider.Changer.Type = liSlider.ChangerType
        Slider.Changer.Position = liSlider.ChangerPosition
        Slider.Changer.HorizontalAlign = liSlider.ChangerHorizontalAlign
        Slider.Changer.Width = liSlider.ChangerWidth
        Slider.Changer.Height = liSlider.ChangerHeight
        Slider.Changer.AllowAbsolutePosition = liSlider.ChangerAllowAbsolutePosition

        'Add panels
        [Step] = 100
        ' We need a textHandler
        Dim eTextHandling As New Handlers.TextHandler() With {
          .GlobalData = _GlobalData,
          .IsMobile = _IsMobile
        }
        ' Panels are added in list order, and each becomes one Show panel.
        For Each rowPanel As DataTypes.SiteFunctions.Slider.Panel In liSlider.Panels
          ' Make the main frame for the text and the floating parts
          Dim panelHtml As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
          ' Fix the width in the content
          panelHtml.Style.Add("overflow", "hidden")
          panelHtml.Style.Add("width", "100%")
          panelHtml.Style.Add("height", "100%")

          panelHtml.Controls.Add(eTextHandling.Text(rowPanel.InnerHTML))
          ' The float wrapper is placed at the panel's TextFloatPosTop and TextFloatPosLeft in
          ' pixels. Its class includes the slider id so each slider can be styled separately.
          If liSlider.TextFloatRows > 0 Then
            Dim eMainFloatTextPanel As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            eMainFloatTextPanel.Style.Add("position", "absolute")
            eMainFloatTextPanel.Style.Add("top", rowPanel.TextFloatPosTop & "px")
            eMainFloatTextPanel.Style.Add("left", rowPanel.TextFloatPosLeft & "px")
            eMainFloatTextPanel.Attributes.Add("class", "TextFloatWrapper TextFloatWrapper" & rowPanel.SliderId)
            ' Check if any data exist for this text float field
            If rowPanel.TextFloat.Length > 0 Then
              ' TextFloat is split on '¤', and row i shows segment i if there is one. Example:
              ' with 3 rows and "A¤B", the output is TextFloat{id}_1 and _2 only. Segments beyond
              ' TextFloatRows are ignored.
              For i As Integer = 0 To liSlider.TextFloatRows - 1
                'TextFloat1_1
                If rowPanel.TextFloat.Split("¤"c).Length > i Then
                  eMainFloatTextPanel.Controls.Add(New Literal() With {
                    .Text = "<div id=""TextFloat" & rowPanel.SliderId & "_" & i + 1 & """ class=""TextFloat TextFloat" & i + 1 & """>" & rowPanel.TextFloat.Split("¤"c)(i) & "</div>"
                  })
                End If
              Next
            End If
            panelHtml.Controls.Add(eMainFloatTextPanel)
          End If

          ' Each panel's div is wrapped in a Show panel before it is added to the slider.
          Dim PanelItem As New OboutInc.Show.Panel()
          PanelItem.Controls.Add(panelHtml)
          Slider.AddPanel(PanelItem)
        Next

        Return Slider
      Catch ex As Exception
        Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.Slider.Control) [" & [Step] & "] " & ex.Message, ex)
      End Try
    End Get
  End Property
#End Region
End Class
End Namespace
