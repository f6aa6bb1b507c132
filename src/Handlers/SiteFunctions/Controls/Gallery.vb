' Builds an image gallery as a server control. Reading Control loads the gallery settings and
' picks the visible items: all non-hidden ones, or only those whose category is listed in
' Category. It can then keep just the first maxImages and draw randomImages of them at random.
' Next it either hands the list and layout options to a user control loaded by path and set by
' reflection, or, with NoTable, writes the markup itself as Literal controls. Set every property,
' including GlobalData, before reading Control, because the getter reads them and sets script
' flags on GlobalData.
Namespace Handlers.SiteFunctions.Controls
Public Class Gallery
    Inherits System.Web.UI.Page

#Region "Members"
    ''' <summary>
    ''' Control turns on the jQuery, FancyBox and GalleryFilter flags here. It may stay Nothing in
    ''' the FancyBox path, which checks for it, but not when NoTable and Filter are both set.
    ''' </summary>
    Dim _GlobalData As DataTypes.GlobalData = Nothing
    ''' <summary>
    ''' Columns and Rows only reach the loaded user control; the NoTable markup does not use them.
    ''' </summary>
    Dim _Columns As Integer = 4
    Dim _Rows As Integer = 5
    ''' <summary>
    ''' Comma-separated category ids; empty means every non-hidden item. CategoryFilter shows how
    ''' the entries are matched.
    ''' </summary>
    Dim _Category As String = ""
    Dim _AllowPage As Boolean = True
    Dim _Filter As Boolean = False
    Dim _NoTable As Boolean = False
    Dim _IsMobile As Boolean = False
    ''' <summary>
    ''' Zero or less leaves the list whole; otherwise only the first maxImages items are kept.
    ''' </summary>
    Dim _maxImages As Integer = 0
    ''' <summary>
    ''' Zero or less skips random selection; otherwise this many items are drawn from the list
    ''' already cut by maxImages.
    ''' </summary>
    Dim _randomImages As Integer = 0
#End Region

#Region "Properties"
    Public WriteOnly Property GlobalData As DataTypes.GlobalData
        Set(value As DataTypes.GlobalData)
            _GlobalData = value
        End Set
    End Property

    Public Property Columns As Integer
        Get
            Return _Columns
        End Get
        Set(value As Integer)
            _Columns = value
        End Set
    End Property
    Public Property Rows As Integer
        Get
            Return _Rows
        End Get
        Set(value As Integer)
            _Rows = value
        End Set
    End Property
    Public Property Category As String
        Get
            Return _Category
        End Get
        Set(value As String)
            _Category = value
        End Set
    End Property
    Public Property AllowPage As Boolean
        Get
            Return _AllowPage
        End Get
        Set(value As Boolean)
            _AllowPage = value
        End Set
    End Property
    Public Property Filter As Boolean
        Get
            Return _Filter
        End Get
        Set(value As Boolean)
            _Filter = value
        End Set
    End Property
    Public Property NoTable As Boolean
        Get
            Return _NoTable
        End Get
        Set(value As Boolean)
            _NoTable = value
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
    Public Property maxImages As Integer
        Get
            Return _maxImages
        End Get
        Set(value As Integer)
            _maxImages = value
        End Set
    End Property
    Public Property randomImages As Integer
        Get
            Return _randomImages
        End Get
        Set(value As Integer)
            _randomImages = value
        End Set
    End Property
#End Region

#Region "Function"
    ''' <summary>
    ''' Gets the gallery
    ''' </summary>
    Public ReadOnly Property Control As System.Web.UI.Control
        Get
            ' Marks the last step reached, so the wrapped exception message shows where the getter
            ' failed, e.g. [240] during a random pick.
            Dim intLocation As Integer = 0
            Try

                intLocation = 10

                Dim ctSettings As New DataTypes.SiteFunctions.Gallery.Settings
                ctSettings.Fill()

                intLocation = 20

                Dim lstGallery As New List(Of DataTypes.SiteFunctions.Gallery)

                intLocation = 30

                If _Category.Length = 0 Then

                    intLocation = 40

                    lstGallery = (New DataTypes.SiteFunctions.Gallery).GalleryList.FindAll(Function(n) Not n.Hide)
                Else

                    intLocation = 50

                    lstGallery = (New DataTypes.SiteFunctions.Gallery).GalleryList.FindAll(AddressOf CategoryFilter)
                End If

                intLocation = 100

                If maxImages > 0 Then

                    intLocation = 110

                    ' Refills the same list with at most maxImages items in their existing order.
                    ' For example, 12 items with maxImages 5 leave items 1 to 5, while 3 items
                    ' stay 3.
                    Dim lstTemp As New List(Of DataTypes.SiteFunctions.Gallery)
                    lstTemp.AddRange(lstGallery)
                    lstGallery.Clear()
                    lstGallery.AddRange(lstTemp.Take(maxImages))
                    lstTemp = Nothing
                End If

                intLocation = 200

                ' Runs after truncation, so maxImages 10 with randomImages 3 yields 3 items drawn
                ' from the first 10.
                If randomImages > 0 Then

                    intLocation = 210

                    Dim lstTemp As New List(Of DataTypes.SiteFunctions.Gallery)
                    lstTemp.AddRange(lstGallery)
                    lstGallery.Clear()
                    Randomize()

                    Dim i As Integer = 0

                    intLocation = 220

                    ' Stops when enough items are picked, when the pool is empty, or when i passes
                    ' 10000. Each pass moves one item, so fewer than randomImages come back only
                    ' when the pool runs out.
                    Do While lstGallery.Count < If(randomImages = 0, 10000, randomImages) And lstTemp.Count > 0 And i <= 10000

                        intLocation = 230

                        i += 1

                        ' Rnd returns a value in [0,1), so this gives 1 to Count. For example,
                        ' Count 5 and Rnd 0.73 give Int(4.65) = 4, which is index 3.
                        Dim intRnd As Integer = CInt(Int((lstTemp.Count * Rnd()) + 1))

                        intLocation = 240

                        lstGallery.Add(lstTemp(intRnd - 1))

                        intLocation = 250

                        ' Removing the picked item means no item is drawn twice.
                        lstTemp.RemoveAt(intRnd - 1)

                        intLocation = 260

                    Loop

                    lstTemp = Nothing

                End If

                intLocation = 500

                Dim uscControl As New System.Web.UI.UserControl

                ' Only the FancyBox type is handled; for any other TypeId, uscControl stays the
                ' empty UserControl created above.
                Select Case ctSettings.TypeId
                    Case QuasaDex.DataTypes.SiteFunctions.Gallery.Settings.tTypeId.FancyBox

                        intLocation = 510

                        If _GlobalData IsNot Nothing Then
                            intLocation = 520
                            _GlobalData.jQuery = True
                            _GlobalData.FancyBox = True
                            ' Matches the rel and class attribute written on each link in the
                            ' NoTable markup.
                            _GlobalData.FancyBoxGalleryName = "imagegallery"
                        End If

                        intLocation = 530

                        ' With NoTable the flags above are still set, but no user control is
                        ' loaded.
                        If Not _NoTable Then uscControl = LoadControl("~/UserControls/SiteFunctions/Gallery/FancyBox01/FancyBox01.ascx")


                End Select

                intLocation = 1000

                If Not _NoTable Then
                    intLocation = 1100
                    ' The loaded control must expose public settable properties with these exact
                    ' names. Otherwise GetProperty returns Nothing, as it does for the plain
                    ' UserControl, and the call throws with marker [1100].
                    uscControl.GetType.GetProperty("Columns").SetValue(uscControl, _Columns, Nothing)
                    uscControl.GetType.GetProperty("Rows").SetValue(uscControl, _Rows, Nothing)
                    uscControl.GetType.GetProperty("AllowPage").SetValue(uscControl, _AllowPage, Nothing)
                    uscControl.GetType.GetProperty("Filter").SetValue(uscControl, _Filter, Nothing)
                    uscControl.GetType.GetProperty("Gallery").SetValue(uscControl, lstGallery, Nothing)
                    uscControl.GetType.GetProperty("IsMobile").SetValue(uscControl, _IsMobile, Nothing)
                    Return uscControl

                Else

                    intLocation = 1200

                    Dim plcHolder As System.Web.UI.Control = New System.Web.UI.Control

                    plcHolder.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div class=""gallery-wrapper"">"})

                    If Filter Then

                        ' Dereferenced without a Nothing check, so GlobalData must be set whenever
                        ' NoTable and Filter are both on.
                        _GlobalData.jQuery = True
                        _GlobalData.GalleryFilter = True
                        plcHolder.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div class=""gallery-filter"">"})
                        plcHolder.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<select>"})
                        ' Value 0 labelled --- comes first. The other option values are
                        ' CategoryIds, the same values written as data-category on each item.
                        plcHolder.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = String.Format("<option value=""{0}"">{1}</option>", 0, "---")})
                        ' Groups the items with CategoryId above 0 by their (name, id) pair,
                        ' giving one option per distinct pair in order of first appearance. Items
                        ' in category 0 or below still appear in the list but get no option.
                        For Each ctGalleryCategory As (CategoryName As String, CategoryId As Integer, Content As IEnumerable(Of DataTypes.SiteFunctions.Gallery)) In (From galleryItem In lstGallery
                                                                                                                                                               Where galleryItem.CategoryId > 0).GroupBy(Function(cats As DataTypes.SiteFunctions.Gallery) (cats.CategoryName, cats.CategoryId), Function(a, b) (a.CategoryName, a.CategoryId, b))

                            plcHolder.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = String.Format("<option value=""{0}"">{1}</option>", ctGalleryCategory.CategoryId, ctGalleryCategory.CategoryName)})
                        Next
                        plcHolder.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "</select>"})
                        plcHolder.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "</div>"})
                    End If

                    plcHolder.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div class=""gallery-list"">"})

                    For Each image As DataTypes.SiteFunctions.Gallery In lstGallery
                        plcHolder.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = String.Format("<div class=""gallery-item"" data-category=""{0}"">", image.CategoryId)})
                        ' Each link points at the Normal image URL and shows the Thumb image.
                        ' Every attribute value is attribute-encoded, and title is written only
                        ' when Imagetext is non-empty.
                        plcHolder.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = String.Concat("<a href=""", System.Web.HttpUtility.HtmlAttributeEncode(image(DataTypes.SiteFunctions.Gallery.tImageUrl.Normal)), """ rel=""imagegallery"" class=""imagegallery""", If(image.Imagetext.Length > 0, String.Concat(" title=""", System.Web.HttpUtility.HtmlAttributeEncode(image.Imagetext), """"), ""), "><img src=""", System.Web.HttpUtility.HtmlAttributeEncode(image(DataTypes.SiteFunctions.Gallery.tImageUrl.Thumb)), """></a>")})
                        plcHolder.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "</div>"})
                    Next
                    ' Closes gallery-list; the next line closes the gallery-wrapper opened first.
                    plcHolder.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "</div>"})
                    plcHolder.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "</div>"})
                    Return plcHolder
                End If


            Catch ex As Exception
                ' Wraps any failure with the step marker and the inner message, keeping the
                ' original as InnerException.
                Throw New Exception("Unable to generate control (Handlers.SiteFunctions.Controls.Gallery.Control) [" & intLocation & "] " & ex.Message, ex)

            End Try
        End Get

    End Property

#End Region

#Region "Functions"

    ''' <summary>
    ''' FindAll predicate: true when the item isn't hidden and its CategoryId equals one of the
    ''' numeric entries of Category; non-numeric entries are skipped. For example, Category "3,x,7"
    ''' matches a visible item in category 7, but not one in 5 or a hidden one in 3.
    ''' </summary>
    Private Function CategoryFilter(n As DataTypes.SiteFunctions.Gallery) As Boolean
        For i As Integer = 0 To _Category.Split(",").Length - 1
            If IsNumeric(_Category.Split(",")(i)) AndAlso Not n.Hide Then
                If n.CategoryId = CInt(_Category.Split(",")(i)) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function
#End Region

End Class
End Namespace
