' Decides whether the visitor must log in before checkout, finds the logged-in user's record, and
' loads the order that belongs to a cart. The login methods each create their own LoginHandler and
' query it once per protection function, member or reseller. The order lookup clears the temporary
' order cache and then searches TempOrderList by cart Guid. If a stored order matches, that order
' is returned; otherwise a new order carrying the Guid is returned.
Imports System.Linq
Namespace Handlers.Webshop.CheckoutV2.Methods
    Public Class Login
        ''' <summary>
        ''' Returns True when a login is still needed. For example, a Member shop with only a
        ''' reseller login and ResellerActive False returns True.
        ''' </summary>
        Public Shared Function isLoginRequired(ByVal ShopType As DataTypes.Webshop.Settings.tType, ByVal ResellerActive As Boolean) As Boolean
            Dim iError As Integer = 0
            iError = 10
            Dim hLogin As New LoginHandler()
            Try
                iError = 100
                Select Case ShopType
                    ' Normal and MixShop shops never require a login.
                    Case DataTypes.Webshop.Settings.tType.Normal, DataTypes.Webshop.Settings.tType.MixShop
                        iError = 200
                        Return False
                    Case DataTypes.Webshop.Settings.tType.Member
                        iError = 300
                        ' A member login is always enough here; a reseller login counts only while
                        ' ResellerActive is True.
                        If hLogin(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember) = True OrElse (hLogin(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller) = True And ResellerActive = True) Then
                            Return False
                        Else
                            Return True
                        End If
                    Case DataTypes.Webshop.Settings.tType.Reseller
                        iError = 400
                        ' Only a reseller login satisfies a Reseller shop; a member login alone
                        ' still returns True.
                        If hLogin(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller) = True Then
                            Return False
                        Else
                            Return True
                        End If
                    ' Any shop type not handled above requires a login.
                    Case Else
                        Return True
                End Select
            Catch ex As Exception
                Throw New Exception("Unable to check requirement (Handlers.Webshop.CheckoutV2.Methods.Login.isLoginRequired) [" & iError & "] " & ex.Message, ex)
            Finally
                hLogin = Nothing
            End Try
        End Function


        ''' <summary>
        ''' Returns Nothing when neither login is active; otherwise it returns the first user whose
        ''' LoginGUID equals the handler's current user GUID.
        ''' </summary>
        Public Function currentUser() As DataTypes.SiteFunctions.PasswordProtection
            Dim iError As Integer = 0
            iError = 10
            Dim hLogin As New LoginHandler()
            Try
                iError = 100
                If hLogin(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember) = True Or hLogin(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller) = True Then
                    iError = 110
                    Return New DataTypes.SiteFunctions.PasswordProtection().Users.Find(Function(n) n.LoginGUID = hLogin.GetUserGUID)
                Else
                    iError = 120
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception("Unable to get user (Handlers.Webshop.CheckoutV2.Methods.Login.currentUser) [" & iError & "] " & ex.Message, ex)
            Finally
                hLogin = Nothing
            End Try
        End Function

    End Class

    Public Class Order
        ''' <summary>
        ''' Example: if TempOrderList holds an order with OrderGuid "abc", passing "abc" returns
        ''' that stored instance; any other Guid returns a new order with that OrderGuid set.
        ''' </summary>
        Public Shared Function getOrderValues(ByVal CartGuid As String) As DataTypes.Webshop.Order
            Dim iError As Integer = 0
            Try
                iError = 10
                Dim tOrder As New DataTypes.Webshop.Order

                iError = 20


                iError = 50

                ' Runs before TempOrderList is read, so the lookup below sees the list as it
                ' stands after the cache reset.
                tOrder.TempClearCache() 'Only first time on page

                iError = 100
                If tOrder.TempOrderList.Exists(Function(o) o.OrderGuid = CartGuid) = True Then
                    iError = 110
                    ' Replaces the freshly created order with the stored one, so the new instance
                    ' is discarded.
                    tOrder = tOrder.TempOrderList.Find(Function(o) o.OrderGuid = CartGuid)
                Else
                    iError = 150
                    tOrder.OrderGuid = CartGuid
                End If

                iError = 200


                Return tOrder
            Catch ex As Exception
                Throw New Exception("Unable to set ordervalues (Handlers.Webshop.CheckoutV2.Methods.Order.getOrderValues) [" & iError & "] " & ex.Message, ex)
            End Try
        End Function
    End Class
End Namespace
