' Builds Klarna Checkout order lines from the current temporary order and pushes them to the
' existing Klarna order. When the shopper's billing country changes, it also recomputes the
' shipping options. klarnaCO creates a CheckOutHandler, calls PrepareOrder, has OrderToItems turn
' tOrder's cart rows, freight and any remaining difference into lines in hundredths, then sends
' the summed lines with order.Update. klarnaCO_country fetches the Klarna order, maps its billing
' country onto tOrder.Country and saves it with TempSave. It then asks getDeliverytypes, which
' gathers cart values through ShoppingCartHandler, for delivery types and sends them back as
' shipping options. Both feeds find the Klarna order through tOrder.TransactCardtype, answer with
' a JSON "Ok" message and rethrow any failure with the ErrPos step reached.
Imports Functions3DG
Imports Functions3DG.URL
Imports QuasaDex.DataTypes
Imports QuasaDex.DataTypes.Webshop

Imports QuasaDex.Handlers.Webshop.Payment

Namespace Handlers.Webshop
    Partial Public Class CheckOutHandler
        Inherits System.Web.UI.Page

        Partial Protected Friend Class KlarnaCheckout

            ''' <summary>
            ''' Turns BaseCheckout.tOrder into Klarna lines whose amounts are integers in hundredths
            ''' of the currency. Each cart row becomes a physical line, a positive freight cost
            ''' becomes a shipping_fee line, and a surcharge line covers any amount the lines fall
            ''' short of the order's gross total.
            ''' </summary>
            Protected Friend Function OrderToItems() As List(Of KcoAPI.Models.OrderLine)
                Dim ErrPos As Integer = 0
                Try
                    ErrPos = 10
                    Dim text As New TextsStandard With {
                        .LanguageId = BaseCheckout.tOrder.LanguageId
                    }
                    Dim items As New List(Of KcoAPI.Models.OrderLine)
                    ' Running gross total in whole currency units, built from the rounded unit
                    ' prices so that the check at the end can see what rounding lost.
                    Dim cartTotals As Double = 0

                    ErrPos = 20
                    For Each item As ShoppingCart In BaseCheckout.tOrder.TempOrderDetailList
                        Dim Product As New ProductHandler() With {
                            .ProductId = item.ProductId,
                            .LanguageId = CInt(BaseCheckout.tOrder.LanguageId)
                        }

                        ErrPos = 30
                        ' Gross unit price in hundredths, rounded by CInt: RowPrice 80, RowVat 20
                        ' and Amount 3 give (100 / 3) * 100 = 3333.33, so 3333. With an Amount of
                        ' 0 the division is infinite and CInt throws, which surfaces as the
                        ' wrapped exception at step 30.
                        Dim unitprice As Integer = CInt(((item.RowPrice + item.RowVat) / item.Amount) * 100)
                        ErrPos = 35
                        ' Tax rate in hundredths of a percent, taken from the row's own VAT: (100
                        ' / 80 - 1) * 10000 = 2500, meaning 25%. A zero RowPrice gives 0 instead
                        ' of dividing by zero.
                        Dim taxrate As Integer = If(item.RowPrice <> 0, CInt(((((item.RowPrice + item.RowVat) / item.RowPrice) - 1) * 10000)), 0)

                        ErrPos = 40
                        ' Adds the rounded price times quantity, for example 33.33 * 3 = 99.99, so
                        ' this total can sit a little below the row sums.
                        cartTotals += ((unitprice / 100) * item.Amount)

                        ErrPos = 50
                        ' TotalAmount is unit price times quantity (3333 * 3 = 9999), so it always
                        ' matches UnitPrice and Quantity. TotalTaxAmount instead comes straight
                        ' from RowVat (20 becomes 2000).
                        Dim i As New KcoAPI.Models.OrderLine With {
                            .Type = "physical",
                            .Reference = Product.ArtNoAlways,
                            .Name = Product.Name,
                            .Quantity = CLng(item.Amount),
                            .QuantityUnit = Product.Unit,
                            .UnitPrice = CLng(unitprice),
                            .TaxRate = taxrate,
                            .TotalAmount = CLng(unitprice * item.Amount),
                            .TotalTaxAmount = CLng((item.RowVat * 100))
                        }
                        ErrPos = 60
                        ' A fresh payment KlarnaCheckout is created for each row only to read the
                        ' IncludeProductAndImageUrl setting.
                        Dim kcoClass As QuasaDex.Handlers.Webshop.Payment.KlarnaCheckout = New QuasaDex.Handlers.Webshop.Payment.KlarnaCheckout
                        If kcoClass.tKlarnaCheckout.IncludeProductAndImageUrl = True Then
                            ' Product and image paths are made absolute by prefixing the full host
                            ' and turning the application-relative "~/" into "/".
                            i.ProductUrl = GetFullHost(True, True) & Product.Url.Replace("~/", "/")
                            i.ImageUrl = GetFullHost(True, True) & Product.ImageMain(ProductHandler.tImageType.Full, 0).Replace("~/", "/")
                        End If
                        ErrPos = 70
                        items.Add(i)
                        Product = Nothing
                    Next
                    ErrPos = 100

                    ' VAT rate for the freight and surcharge lines. It is 25 unless function 26 is
                    ' allowed and the order's country has an entry in the VAT list. Product lines
                    ' keep the rate computed per row.
                    Dim VatPercent As Integer = 25
                    If BaseCheckout.tSettings.IsFunctionAllowed(26) Then
                        Dim vats As New VatPerCountry
                        If vats.VatList.Exists(Function(n As VatPerCountry) n.Country = BaseCheckout.tOrder.Country) Then
                            VatPercent = CInt(vats.VatList.Find(Function(n As VatPerCountry) n.Country = BaseCheckout.tOrder.Country).VAT)
                        End If
                        vats = Nothing
                    End If

                    ErrPos = 110
                    ' Freight is treated as a gross amount with VAT included. Its tax is extracted
                    ' as cost minus cost / (1 + rate): 125 at 25% gives 125 - 100 = 25, sent as
                    ' 2500.
                    If BaseCheckout.tOrder.FreightCost > 0 Then
                        cartTotals += BaseCheckout.tOrder.FreightCost
                        ErrPos = 120
                        items.Add(New KcoAPI.Models.OrderLine() With {
                            .Type = "shipping_fee",
                            .Reference = "freight_" & BaseCheckout.tOrder.Delivery,
                            .Name = text.Text(tWebshop:=147),
                            .Quantity = 1,
                            .UnitPrice = CInt(BaseCheckout.tOrder.FreightCost * 100),
                            .TaxRate = VatPercent * 100,
                            .TotalAmount = CInt(BaseCheckout.tOrder.FreightCost * 100),
                            .TotalTaxAmount = CLng((BaseCheckout.tOrder.FreightCost - (BaseCheckout.tOrder.FreightCost / ((VatPercent / 100) + 1))) * 100)
                            })
                    End If

                    ErrPos = 200
                    ' Only a shortfall is covered. With an order gross total of 100 and line
                    ' totals of 99.99, a surcharge of 0.01 (1 in hundredths) is added so Klarna's
                    ' total matches the shop's. If the lines exceed the total, nothing is added.
                    If cartTotals < (BaseCheckout.tOrder.PriceTotal + BaseCheckout.tOrder.VatTotal) Then
                        ErrPos = 210
                        Dim diff As Double = ((BaseCheckout.tOrder.PriceTotal + BaseCheckout.tOrder.VatTotal) - cartTotals)
                        ErrPos = 220
                        items.Add(New KcoAPI.Models.OrderLine() With {
                            .Type = "surcharge",
                            .Reference = "handling_1",
                            .Name = text.Text(tWebshop:=365),
                            .Quantity = 1,
                            .UnitPrice = CInt(diff * 100),
                            .TaxRate = VatPercent * 100,
                            .TotalAmount = CInt(diff * 100),
                            .TotalTaxAmount = CLng((diff - (diff / ((VatPercent / 100) + 1))) * 100)
                        })
                    End If
                    text = Nothing

                    Return items
                Catch ex As Exception
                    Throw New Exception(String.Format("Unable to load items (Handlers.Webshop.CheckOutHandler.KlarnaCheckout.OrderToItems) [{0}] {1}", ErrPos, ex.Message), ex)
                End Try
            End Function

            ''' <summary>
            ''' Returns the delivery types available for the order's country and current cart. The
            ''' locals below are handed to ShoppingCartHandler.CartValues, and whatever values they
            ''' hold after that call become the arguments of the delivery lookup.
            ''' </summary>
            Protected Friend Function getDeliverytypes() As List(Of DeliveryTypesHandler)
                Dim ErrPos As Integer = 0
                Try
                    ErrPos = 10

                    ErrPos = 50
                    Dim CartValue As Double = 0
                    Dim CartWeight As Long = 0
                    Dim ShipId As Integer = 0
                    Dim PromoCodePercent As Double = 0
                    Dim PromoCodeFreightFree As Boolean = False
                    Dim Campain As Long = 0
                    Dim CampainPercent As Integer = 0
                    Dim CartTotalExclVat As Double = 0

                    Dim lic As New List(Of ShoppingCartHandler.cartdata)

                    ErrPos = 100
                    ' The cart calculation is scoped to the order's language and country, with no
                    ' global data and not in mobile mode.
                    Dim options As New ShoppingCartHandler
                    options.LanguageId = BaseCheckout.tOrder.LanguageId
                    options.GlobalData = Nothing
                    options.IsMobile = False
                    options.CountryId = BaseCheckout.tOrder.Country
                    options.CartValues(CartValue, CartTotalExclVat, 0, CartWeight, ShipId, PromoCodePercent, Campain, CampainPercent, PromoCodeFreightFree, lic)

                    ErrPos = 150
                    ' Calls the default member of a new DeliveryTypesHandler, passing the country
                    ' and the cart value, weight, shipping id, promo and campaign values.
                    Return (New DeliveryTypesHandler(BaseCheckout.tOrder.LanguageId, False))(BaseCheckout.tOrder.Country, 0, CartValue, CartWeight, ShipId, PromoCodePercent, Campain, CampainPercent, PromoCodeFreightFree)
                Catch ex As Exception
                    Throw New Exception(String.Format("Unable to load data (Handlers.Webshop.CheckOutHandler.KlarnaCheckout.getDeliverytypes) [{0}] {1}", ErrPos, ex.Message), ex)
                End Try
            End Function

            Partial Protected Friend Class Feeds
                ''' <summary>
                ''' Feed that re-sends the full set of order lines to Klarna. PrepareOrder must run
                ''' before OrderToItems so the lines reflect the order just prepared.
                ''' </summary>
                Protected Friend Sub klarnaCO(ByRef context As System.Web.HttpContext)
                    Dim ErrPos As Integer = 0
                    Try
                        ErrPos = 10
                        ' Each request builds its own CheckOutHandler, and its tOrder is the state
                        ' every later step reads and saves.
                        Dim s As New CheckOutHandler
                        ErrPos = 20
                        Dim kcoClass As QuasaDex.Handlers.Webshop.Payment.KlarnaCheckout = New QuasaDex.Handlers.Webshop.Payment.KlarnaCheckout() With {
                                .LanguageId = s.LanguageId
                            }

                        ErrPos = 30
                        s.PrepareOrder()

                        ErrPos = 100
                        Dim items As List(Of KcoAPI.Models.OrderLine) = (New KlarnaCheckout(s)).OrderToItems()

                        ErrPos = 110
                        ' Order totals are the sums of the line totals, including the freight and
                        ' surcharge lines, so order amount and tax always equal what the lines add
                        ' up to.
                        Dim totalAmount As Long = 0
                        Dim totalTaxAmount As Long = 0
                        For Each item As KcoAPI.Models.OrderLine In items
                            ErrPos = 120
                            totalAmount += item.TotalAmount
                            totalTaxAmount += item.TotalTaxAmount
                        Next

                        Dim transactCardtype As String = s.tOrder.TransactCardtype

                        ErrPos = 200
                        ' Credentials and the choice between Klarna's EU test and live base URL
                        ' come from the shop's Klarna Checkout settings.
                        Dim connector As KcoAPI.Transport.IConnector = KcoAPI.Transport.ConnectorFactory.Create(kcoClass.tKlarnaCheckout.Eid, kcoClass.tKlarnaCheckout.SharedSecret, If(kcoClass.tKlarnaCheckout.UseBetaTestServer = True, KcoAPI.Client.EuTestBaseUrl, KcoAPI.Client.EuBaseUrl))
                        ErrPos = 210
                        Dim client As New KcoAPI.Client(connector)
                        ErrPos = 220
                        ' The value stored in the order's TransactCardtype is used as the id of
                        ' the existing Klarna checkout order.
                        Dim order As KcoAPI.Checkout.ICheckoutOrder = client.NewCheckoutOrder(transactCardtype)

                        ErrPos = 230
                        ' The order is fetched first so that only amounts and lines are replaced
                        ' and every other field is sent back as Klarna holds it.
                        Dim ekoOrderData As KcoAPI.Models.CheckoutOrderData = order.Fetch()

                        ErrPos = 250
                        ' CInt throws once a total in hundredths exceeds the Int32 range, which
                        ' ends the feed at step 250.
                        ekoOrderData.OrderAmount = CInt(totalAmount)
                        ekoOrderData.OrderTaxAmount = CInt(totalTaxAmount)
                        ekoOrderData.OrderLines = items

                        ErrPos = 260
                        ekoOrderData = order.Update(ekoOrderData)

                        ErrPos = 270
                        kcoClass = Nothing

                        ErrPos = 1000
                        ' The answer is a small uncached JSON object whose Text is "Ok", written
                        ' in UTF-8.
                        context.Response.Clear()
                        context.Response.AddHeader("Cache-Control", "no-cache")
                        context.Response.Expires = 0
                        context.Response.Cache.SetNoStore()
                        context.Response.AddHeader("Pragma", "no-cache")
                        context.Response.ContentType = "application/json"
                        context.Response.ContentEncoding = System.Text.Encoding.UTF8
                        context.Response.Write(Newtonsoft.Json.JsonConvert.SerializeObject(New QuasaDex.Handlers.Webshop.Payment.KlarnaCheckout.Message With {
                            .Text = "Ok"
                            }))

                        context.Response.End()
                    Catch ex As Exception
                        Throw New Exception(String.Format("Unable to load data (Handlers.Webshop.CheckOutHandler.KlarnaCheckout.Feeds.klarnaCO) [{0}] {1}", ErrPos, ex.Message), ex)
                    End Try
                End Sub

                ''' <summary>
                ''' Feed run when the shopper's billing country may have changed. It updates the
                ''' order's country, recomputes delivery types and sends them to Klarna as shipping
                ''' options.
                ''' </summary>
                Protected Friend Sub klarnaCO_country(ByRef context As System.Web.HttpContext)
                    Dim ErrPos As Integer = 0
                    Try
                        ErrPos = 10
                        Dim s As New CheckOutHandler
                        ErrPos = 20
                        Dim kcoClass As QuasaDex.Handlers.Webshop.Payment.KlarnaCheckout = New QuasaDex.Handlers.Webshop.Payment.KlarnaCheckout() With {
                            .LanguageId = s.LanguageId
                        }
                        Dim transactCardtype As String = s.tOrder.TransactCardtype

                        ErrPos = 100
                        Dim connector As KcoAPI.Transport.IConnector = KcoAPI.Transport.ConnectorFactory.Create(kcoClass.tKlarnaCheckout.Eid, kcoClass.tKlarnaCheckout.SharedSecret, If(kcoClass.tKlarnaCheckout.UseBetaTestServer = True, KcoAPI.Client.EuTestBaseUrl, KcoAPI.Client.EuBaseUrl))
                        ErrPos = 110
                        Dim client As New KcoAPI.Client(connector)
                        ErrPos = 120
                        Dim order As KcoAPI.Checkout.ICheckoutOrder = client.NewCheckoutOrder(transactCardtype)

                        ErrPos = 130
                        Dim ekoOrderData As KcoAPI.Models.CheckoutOrderData = order.Fetch()

                        ErrPos = 150
                        ' Nothing is changed or sent when the billing country already equals the
                        ' order's country code. The feed then only answers "Ok".
                        If ekoOrderData.BillingAddress.Country.ToUpper <> s.tOrder.CountryCode Then
                            ErrPos = 200
                            ' "SE" is set to the fixed id 43 without a lookup. Any other code is
                            ' looked up in the country list, and an unknown code leaves Country
                            ' unchanged, although the save and the shipping recalculation still
                            ' run.
                            If ekoOrderData.BillingAddress.Country.ToUpper <> "SE" Then
                                ErrPos = 210
                                Dim c As New DataTypes.Country
                                If c.Countries.Exists(Function(n As DataTypes.Country) n.CountryCode = ekoOrderData.BillingAddress.Country.ToUpper) Then
                                    ErrPos = 220
                                    s.tOrder.Country = c.Countries.Find(Function(n As DataTypes.Country) n.CountryCode = ekoOrderData.BillingAddress.Country.ToUpper).CountryId
                                End If
                                c = Nothing
                            Else
                                s.tOrder.Country = 43
                            End If

                            ErrPos = 240
                            ' The new country is saved before getDeliverytypes reads the order to
                            ' choose delivery types.
                            s.tOrder.TempSave()

                            ErrPos = 250

                            ErrPos = 300
                            Dim dt As List(Of CheckOutHandler.DeliveryTypesHandler) = (New KlarnaCheckout(s)).getDeliverytypes()
                            Dim dts As New List(Of KcoAPI.Models.ShippingOption)
                            ' With no delivery type the feed throws at step 310, so Klarna
                            ' receives no update.
                            If dt.Count = 0 Then
                                ErrPos = 310
                                Throw New Exception("No shipmenttypes present")
                            Else
                                ' With exactly one type, the order is switched to it and saved if
                                ' needed. dts stays empty here, so the ShippingOptions sent to
                                ' Klarna are an empty list.
                                If dt.Count = 1 Then
                                    ErrPos = 320
                                    If s.tOrder.Delivery <> dt.First.DeliveryId Then
                                        ErrPos = 330
                                        s.tOrder.Delivery = dt.First.DeliveryId
                                        ErrPos = 340
                                        s.tOrder.TempSave()
                                    End If
                                Else
                                    ErrPos = 350
                                    ' Same VAT rule as for the freight line: 25 unless function 26
                                    ' is allowed and the order's country is in the VAT list.
                                    Dim VatPercent As Integer = 25
                                    If s.tSettings.IsFunctionAllowed(26) Then
                                        ErrPos = 360
                                        Dim vats As New VatPerCountry
                                        If vats.VatList.Exists(Function(n As VatPerCountry) n.Country = s.tOrder.Country) Then
                                            ErrPos = 370
                                            VatPercent = CInt(vats.VatList.Find(Function(n As VatPerCountry) n.Country = s.tOrder.Country).VAT)
                                        End If
                                        vats = Nothing
                                    End If

                                    ErrPos = 380
                                    For Each dtitem As CheckOutHandler.DeliveryTypesHandler In dt
                                        ErrPos = 390
                                        ' Prices and tax are sent in hundredths, and an empty
                                        ' ExtraInfo becomes no description rather than an empty
                                        ' one.
                                        dts.Add(New KcoAPI.Models.ShippingOption With {
                                            .ShippingId = dtitem.DeliveryId,
                                            .Name = dtitem.Name,
                                            .Description = If(dtitem.ExtraInfo.Length > 0, dtitem.ExtraInfo, Nothing),
                                            .Price = CLng(dtitem.Price * 100),
                                            .TaxAmount = CLng(dtitem.PriceVatOnly * 100),
                                            .TaxRate = CInt(VatPercent * 100)
                                        })
                                    Next

                                    ErrPos = 400
                                    ' The order's current delivery is preselected if it is among
                                    ' the options. Otherwise, or when no delivery is set, the
                                    ' first option becomes the order's delivery, is saved and is
                                    ' preselected, so exactly one option is marked.
                                    If s.tOrder.Delivery > 0 Then
                                        ErrPos = 410
                                        If dts.Exists(Function(n As KcoAPI.Models.ShippingOption) CInt(n.ShippingId) = s.tOrder.Delivery) Then
                                            ErrPos = 420
                                            dts.Find(Function(n As KcoAPI.Models.ShippingOption) CInt(n.ShippingId) = s.tOrder.Delivery).Preselected = True
                                        Else
                                            ErrPos = 430
                                            s.tOrder.Delivery = dts.First.ShippingId
                                            s.tOrder.TempSave()
                                            dts.First.Preselected = True
                                        End If
                                    Else
                                        s.tOrder.Delivery = dts.First.ShippingId
                                        s.tOrder.TempSave()
                                        dts.First.Preselected = True
                                    End If

                                    ErrPos = 450
                                End If
                            End If

                            ErrPos = 460
                            ekoOrderData.ShippingOptions = dts
                            dt = Nothing

                            ErrPos = 500
                            ' The fetched order goes back with only its shipping options replaced.
                            ekoOrderData = order.Update(ekoOrderData)
                        End If

                        kcoClass = Nothing

                        ' The response is the same as in klarnaCO: an uncached UTF-8 JSON message
                        ' with Text "Ok".
                        ErrPos = 1000
                        context.Response.Clear()
                        context.Response.AddHeader("Cache-Control", "no-cache")
                        context.Response.Expires = 0
                        context.Response.Cache.SetNoStore()
                        context.Response.AddHeader("Pragma", "no-cache")
                        context.Response.ContentType = "application/json"
                        context.Response.ContentEncoding = System.Text.Encoding.UTF8
                        context.Response.Write(Newtonsoft.Json.JsonConvert.SerializeObject(New QuasaDex.Handlers.Webshop.Payment.KlarnaCheckout.Message() With {
                            .Text = "Ok"
                            }))

                        context.Response.End()
                    Catch ex As Exception
                        Throw New Exception(String.Format("Unable to load data (Handlers.Webshop.CheckOutHandler.KlarnaCheckout.Feeds.klarnaCO_country) [{0}] {1}", ErrPos, ex.Message), ex)
                    End Try
                End Sub
            End Class
        End Class
    End Class
End Namespace
