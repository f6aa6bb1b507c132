' Reads a posted form naming a main product and either a state value or a set of attribute
' selections, works out which product id to show, and writes that product's data to the response
' as an XML document. In "selection" mode the alternatives of the main product are narrowed to
' those matching every posted attribute id/text pair, and only a single survivor replaces the main
' product. The chosen id is loaded through a ProductHandler, and the main product is used instead
' if that handler reports it is not allowed. A second AlternativeProducts instance supplies the
' attribute and image data written for the chosen id. errValue records the last step reached, so
' the rethrown exception shows where processing failed.
Imports QuasaDex.Handlers.Webshop
Imports QuasaDex.DataTypes.Webshop
Imports QuasaDex.DataTypes.Webshop.Product
Imports System.Web
Imports Obout.Ajax.UI
Imports KlarnaAPI
Namespace Handlers.Webshop
    Partial Public Class ProductHandler
        Inherits System.Web.UI.Page

        Protected Friend Class Feeds
            Protected Friend Sub GetAlternativeProduct(ByRef context As HttpContext)
                Dim errValue As Integer = 0
                Try
                    errValue = 10
                    Dim ProductId As Integer = 0
                    ' GetValues(...)(0) takes the first posted value; a missing field or a
                    ' non-numeric value throws here and is reported with the current errValue.
                    Dim mainproduct As Integer = context.Request.Form.GetValues("mainproduct")(0)
                    errValue = 20
                    Dim languageId As Integer = context.Request.Form.GetValues("languageid")(0)
                    errValue = 30
                    Dim isMobile As Boolean = context.Request.Form.GetValues("ismobile")(0)
                    ' Any other selectfrom value leaves ProductId at 0; it is replaced by
                    ' mainproduct only if the IsAllowed check below fails.
                    Select Case context.Request.Form.GetValues("selectfrom")(0)
                        Case "state"
                            errValue = 100
                            Dim tempProductId As String = context.Request.Form.GetValues("statevalue")(0)
                            ' An empty state value means the main product; otherwise slashes are
                            ' stripped before conversion, e.g. "/123/" becomes 123.
                            If tempProductId.Length = 0 Then
                                ProductId = mainproduct
                            Else
                                ProductId = tempProductId.Replace("/", "")
                            End If
                        Case "selection"
                            errValue = 200
                            Dim _AttributeId As String = context.Request.Form.GetValues("AttributeSelectionId")(0)
                            Dim attributeText As String = context.Request.Form.GetValues("AttributeSelectionText")(0)
                            Dim sender As Integer = context.Request.Form.GetValues("sender")(0)
                            errValue = 210
                            Dim list As New List(Of DataTypes.Webshop.Product.AlternativeProducts)
                            errValue = 220
                            ' Start from every alternative whose MainProductId is the posted main
                            ' product; the loop below only removes entries from this list.
                            list.AddRange(New Product.AlternativeProducts().AlternativeList.FindAll(Function(n As Product.AlternativeProducts) n.MainProductId = mainproduct))
                            errValue = 230
                            If _AttributeId.Length > 0 Then
                                errValue = 240
                                ' The id and text fields are parallel semicolon-separated lists,
                                ' so position i of each forms one pair; a text list with fewer
                                ' parts throws on indexing. Example: ids "3;7" and texts "Red;XL"
                                ' first drop entries lacking attribute 3 with text Red, then
                                ' entries lacking 7 with XL.
                                For i As Integer = 0 To _AttributeId.Split(";").Length - 1
                                    ' Adding i makes the error code show which pair was being
                                    ' processed.
                                    errValue = 250 + i
                                    Dim selectedAttributeId As Integer = _AttributeId.Split(";")(i)
                                    Dim _attributeText As String = attributeText.Split(";")(i)
                                    list.RemoveAll(Function(n As Product.AlternativeProducts) _
                                                       Not n.AttributeList.Exists(Function(x As Product.AlternativeProducts.AttributeListing) _
                                                                                   x.AttributeId = selectedAttributeId And x.AttributeText = _attributeText))
                                Next
                            End If
                            errValue = 290
                            ' Zero matches and several matches both fall back to the main product,
                            ' so an impossible or ambiguous selection never picks an arbitrary
                            ' alternative.
                            Select Case list.Count
                                Case 1 : ProductId = list.First.AlternativeProductId
                                Case Else : ProductId = mainproduct
                            End Select
                            list = Nothing
                    End Select
                    errValue = 300
                    ' Used only for its AlternativeList when writing attributes and images below.
                    Dim p As New Product.AlternativeProducts
                    Dim _p As New ProductHandler With {
                        .ProductId = ProductId,
                        .LanguageId = languageId,
                        .IsMobile = isMobile
                    }
                    If Not _p.IsAllowed Then
                        ProductId = mainproduct
                        ' The handler is rebuilt for the main product, so the article fields below
                        ' describe the product actually named in altprod.
                        _p = New ProductHandler With {.ProductId = ProductId, .LanguageId = languageId, .IsMobile = isMobile}
                    End If
                    ' The cache headers keep each selection's answer from being served from a
                    ' cache.
                    context.Response.Clear()
                    context.Response.AddHeader("Cache-Control", "no-cache")
                    context.Response.Expires = 0
                    context.Response.Cache.SetNoStore()
                    context.Response.AddHeader("Pragma", "no-cache")
                    context.Response.ContentType = "application/xml"
                    Dim xml As New Xml.XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)
                    xml.WriteStartDocument()
                    xml.WriteStartElement("product")
                    errValue = 310
                    ' Both ids are returned so the client can tell whether an alternative was
                    ' chosen.
                    xml.WriteElementString("mainprod", mainproduct)
                    xml.WriteElementString("altprod", ProductId)
                    '<product>
                    '  <attributes>
                    '    <attribute>
                    '      <id>0</id>
                    '      <text>0</text>
                    '    </attribute>
                    '  </attributes>
                    '</product>
                    errValue = 350
                    xml.WriteStartElement("attributes")
                    ' Only ids found in the alternative list get attributes; the main product
                    ' itself normally yields an empty attributes element.
                    If p.AlternativeList.Exists(Function(n As Product.AlternativeProducts) n.AlternativeProductId = ProductId) Then
                        For Each Attribute As Product.AlternativeProducts.AttributeListing In p.AlternativeList.Find(Function(n As Product.AlternativeProducts) n.AlternativeProductId = ProductId).AttributeList
                            xml.WriteStartElement("attribute")
                            xml.WriteElementString("id", Attribute.AttributeId)
                            xml.WriteElementString("text", Attribute.AttributeText)
                            xml.WriteEndElement()
                        Next
                    End If
                    xml.WriteEndElement()
                    If p.AlternativeList.Exists(Function(n As Product.AlternativeProducts) n.AlternativeProductId = ProductId) Then
                        ' The image list is split on ";", duplicates are removed and the rest
                        ' rejoined, e.g. "1;2;1" becomes "1;2".
                        xml.WriteElementString(
                            "images", String.Join(";",
                                                  p.AlternativeList.Find(Function(n As Product.AlternativeProducts) n.AlternativeProductId = ProductId).Images.Split(";").ToList.ToArray.Distinct.ToArray))
                    Else
                        xml.WriteElementString("images", "")
                    End If

                    '<images>1;2;3</images>
                    errValue = 400
                    xml.WriteElementString("artno", _p.ArtNo)
                    xml.WriteElementString("name", _p.Name)
                    ' Each price value is passed through XmlRemoveIllegalCharacters before being
                    ' written as element text.
                    xml.WriteElementString("priceWvat", Functions3DG.Conversion.XmlRemoveIllegalCharacters(_p.PriceControlValues(TypePriceControlValues.PriceInclVAT)))
                    xml.WriteElementString("priceEvat", Functions3DG.Conversion.XmlRemoveIllegalCharacters(_p.PriceControlValues(TypePriceControlValues.PriceExclVAT)))
                    xml.WriteElementString("priceWvatDiscount", Functions3DG.Conversion.XmlRemoveIllegalCharacters(_p.PriceControlValues(TypePriceControlValues.DiscountPriceInclVAT)))
                    xml.WriteElementString("priceEvatDiscount", Functions3DG.Conversion.XmlRemoveIllegalCharacters(_p.PriceControlValues(TypePriceControlValues.DiscountPriceExclVAT)))
                    ' showprice is "true" only when Price(1) is above zero and ShowPrice is set;
                    ' the lowercase form matches the other boolean elements.
                    xml.WriteElementString("showprice", If(_p.Price(1) > 0 AndAlso _p.ShowPrice = True, True.ToString.ToLower, False.ToString.ToLower))
                    xml.WriteElementString("stock", _p.Availability.Text)
                    xml.WriteElementString("availableforpurchase", _p.AvailableForPurchase(1).ToString.ToLower)
                    xml.WriteElementString("minorder", _p.MinOrder)
                    '<pricetiers>
                    '    <pricetier>[Pris]</pricetier>
                    '  </pricetiers>
                    xml.WriteStartElement("pricetiers")
                    ' Each tier is written as quantity and unit, then price per unit, e.g.
                    ' ProductsNo 10, Unit "pcs", Temp 95 gives "10pcs, 95/pcs".
                    For Each item As ProductPriceStafflade In _p.PriceStafflat(tVAT.Standard)
                        xml.WriteElementString("pricetier", item.ProductsNo & _p.Unit & ", " & item.Temp & "/" & _p.Unit)
                    Next


                    xml.WriteEndElement()

                    ' Closes the product root element; pricetiers was closed just above.
                    xml.WriteEndElement() '  /product
                    xml.WriteEndDocument()
                    ' Closing the writer flushes the buffered XML to the response stream.
                    xml.Close()
                    p = Nothing
                    _p = Nothing
                Catch ex As Exception
                    ' The original exception is kept as the inner exception, and its message is
                    ' appended after the step code.
                    Throw New Exception("Unable to create XML (Handlers.Webshop.ProductHandler.Feeds.GetAlternativeProduct) [" & errValue & "] " & ex.Message, ex)
                End Try
            End Sub

        End Class

    End Class
End Namespace
