' Renders site modal popups: given an id, it looks the id up in a stored list and, when found,
' returns markup that FancyBox can open. Modalpopup wraps a popup's processed contents in a hidden
' div. The nested PopupImages class returns a thumbnail image linked to its full-size image. Both
' register the jQuery and FancyBox needs on the shared GlobalData, so GlobalData must be set
' before PopupControl is read for an existing id.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Handlers.SiteFunctions.Controls
    Public Class Modalpopup
        Private _GlobalData As DataTypes.GlobalData = Nothing
        ''' <summary>
        ''' Stays zero until set, and lookups compare it with each listed entry's id.
        ''' </summary>
        Private _ModalPopupId As Integer = 0


#Region "Properties"
        Public WriteOnly Property GlobalData() As DataTypes.GlobalData
            Set(ByVal value As DataTypes.GlobalData)
                _GlobalData = value
            End Set
        End Property

        Public Property ModalPopupId() As Integer
            Get
                Return _ModalPopupId
            End Get
            Set(ByVal value As Integer)
                _ModalPopupId = value
            End Set
        End Property

        Public ReadOnly Property PopupControl() As Control
            Get
                ' This new instance is used only to reach PopupList, and the variable is then
                ' replaced by the matching entry.
                Dim Popup As New DataTypes.SiteFunctions.ModalPopup
                If Not Popup.PopupList.Exists(Function(n) n.ModalPopupId = _ModalPopupId) Then
                    'Popup does not exist, return empty control
                    Return New Control

                Else
                    Popup = Popup.PopupList.Find(Function(n) n.ModalPopupId = _ModalPopupId)
                    _GlobalData.jQuery = True
                    _GlobalData.FancyBox = True
                    ' For id 7 this sets the single item name to linkmodalid7, while the inner div
                    ' below gets the id openmodalid7.
                    _GlobalData.FancyBoxSingleItemName = "linkmodalid" & _ModalPopupId

                    Dim ContentDiv As New Web.UI.HtmlControls.HtmlGenericControl("div")
                    ' The outer div is hidden, so the contents show only inside the popup. Its
                    ' start and end tags are separate literals placed around the contents control.
                    ContentDiv.Style.Add("display", "none")

                    Dim StartDiv As New Literal()
                    StartDiv.Text = "<div id=""openmodalid" & _ModalPopupId & """>"
                    ContentDiv.Controls.Add(StartDiv)

                    Dim Contents As New TextHandler()
                    Contents.GlobalData = _GlobalData
                    ' TextHandler turns the stored Contents into a control and is given the same
                    ' GlobalData.
                    ContentDiv.Controls.Add(Contents.Text(Popup.Contents))

                    Dim EndDiv As New Literal()
                    EndDiv.Text = "</div>"
                    ContentDiv.Controls.Add(EndDiv)

                    Return ContentDiv
                End If
            End Get
        End Property
#End Region

        Public Class PopupImages
            Private _GlobalData As DataTypes.GlobalData = Nothing
            Private _ModalPopupId As Integer = 0


#Region "Properties"
            Public WriteOnly Property GlobalData() As DataTypes.GlobalData
                Set(ByVal value As DataTypes.GlobalData)
                    _GlobalData = value
                End Set
            End Property

            Public Property ModalPopupId() As Integer
                Get
                    Return _ModalPopupId
                End Get
                Set(ByVal value As Integer)
                    _ModalPopupId = value
                End Set
            End Property

            Public ReadOnly Property PopupControl() As Control
                Get
                    Dim ModalPopupImages As New DataTypes.SiteFunctions.ModalPopup.PopupImages
                    ' The image list is matched on ImageId using this class's ModalPopupId.
                    If Not ModalPopupImages.ImageList.Exists(Function(n) n.ImageId = _ModalPopupId) Then
                        'Image does not exist, return error label
                        Return New WebControls.Label() With {.Text = "[Error: Id missing!]"}

                    Else
                        ModalPopupImages = ModalPopupImages.ImageList.Find(Function(n) n.ImageId = _ModalPopupId)
                        _GlobalData.jQuery = True
                        _GlobalData.FancyBox = True
                        _GlobalData.FancyBoxSingleItemName = "modalimageid" & _ModalPopupId

                        Dim ImageLink As New Literal
                        ' For id 5, the anchor modalimageid5 (the same name given to FancyBox)
                        ' links ImageFolder plus GUID plus .jpg and shows the thumbnail GUID plus
                        ' _tn.jpg.
                        ImageLink.Text = "<a id=""modalimageid" & _ModalPopupId & """ href=""" & ModalPopupImages.ImageFolder & ModalPopupImages.ImageGUID & ".jpg"" title=""" & ModalPopupImages.Imagetext & """><img src=""" & ModalPopupImages.ImageFolder & ModalPopupImages.ImageGUID & "_tn.jpg"" /></a>"
                        Return ImageLink

                    End If
                End Get
            End Property
#End Region
        End Class
    End Class
End Namespace
