' Handles Klarna Checkout's address-change callback by loading the current order through a new
' CheckOutHandler, fetching the matching Klarna checkout order, and copying Klarna's billing
' address onto the stored order. When the Klarna billing country differs from the order's country
' code, it first sets the order's country, saves, builds the delivery types again and sends them
' back to Klarna as shipping options. The order is saved with TempSave after each change, so later
' steps read the updated order. The reply is a no-cache JSON message with the text Ok, and any
' other failure is rethrown with the last place code reached.
Imports obout_ASPNET_CS
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports System.Web.HttpApplication
Imports QuasaDex.DataTypes.Webshop
Imports QuasaDex.Handlers.Webshop.Payment
Imports System.Web.UI.Page
Imports System.Web

Namespace Handlers.Webshop
Partial Public Class CheckOutHandler
    Inherits System.Web.UI.Page
#Region "Klarna Checkout"
    Partial Protected Friend Class KlarnaCheckout


        Partial Protected Friend Class Feeds

            Protected Friend Sub klarnaCO_addresschange(ByRef context As HttpContext)
                ' Progress marker for errors. It is raised as steps complete, and the outer catch
                ' puts it in the exception text to show how far the method got.
                Dim place As Integer = 0
                Try

                    place = 10
                    ' The new handler supplies the current order (tOrder), its language and its
                    ' settings, and every change below is saved through it.
                    Dim handler As New CheckOutHandler
                    place = 20
                    Dim klarna = New Payment.KlarnaCheckout With {.LanguageId = handler.LanguageId}
                    Dim cardtype = handler.tOrder.TransactCardtype
                    place = 100
                    ' Credentials and the choice between the test and live EU endpoints come from
                    ' the stored Klarna Checkout settings.
                    Dim connector = KcoAPI.Transport.ConnectorFactory.Create(klarna.tKlarnaCheckout.Eid, klarna.tKlarnaCheckout.SharedSecret, If(klarna.tKlarnaCheckout.UseBetaTestServer, KcoAPI.Client.EuTestBaseUrl, KcoAPI.Client.EuBaseUrl))

                    place = 110
                    Dim client As New KcoAPI.Client(connector)
                    place = 120
                    ' The order's TransactCardtype value is passed to NewCheckoutOrder to address
                    ' the existing Klarna order, which Fetch then reads.
                    Dim order As KcoAPI.Checkout.ICheckoutOrder = client.NewCheckoutOrder(cardtype)
                    place = 130
                    Dim klarnaOrder = order.Fetch()
                    place = 150
                    ' The comparison upper-cases only Klarna's country, so the stored CountryCode
                    ' must already be upper-case to match.
                    If klarnaOrder.BillingAddress.Country.ToUpper <> handler.tOrder.CountryCode Then
                        place = 200
                        ' Any country other than SE is looked up in the country table. If the
                        ' lookup finds nothing, the order keeps its previous country but is still
                        ' saved and given new delivery options.
                        If klarnaOrder.BillingAddress.Country.ToUpper <> "SE" Then
                            place = 210
                            Dim itmpc = New DataTypes.Country

                            If itmpc.Countries.Exists(Function(n) n.CountryCode.ToUpper = klarnaOrder.BillingAddress.Country.ToUpper) Then
                                place = 220
                                handler.tOrder.Country = itmpc.Countries.Find(Function(n) n.CountryCode.ToUpper = klarnaOrder.BillingAddress.Country.ToUpper).CountryId
                            End If
                            itmpc = Nothing
                        Else
                            ' For SE the fixed country id 43 is set directly, without a table
                            ' lookup.
                            handler.tOrder.Country = 43
                        End If
                        place = 240
                        ' The new country is saved before getDeliverytypes runs, so delivery types
                        ' and prices reflect it.
                        handler.tOrder.TempSave()
                        place = 250
                        place = 300
                        ' Update vat for order before delivery types is fetched. 
                        Dim tDelivery = New KlarnaCheckout(handler).getDeliverytypes

                        Dim shippingDeliveryItems As New List(Of KcoAPI.Models.ShippingOption)
                        ' Having no delivery types at all is an error, which the outer catch wraps
                        ' with place 310.
                        If tDelivery.Count = 0 Then
                            place = 310
                            Throw New Exception("No shipmenttypes present")
                        Else
                            ' With exactly one type, that type is stored on the order, but no
                            ' shipping options are built, so an empty list is sent to Klarna.
                            If tDelivery.Count = 1 Then
                                place = 320
                                If handler.tOrder.Delivery <> tDelivery.First.DeliveryId Then
                                    place = 330
                                    handler.tOrder.Delivery = tDelivery.First.DeliveryId
                                    place = 340
                                    handler.tOrder.TempSave()
                                End If
                            Else
                                place = 350
                                ' Defaults to 25. When function 26 is allowed and the country has
                                ' a per-country rate, that rate replaces it.
                                Dim vatamount As Integer = 25
                                If handler.tSettings.IsFunctionAllowed(26) Then
                                    place = 360
                                    Dim vatHandler As New DataTypes.Webshop.VatPerCountry
                                    If vatHandler.VatList.Exists(Function(n) n.Country = handler.tOrder.Country) Then
                                        place = 370
                                        vatamount = vatHandler.VatList.Find(Function(n) n.Country = handler.tOrder.Country).VAT
                                    End If
                                    vatHandler = Nothing
                                End If

                                place = 380
                                For Each pTo In tDelivery
                                    place = 390
                                    ' Klarna amounts are in minor units, so prices are multiplied
                                    ' by 100 (49.50 gives 4950). The rate is also scaled by 100,
                                    ' so 25 becomes 2500.
                                    shippingDeliveryItems.Add(New KcoAPI.Models.ShippingOption() With {
                                                              .ShippingId = CStr(pTo.DeliveryId),
                                                              .Name = pTo.Name,
                                                          .Description = If(pTo.ExtraInfo.Length > 0, pTo.ExtraInfo, Nothing),
                                                          .Price = CLng(pTo.Price * 100),
                                                          .TaxAmount = CLng(pTo.PriceVatOnly * 100),
                                                          .TaxRate = vatamount * 100})
                                Next
                                place = 400
                                ' A delivery of 0 or less means none has been chosen yet, so the
                                ' first option is stored and preselected.
                                If handler.tOrder.Delivery > 0 Then
                                    place = 410
                                    ' A stored delivery that is no longer offered for the new
                                    ' country is replaced by the first option and saved, so the
                                    ' order and Klarna agree on the preselected choice.
                                    If shippingDeliveryItems.Exists(Function(n) CInt(n.ShippingId) = handler.tOrder.Delivery) Then
                                        place = 420
                                        shippingDeliveryItems.Find(Function(n) CInt(n.ShippingId) = handler.tOrder.Delivery).Preselected = True
                                    Else
                                        place = 430
                                        handler.tOrder.Delivery = CInt(shippingDeliveryItems.First.ShippingId)
                                        handler.tOrder.TempSave()
                                        shippingDeliveryItems.First.Preselected = True
                                    End If
                                Else
                                    handler.tOrder.Delivery = CInt(shippingDeliveryItems.First.ShippingId)
                                    handler.tOrder.TempSave()
                                    shippingDeliveryItems.First.Preselected = True
                                End If

                                place = 450

                            End If

                            place = 460
                            ' The options replace those on the fetched Klarna order. Update
                            ' returns the order as Klarna now holds it, and that result supplies
                            ' the address fields copied below.
                            klarnaOrder.ShippingOptions = shippingDeliveryItems
                            tDelivery = Nothing
                            place = 490
                            klarnaOrder = order.Update(klarnaOrder)
                        End If

                    End If
                    place = 500
                    ' This copy runs on every call, whether or not the country changed.
                    handler.tOrder.FirstName = klarnaOrder.BillingAddress.GivenName
                    handler.tOrder.LastName = klarnaOrder.BillingAddress.FamilyName
                    handler.tOrder.PostAdress1 = klarnaOrder.BillingAddress.StreetAddress
                    handler.tOrder.PostAdress2 = klarnaOrder.BillingAddress.StreetAddress2
                    handler.tOrder.PostZip = klarnaOrder.BillingAddress.PostalCode
                    handler.tOrder.PostCity = klarnaOrder.BillingAddress.City
                    handler.tOrder.StateProvince = klarnaOrder.BillingAddress.Region
                    handler.tOrder.Mail = klarnaOrder.BillingAddress.Email
                    handler.tOrder.PhoneNo = klarnaOrder.BillingAddress.Phone

                    place = 510
                    ' Persists the copied billing details on the order.
                    handler.tOrder.TempSave()
                    place = 600
                    klarna = Nothing

                    place = 1000
                    ' Any buffered output is cleared, and headers prevent caching, so Klarna
                    ' receives only the JSON reply.
                    context.Response.Clear()
                    context.Response.AddHeader("Cache-Control", "no-cache")
                    context.Response.Expires = 0
                    context.Response.Cache.SetNoStore()
                    context.Response.AddHeader("Pragma", "no-cache")
                    context.Response.ContentType = "application/json"

                    context.Response.ContentEncoding = System.Text.Encoding.UTF8
                    ' Response.End stops the request by raising ThreadAbortException.
                    context.Response.Write(Newtonsoft.Json.JsonConvert.SerializeObject(New Payment.KlarnaCheckout.Message With {.Text = "Ok"}))
                    context.Response.End()

                Catch or_Abort As System.Threading.ThreadAbortException
                    ' The abort from Response.End is rethrown unchanged, so that normal end of the
                    ' request is not reported as a failure.
                    Throw
                Catch or_Err As Exception
                    ' Other errors are wrapped with the method name and place code, and the
                    ' original exception is kept as the inner exception.
                    Throw New Exception(String.Format("Unable to load data (Handlers.Webshop.CheckOutHandler.KlarnaCheckout.Feeds.klarnaCO_addresschange) [{0}] {1}", place, or_Err.Message), or_Err)

                End Try
            End Sub
        End Class
    End Class

#End Region
End Class
End Namespace
