' Builds the product page's attribute selectors, the client script that validates and collects
' their values, and the script that switches the page between a main product and its alternative
' products. Reading Attribute renders one block per named attribute in the page language and, as a
' side effect, rebuilds _AttributeJavascript; AttributeJavascript only returns that string, so it
' is meaningful only after Attribute has been read. Dropdowns whose attribute occurs in an
' alternative-product mapping get the class holdsAlternativeProduct. ProductAlternative emits
' script that watches those dropdowns, posts the selection to getalternativeproduct.system.xml and
' rewrites name, prices, stock, images and cart globals from the XML reply. HasAlternativeProducts
' gates both the alternative-specific dropdown behaviour and the script.
Imports Functions3DG
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Handlers.Webshop
Partial Public Class ProductHandler
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each read builds a new control tree and regenerates the validation script from scratch. The
    ''' script is a series of jQuery snippets that append each chosen value plus a comma to a string
    ''' variable sReturn, or set sReturn to 'false' when a required attribute is missing. It expects
    ''' sReturn to already exist as a string when it runs.
    ''' </summary>
    Public ReadOnly Property Attribute() As System.Web.UI.Control
        Get
            Dim rControl As New System.Web.UI.Control
            ' Cleared first so that reading the property twice yields one copy of the checks, not
            ' two.
            _AttributeJavascript = ""

            ' With no attributes the result is an empty control and the script stays empty.
            If HasAttributes Then
                Dim oTextsStandard As New QuasaDex.DataTypes.TextsStandard() With {.LanguageId = _LanguageId}

                Dim DisplayAttribute As New List(Of QuasaDex.DataTypes.Webshop.ProductAttribute)
                ' Only attributes in the page language with a non-empty name are shown; the others
                ' produce neither markup nor script.
                DisplayAttribute.AddRange(ThisProduct.ProductAttributes.FindAll(Function(n) n.LanguageId = _LanguageId))
                DisplayAttribute.RemoveAll(Function(x) (String.IsNullOrEmpty(x.Name)))

                For Each oProductAttribute As QuasaDex.DataTypes.Webshop.ProductAttribute In DisplayAttribute
                    ' Decides the whole branch below: alternative-linked dropdowns list only
                    ' mapped values, carry no price text and never use multiple selection.
                    Dim IsInAlternative As Boolean = IsAttributeInAlternativeProducts(oProductAttribute.Id)

                    Dim divContainer As New HtmlControls.HtmlGenericControl("div")
                    divContainer.Attributes.Add("class", "product_attribute product_attribute_" & oProductAttribute.Id)

                    Dim AttributeName As New Label
                    Dim spanContainer As New HtmlControls.HtmlGenericControl("span")
                    Dim spanRequired As New HtmlControls.HtmlGenericControl("span")
                    ' The asterisk starts hidden; the generated checks show it when a required
                    ' attribute has no value and hide it otherwise, locating it by this id.
                    spanRequired.Attributes.Add("id", "spanAlert_attribute_" & oProductAttribute.Id)
                    spanRequired.Attributes.Add("class", "obs")
                    spanRequired.Attributes.Add("style", "display: none;")
                    spanRequired.InnerHtml = "*"

                    Dim divLabel As New HtmlControls.HtmlGenericControl("div")
                    divLabel.Attributes.Add("class", "product_subheader")
                    AttributeName.Text = oProductAttribute.Name

                    ' The script finds the input as a descendant of this span ('#attributes_5
                    ' select' or '#attributes_5 input' for attribute 5), so the span must keep
                    ' this id and contain the input. CreateHistoryPoint also reads the attribute
                    ' id back from this span's id.
                    spanContainer.Attributes.Add("id", "attributes_" & oProductAttribute.Id)
                    spanContainer.Attributes.Add("class", "attributes_" & oProductAttribute.Id)

                    ' A non-empty option string gives a dropdown; an empty one gives a free-text
                    ' box.
                    If oProductAttribute.Attribute.Length > 0 Then
                        Dim ddlAttributes As New System.Web.UI.WebControls.DropDownList
                        ddlAttributes.ID = "attributes_" & oProductAttribute.Id
                        If IsInAlternative Then ddlAttributes.Attributes.Add("class", "holdsAlternativeProduct")
                        ' The placeholder's value is "IsRequired=True" or "IsRequired=False"
                        ' (Boolean.ToString), and the client checks compare against exactly these
                        ' strings to tell "nothing chosen" from a real value.
                        ddlAttributes.Items.Add(New System.Web.UI.WebControls.ListItem(oTextsStandard.Text(18, 0) & " (" & If(oProductAttribute.Required, oTextsStandard.Text(77, 0), oTextsStandard.Text(76, 0)) & ")", "IsRequired=" & oProductAttribute.Required.ToString))

                        ' Options are comma-separated, each either "label" or "label;priceChange";
                        ' "Red;10,Blue" gives Red with a price change of 10 and Blue with none. A
                        ' label containing a comma or semicolon would be split apart.
                        For Each sAttribute As String In oProductAttribute.Attribute.Split(",")
                            If IsInAlternative Then
                                ' Label is both text and value here, so the submitted value
                                ' carries no price part.
                                If IsAttributeInAlternativeProducts(oProductAttribute.Id, sAttribute.Split(";")(0)) Then ddlAttributes.Items.Add(New System.Web.UI.WebControls.ListItem(sAttribute.Split(";")(0), sAttribute.Split(";")(0)))
                            Else
                                Dim sPriceDisplay As String = ""
                                If sAttribute.Split(";").Length > 1 Then
                                    ' A decimal point in the price is turned into a comma before
                                    ' CDbl parses it with the current culture, and the result is
                                    ' passed through DiscountPrice.
                                    Dim _PriceChange As Double = DiscountPrice(CDbl(sAttribute.Split(";")(1).Replace(".", ",")), True)

                                    ' In Total mode the product's own price is added so the option
                                    ' shows the full price instead of the difference. Ignoring
                                    ' discount and formatting, a change of 10 on a price of 100
                                    ' shows "(+10)" in Change mode and "(110)" in Total mode; "+"
                                    ' is only added for a positive change in Change mode.
                                    If oProductAttribute.PriceDisplay = DataTypes.Webshop.ProductAttribute.tPriceDisplay.Total Then
                                        _PriceChange += Price(False, If(_WebshopSettings.PriceIncludeVAT_DB, tVAT.Include, tVAT.Exclude))
                                    End If

                                    ' When both VAT forms are shown, the setting only chooses
                                    ' which comes first; each amount is followed by its
                                    ' lower-cased standard text.
                                    If _WebshopSettings.PriceIncludeVAT_ExcludeVAT Then
                                        If _WebshopSettings.PriceIncludeVAT Then
                                            sPriceDisplay = " (" & If(_PriceChange > 0 And oProductAttribute.PriceDisplay = DataTypes.Webshop.ProductAttribute.tPriceDisplay.Change, "+", "") & CurrencyCalculate(PriceCalculation(_PriceChange, tVAT.Include, True, True), "", -1) & " " & LCase(oTextsStandard.Text(0, 62)) &
                                                           " / " & If(_PriceChange > 0 And oProductAttribute.PriceDisplay = DataTypes.Webshop.ProductAttribute.tPriceDisplay.Change, "+", "") & CurrencyCalculate(PriceCalculation(_PriceChange, tVAT.Exclude, True, True), "", -1) & " " & LCase(oTextsStandard.Text(0, 63)) & ")"
                                        Else
                                            sPriceDisplay = " (" & If(_PriceChange > 0 And oProductAttribute.PriceDisplay = DataTypes.Webshop.ProductAttribute.tPriceDisplay.Change, "+", "") & CurrencyCalculate(PriceCalculation(_PriceChange, tVAT.Exclude, True, True), "", -1) & " " & LCase(oTextsStandard.Text(0, 63)) &
                                                           " / " & If(_PriceChange > 0 And oProductAttribute.PriceDisplay = DataTypes.Webshop.ProductAttribute.tPriceDisplay.Change, "+", "") & CurrencyCalculate(PriceCalculation(_PriceChange, tVAT.Include, True, True), "", -1) & " " & LCase(oTextsStandard.Text(0, 62)) & ")"
                                        End If
                                    Else
                                        ' Otherwise a single amount is shown, computed with
                                        ' VATstandard.
                                        sPriceDisplay = " (" & If(_PriceChange > 0 And oProductAttribute.PriceDisplay = DataTypes.Webshop.ProductAttribute.tPriceDisplay.Change, "+", "") & CurrencyCalculate(PriceCalculation(_PriceChange, VATstandard, True, True), "", -1) & ")"
                                    End If
                                End If

                                ' The value keeps the raw entry, price part included, so "Red;10"
                                ' is what ends up in sReturn while the text shows the formatted
                                ' price.
                                ddlAttributes.Items.Add(New System.Web.UI.WebControls.ListItem(sAttribute.Split(";")(0) & sPriceDisplay, sAttribute))
                            End If
                        Next

                        If oProductAttribute.MultipleSelection And IsInAlternative = False Then
                            ' On a real choice the handler inserts, just before the span, a
                            ' div.attributesselected holding a hidden input with the value, a
                            ' delete icon and the option text, then disables that option and
                            ' resets the dropdown. The icon's click removes the div and re-enables
                            ' the option whose value matches the hidden input. The inserted divs
                            ' sit inside the product_attribute_ container, which the checks below
                            ' count.
                            ddlAttributes.Attributes.Add("onchange", "if($(this).val() != 'IsRequired=True' && $(this).val() != 'IsRequired=False'){ $('#attributes_" & oProductAttribute.Id & "').before($('<div></div>').attr('class','attributesselected').append($('<input />').attr('type','hidden').val($(this).val())).append($('<span></span>').attr('class','attributesselectedremove').append($('<img />').attr('alt','" & oTextsStandard.Text(246, 0) & "').attr('src','/files/css/icon/delete01.png').attr('style','cursor:pointer;').click(function(){$('#attributes_" & oProductAttribute.Id & " select option[value=""' + $(this).parent().parent().children('input[type=hidden]').val() + '""]').prop('disabled',false);$(this).parent().parent().remove();}))).append($('<span></span>').attr('class','attributesselectedtext').text($(this).children('option:selected').text())));$(this).children('option:selected').prop('disabled',true);$(this).val(0);}")
                            ' A required multi-select fails only when no hidden input has been
                            ' added, regardless of what the dropdown currently shows.
                            If oProductAttribute.Required Then _AttributeJavascript &= "if($('.product_attribute_" & oProductAttribute.Id & " input[type=hidden]').length == 0){sReturn = 'false';$('#" & spanRequired.Attributes("id") & "').show();}else{$('#" & spanRequired.Attributes("id") & "').hide();}"
                            ' Each picked value becomes its own comma-terminated entry in sReturn.
                            _AttributeJavascript &= "if(sReturn != 'false'){$('.product_attribute_" & oProductAttribute.Id & " input[type=hidden]').each(function(){sReturn = sReturn + $(this).val() + ','});}"
                            _AttributeJavascript &= vbNewLine
                        Else
                            ' The required placeholder sets sReturn to 'false'; the optional
                            ' placeholder is merely skipped by the next check without failing.
                            _AttributeJavascript &= "if($('#attributes_" & oProductAttribute.Id & " select').val() == 'IsRequired=True'){sReturn = 'false';$('#" & spanRequired.Attributes("id") & "').show();}else{$('#" & spanRequired.Attributes("id") & "').hide();}"
                            _AttributeJavascript &= "if($('#attributes_" & oProductAttribute.Id & " select').val() != 'IsRequired=False' && sReturn != 'false'){sReturn = sReturn + $('#attributes_" & oProductAttribute.Id & " select').val() + ','}"
                            _AttributeJavascript &= vbNewLine
                        End If

                        spanContainer.Controls.Add(ddlAttributes)
                    Else
                        Dim txtAttributes As New System.Web.UI.WebControls.TextBox
                        txtAttributes.ID = "attributes_" & oProductAttribute.Id
                        txtAttributes.CssClass = If(oProductAttribute.Required, "IsRequired", "")

                        ' Whether a text attribute is required is read from the IsRequired CSS
                        ' class set above, so changing that CssClass changes validation.
                        _AttributeJavascript &= "if(String($('#attributes_" & oProductAttribute.Id & " input').attr('class')).indexOf('IsRequired') >= 0 && String($('#attributes_" & oProductAttribute.Id & " input').val()).length == 0){sReturn = 'false';$('#" & spanRequired.Attributes("id") & "').show();}else{$('#" & spanRequired.Attributes("id") & "').hide();}"
                        _AttributeJavascript &= "if(String($('#attributes_" & oProductAttribute.Id & " input').val()).length != 0 && sReturn != 'false'){sReturn = sReturn + $('#attributes_" & oProductAttribute.Id & " input').val() + ','}"
                        _AttributeJavascript &= vbNewLine

                        spanContainer.Controls.Add(txtAttributes)
                    End If

                    divLabel.Controls.Add(AttributeName)
                    divContainer.Controls.Add(divLabel)
                    spanContainer.Controls.Add(spanRequired)
                    divContainer.Controls.Add(spanContainer)
                    rControl.Controls.Add(divContainer)
                Next

                ' Drops the trailing comma unless validation failed: selections "Red;10" and "XL"
                ' produce "Red;10,XL," and then "Red;10,XL".
                _AttributeJavascript &= "if(sReturn.length>0){if(sReturn != 'false'){sReturn = sReturn.slice(0, -1)}}" & vbNewLine

                DisplayAttribute = Nothing
            End If

            Return rControl
        End Get
    End Property

    ''' <summary>
    ''' Returns whatever the last read of Attribute produced; before that read it is not the script
    ''' for the current tree.
    ''' </summary>
    Public ReadOnly Property AttributeJavascript() As String
        Get
            Return _AttributeJavascript
        End Get
    End Property

    Public ReadOnly Property HasAlternativeProducts() As Boolean
        Get
            If _WebshopSettings.IsFunctionAllowed(DataTypes.SiteFunctions.tFunction.AlternativeProduct) = False Then Return False
            ' True only when some mapping has this product as main product and at least one
            ' attribute in the page language.
            Return ThisProduct.AlternativeProductsList.Exists(Function(n) n.MainProductId = _ProductId And n.AttributeList.Exists(Function(x) x.LanguageId = _LanguageId))
        End Get
    End Property

    ''' <summary>
    ''' True only when the mapping found by AlternativeData lists this product as the alternative,
    ''' names a different non-zero main product, and this product has a non-zero ParentProduct.
    ''' </summary>
    Public ReadOnly Property IsAlternativeProduct() As Boolean
        Get
            If _WebshopSettings.IsFunctionAllowed(DataTypes.SiteFunctions.tFunction.AlternativeProduct) = False Then Return False
            If AlternativeData Is Nothing Then Return False
            If AlternativeData.MainProductId = 0 Or AlternativeData.MainProductId = _ProductId Then Return False
            If ThisProduct.ParentProduct = 0 Then Return False
            If CBool(AlternativeData.AlternativeProductId = _ProductId) Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Lazy: the first read creates an AlternativeProducts instance and, if the function is
    ''' allowed, replaces it with the entry in its AlternativeList whose AlternativeProductId is
    ''' this product. When nothing matches or the function is disallowed, the fresh instance itself
    ''' is cached and later reads return it.
    ''' </summary>
    Private ReadOnly Property AlternativeData As DataTypes.Webshop.Product.AlternativeProducts
        Get
            If _AlternativeData Is Nothing Then
                _AlternativeData = New DataTypes.Webshop.Product.AlternativeProducts
                If _WebshopSettings.IsFunctionAllowed(DataTypes.SiteFunctions.tFunction.AlternativeProduct) Then
                    If _AlternativeData.AlternativeList.Exists(Function(n) n.AlternativeProductId = _ProductId) Then _AlternativeData = _AlternativeData.AlternativeList.Find(Function(n) n.AlternativeProductId = _ProductId)
                End If
            End If

            Return _AlternativeData
        End Get
    End Property

    ''' <summary>
    ''' Without AttributeText this answers whether any mapping uses the attribute at all; with it,
    ''' whether any mapping has that attribute with that value. After the HasAlternativeProducts
    ''' gate, both searches run over every entry of AlternativeProductsList, not just those whose
    ''' main product is this one.
    ''' </summary>
    Private ReadOnly Property IsAttributeInAlternativeProducts(AttributeId As Integer, Optional AttributeText As String = "") As Boolean
        Get
            If HasAlternativeProducts Then
                If ThisProduct.AlternativeProductsList.Exists(Function(n) n.AttributeList.Exists(Function(x) x.AttributeId = AttributeId)) Then
                    If AttributeText.Length = 0 Then
                        Return True
                    Else
                        ' Stored alternative attribute values are compared in HTML-encoded form,
                        ' so the option text "A&B" matches a stored "A&amp;B".
                        Return ThisProduct.AlternativeProductsList.Exists(Function(n) n.AttributeList.Exists(Function(x) x.AttributeId = AttributeId And CBool(x.AttributeText = HttpUtility.HtmlEncode(AttributeText))))
                    End If
                End If
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty control when there are no alternatives; otherwise one Literal containing
    ''' several script blocks whose functions call each other by name.
    ''' </summary>
    Public ReadOnly Property ProductAlternative() As System.Web.UI.Control
        Get
            ' Marks the last stage reached; an exception is rethrown with it, so "[250]" points at
            ' the image-list stage.
            Dim index As Integer = 0

            Try
                index = 10
                ProductAlternative = New System.Web.UI.Control
                If HasAlternativeProducts Then
                    index = 20
                    Dim sJS As String = ""

                    sJS &= vbNewLine & "<script type=""text/javascript"">" & vbNewLine
                    ' MainProduct, the language and the mobile flag are baked in at render time
                    ' and sent with every request.
                    sJS &= "var AlternativeProducts = [];var MainProduct = " & _ProductId & ";" & vbNewLine
                    sJS &= "$(document).ready(function() { alternativesArming(); });" & vbNewLine
                    sJS &= "</script>" & vbNewLine

                    index = 210
                    sJS &= "<script type=""text/javascript"">" & vbNewLine
                    sJS &= "function alternativesArming() {" & vbNewLine
                    ' Disabling the required placeholder prevents returning an alternative
                    ' dropdown to "nothing chosen".
                    sJS &= "$('.holdsAlternativeProduct').children('option[value=""IsRequired=True""]').attr('disabled', true)" & vbNewLine
                    sJS &= "$('.holdsAlternativeProduct').change(function() { CreateHistoryPoint(this); });" & vbNewLine
                    ' Every history change, including the one CreateHistoryPoint causes, reaches
                    ' StateIsChanged with the slash removed. The usual path is change,
                    ' CreateHistoryPoint, request, altreplyreader caching the reply, history go,
                    ' StateIsChanged, and updateproductdata on the cached reply.
                    sJS &= "$.History.bind(function(state){ StateIsChanged(state.replace('\/','')); });" & vbNewLine
                    sJS &= "}" & vbNewLine
                    sJS &= "</script>" & vbNewLine

                    index = 220
                    sJS &= "<script type=""text/javascript"">" & vbNewLine
                    sJS &= "function CreateHistoryPoint(sender) {" & vbNewLine
                    sJS &= "var MyData = [];var AttributeSelectionId = ''; var AttributeSelectionText = '';" & vbNewLine
                    sJS &= "MyData.push({ name: 'selectfrom', value: 'selection' });" & vbNewLine
                    sJS &= "MyData.push({ name: 'mainproduct', value: MainProduct });" & vbNewLine
                    sJS &= "MyData.push({ name: 'languageid', value: " & _LanguageId & " });" & vbNewLine
                    sJS &= "MyData.push({ name: 'ismobile', value: " & _IsMobile.ToString.ToLower & " });" & vbNewLine
                    sJS &= "$('.holdsAlternativeProduct').each(function() {" & vbNewLine
                    ' Builds parallel semicolon-joined lists, e.g. dropdowns for attributes 5 and
                    ' 7 showing Red and XL give ids "5;7" and texts "Red;XL". Both separators test
                    ' AttributeSelectionId, so the text must be appended before the id; swapped,
                    ' the first text would get a leading ';'.
                    sJS &= "AttributeSelectionText = AttributeSelectionText + (AttributeSelectionId.length != 0 ? ';' : '') + ($(this).val() != null ? $(this).val() : '');" & vbNewLine
                    sJS &= "AttributeSelectionId = AttributeSelectionId + (AttributeSelectionId.length != 0 ? ';' : '') + $(this).parent().attr('id').replace('attributes_','');" & vbNewLine
                    sJS &= "});" & vbNewLine
                    sJS &= "MyData.push({ name: 'AttributeSelectionId', value: AttributeSelectionId });" & vbNewLine
                    sJS &= "MyData.push({ name: 'AttributeSelectionText', value: AttributeSelectionText });" & vbNewLine
                    ' Tells the server which attribute the user just changed.
                    sJS &= "MyData.push({ name: 'sender', value: $(sender).parent().attr('id').replace('attributes_','') });" & vbNewLine
                    sJS &= "$.ajax({" & vbNewLine
                    sJS &= " url: 'getalternativeproduct.system.xml', " & vbNewLine
                    sJS &= " dataType: 'xml', " & vbNewLine
                    sJS &= " type: 'POST', " & vbNewLine
                    sJS &= " data: MyData, " & vbNewLine
                    sJS &= " success: function(doc) { " & vbNewLine
                    ' The reply is parsed and cached before the history moves to the returned
                    ' path.
                    sJS &= "  $.History.go(altreplyreader(doc));" & vbNewLine
                    sJS &= " }," & vbNewLine
                    sJS &= " error: function(jqXHR, textStatus, errorThrown) { console.log('Kunde inte hämta data: ' + textStatus + ' ' + errorThrown); }" & vbNewLine
                    sJS &= "});" & vbNewLine
                    sJS &= "}" & vbNewLine
                    sJS &= "</script>" & vbNewLine

                    index = 230
                    sJS &= "<script type=""text/javascript"">" & vbNewLine
                    sJS &= "function altreplyreader(doc) {" & vbNewLine
                    ' Only the latest reply is kept, so every reader uses index 0.
                    sJS &= "AlternativeProducts = [];var attributeslist = [];" & vbNewLine
                    sJS &= "$(doc).find('attribute').each(function() {attributeslist.push({ id: $(this).find('id').text(), text: $(this).find('text').text() });});" & vbNewLine
                    sJS &= "AlternativeProducts.push({ mainprod: $(doc).find('mainprod').text(), altprod: $(doc).find('altprod').text(), images: $(doc).find('images').text().split(';'), attributes: attributeslist, artno: $(doc).find('artno').text(), name: $(doc).find('name').text(), priceWvat: $(doc).find('priceWvat').text(), priceEvat: $(doc).find('priceEvat').text(), priceWvatDiscount: $(doc).find('priceWvatDiscount').text(), priceEvatDiscount: $(doc).find('priceEvatDiscount').text(), showprice: ($(doc).find('showprice').text() != 'false' ? true : false), stock: $(doc).find('stock').text(), availableforpurchase: ($(doc).find('availableforpurchase').text() != 'false' ? true : false), minorder: $(doc).find('minorder').text(), pricetier: $(doc).find('pricetier').toArray() });" & vbNewLine
                    ' '/' plus the alternative id when the reply is a different product, '' when
                    ' it is the main product.
                    sJS &= "return ($(doc).find('mainprod').text() != $(doc).find('altprod').text() ? '/' + $(doc).find('altprod').text() : '')" & vbNewLine
                    sJS &= "}" & vbNewLine
                    sJS &= "</script>" & vbNewLine

                    index = 240
                    sJS &= "<script type=""text/javascript"">" & vbNewLine
                    sJS &= "function StateIsChanged(state) {" & vbNewLine
                    ' No request when the cached reply already matches the state, as right after
                    ' CreateHistoryPoint; back/forward navigation to another state fetches by
                    ' statevalue instead.
                    sJS &= "if(AlternativeProducts.length == 0 || AlternativeProducts[0].altprod != state){" & vbNewLine
                    sJS &= "var MyData = [];" & vbNewLine
                    sJS &= "MyData.push({ name: 'selectfrom', value: 'state' });" & vbNewLine
                    sJS &= "MyData.push({ name: 'mainproduct', value: MainProduct });" & vbNewLine
                    sJS &= "MyData.push({ name: 'languageid', value: " & _LanguageId & " });" & vbNewLine
                    sJS &= "MyData.push({ name: 'ismobile', value: " & _IsMobile.ToString.ToLower & " });" & vbNewLine
                    sJS &= "MyData.push({ name: 'statevalue', value: state });" & vbNewLine
                    sJS &= "$.ajax({" & vbNewLine
                    sJS &= " url: 'getalternativeproduct.system.xml', " & vbNewLine
                    sJS &= " dataType: 'xml', " & vbNewLine
                    sJS &= " type: 'POST', " & vbNewLine
                    sJS &= " data: MyData, " & vbNewLine
                    sJS &= " success: function(doc) { " & vbNewLine
                    sJS &= "  updateproductdata(altreplyreader(doc));" & vbNewLine
                    sJS &= " }," & vbNewLine
                    sJS &= " error: function(jqXHR, textStatus, errorThrown) { alert('Kunde inte hämta data: ' + textStatus + ' ' + errorThrown); }" & vbNewLine
                    sJS &= "});" & vbNewLine
                    sJS &= "}else{updateproductdata();}" & vbNewLine
                    sJS &= "}" & vbNewLine

                    sJS &= "function updateproductdata(e){" & vbNewLine
                    ' Dropdowns are set to the reply's attribute texts only for a real
                    ' alternative; for the main product they keep the user's choice.
                    sJS &= "if(AlternativeProducts[0].mainprod != AlternativeProducts[0].altprod){"
                    sJS &= "$(AlternativeProducts[0].attributes).each(function() { $('#attributes_' + this.id + ' select').val(this.text);});"
                    sJS &= "}" & vbNewLine
                    sJS &= "$('.lblArtNo').text(AlternativeProducts[0].artno);" & vbNewLine
                    sJS &= "$('.ProductName').text(AlternativeProducts[0].name);" & vbNewLine
                    sJS &= "$('.PriceMain .PriceInclVAT .PriceText').text(AlternativeProducts[0].priceWvat);" & vbNewLine
                    sJS &= "$('.PriceMain .PriceExclVAT .PriceText').text(AlternativeProducts[0].priceEvat);" & vbNewLine
                    sJS &= "$('.PriceDiscount .PriceInclVAT .PriceText').text(AlternativeProducts[0].priceWvatDiscount);" & vbNewLine
                    sJS &= "$('.PriceDiscount .PriceExclVAT .PriceText').text(AlternativeProducts[0].priceEvatDiscount);" & vbNewLine
                    ' Each pricetier element becomes one row in #PriceStafflat after old rows are
                    ' removed; an empty list hides the box.
                    sJS &= "if(AlternativeProducts[0].pricetier.length !=0){$('#PriceStafflat div.price-tier-row').remove();$(AlternativeProducts[0].pricetier).each(function(){$('#PriceStafflat').append($('<div />').attr('class','price-tier-row').text($(this).text()));});$('#PriceStafflat').show('blind');}else{$('#PriceStafflat').hide('blind');$('#PriceStafflat div.price-tier-row').remove();}" & vbNewLine
                    sJS &= "if(AlternativeProducts[0].showprice != true){$('.piPrice').hide('blind');}else{$('.piPrice').show('blind');}" & vbNewLine
                    sJS &= "$('.piAvailability').empty().html(AlternativeProducts[0].stock);" & vbNewLine
                    sJS &= "if(AlternativeProducts[0].availableforpurchase != true){$('.piBuy').hide('blind');}else{$('.piBuy').show('blind');}" & vbNewLine
                    sJS &= "SetImageList(AlternativeProducts[0].images);" & vbNewLine
                    ' Later code reading these globals sees the alternative's product id and
                    ' minimum order.
                    sJS &= "__CartProductId = AlternativeProducts[0].altprod;" & vbNewLine
                    sJS &= "__CartMinOrder = AlternativeProducts[0].minorder;" & vbNewLine
                    ' Optional hook, called only when the page defines it.
                    sJS &= "if(typeof after_updateproductdata == 'function'){after_updateproductdata();}" & vbNewLine
                    sJS &= "}" & vbNewLine
                    sJS &= "</script>" & vbNewLine

                    index = 250
                    sJS &= "<script type=""text/javascript"">" & vbNewLine
                    sJS &= "function SetImageList(show) {console.log(show);" & vbNewLine
                    sJS &= "var ProductImageList = [];" & vbNewLine
                    Dim strProductImagePath As String = "/" & Files.BaseFolderName & "/" & Files.WebshopFolderName & "/" & Files.WebshopProductFolderName & "/"
                    Dim strProductImagePathRoot As String = System.Web.HttpContext.Current.Server.MapPath(strProductImagePath)

                    For Each oProductImage As DataTypes.Webshop.ProductImage In ThisProduct.ProductImages
                        ' Registers every image of this product with its id, its caption for the
                        ' page language (JavaScript-encoded, empty when missing) and three URLs
                        ' from imageByType. Replies refer to images only by id, so an id not in
                        ' this list is skipped.
                        sJS &= "ProductImageList.push({id: " & oProductImage.Id & ", text: '" & System.Web.HttpUtility.JavaScriptStringEncode(If(oProductImage.ProductImageTexts.Exists(Function(n) n.Language = _LanguageId), oProductImage.ProductImageTexts.Find(Function(n) n.Language = _LanguageId).Text, "")) & "', master: '" & imageByType(oProductImage, tImageType.Full) & "', main: '" & imageByType(oProductImage, tImageType.Base) & "', tiny: '" & imageByType(oProductImage, tImageType.Tiny) & "'});" & vbNewLine
                    Next

                    ' The gallery setting drives three matching choices, which containers are
                    ' cleared, how an image is added and how the gallery is refreshed, and all
                    ' three must be kept consistent.
                    Select Case _WebshopSettings.ProductImage
                        Case QuasaDex.DataTypes.Webshop.Settings.tProductImage.ModalPopupResponsive
                            sJS &= "$('#productGallery').attr('class','').empty();" & vbNewLine
                        Case QuasaDex.DataTypes.Webshop.Settings.tProductImage.SwipeResponsive
                            sJS &= "$('#product-gallery').empty();" & vbNewLine
                        Case Else
                            sJS &= "$('#ProductImage-base, #thumb-list').empty();" & vbNewLine
                    End Select

                    ' The reply's images text "3;8" splits to ["3","8"], each parsed and looked
                    ' up; an empty text splits to [''], so every image is shown instead.
                    sJS &= "if(show.length != 0 && show[0].length != 0){" & vbNewLine
                    sJS &= "$(show).each(function() {var findid = parseInt(this);var tmp_items = $.grep(ProductImageList, function(n,i) { return n.id == findid; });if(tmp_items.length == 1) {AddImageToList(tmp_items[0]);}});" & vbNewLine
                    sJS &= "}else{" & vbNewLine
                    sJS &= "$(ProductImageList).each(function() { AddImageToList(this); });" & vbNewLine
                    sJS &= "}" & vbNewLine

                    Select Case _WebshopSettings.ProductImage
                        Case QuasaDex.DataTypes.Webshop.Settings.tProductImage.ModalPopupResponsive
                            sJS &= "$('#productGallery').pImage();" & vbNewLine
                            sJS &= "StartFancybox();" & vbNewLine
                        Case QuasaDex.DataTypes.Webshop.Settings.tProductImage.SwipeResponsive
                            sJS &= "$('#product-gallery').swipe('update');" & vbNewLine
                        Case Else
                            sJS &= "StartFancybox();" & vbNewLine
                    End Select

                    sJS &= "}" & vbNewLine

                    sJS &= "function AddImageToList(ProductImageItem){" & vbNewLine
                    Select Case _WebshopSettings.ProductImage
                        Case QuasaDex.DataTypes.Webshop.Settings.tProductImage.ModalPopupResponsive
                            sJS &= "$('#productGallery').append($('<div />').append($('<img />').attr('src',ProductImageItem.main).attr('data-src',ProductImageItem.master).attr('data-thumb',ProductImageItem.tiny).attr('alt',ProductImageItem.text)));" & vbNewLine
                        Case QuasaDex.DataTypes.Webshop.Settings.tProductImage.SwipeResponsive
                            sJS &= "$('#product-gallery').append($('<div />').css('background-image','url(\'' + ProductImageItem.master + '\')'));" & vbNewLine
                        Case Else
                            ' Only the first image in the base container is visible; each
                            ' thumbnail shows its large image by swapping the ProductImageTny
                            ' prefix for ProductImage in its id.
                            sJS &= "$('#ProductImage-base').append($('<a></a>').attr('class','product_gallery').attr('rel','product_gallery').attr('title',ProductImageItem.text).attr('href',ProductImageItem.master).append($('<img />').attr('border','0').attr('id','ProductImage' + ProductImageItem.id).attr('style',($('#ProductImage-base').children().length != 0 ? 'display:none;' : '')).attr('src',ProductImageItem.main)));" & vbNewLine
                            sJS &= "$('#thumb-list').append($('<li></li>').append($('<img />').attr('border','0').attr('id','ProductImageTny' + ProductImageItem.id).attr('src',ProductImageItem.tiny).click(function() {$('#ProductImage-base img').hide('blind');$('#ProductImage' + $(this).attr('id').replace('ProductImageTny','')).show('blind');})));" & vbNewLine
                    End Select
                    sJS &= "}" & vbNewLine

                    sJS &= "</script>" & vbNewLine

                    ' The Literal carries the script blocks as markup rather than as visible text.
                    ProductAlternative.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = sJS})
                End If

            Catch ex As Exception
                ' The inner exception is kept; the message adds the stage marker.
                Throw New Exception("Unable to create control (Handlers.Webshop.ProductHandler.ProductAlternative) [" & index & "] " & ex.Message, ex)

            End Try

        End Get
    End Property

    Public ReadOnly Property CategoryLinksControl() As System.Web.UI.Control
        Get
            ' Delegates to a new CategoryHandler given this page's language, mobile flag, global
            ' data and the current category id.
            With New CategoryHandler With {.LanguageId = _LanguageId, .IsMobile = _IsMobile, .GlobalData = _GlobalData, .CategoryId = ThisCategory.CategoryId}
                Return .CategoryLinksControl

            End With

        End Get
    End Property


End Class
End Namespace
