' Loads slider definitions, their panels and the panels' captions from three database tables, and
' keeps each set as a list in the ASP.NET application cache. SliderList reads active sliders and
' parses their pipe-delimited key=value settings columns into typed properties and optional
' navigator option objects. Panel.PanelsList and Caption.CaptionsList each load every row of their
' table once and cache the result under its own key. The per-parent views, SliderV2.PanelsList and
' Panel.CaptionsList, create a throwaway instance only to reach the cached full list and then
' filter it by parent id, so later lookups within a cache period run no query. All three loaders
' read and write HttpContext.Current.Cache, so they need a current HTTP context.
Imports QuasaDex.Provider
Imports QuasaDex.Functions
Imports System.Data.SqlClient
Imports System.Web

Namespace DataTypes.SiteFunctions

	''' <summary>
	''' Serves both as one slider's record and as the entry point to the cached slider list. The
	''' field defaults below apply whenever a key is missing from the Settings column.
	''' </summary>
	<Serializable()> _
	Public Class SliderV2
		''' <summary>
		''' Only SliderList uses this provider, to open the Customer connection. Every instance gets
		''' its own provider, including each slider built while loading.
		''' </summary>
		Private tData As New DataProvider
		''' <summary>
		''' Links a slider to its panels. It stays 0 on a new instance, so PanelsList on an unloaded
		''' instance matches only panels stored with SliderId 0.
		''' </summary>
		Private _SliderId As Integer = 0
		Private _Name As String = ""
		Private _Width As Integer = 0
		Private _Height As Integer = 0
		''' <summary>
		''' Stored as an integer rather than a flag because SliderList accepts true, false or any
		''' number for the scalable key.
		''' </summary>
		Private _Scalable As Integer = 0
		' Navigators
		Private _NavigatorArrow As ArrowNavigatorOptions = Nothing
		Private _NavigatorBullet As BulletNavigatorOptions = Nothing
		Private _NavigatorThumbnail As ThumbnailNavigatorOptions = Nothing
		' Slides
		Private _Transition As TransitionsType = TransitionsType.SLIDE
		Private _TransitionsOrder As Integer = 1
		Private _CaptionPlayInMode As Integer = 1
		Private _CaptionPlayOutMode As Integer = 1
		Private _FillMode As Integer = 0
		Private _StartIndex As Integer = 0
		' Slider
		Private _AutoPlay As Boolean = False
		Private _LoopSlides As Integer = 1
		Private _AutoPlayInterval As Integer = 3000
		Private _PauseOnHover As Integer = 1
		Private _SlideDuration As Integer = 500
		Private _SlideSpacing As Integer = 0
		Private _DisplayPieces As Integer = 1
		Private _ParkingPosition As Integer = 0
		Private _PlayOrientation As Integer = 1
		Private _DragOrientation As Integer = 1
		''' <summary>
		''' Defaults to True, and SliderList overwrites it from the row.
		''' </summary>
		Private _Active As Boolean = True

		''' <summary>
		''' Every construction calls Control.CheckCache. That includes each slider SliderList builds
		''' per row and any temporary instance created just to reach the list.
		''' </summary>
		Public Sub New()
			Dim tControl As New Control
			tControl.CheckCache()
		End Sub

		Protected Friend Property SliderId() As Integer
			Get
				Return _SliderId
			End Get
			Set(ByVal value As Integer)
				_SliderId = value
			End Set
		End Property

		Protected Friend Property Name() As String
			Get
				Return _Name
			End Get
			Set(ByVal value As String)
				_Name = value
			End Set
		End Property

		Protected Friend Property Width() As Integer
			Get
				Return _Width
			End Get
			Set(ByVal value As Integer)
				_Width = value
			End Set
		End Property

		Protected Friend Property Height() As Integer
			Get
				Return _Height
			End Get
			Set(ByVal value As Integer)
				_Height = value
			End Set
		End Property


		Protected Friend Property Scalable() As Integer
			Get
				Return _Scalable
			End Get
			Set(ByVal value As Integer)
				_Scalable = value
			End Set
		End Property

		Protected Friend Property NavigatorArrow() As ArrowNavigatorOptions
			Get
				Return _NavigatorArrow
			End Get
			Set(value As ArrowNavigatorOptions)
				_NavigatorArrow = value
			End Set
		End Property
		Protected Friend Property NavigatorBullet() As BulletNavigatorOptions
			Get
				Return _NavigatorBullet
			End Get
			Set(value As BulletNavigatorOptions)
				_NavigatorBullet = value
			End Set
		End Property
		Protected Friend Property NavigatorThumbnail() As ThumbnailNavigatorOptions
			Get
				Return _NavigatorThumbnail
			End Get
			Set(value As ThumbnailNavigatorOptions)
				_NavigatorThumbnail = value
			End Set
		End Property


		Protected Friend Property Transition() As TransitionsType
			Get
				Return _Transition
			End Get
			Set(ByVal value As TransitionsType)
				_Transition = value
			End Set
		End Property
		Protected Friend Property TransitionsOrder() As Integer
			Get
				Return _TransitionsOrder
			End Get
			Set(ByVal value As Integer)
				_TransitionsOrder = value
			End Set
		End Property
		Protected Friend Property CaptionPlayInMode() As Integer
			Get
				Return _CaptionPlayInMode
			End Get
			Set(ByVal value As Integer)
				_CaptionPlayInMode = value
			End Set
		End Property
		Protected Friend Property CaptionPlayOutMode() As Integer
			Get
				Return _CaptionPlayOutMode
			End Get
			Set(ByVal value As Integer)
				_CaptionPlayOutMode = value
			End Set
		End Property
		Protected Friend Property FillMode() As Integer
			Get
				Return _FillMode
			End Get
			Set(ByVal value As Integer)
				_FillMode = value
			End Set
		End Property
		Protected Friend Property StartIndex() As Integer
			Get
				Return _StartIndex
			End Get
			Set(ByVal value As Integer)
				_StartIndex = value
			End Set
		End Property


		Protected Friend Property AutoPlay() As Boolean
			Get
				Return _AutoPlay
			End Get
			Set(ByVal value As Boolean)
				_AutoPlay = value
			End Set
		End Property
		Protected Friend Property LoopSlides() As Integer
			Get
				Return _LoopSlides
			End Get
			Set(ByVal value As Integer)
				_LoopSlides = value
			End Set
		End Property
		Protected Friend Property AutoPlayInterval() As Integer
			Get
				Return _AutoPlayInterval
			End Get
			Set(ByVal value As Integer)
				_AutoPlayInterval = value
			End Set
		End Property
		Protected Friend Property PauseOnHover() As Integer
			Get
				Return _PauseOnHover
			End Get
			Set(ByVal value As Integer)
				_PauseOnHover = value
			End Set
		End Property
		Protected Friend Property SlideDuration() As Integer
			Get
				Return _SlideDuration
			End Get
			Set(ByVal value As Integer)
				_SlideDuration = value
			End Set
		End Property
		Protected Friend Property SlideSpacing() As Integer
			Get
				Return _SlideSpacing
			End Get
			Set(ByVal value As Integer)
				_SlideSpacing = value
			End Set
		End Property
		Protected Friend Property DisplayPieces() As Integer
			Get
				Return _DisplayPieces
			End Get
			Set(ByVal value As Integer)
				_DisplayPieces = value
			End Set
		End Property
		Protected Friend Property ParkingPosition() As Integer
			Get
				Return _ParkingPosition
			End Get
			Set(ByVal value As Integer)
				_ParkingPosition = value
			End Set
		End Property
		Protected Friend Property PlayOrientation() As Integer
			Get
				Return _PlayOrientation
			End Get
			Set(ByVal value As Integer)
				_PlayOrientation = value
			End Set
		End Property
		Protected Friend Property DragOrientation() As Integer
			Get
				Return _DragOrientation
			End Get
			Set(ByVal value As Integer)
				_DragOrientation = value
			End Set
		End Property

		Protected Friend Property Active() As Boolean
			Get
				Return _Active
			End Get
			Set(ByVal value As Boolean)
				_Active = value
			End Set
		End Property

		''' <summary>
		''' Builds a temporary Panel only to reach the shared cached panel list, then keeps the
		''' panels whose SliderId matches. The order comes from the query's SliderId, Sort, id
		''' ordering, so a slider's panels arrive sorted by Sort and then id. FindAll returns a new
		''' list holding the same Panel objects, so changing one changes the cached copy that every
		''' request sees.
		''' </summary>
		Protected Friend ReadOnly Property PanelsList() As List(Of Panel)
			Get
				Return New Panel().PanelsList.FindAll(Function(n) n.SliderId = _SliderId)
			End Get
		End Property

		''' <summary>
		''' Arrow navigation options, filled only from the NavigatorArrowSettings column. Keys in
		''' that column that are not recognized are ignored and leave these defaults.
		''' </summary>
		Protected Friend Class ArrowNavigatorOptions

			Private _Skin As Integer = 0
			Private _ChanceToShow As Integer = 2
			Private _AutoCenter As Integer = 0
			Private _Scale As Boolean = True

			Public Property Skin() As Integer
				Get
					Return _Skin
				End Get
				Set(ByVal value As Integer)
					_Skin = value
				End Set
			End Property
			Public Property ChanceToShow() As Integer
				Get
					Return _ChanceToShow
				End Get
				Set(value As Integer)
					_ChanceToShow = value
				End Set
			End Property
			Public Property AutoCenter() As Integer
				Get
					Return _AutoCenter
				End Get
				Set(ByVal value As Integer)
					_AutoCenter = value
				End Set
			End Property
			Public Property Scale() As Boolean
				Get
					Return _Scale
				End Get
				Set(ByVal value As Boolean)
					_Scale = value
				End Set
			End Property

		End Class

		''' <summary>
		''' Bullet navigator options parsed from NavigatorBulletSettings. templateHTML derives the
		''' inner markup from Skin alone.
		''' </summary>
		Protected Friend Class BulletNavigatorOptions

			Private _Skin As Integer = 0
			Public Property Skin() As Integer
				Get
					Return _Skin
				End Get
				Set(ByVal value As Integer)
					_Skin = value
				End Set
			End Property
			Public ReadOnly Property templateHTML() As String
				Get
					' Skins 2, 3 and 20 share one number template and skin 18 adds class n. Every
					' other skin, including the default 0, yields an empty string.
					Select Case _Skin
						Case 2, 3, 20
							Return "<NumberTemplate></NumberTemplate>"
						Case 18
							Return "<Numbertemplate class=n></Numbertemplate>"
						Case Else
							Return ""
					End Select
				End Get
			End Property

			Private _ChanceToShow As Integer = 2
			Public Property ChanceToShow() As Integer
				Get
					Return _ChanceToShow
				End Get
				Set(ByVal value As Integer)
					_ChanceToShow = value
				End Set
			End Property
			Private _ActionMode As Integer = 1
			Public Property ActionMode() As Integer
				Get
					Return _ActionMode
				End Get
				Set(ByVal value As Integer)
					_ActionMode = value
				End Set
			End Property
			Private _AutoCenter As Integer = 0
			Public Property AutoCenter() As Integer
				Get
					Return _AutoCenter
				End Get
				Set(ByVal value As Integer)
					_AutoCenter = value
				End Set
			End Property
			Private _Lanes As Integer = 1
			Public Property Lanes() As Integer
				Get
					Return _Lanes
				End Get
				Set(ByVal value As Integer)
					_Lanes = value
				End Set
			End Property
			Private _SpacingX As Integer = 0
			Public Property SpacingX() As Integer
				Get
					Return _SpacingX
				End Get
				Set(ByVal value As Integer)
					_SpacingX = value
				End Set
			End Property
			Private _SpacingY As Integer = 0
			Public Property SpacingY() As Integer
				Get
					Return _SpacingY
				End Get
				Set(ByVal value As Integer)
					_SpacingY = value
				End Set
			End Property
			Private _Orientation As Integer = 1
			Public Property Orientation() As Integer
				Get
					Return _Orientation
				End Get
				Set(ByVal value As Integer)
					_Orientation = value
				End Set
			End Property
			Private _Scale As Boolean = True
			Public Property Scale() As Boolean
				Get
					Return _Scale
				End Get
				Set(ByVal value As Boolean)
					_Scale = value
				End Set
			End Property
		End Class

		''' <summary>
		''' Thumbnail navigator options parsed from NavigatorThumbnailSettings. Unlike the other
		''' navigators, AutoCenter defaults to 3, and the class carries its own size and container
		''' dimensions.
		''' </summary>
		Protected Friend Class ThumbnailNavigatorOptions

			Private _Skin As Integer = 0
			Public Property Skin() As Integer
				Get
					Return _Skin
				End Get
				Set(ByVal value As Integer)
					_Skin = value
				End Set
			End Property
			''' <summary>
			''' TypeShow is set from text by implicit conversion, so the settings value must be 1, 2
			''' or 3. Any other number is stored as is, because enum values are not range-checked.
			''' </summary>
			Public Enum tTypeShow
				Image = 1
				Text = 2
				ImageAndText = 3
			End Enum
			Private _TypeShow As tTypeShow = tTypeShow.Image
			Public Property TypeShow() As tTypeShow
				Get
					Return _TypeShow
				End Get
				Set(ByVal value As tTypeShow)
					_TypeShow = value
				End Set
			End Property
			Public ReadOnly Property templateHTML() As String
				Get
					' Skin 5 places two thumbnail templates around an inner div with class i.
					' Skins 7 and 8 emit an absolutely positioned template followed by a div with
					' class o, and skins 9 to 12 emit a single template. Every other skin falls
					' back to a full-size absolutely positioned template inside a wrapper,
					' followed by a div with class c.
					Select Case _Skin
						Case 5
							Return "<div class=""o"">" & vbNewLine & "<ThumbnailTemplate class=""b""></ThumbnailTemplate>" & vbNewLine & "<div class=""i""></div>" & vbNewLine & "<ThumbnailTemplate class=""f""></ThumbnailTemplate>" & vbNewLine & "</div>" & vbNewLine
						Case 7, 8
							Return "<ThumbnailTemplate class=""i"" style=""position:absolute;""></ThumbnailTemplate>" & vbNewLine & "<div class=""o""></div>" & vbNewLine
						Case 9, 10, 11, 12
							Return "<thumbnailtemplate class=""t""></thumbnailtemplate>" & vbNewLine
						Case Else
							Return "<div class=""w""><thumbnailtemplate style="" width: 100%; height: 100%; border: none;position:absolute; top: 0; left: 0;""></thumbnailtemplate></div>" & vbNewLine & "<div class=""c""> </div>" & vbNewLine
					End Select
				End Get
			End Property

			Private _ChanceToShow As Integer = 2
			Public Property ChanceToShow() As Integer
				Get
					Return _ChanceToShow
				End Get
				Set(ByVal value As Integer)
					_ChanceToShow = value
				End Set
			End Property
			Private _LoopThumbs As Integer = 1
			Public Property LoopThumbs() As Integer
				Get
					Return _LoopThumbs
				End Get
				Set(ByVal value As Integer)
					_LoopThumbs = value
				End Set
			End Property
			Private _ActionMode As Integer = 1
			Public Property ActionMode() As Integer
				Get
					Return _ActionMode
				End Get
				Set(ByVal value As Integer)
					_ActionMode = value
				End Set
			End Property
			Private _AutoCenter As Integer = 3
			Public Property AutoCenter() As Integer
				Get
					Return _AutoCenter
				End Get
				Set(ByVal value As Integer)
					_AutoCenter = value
				End Set
			End Property
			Private _Lanes As Integer = 1
			Public Property Lanes() As Integer
				Get
					Return _Lanes
				End Get
				Set(ByVal value As Integer)
					_Lanes = value
				End Set
			End Property
			Private _SpacingX As Integer = 0
			Public Property SpacingX() As Integer
				Get
					Return _SpacingX
				End Get
				Set(ByVal value As Integer)
					_SpacingX = value
				End Set
			End Property
			Private _SpacingY As Integer = 0
			Public Property SpacingY() As Integer
				Get
					Return _SpacingY
				End Get
				Set(ByVal value As Integer)
					_SpacingY = value
				End Set
			End Property
			Private _DisplayPieces As Integer = 1
			Public Property DisplayPieces() As Integer
				Get
					Return _DisplayPieces
				End Get
				Set(ByVal value As Integer)
					_DisplayPieces = value
				End Set
			End Property
			Private _ParkingPosition As Integer = 0
			Public Property ParkingPosition() As Integer
				Get
					Return _ParkingPosition
				End Get
				Set(ByVal value As Integer)
					_ParkingPosition = value
				End Set
			End Property
			Private _Orientation As Integer = 1
			Public Property Orientation() As Integer
				Get
					Return _Orientation
				End Get
				Set(ByVal value As Integer)
					_Orientation = value
				End Set
			End Property
			Private _Scale As Boolean = True
			Public Property Scale() As Boolean
				Get
					Return _Scale
				End Get
				Set(ByVal value As Boolean)
					_Scale = value
				End Set
			End Property
			Private _DisableDrag As Boolean = False
			Public Property DisableDrag() As Boolean
				Get
					Return _DisableDrag
				End Get
				Set(ByVal value As Boolean)
					_DisableDrag = value
				End Set
			End Property
			Private _ContainerWidth As Integer = 0
			Public Property ContainerWidth() As Integer
				Get
					Return _ContainerWidth
				End Get
				Set(ByVal value As Integer)
					_ContainerWidth = value
				End Set
			End Property
			Private _ContainerHeight As Integer = 0
			Public Property ContainerHeight() As Integer
				Get
					Return _ContainerHeight
				End Get
				Set(ByVal value As Integer)
					_ContainerHeight = value
				End Set
			End Property
			Private _Width As Integer = 100
			Public Property Width() As Integer
				Get
					Return _Width
				End Get
				Set(ByVal value As Integer)
					_Width = value
				End Set
			End Property
			Private _Height As Integer = 100
			Public Property Height() As Integer
				Get
					Return _Height
				End Get
				Set(ByVal value As Integer)
					_Height = value
				End Set
			End Property

		End Class

#Region "Panels"
		''' <summary>
		''' One slider image with an optional link. SliderId ties the panel to its slider, and Sort
		''' orders it within that slider.
		''' </summary>
		<Serializable()> _
		Protected Friend Class Panel
			Private tData As New DataProvider
			Private _PanelId As Integer = 0
			''' <summary>
			''' Matched against the slider's id by SliderV2.PanelsList.
			''' </summary>
			Private _SliderId As Integer = 0
			Private _Name As String = ""
			Private _Image As String = ""
			Private _LinkURL As String = ""
			Private _LinkNewWindow As Boolean = False
			Private _ThumbText As String = ""
			Private _Sort As Integer = 1
			Private _Hide As Boolean = False
			''' <summary>
			''' Stays empty until ImageFolder is first read, then holds the computed path for the
			''' rest of the instance's life.
			''' </summary>
			Private _ImageFolder As String = ""

			Public Property PanelId() As Integer
				Get
					Return _PanelId
				End Get
				Set(ByVal value As Integer)
					_PanelId = value
				End Set
			End Property
			Protected Friend Property SliderId() As Integer
				Get
					Return _SliderId
				End Get
				Set(ByVal value As Integer)
					_SliderId = value
				End Set
			End Property
			Public Property Name() As String
				Get
					Return _Name
				End Get
				Set(ByVal value As String)
					_Name = value
				End Set
			End Property
			Public Property Image() As String
				Get
					Return _Image
				End Get
				Set(ByVal value As String)
					_Image = value
				End Set
			End Property
			Public Property LinkURL() As String
				Get
					Return _LinkURL
				End Get
				Set(ByVal value As String)
					_LinkURL = value
				End Set
			End Property
			Public Property LinkNewWindow() As Boolean
				Get
					Return _LinkNewWindow
				End Get
				Set(ByVal value As Boolean)
					_LinkNewWindow = value
				End Set
			End Property
			Public Property ThumbText() As String
				Get
					Return _ThumbText
				End Get
				Set(ByVal value As String)
					_ThumbText = value
				End Set
			End Property
			Public Property Sort() As Integer
				Get
					Return _Sort
				End Get
				Set(value As Integer)
					_Sort = value
				End Set
			End Property
			Public Property Hide() As Boolean
				Get
					Return _Hide
				End Get
				Set(ByVal value As Boolean)
					_Hide = value
				End Set
			End Property
			''' <summary>
			''' Builds the folder path once per instance. While the field is empty, it puts
			''' Functions3DG.Files.BaseFolderName between slashes and appends gallery/; for example,
			''' a base name X gives /X/gallery/.
			''' </summary>
			Public ReadOnly Property ImageFolder() As String
				Get
					If _ImageFolder.Length = 0 Then
						_ImageFolder = "/" & Functions3DG.Files.BaseFolderName & "/gallery/"
					End If
					Return _ImageFolder
				End Get
			End Property

			''' <summary>
			''' Follows the same pattern as SliderV2.PanelsList: a temporary Caption reaches the
			''' cached caption list, which is filtered to this panel's id and kept in id order.
			''' </summary>
			Protected Friend ReadOnly Property CaptionsList() As List(Of Caption)
				Get
					Return New Caption().CaptionsList.FindAll(Function(n) n.PanelId = _PanelId)
				End Get
			End Property

			''' <summary>
			''' Returns every panel of every slider, not just those of this instance's slider. It
			''' uses the cached list when present; otherwise it queries the whole panels table, maps
			''' each row and caches the result. Hidden panels are included, and nothing here filters
			''' on Hide.
			''' </summary>
			Protected Friend ReadOnly Property PanelsList() As List(Of Panel)
				Get
					' Records how far loading got, so the wrapping exception message shows the
					' stage that failed: 10 connecting, 20 querying, 30 mapping rows, 40 caching.
					Dim iStep As Integer = 0
					Dim rData As DataSet
					Try
						' A missing or expired cache entry yields Nothing here and triggers a
						' reload. A present entry is returned without touching the database.
						Dim pCached As List(Of Panel) = DirectCast(HttpContext.Current.Cache("DataTypes.SiteFunctions.SliderV2.Panel"), List(Of Panel))
						If pCached Is Nothing Then

							iStep = 10
							tData.SetConnection(DataProvider.ConnectionType.Customer)
							tData.objConn.Open()
							iStep = 20
							Dim sSQL As String = "SELECT id, SliderId, Name, Image, Link, ThumbText, Sort, Hide FROM tbl_SliderV2_Panels ORDER BY SliderId, Sort, id"
							Dim da As New SqlClient.SqlDataAdapter(sSQL, tData.objConn)
							rData = New DataSet()
							da.Fill(rData, "tblResult")
							da.Dispose()
							' Closing right after Fill releases the connection before rows are
							' mapped. The Finally block closes it again, which SqlConnection
							' allows on an already closed connection.
							tData.objConn.Close()

							iStep = 30
							Dim p As New List(Of Panel)
							For Each r As DataRow In rData.Tables(0).Rows
								Dim iPanel As New Panel
								iPanel.PanelId = r("id")
								iPanel.SliderId = r("SliderId")
								iPanel.Name = r("Name")
								iPanel.Image = r("Image")
								' Link stores the URL and the new-window flag joined by a pipe;
								' for example, page.aspx|True gives URL page.aspx and
								' LinkNewWindow True. An empty Link gives an empty URL and False.
								' The flag part goes through CBool, so it must be Boolean or
								' numeric text. A non-empty Link with no pipe throws an index
								' error, which is reported at step 30.
								iPanel.LinkURL = If(r("Link").ToString.Length > 0, r("Link").ToString.Split("|")(0), "")
								iPanel.LinkNewWindow = If(r("Link").ToString.Length > 0, CBool(r("Link").ToString.Split("|")(1)), False)
								' Columns are assigned by implicit conversion, so a NULL in any
								' mapped column throws and fails the whole load at step 30 instead
								' of skipping the row.
								iPanel.ThumbText = r("ThumbText")
								iPanel.Sort = r("Sort")
								iPanel.Hide = r("Hide")

								p.Add(iPanel)
							Next
							iStep = 40
							' NoAbsoluteExpiration combined with Control.CacheExpire as a sliding
							' window keeps the list cached until it goes unread for that span.
							' Table changes are not seen until the entry expires.
							HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.SliderV2.Panel", p, Nothing, Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
							pCached = p
						End If
						Return pCached
					Catch ex As Exception
						' Wraps any failure with the property path and the step reached, keeping
						' the original exception as InnerException.
						Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.SliderV2.Panel.PanelsList) [" & iStep & "] " & ex.Message, ex)
					Finally
						tData.objConn.Close()
					End Try
				End Get
			End Property

#Region "Captions"
			''' <summary>
			''' One overlay on a panel. TransitionIn and TransitionOut hold the text NO until loaded
			''' values replace them.
			''' </summary>
			<Serializable()> _
			Protected Friend Class Caption
				Private tData As New DataProvider
				Private _CaptionId As Integer = 0
				Private _PanelId As Integer = 0
				Private _TransitionIn As String = "NO"
				Private _TransitionOut As String = "NO"
				Private _StyleCSS As String = ""
				Private _ContentHTML As String = ""
				Private _Hide As Boolean = False

				Public Property CaptionId() As Integer
					Get
						Return _CaptionId
					End Get
					Set(ByVal value As Integer)
						_CaptionId = value
					End Set
				End Property
				Public Property PanelId() As Integer
					Get
						Return _PanelId
					End Get
					Set(ByVal value As Integer)
						_PanelId = value
					End Set
				End Property

				Public Property TransitionIn() As String
					Get
						Return _TransitionIn
					End Get
					Set(value As String)
						_TransitionIn = value
					End Set
				End Property
				Public Property TransitionOut() As String
					Get
						Return _TransitionOut
					End Get
					Set(value As String)
						_TransitionOut = value
					End Set
				End Property
				Public Property StyleCSS() As String
					Get
						Return _StyleCSS
					End Get
					Set(ByVal value As String)
						_StyleCSS = value
					End Set
				End Property
				Public Property ContentHTML() As String
					Get
						Return _ContentHTML
					End Get
					Set(ByVal value As String)
						_ContentHTML = value
					End Set
				End Property
				Public Property Hide() As Boolean
					Get
						Return _Hide
					End Get
					Set(ByVal value As Boolean)
						_Hide = value
					End Set
				End Property

				''' <summary>
				''' Loads every caption of every panel the same way as Panel.PanelsList, cached
				''' under its own key and using the same stages 10 to 40.
				''' </summary>
				Protected Friend ReadOnly Property CaptionsList() As List(Of Caption)
					Get
						Dim iStep As Integer = 0
						Dim rData As DataSet
						Try
							Dim pCached As List(Of Caption) = DirectCast(HttpContext.Current.Cache("DataTypes.SiteFunctions.SliderV2.Panel.Caption"), List(Of Caption))
							If pCached Is Nothing Then

								iStep = 10
								tData.SetConnection(DataProvider.ConnectionType.Customer)
								tData.objConn.Open()
								iStep = 20
								' Ordering by PanelId and then id keeps each panel's captions in
								' id order after the per-panel filter.
								Dim sSQL As String = "SELECT id, PanelId, TransitionIn, TransitionOut, StyleCSS, ContentHTML, Hide FROM tbl_SliderV2_Panels_Captions ORDER BY PanelId, id"
								Dim da As New SqlClient.SqlDataAdapter(sSQL, tData.objConn)
								rData = New DataSet()
								da.Fill(rData, "tblResult")
								da.Dispose()
								tData.objConn.Close()

								iStep = 30
								Dim p As New List(Of Caption)
								For Each r As DataRow In rData.Tables(0).Rows
									Dim iCaption As New Caption
									iCaption.CaptionId = r("id")
									iCaption.PanelId = r("PanelId")
									iCaption.TransitionIn = r("TransitionIn")
									iCaption.TransitionOut = r("TransitionOut")
									iCaption.StyleCSS = r("StyleCSS")
									iCaption.ContentHTML = r("ContentHTML")
									' Hide is copied but not applied, so the cached list also
									' holds hidden captions.
									iCaption.Hide = r("Hide")
									p.Add(iCaption)
								Next
								iStep = 40
								HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.SliderV2.Panel.Caption", p, Nothing, Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
								pCached = p
							End If
							Return pCached
						Catch ex As Exception
							Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.SliderV2.Panel.Caption.CaptionsList) [" & iStep & "] " & ex.Message, ex)
						Finally
							tData.objConn.Close()
						End Try
					End Get
				End Property

			End Class
#End Region

		End Class
#End Region

#Region "Slider"
		''' <summary>
		''' SLIDE is the field default when the Settings column has no transition key.
		''' </summary>
		Protected Friend Enum TransitionsType
			SLIDE = 0
			FADE = 1
			NONE = 2
		End Enum
		''' <summary>
		''' Returns only sliders stored with Active = 1, from the cache when present. Otherwise it
		''' copies each row's fixed columns and parses its four text columns into settings and
		''' navigator objects before caching the list. Because it is an instance property, callers
		''' need some SliderV2, such as a new one, to reach the shared list.
		''' </summary>
		Public ReadOnly Property SliderList() As List(Of SliderV2)
			Get
				' Stages: 10 connecting, 20 querying, 30 starting the mapping, 100 to 160 within a
				' row (fixed columns, settings, then each navigator column), and 200 caching.
				Dim iStep As Integer = 0
				Dim rData As DataSet
				Try
					Dim pCached As List(Of SliderV2) = DirectCast(HttpContext.Current.Cache("DataTypes.SiteFunctions.SliderV2"), List(Of SliderV2))
					If pCached Is Nothing Then

						iStep = 10
						tData.SetConnection(DataProvider.ConnectionType.Customer)
						tData.objConn.Open()
						iStep = 20
						Dim sSQL As String = "SELECT id, Name, Width, Height, Settings, NavigatorArrowSettings, NavigatorBulletSettings, NavigatorThumbnailSettings, Active FROM tbl_SliderV2 WHERE (Active = 1)"
						Dim da As New SqlClient.SqlDataAdapter(sSQL, tData.objConn)
						rData = New DataSet()
						da.Fill(rData, "tblResult")
						da.Dispose()
						tData.objConn.Close()

						iStep = 30
						Dim p As New List(Of SliderV2)
						For Each r As DataRow In rData.Tables(0).Rows
							iStep = 100
							Dim iSlider As New SliderV2
							iSlider.SliderId = r("id")
							iSlider.Name = r("Name")
							iSlider.Width = r("Width")
							iSlider.Height = r("Height")

							Dim iSettingsKey As String
							Dim iSettingsValue As String
							iStep = 110

							' Settings holds key=value pairs separated by pipes; for example,
							' autoplay=True|slideduration=800 sets AutoPlay to True and
							' SlideDuration to 800. Keys match case-insensitively, and unknown
							' keys are ignored, leaving the defaults.
							If r("Settings").ToString.Length > 0 Then
								For i As Integer = 0 To r("Settings").ToString.Split("|").Length - 1
									iStep = 120
									iSettingsKey = r("Settings").ToString.Split("|")(i).Split("=")(0)
									' The value is everything after the first equals sign, so
									' a=b=c yields key a and value b=c. An entry with no equals
									' sign makes Substring run past the end and throw, reported at
									' step 120; this includes the empty entry left by a trailing
									' pipe.
									iSettingsValue = r("Settings").ToString.Split("|")(i).Substring(iSettingsKey.Length + 1)
									iStep = 130

									Select Case iSettingsKey.ToLower
										Case "scalable"
											' Accepts true or false in any case, otherwise numeric
											' text; for example, 2 gives 2 and abc gives 0. Among
											' the integer settings, this is the only one that
											' falls back instead of throwing.
											Select Case iSettingsValue.ToLower
												Case "true"
													iSlider.Scalable = 1
												Case "false"
													iSlider.Scalable = 0
												Case Else
													iSlider.Scalable = If(IsNumeric(iSettingsValue), CInt(iSettingsValue), 0)
											End Select
										Case "transition"
											' The remaining keys rely on implicit conversion from
											' text. A non-numeric value for an integer or enum
											' property throws and fails the whole load at step
											' 130, while AutoPlay accepts True, False or numeric
											' text.
											iSlider.Transition = iSettingsValue
										Case "transitionsorder"
											iSlider.TransitionsOrder = iSettingsValue
										Case "captionplayinmode"
											iSlider.CaptionPlayInMode = iSettingsValue
										Case "captionplayoutmode"
											iSlider.CaptionPlayOutMode = iSettingsValue
										Case "fillmode"
											iSlider.FillMode = iSettingsValue
										Case "startindex"
											iSlider.StartIndex = iSettingsValue
										Case "autoplay"
											iSlider.AutoPlay = iSettingsValue
										Case "loopslides"
											iSlider.LoopSlides = iSettingsValue
										Case "autoplayinterval"
											iSlider.AutoPlayInterval = iSettingsValue
										Case "pauseonhover"
											iSlider.PauseOnHover = iSettingsValue
										Case "slideduration"
											iSlider.SlideDuration = iSettingsValue
										Case "slidespacing"
											iSlider.SlideSpacing = iSettingsValue
										Case "displaypieces"
											iSlider.DisplayPieces = iSettingsValue
										Case "parkingposition"
											iSlider.ParkingPosition = iSettingsValue
										Case "playorientation"
											iSlider.PlayOrientation = iSettingsValue
										Case "dragorientation"
											iSlider.DragOrientation = iSettingsValue

									End Select
								Next
							End If
							iStep = 140
							' Each navigator column uses the same pipe-separated key=value scheme
							' and the same first-equals split. An empty column leaves that
							' navigator Nothing.
							If r("NavigatorArrowSettings").ToString.Length > 0 Then
								Dim iNavigator As New ArrowNavigatorOptions

								For i As Integer = 0 To r("NavigatorArrowSettings").ToString.Split("|").Length - 1
									Dim iKey As String = r("NavigatorArrowSettings").ToString.Split("|")(i).Split("=")(0)
									Dim iValue As String = r("NavigatorArrowSettings").ToString.Split("|")(i).Substring(iKey.Length + 1)
									Select Case iKey.ToLower
										Case "skin"
											iNavigator.Skin = iValue
										Case "chancetoshow"
											iNavigator.ChanceToShow = iValue
										Case "autocenter"
											iNavigator.AutoCenter = iValue
										Case "scale"
											iNavigator.Scale = iValue
									End Select
								Next
								' Attached to the slider only after every key has been read. A
								' parse error throws before this point and abandons the whole
								' list.
								iSlider.NavigatorArrow = iNavigator
							End If

							iStep = 150
							If r("NavigatorBulletSettings").ToString.Length > 0 Then
								Dim iNavigator As New BulletNavigatorOptions

								For i As Integer = 0 To r("NavigatorBulletSettings").ToString.Split("|").Length - 1
									Dim iKey As String = r("NavigatorBulletSettings").ToString.Split("|")(i).Split("=")(0)
									Dim iValue As String = r("NavigatorBulletSettings").ToString.Split("|")(i).Substring(iKey.Length + 1)
									Select Case iKey.ToLower
										Case "skin"
											iNavigator.Skin = iValue
										Case "chancetoshow"
											iNavigator.ChanceToShow = iValue
										Case "actionmode"
											iNavigator.ActionMode = iValue
										Case "autocenter"
											iNavigator.AutoCenter = iValue
										Case "lanes"
											iNavigator.Lanes = iValue
										Case "spacingx"
											iNavigator.SpacingX = iValue
										Case "spacingy"
											iNavigator.SpacingY = iValue
										Case "orientation"
											iNavigator.Orientation = iValue
										Case "scale"
											iNavigator.Scale = iValue
									End Select
								Next
								iSlider.NavigatorBullet = iNavigator
							End If

							iStep = 160
							' Thumbnail keys form the widest set, including the navigator's own
							' width, height and container size, which are separate from the
							' slider's Width and Height.
							If r("NavigatorThumbnailSettings").ToString.Length > 0 Then
								Dim iNavigator As New ThumbnailNavigatorOptions

								For i As Integer = 0 To r("NavigatorThumbnailSettings").ToString.Split("|").Length - 1
									Dim iKey As String = r("NavigatorThumbnailSettings").ToString.Split("|")(i).Split("=")(0)
									Dim iValue As String = r("NavigatorThumbnailSettings").ToString.Split("|")(i).Substring(iKey.Length + 1)
									Select Case iKey.ToLower
										Case "skin"
											iNavigator.Skin = iValue
										Case "typeshow"
											iNavigator.TypeShow = iValue
										Case "chancetoshow"
											iNavigator.ChanceToShow = iValue
										Case "loopthumbs"
											iNavigator.LoopThumbs = iValue
										Case "actionmode"
											iNavigator.ActionMode = iValue
										Case "autocenter"
											iNavigator.AutoCenter = iValue
										Case "lanes"
											iNavigator.Lanes = iValue
										Case "spacingx"
											iNavigator.SpacingX = iValue
										Case "spacingy"
											iNavigator.SpacingY = iValue
										Case "displaypieces"
											iNavigator.DisplayPieces = iValue
										Case "parkingposition"
											iNavigator.ParkingPosition = iValue
										Case "orientation"
											iNavigator.Orientation = iValue
										Case "scale"
											iNavigator.Scale = iValue
										Case "disabledrag"
											iNavigator.DisableDrag = iValue
										Case "containerwidth"
											iNavigator.ContainerWidth = iValue
										Case "containerheight"
											iNavigator.ContainerHeight = iValue
										Case "width"
											iNavigator.Width = iValue
										Case "height"
											iNavigator.Height = iValue
									End Select
								Next
								iSlider.NavigatorThumbnail = iNavigator
							End If


							' Active is copied from the row, but the query selects only rows with
							' Active = 1.
							iSlider.Active = r("Active")

							p.Add(iSlider)
						Next
						iStep = 200
						' Cached under its own key, separate from the panel and caption keys, so
						' the three lists expire independently.
						HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.SliderV2", p, Nothing, Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
						pCached = p
					End If
					Return pCached
				Catch ex As Exception
					' Failures are rethrown with the step reached, for example [130] for a bad
					' settings value. Nothing is cached on failure, so the next read runs the
					' query again.
					Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.SliderV2.SliderList) [" & iStep & "] " & ex.Message, ex)
				Finally
					tData.objConn.Close()
				End Try
			End Get
		End Property
#End Region

	End Class
End Namespace
