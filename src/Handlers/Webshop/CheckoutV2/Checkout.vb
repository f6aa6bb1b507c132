' Builds the checkout page content: a heading from the standard texts and, when the shop type and
' the visitor's login state call for it, a login control for member or reseller access. Texts,
' settings, the cart handler and the order are each created on first read and then cached in their
' backing fields for the life of the instance. Set GlobalData before calling CheckoutBase, because
' CheckoutBase writes to it straight away. Set LanguageId before the first read of the texts or
' the cart handler, because each of them copies the value when it is created.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Linq

Namespace Handlers.Webshop.CheckoutV2
    Public Class Checkout
        Inherits System.Web.UI.Page
        Private _LanguageId As Integer
        ''' <summary>
        ''' Copied into the lazily created texts, cart handler and login control, so changing it
        ''' after they exist does not update them.
        ''' </summary>
        Public Property LanguageId As Integer
            Get
                Return _LanguageId
            End Get
            Set(ByVal value As Integer)
                _LanguageId = value
            End Set
        End Property
        Private _GlobalData As DataTypes.GlobalData = Nothing
        ''' <summary>
        ''' Write-only, and CheckoutBase dereferences the field at once, so a caller must assign it
        ''' first or the call fails with a NullReferenceException.
        ''' </summary>
        Public WriteOnly Property GlobalData() As DataTypes.GlobalData
            Set(ByVal value As DataTypes.GlobalData)
                _GlobalData = value
            End Set
        End Property
        Private _tTextsStandard As DataTypes.TextsStandard = Nothing
        Private ReadOnly Property tTextsStandard As DataTypes.TextsStandard
            Get
                ' Built once per page instance; later reads reuse the same object even if
                ' LanguageId has changed since.
                If _tTextsStandard Is Nothing Then
                    _tTextsStandard = New DataTypes.TextsStandard With {.LanguageId = LanguageId}
                End If
                Return _tTextsStandard
            End Get
        End Property
        Private _tSettings As DataTypes.Webshop.Settings = Nothing
        Private ReadOnly Property tSettings As DataTypes.Webshop.Settings
            Get
                If _tSettings Is Nothing Then
                    _tSettings = New DataTypes.Webshop.Settings(True)
                End If
                Return _tSettings
            End Get
        End Property
        Private _hShoppingCartHandler As ShoppingCartHandler = Nothing
        Private ReadOnly Property hShoppingCartHandler As ShoppingCartHandler
            Get
                ' Created on demand so that tOrder can read its CartGuid.
                If _hShoppingCartHandler Is Nothing Then
                    _hShoppingCartHandler = New ShoppingCartHandler With {
                        .LanguageId = LanguageId
                    }
                End If
                Return _hShoppingCartHandler
            End Get
        End Property
        Private _tOrder As DataTypes.Webshop.Order = Nothing
        Private Property tOrder As DataTypes.Webshop.Order
            Get
                ' The first read loads the order for the current cart's Guid; the setter lets a
                ' caller replace the cached order without another lookup.
                If _tOrder Is Nothing Then
                    _tOrder = Methods.Order.getOrderValues(hShoppingCartHandler.CartGuid)
                End If
                Return _tOrder
            End Get
            Set(ByVal value As DataTypes.Webshop.Order)
                _tOrder = value
            End Set
        End Property

        Protected Friend Function CheckoutBase() As Control
            _GlobalData.jQuery = True
            ' Holds the last step reached, and is put into the wrapped exception message to show
            ' where the failure happened.
            Dim iError As Integer = 0
            Try
                iError = 100
                Dim ReturnControl As New Control()
                ReturnControl.Controls.Add(New Literal With {.Text = "<h1>" & tTextsStandard.Text(Functions3DG.TextsStandardEnum.Standard.None, Functions3DG.TextsStandardEnum.Webshop.Checkout) & "</h1>"})
                ' If a login is required, the result is the heading plus a login form; otherwise
                ' it is only the heading.
                If Methods.Login.isLoginRequired(tSettings.Type, tSettings.Reseller) Then
                    Dim pProtection As New Handlers.SiteFunctions.Controls.PasswordProtection With {
                        .GlobalData = _GlobalData,
                        .LanguageId = _LanguageId
                    }
                    ' Reseller shops ask for a reseller login; every other shop type that reaches
                    ' this point asks for a member login.
                    Select Case tSettings.Type
                        Case DataTypes.Webshop.Settings.tType.Reseller
                            pProtection.FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller
                        Case Else
                            pProtection.FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember
                    End Select
                    ReturnControl.Controls.Add(pProtection.LoginSiteControl)
                    pProtection = Nothing
                    Return ReturnControl
                End If

                Return ReturnControl
            Catch ex As Exception
                ' Wraps any failure with the method name and step code, and keeps the original as
                ' the inner exception.
                Throw New Exception("Unable to get checkoutcontrol (Handlers.Webshop.CheckoutV2.Checkout.CheckoutBase) [" & iError & "] " & ex.Message, ex)
            End Try
        End Function
    End Class
End Namespace
