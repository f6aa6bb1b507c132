' Gives the payment checkout code a reference to the CheckOutHandler page that created it, plus a
' slot for global data. Because the class is partial, its other members can use both.
Imports System.Web.HttpContext
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Functions3DG.TextsStandardEnum
Imports QuasaDex.DataTypes.SiteFunctions.Forms.Fields
Namespace Handlers.Webshop
Partial Public Class CheckOutHandler
    Inherits System.Web.UI.Page

    Partial Protected Friend Class PaysonCheckout2
        Private _BaseCheckout As CheckOutHandler = Nothing

        ''' <summary>
        ''' The page must be passed in at construction, because BaseCheckout is private and has no
        ''' other setter from outside.
        ''' </summary>
        Public Sub New(ByVal objCheckOutHandler As CheckOutHandler)
            BaseCheckout = objCheckOutHandler
        End Sub
        Private Property BaseCheckout() As CheckOutHandler
            Set(ByVal Value As CheckOutHandler)
                _BaseCheckout = Value
            End Set
            Get
                Return _BaseCheckout
            End Get
        End Property
        ''' <summary>
        ''' The setter is write-only and stores the value in _GlobalData for use inside the class.
        ''' </summary>
        Public WriteOnly Property GlobalData() As DataTypes.GlobalData
            Set(ByVal Value As DataTypes.GlobalData)
                _GlobalData = Value
            End Set
        End Property
    End Class
End Class
End Namespace
