' Assembles the product-page pieces that concern wishlist state, access rules, login prompts,
' image URLs, the image gallery and article number and name lookups. Each property reads shared
' state kept elsewhere in the partial class, such as _WebshopSettings, _ProductId, _LanguageId and
' _IsMobile, along with helpers like ThisProduct, ThisCategory, ThisMainProduct and
' AlternativeData. For a product treated as an alternative, several values come from the main
' product instead, and the image lists are narrowed to the names in AlternativeData.ImagesList.
' Every relative image URL goes through imageByType, which picks a size-specific file suffix and
' falls back when an optional variant file is missing on disk. The gallery is built as raw HTML
' literals inside plain controls, with inline jQuery handlers for fading, zoom and swipe.
Imports System.Web.UI.WebControls
Imports Functions3DG.TextsStandardEnum
Imports QuasaDex.SharedDataFunctions
Imports QuasaDex.DataTypes.Webshop.WebshopEnums

Namespace Handlers.Webshop
Partial Public Class ProductHandler
	Inherits System.Web.UI.Page

	Public ReadOnly Property Wishlist As Boolean
		Get
			Return _WebshopSettings.Wishlist
		End Get
	End Property
	''' <summary>
	''' When the wishlist setting is off, this returns an empty UserControl. Otherwise it loads the
	''' wishlist user control and sets its properties by name through reflection. That control must
	''' expose public settable properties named ProductId, WishListInfo and WishListAdd, because
	''' each GetProperty result is used without a check.
	''' </summary>
	Public ReadOnly Property WishlistControl As System.Web.UI.Control
		Get
			Dim rControl As New System.Web.UI.UserControl
			If Me.Wishlist Then
				Dim PropertyInfo As Reflection.PropertyInfo
				rControl = Me.LoadControl("~/UserControls/Webshop/Products/WishList/WishList1/WishList1.ascx")
				Dim Texts As New QuasaDex.DataTypes.TextsStandard With {.LanguageId = _LanguageId}
				Dim Login As New LoginHandler
				' The LoginHandler instance is indexed by the protection function, and the Boolean
				' result decides whether the user counts as a logged-in webshop member.
				If Login(QuasaDex.DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember) Then
					Dim WishList As New QuasaDex.DataTypes.Webshop.MemberWishlist
					PropertyInfo = rControl.GetType().GetProperty("ProductId")
					PropertyInfo.SetValue(rControl, _ProductId, Nothing)
					' An entry matches only when both the user GUID and the product id agree. A
					' match puts the "added" text into WishListInfo, and no match puts the "add"
					' text into WishListAdd, so the control gets exactly one of the two texts.
					If WishList.Wishlist.Exists(Function(p) p.LoginGUID = Login.GetUserGUID And p.ProductId = _ProductId) Then
						PropertyInfo = rControl.GetType().GetProperty("WishListInfo")
						PropertyInfo.SetValue(rControl, Texts.Text(Functions3DG.TextsStandardEnum.Standard.Standard, Functions3DG.TextsStandardEnum.Webshop.WishlistTextAdded), Nothing)
					Else
						PropertyInfo = rControl.GetType().GetProperty("WishListAdd")
						PropertyInfo.SetValue(rControl, Texts.Text(Functions3DG.TextsStandardEnum.Standard.Standard, Functions3DG.TextsStandardEnum.Webshop.WishlistTextAdd), Nothing)
					End If
				Else
					' A visitor who is not logged in never gets ProductId set on the control; only
					' the not-logged-in text is passed.
					PropertyInfo = rControl.GetType().GetProperty("WishListInfo")
					PropertyInfo.SetValue(rControl, Texts.Text(Functions3DG.TextsStandardEnum.Standard.Standard, Functions3DG.TextsStandardEnum.Webshop.WishListNotLoggedIn), Nothing)
				End If
			End If
			Return rControl
		End Get
	End Property

	''' <summary>
	''' The checks run in a fixed order, and the first failing check returns False. A missing
	''' product or category denies access. Member and reseller shops that disallow browsing without
	''' logon then demand the matching login. Finally, a hidden product, a blocked category or a
	''' reseller-only category is checked, in that priority, so only the first of these that applies
	''' is evaluated.
	''' </summary>
	Public ReadOnly Property IsAllowed As Boolean
		Get
			Dim Login As New LoginHandler
			' tRow is a step marker that is copied into the rethrown exception message. Here it
			' only ever holds 10 or 100.
			Dim tRow As Integer = 0
			tRow = 10

			Try
				tRow = 100
				If ThisProduct() Is Nothing Then Return False
				If ThisCategory() Is Nothing Then Return False
				If _WebshopSettings.Type = QuasaDex.DataTypes.Webshop.Settings.tType.Member AndAlso _WebshopSettings.MenuWithoutLogon = False AndAlso Not Login(QuasaDex.DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember) Then Return False
				If _WebshopSettings.Type = QuasaDex.DataTypes.Webshop.Settings.tType.Reseller AndAlso _WebshopSettings.MenuWithoutLogon = False AndAlso Not Login(QuasaDex.DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller) Then Return False
				' A hidden product needs a reseller login and an entry with Access = True in that
				' reseller's ProductsList. For example, reseller R logged in with ProductsList
				' holding product 5 with Access True lets product 5 through, while the same entry
				' with Access False returns False.
				If ThisProduct.Hidden Then
					If Not Login(QuasaDex.DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller) Then
						Return False
					Else
						Dim Resellers = (New QuasaDex.DataTypes.Webshop.Reseller).Resellers.Find(Function(r) r.LoginGUID = Login.GetUserGUID)
						If Not Resellers.ProductsList.Exists(Function(p) p.ProductId = ThisProduct.ProductId And p.Access = True) Then Return False
					End If
				ElseIf ThisCategory.Blocked Then
					If Not Login(QuasaDex.DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller) Then
						Return False
					Else
						Dim Resellers = (New QuasaDex.DataTypes.Webshop.Reseller).Resellers.Find(Function(r) r.LoginGUID = Login.GetUserGUID)
						If Not Resellers.CategoryList.Exists(Function(c) c.CategoryId = ThisCategory.CategoryId And c.Access = True) Then Return False
					End If
				ElseIf ThisCategory.OnlyResellers Then
					If Not Login(QuasaDex.DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller) Then Return False
				End If
				Return True
			Catch ex As Exception
				' Any failure is wrapped with the step marker and the original message, and the
				' original exception is kept as the inner exception.
				Throw New Exception("Unable to determine state (Handlers.Webshop.ProductHandler.IsAllowed) [" & tRow & "] " & ex.Message, ex)
			Finally
				Login = Nothing
			End Try
		End Get
	End Property

	''' <summary>
	''' The login type follows the same three reseller conditions that IsAllowed tests. If any of
	''' them holds, a reseller login is offered; otherwise a member login is offered.
	''' </summary>
	Public ReadOnly Property LoginControl As System.Web.UI.Control
		Get
			Dim Control As New QuasaDex.Handlers.SiteFunctions.Controls.PasswordProtection With {.LanguageId = _LanguageId, .GlobalData = _GlobalData, .IsMobile = _IsMobile}
			If ThisProduct.Hidden OrElse ThisCategory.Blocked OrElse ThisCategory.OnlyResellers Then
				Control.FromFunction = QuasaDex.DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller
			Else
				Control.FromFunction = QuasaDex.DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember
			End If
			Return Control.LoginSiteControl
		End Get
	End Property

	''' <summary>
	''' For an alternative product, the images come from the main product. When
	''' AlternativeData.ImagesList is non-empty, only images whose Image name appears in it are
	''' kept. An index past the end yields the no_image placeholder path when the index is 0 and an
	''' empty string otherwise. For example, with 2 images, index 2 gives "" and index 1 gives the
	''' second image.
	''' </summary>
	Public ReadOnly Property ImageMain(Optional ImageType As tImageType = tImageType.Thumb, Optional ImageIndex As Integer = 0) As String
		Get
			Dim oImages As New List(Of QuasaDex.DataTypes.Webshop.ProductImage)
			If IsAlternativeProduct = True Then
				' The images are copied into a new list so that the RemoveAll below trims only
				' this local list and not the main product's collection.
				oImages.AddRange(ThisMainProduct().ProductImages)
				If AlternativeData.ImagesList.Count > 0 Then
					'Remove non alternative images
					oImages.RemoveAll(Function(n) AlternativeData.ImagesList.Exists(Function(f) f = n.Image) = False)
				End If
			Else
				oImages = ThisProduct().ProductImages
			End If

			If oImages.Count > ImageIndex Then
				Return imageByType(oImages(ImageIndex), ImageType)
			ElseIf ImageIndex = 0 Then
				Return "/" & Functions3DG.Files.BaseFolderName & "/" & Functions3DG.Files.WebshopFolderName & "/no_image.jpg"
			Else
				Return ""
			End If
		End Get
	End Property

	''' <summary>
	''' An absolute http or https address, matched without regard to case, is returned unchanged for
	''' every image type. Otherwise the stored Image name is treated as a file name without
	''' extension in the product folder, and a suffix is chosen per type. MapPath lets optional
	''' variants be tested on disk before they are used.
	''' </summary>
	Private ReadOnly Property imageByType(ImageItem As QuasaDex.DataTypes.Webshop.ProductImage, Optional ImageType As tImageType = tImageType.Full) As String
		Get
			If Text.RegularExpressions.Regex.IsMatch(ImageItem.Image, "^https?://", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
				'External url
				Return ImageItem.Image
			Else
				Dim ImagePath = "/" & Functions3DG.Files.BaseFolderName & "/" & Functions3DG.Files.WebshopFolderName & "/" & Functions3DG.Files.WebshopProductFolderName & "/"

				Dim ImagePathMapped = System.Web.HttpContext.Current.Server.MapPath(ImagePath)

				Select Case ImageType
					Case tImageType.Tiny
						' Tiny uses the _tny file only when TinyMaxHeight is positive and that
						' file exists. For an image named abc, the result is ".../abc_tny.jpg" in
						' that case and ".../abc_tn.jpg" otherwise.
						Return ImagePath & ImageItem.Image & If(_WebshopSettings.TinyMaxHeight > 0 AndAlso System.IO.File.Exists(ImagePathMapped & ImageItem.Image & "_tny.jpg"), "_tny", "_tn") & ".jpg"
					Case tImageType.Thumb
						Return ImagePath & ImageItem.Image & "_tn.jpg"
					Case tImageType.Base
						' Base uses _tnm only when ImageBaseMaxHeight is positive and abc_tnm.jpg
						' exists; otherwise it falls back to the plain abc.jpg.
						Return ImagePath & ImageItem.Image & If(_WebshopSettings.ImageBaseMaxHeight > 0 AndAlso System.IO.File.Exists(ImagePathMapped & ImageItem.Image & "_tnm.jpg"), "_tnm", "") & ".jpg"
					Case tImageType.Mobile, tImageType.Full
						' Mobile and Full behave the same: the _mobile variant is used only for a
						' mobile request when that file exists on disk.
						Return ImagePath & ImageItem.Image & If(_IsMobile AndAlso System.IO.File.Exists(ImagePathMapped & ImageItem.Image & "_mobile.jpg"), "_mobile.jpg", ".jpg")
					Case Else
						Return ""
				End Select
			End If
		End Get
	End Property

	''' <summary>
	''' This counts the product's own images with no alternative filtering, so it can be non-zero
	''' while the filtered gallery list below is empty.
	''' </summary>
	Public ReadOnly Property ImageCount As Integer
		Get
			Return ThisProduct().ProductImages.Count
		End Get
	End Property
	Public ReadOnly Property ImageList As System.Web.UI.Control
		Get
			Dim tProductImage = _WebshopSettings.ProductImage
			' Mobile requests always get the plain ModalPopup gallery, whatever the configured
			' setting.
			If IsMobile Then tProductImage = QuasaDex.DataTypes.Webshop.Settings.tProductImage.ModalPopup

			' ProductImageZoom removes any earlier elevateZoom data and zoom containers, then
			' reattaches zoom to each visible gallery image, using its parent link's href as the
			' zoom source. The script runs on document ready, and the thumbnail click handlers
			' call it again after each fade so that zoom follows the newly shown image.
			Dim ZoomJs As String = vbCrLf & "<script type=""text/javascript"">" & vbCrLf &
			vbTab & "$(document).ready(function() {ProductImageZoom();});" &
			"function ProductImageZoom(){" &
			"$('.product_gallery img').removeData('elevateZoom');" &
			"$('.zoomContainer').remove();" &
			"$('.product_gallery img:visible').each(function(){" &
			"$(this).attr('data-zoom-image',$(this).parent().attr('href'));" &
			"$(this).elevateZoom({cursor: 'pointer',scrollZoom: true});" &
			"});" &
			"}" & vbCrLf &
			"</script>" & vbCrLf

			Dim ProductZoom = False
			If tProductImage = QuasaDex.DataTypes.Webshop.Settings.tProductImage.ModalPopupZOOM Or tProductImage = QuasaDex.DataTypes.Webshop.Settings.tProductImage.ModalPopupThumbsHeightZOOM Then
				ProductZoom = True
			End If

			Select Case tProductImage
				Case QuasaDex.DataTypes.Webshop.Settings.tProductImage.ModalPopup, QuasaDex.DataTypes.Webshop.Settings.tProductImage.ModalPopupZOOM
					'Mobile (Gallery with Modal Popup - Normal + Zoom)
					Dim ImageListControl As New System.Web.UI.Control
					Dim ImageBaseControl As New System.Web.UI.Control
					Dim ThumbImageControl As New System.Web.UI.Control
					ImageBaseControl.Controls.Add(New Literal With {.Text = "<div id=""ProductImage-base"">" & vbCrLf})
					ThumbImageControl.Controls.Add(New Literal With {.Text = "<div id=""thumb-tray"">" & vbCrLf & "<ul id=""thumb-list"">" & vbCrLf})
					' With no images of its own, the product shows a single placeholder image,
					' whose URL comes from ImageMain at index 0.
					If ImageCount = 0 Then
						ImageBaseControl.Controls.Add(New System.Web.UI.WebControls.Image With {.ImageUrl = ImageMain(tImageType.Thumb, 0), .CssClass = "ProductImage-NoImage"})
					Else
						' When HasAlternativeProducts is set and ImagesList is non-empty, only
						' images named in ImagesList are shown; otherwise all of the product's
						' images are shown.
						For Each ImageItem In If(HasAlternativeProducts AndAlso AlternativeData.ImagesList.Count > 0, ThisProduct().ProductImages.FindAll(Function(n) AlternativeData.ImagesList.Exists(Function(f) f = n.Image) = True), ThisProduct().ProductImages)
							Dim ImageAlt = If(ImageItem.ProductImageTexts.Exists(Function(n) n.Language = _LanguageId), ImageItem.ProductImageTexts.Find(Function(n) n.Language = _LanguageId).Text, "")
							' Only the first base image is visible. The opening div literal is
							' already Controls(0), so when the first image is built the count is 1
							' and no hiding is added. Every later image sees a count of 2 or more
							' and gets display:none.
							ImageBaseControl.Controls.Add(New Literal With {.Text = "<a class=""product_gallery"" rel=""product_gallery"" title=""" & ImageAlt & """ href=""" & imageByType(ImageItem, tImageType.Full) & """><img border=""0"" alt=""" & ImageAlt & """ id=""ProductImage" & ImageItem.Id & """" & If(ImageBaseControl.Controls.Count > 1, " style=""display:none;""", "") & " src=""" & imageByType(ImageItem, tImageType.Base) & """ /></a>"})
							Dim ThumbImage = imageByType(ImageItem, tImageType.Tiny)
							Dim ThumbWidth As Integer = 0
							Dim ThumbHeight As Integer = 0
							Try
								' The thumbnail size is read from the image file on disk. Any
								' exception, for instance a missing file, is swallowed, and 0 is
								' written for both width and height.
								Using ThumbImg = System.Drawing.Image.FromFile(System.Web.HttpContext.Current.Server.MapPath(ThumbImage))
									ThumbWidth = ThumbImg.Width
									ThumbHeight = ThumbImg.Height
								End Using
							Catch ex As Exception
							End Try
							' Clicking a thumbnail stops running animations, fades out the visible
							' base image and fades in the one with id ProductImage plus the same
							' image Id. This pairing relies on image Ids being distinct within the
							' product.
							ThumbImageControl.Controls.Add(New Literal With {.Text = "<li><img alt=""" & ImageAlt & """ id=""ProductImageTny" & ImageItem.Id & """ src=""" & ThumbImage & """ width=""" & ThumbWidth & """ height=""" & ThumbHeight &
								""" style=""width: " & ThumbWidth & "px;height: " & ThumbHeight & "px;"" border=""0"" onclick=""$('#ProductImage-base img').stop();$('#ProductImage-base img:visible').fadeOut('slow',function(){$('#ProductImage" & ImageItem.Id &
								"').fadeIn('slow',function(){ " & If(ProductZoom = True, "ProductImageZoom();", "") & " });});"" />" &
								"</li>"})
						Next
					End If
					ImageBaseControl.Controls.Add(New Literal With {.Text = "</div>"})

					ImageListControl.Controls.Add(ImageBaseControl)
					ThumbImageControl.Controls.Add(New Literal With {.Text = "</ul>" & vbCrLf & "<div id=""thumb-prev""></div>" & vbCrLf & "<div id=""thumb-next""></div>" & vbCrLf & "</div>" & vbCrLf})
					' The thumbnail tray is attached only when the product has more than one
					' image, counted without filtering. Its literals are still built in every
					' case.
					If ThisProduct.ProductImages.Count > 1 Then ImageListControl.Controls.Add(ThumbImageControl)
					If ProductZoom = True Then ImageListControl.Controls.Add(New Literal With {.Text = ZoomJs})
					Return ImageListControl
				' This branch builds the same markup as the previous one, but the prev and next
				' buttons wrap the tray, and the tray is added before the base image, so the
				' thumbnails render first.
				Case QuasaDex.DataTypes.Webshop.Settings.tProductImage.ModalPopupThumbsHeight, QuasaDex.DataTypes.Webshop.Settings.tProductImage.ModalPopupThumbsHeightZOOM
					'Desktop - Normal, version with fixed Thumbs
					Dim ImageListControl As New System.Web.UI.Control
					Dim ImageBaseControl As New System.Web.UI.Control
					Dim ThumbImageControl As New System.Web.UI.Control
					ImageBaseControl.Controls.Add(New Literal With {.Text = "<div id=""ProductImage-base"">" & vbCrLf})
					ThumbImageControl.Controls.Add(New Literal With {.Text = "<div id=""thumb-wrapper""><div id=""thumb-prev""></div>" & vbCrLf & "<div id=""thumb-tray"">" & vbCrLf & "<ul id=""thumb-list"">" & vbCrLf})
					If ImageCount = 0 Then
						ImageBaseControl.Controls.Add(New System.Web.UI.WebControls.Image With {.ImageUrl = ImageMain(tImageType.Thumb, 0), .CssClass = "ProductImage-NoImage"})
					Else
						For Each ImageItem In If(HasAlternativeProducts AndAlso AlternativeData.ImagesList.Count > 0, ThisProduct().ProductImages.FindAll(Function(n) AlternativeData.ImagesList.Exists(Function(f) f = n.Image) = True), ThisProduct().ProductImages)
							Dim ImageAlt = If(ImageItem.ProductImageTexts.Exists(Function(n) n.Language = _LanguageId), ImageItem.ProductImageTexts.Find(Function(n) n.Language = _LanguageId).Text, "")
							ImageBaseControl.Controls.Add(New Literal With {.Text = "<a class=""product_gallery"" rel=""product_gallery"" title=""" & ImageAlt & """ href=""" & imageByType(ImageItem, tImageType.Full) & """><img border=""0"" alt=""" & ImageAlt & """ id=""ProductImage" & ImageItem.Id & """" & If(ImageBaseControl.Controls.Count > 1, " style=""display:none;""", "") & " src=""" & imageByType(ImageItem, tImageType.Base) & """ /></a>"})
							Dim ThumbImage = imageByType(ImageItem, tImageType.Tiny)
							Dim ThumbWidth As Integer = 0
							Dim ThumbHeight As Integer = 0
							Try
								Using ThumbImg = System.Drawing.Image.FromFile(System.Web.HttpContext.Current.Server.MapPath(ThumbImage))
									ThumbWidth = ThumbImg.Width
									ThumbHeight = ThumbImg.Height
								End Using
							Catch ex As Exception
							End Try
							ThumbImageControl.Controls.Add(New Literal With {.Text = "<li><img alt=""" & ImageAlt & """ id=""ProductImageTny" & ImageItem.Id & """ src=""" & ThumbImage & """ width=""" & ThumbWidth & """ height=""" & ThumbHeight &
								""" style=""width: " & ThumbWidth & "px;height: " & ThumbHeight & "px;"" border=""0"" onclick=""$('#ProductImage-base img').stop();$('#ProductImage-base img:visible').fadeOut('slow',function(){$('#ProductImage" & ImageItem.Id &
								"').fadeIn('slow',function(){ " & If(ProductZoom = True, "ProductImageZoom();", "") & " });});"" />" &
								"</li>"})
						Next
					End If
					ImageBaseControl.Controls.Add(New Literal With {.Text = "</div>"})

					ThumbImageControl.Controls.Add(New Literal With {.Text = "</ul>" & vbCrLf & "</div>" & vbCrLf & "<div id=""thumb-next""></div></div>" & vbCrLf})
					If ThisProduct.ProductImages.Count > 1 Then ImageListControl.Controls.Add(ThumbImageControl)
					ImageListControl.Controls.Add(ImageBaseControl)
					If ProductZoom = True Then ImageListControl.Controls.Add(New Literal With {.Text = ZoomJs})
					Return ImageListControl
				' Each image gets one div: the Base URL in src, the Full URL in data-src and the
				' Tiny URL in data-thumb, for a client-side gallery script to read.
				Case QuasaDex.DataTypes.Webshop.Settings.tProductImage.ModalPopupResponsive
					Dim ImageListControl As New System.Web.UI.Control
					ImageListControl.Controls.Add(New Literal With {.Text = "<div id=""productGallery"">"})
					If ImageCount = 0 Then
						ImageListControl.Controls.Add(New Literal With {.Text = "<div><img class=""ProductImage-NoImage"" src=""" & ImageMain(tImageType.Thumb, 0) & """ data-src=""" & ImageMain(tImageType.Thumb, 0) & """ data-thumb="""" alt="""" /></div>"})
					Else
						For Each ImageItem In If(HasAlternativeProducts AndAlso AlternativeData.ImagesList.Count > 0, ThisProduct().ProductImages.FindAll(Function(n) AlternativeData.ImagesList.Exists(Function(f) f = n.Image) = True), ThisProduct().ProductImages)
							Dim ImageAlt = If(ImageItem.ProductImageTexts.Exists(Function(n) n.Language = _LanguageId), ImageItem.ProductImageTexts.Find(Function(n) n.Language = _LanguageId).Text, "")
							Dim ImageSmall = imageByType(ImageItem, tImageType.Full)
							Dim ImageMedium = imageByType(ImageItem, tImageType.Base)
							Dim ImageThumb = imageByType(ImageItem, tImageType.Tiny)
							ImageListControl.Controls.Add(New Literal With {.Text = "<div><img src=""" & ImageMedium & """ data-src=""" & ImageSmall & """ data-thumb=""" & ImageThumb & """ alt=""" & ImageAlt & """ /></div>"})
						Next
					End If
					ImageListControl.Controls.Add(New Literal With {.Text = "</div>"})
					Return ImageListControl
				Case QuasaDex.DataTypes.Webshop.Settings.tProductImage.OneImage
					Dim ImageListControl As New System.Web.UI.Control
					ImageListControl.Controls.Add(New Literal With {.Text = "<div id=""product-one-image"">"})
					If ImageCount = 0 Then
						ImageListControl.Controls.Add(New Literal With {.Text = "<div><img class=""ProductImage-NoImage"" src=""" & ImageMain(tImageType.Thumb, 0) & """ data-thumb="""" alt="""" /></div>"})
					Else
						' Only the first image of the possibly filtered list is shown, at full
						' size.
						Dim ImageItem = (If(HasAlternativeProducts AndAlso AlternativeData.ImagesList.Count > 0, ThisProduct().ProductImages.FindAll(Function(n) AlternativeData.ImagesList.Exists(Function(f) f = n.Image) = True), ThisProduct().ProductImages)).First
						Dim ImageAlt = If(ImageItem.ProductImageTexts.Exists(Function(n) n.Language = _LanguageId), ImageItem.ProductImageTexts.Find(Function(n) n.Language = _LanguageId).Text, "")
						Dim ImageLarge = imageByType(ImageItem, tImageType.Full)
						ImageListControl.Controls.Add(New Literal With {.Text = "<div><img src=""" & ImageLarge & """ alt=""" & ImageAlt & """ /></div>"})
					End If
					ImageListControl.Controls.Add(New Literal With {.Text = "</div>"})
					Return ImageListControl
				' Full-size images are set as CSS backgrounds, and a ready handler calls the
				' jQuery swipe plugin on the container.
				Case QuasaDex.DataTypes.Webshop.Settings.tProductImage.SwipeResponsive
					Dim ImageListControl As New System.Web.UI.Control
					ImageListControl.Controls.Add(New Literal With {.Text = "<div id=""product-gallery"">"})
					If ImageCount = 0 Then
						ImageListControl.Controls.Add(New Literal With {.Text = "<div style=""background-image:url(" & ImageMain(tImageType.Full, 0) & ");""></div>"})
					Else
						For Each ImageItem In If(HasAlternativeProducts AndAlso AlternativeData.ImagesList.Count > 0, ThisProduct().ProductImages.FindAll(Function(n) AlternativeData.ImagesList.Exists(Function(f) f = n.Image) = True), ThisProduct().ProductImages)
							Dim ImageLarge = imageByType(ImageItem, tImageType.Full)
							ImageListControl.Controls.Add(New Literal With {.Text = "<div style=""background-image:url('" & ImageLarge & "');""></div>"})
						Next
					End If
					ImageListControl.Controls.Add(New Literal With {.Text = "</div>"})
					ImageListControl.Controls.Add(New Literal With {.Text = "<script>$(document).ready(function(){$('#product-gallery').swipe();});</script>"})
					Return ImageListControl
				' Any other setting renders nothing, returning an empty control.
				Case Else
					Return New System.Web.UI.Control
			End Select
		End Get
	End Property

	''' <summary>
	''' The property returns an empty string when article numbers are hidden by the settings. An
	''' alternative product takes the main product's number only when AlternativeData flags Artno as
	''' coming from the main product.
	''' </summary>
	Public ReadOnly Property ArtNo As String
		Get
			If _WebshopSettings.ShowArtNo = False Then Return ""
			If IsAlternativeProduct = True AndAlso AlternativeData(DataTypes.Webshop.Product.AlternativeProducts.tDataFromMainType.Artno) = True Then
				Return ThisMainProduct().ArtNo
			Else
				Return ThisProduct().ArtNo
			End If
		End Get
	End Property
	''' <summary>
	''' This applies the same main-or-own rule as ArtNo but ignores the ShowArtNo setting.
	''' </summary>
	Protected Friend ReadOnly Property ArtNoAlways As String
		Get
			If IsAlternativeProduct = True AndAlso AlternativeData(DataTypes.Webshop.Product.AlternativeProducts.tDataFromMainType.Artno) = True Then
				Return ThisMainProduct().ArtNo
			Else
				Return ThisProduct().ArtNo
			End If
		End Get
	End Property
	''' <summary>
	''' AlwaysShow bypasses the ShowArtNo setting. Unlike ArtNo, an alternative product always takes
	''' the main product's supplier number, without consulting AlternativeData.
	''' </summary>
	Protected Friend ReadOnly Property ArtNoSupplier(AlwaysShow As Boolean) As String
		Get
			If AlwaysShow = False AndAlso _WebshopSettings.ShowArtNo = False Then Return ""
			If IsAlternativeProduct = True Then
				Return ThisMainProduct().ArtNoSupplier
			Else
				Return ThisProduct().ArtNoSupplier
			End If
		End Get
	End Property

	Public ReadOnly Property Name As String
		Get
			' AlternativeData is checked for Nothing before it is indexed. An alternative product
			' uses the main product's text only when the Name flag is set; otherwise the product's
			' own text is used.
			If IsAlternativeProduct = True AndAlso Not AlternativeData Is Nothing AndAlso AlternativeData(DataTypes.Webshop.Product.AlternativeProducts.tDataFromMainType.Name) = True Then
				Return ThisMainProductText.Name
			Else
				Return ThisText.Name
			End If
		End Get
	End Property

End Class
End Namespace
