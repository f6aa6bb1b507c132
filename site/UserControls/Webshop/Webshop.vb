Imports QuasaDex.Handlers.Webshop
Imports System.Web.HttpUtility

''' <summary>Stripped cart (checkout): rows, sum and errors; editable when the handler hands in JavascriptCode.</summary>
Public Class ShoppingcartStripped
    Inherits UserControl
    Public Property LanguageId As Integer
    Public Property IsMobile As Boolean
    Public Property ArtNoShow As Boolean
    Public Property AvailabilityShow As Boolean = True
    Public Property ItemList As List(Of ShoppingCartHandler.ShoppingCartStructure)
    Public Property PriceSummary As String
    Public Property ErrorText As String
    Public Property JavascriptCode As String

    ''' <summary>
    ''' Writes the cart straight to the writer. ItemList is looped over with no null check, so it
    ''' must be set before rendering. JavascriptCode is written first, and whether it is Nothing
    ''' also decides whether the rows can be edited.
    ''' </summary>
    Protected Overrides Sub Render(w As HtmlTextWriter)
        w.Write(JavascriptCode & "<div class=""ShoppingCartList"">")
        For Each i In ItemList
            w.Write("<div class=""ShoppingCartItem"">" & If(ArtNoShow, "<span class=""ArtNo"">" & HtmlEncode(i.ArtNo) & "</span> ", "") &
                    "<a href=""" & i.URL & """>" & HtmlEncode(i.Name) & "</a> ")
            ' The availability control renders into the same writer, between the product link and
            ' the amount.
            If AvailabilityShow AndAlso i.Availability IsNot Nothing Then i.Availability.RenderControl(w)
            ' The test is for Nothing, not for an empty string: JavascriptCode = "" still writes
            ' editable inputs, and only Nothing gives read-only amounts.
            If JavascriptCode Is Nothing Then
                w.Write(" <span class=""Amount"">" & i.Amount & "</span>")
            Else
                ' A change to the input calls ChangeAmount with the row's CartId and the new
                ' value. The remove link calls RemoveFromCart and returns false so the browser
                ' does not follow "#".
                w.Write(" <input class=""Amount"" value=""" & i.AmountInteger & """ onchange=""ChangeAmount(" & i.CartId & ",this.value)"" />" &
                        " <a href=""#"" class=""Remove"" onclick=""RemoveFromCart(" & i.CartId & ");return false;"">x</a>")
            End If
            ' When AmountError is set, a "!" marker goes between the extra text and the price.
            w.Write(" " & i.Extratext & If(i.AmountError, " <span class=""AmountError"">!</span>", "") & " <span class=""Price"">" & i.Price & "</span></div>")
        Next
        ' PriceSummary and ErrorText go into the output as HTML, so callers pass markup that is
        ' ready to show.
        w.Write("<div class=""ShoppingCartSum"">" & PriceSummary & "</div>")
        If Not String.IsNullOrEmpty(ErrorText) Then w.Write("<div class=""ShoppingCartError"">" & ErrorText & "</div>")
        w.Write("</div>")
    End Sub
End Class

''' <summary>Full cart page: the stripped rows plus the link to the checkout.</summary>
Public Class Shoppingcart
    Inherits ShoppingcartStripped
    Protected Overrides Sub Render(w As HtmlTextWriter)
        MyBase.Render(w)
        ' The checkout link appears only when the cart has rows. Its URL comes from a new
        ' ShoppingCartHandler that gets this control's LanguageId and IsMobile.
        If ItemList.Count > 0 Then w.Write("<div class=""ShoppingCartCheckout""><a href=""" & New ShoppingCartHandler With {.LanguageId = LanguageId, .IsMobile = IsMobile}.URL_Checkout & """>Checkout</a></div>")
    End Sub
End Class

''' <summary>Checkout layout, step 1 (form) and step 2 (review): sections, prices and the buttons to the next step.</summary>
Public Class CheckOut01
    Inherits UserControl
    Public Property LanguageId As Integer
    Public Property IsMobile As Boolean
    Public Property EnableRegistration As Boolean
    ''' <summary>
    ''' 1 shows the Next button, and any other value shows Back plus Confirm order.
    ''' </summary>
    Public Property StepId As Integer = 1
    Public Property ShoppingCart As Control
    Public Property Freight As Control
    Public Property Payment As Control
    Public Property Campain As Control
    Public Property BonusPoints As Control
    Public Property DeliveryAddress As Control
    Public Property InvoiceAddress As Control
    Public Property Checkboxes As Control
    ''' <summary>
    ''' The price strings default to "" so that Row drops any price that is never set.
    ''' </summary>
    Public Property PriceFreight As String = ""
    Public Property PricePaymentTitle As String = ""
    Public Property PricePayment As String = ""
    Public Property PriceDiscount As String = ""
    Public Property PriceTotal As String = ""
    Public Property InfoShoppingcart As String = ""

    ''' <summary>
    ''' All children are added before base OnInit runs. This way the section controls passed in as
    ''' properties join the control tree early enough for the rest of the page lifecycle. The output
    ''' order is: error notice, sections, prices, registration, buttons.
    ''' </summary>
    Protected Overrides Sub OnInit(e As EventArgs)
        Dim code = HttpContext.Current.Request.QueryString("code")
        ' The "code" query value is HTML-encoded before it is shown.
        If code IsNot Nothing Then Add("<div class=""CheckOutError"">Error code " & HtmlEncode(code) & "</div>", Nothing)
        ' N becomes the suffix of the wrapper class, for example "CheckOut" & "Freight" gives
        ' CheckOutFreight.
        For Each s In {New With {.N = "ShoppingCart", .C = ShoppingCart}, New With {.N = "Freight", .C = Freight}, New With {.N = "Payment", .C = Payment},
                       New With {.N = "Campain", .C = Campain}, New With {.N = "BonusPoints", .C = BonusPoints}, New With {.N = "DeliveryAddress", .C = DeliveryAddress},
                       New With {.N = "InvoiceAddress", .C = InvoiceAddress}, New With {.N = "Checkboxes", .C = Checkboxes}}
            ' In a single-line If, every statement joined by ":" belongs to the If. So the closing
            ' div is also added only when the section exists, and a missing section leaves no
            ' empty wrapper.
            If s.C IsNot Nothing Then Add("<div class=""CheckOut" & s.N & """>", s.C) : Add("</div>", Nothing)
        Next
        ' A Nothing InfoShoppingcart becomes "". Row leaves out each empty price, so with
        ' PriceDiscount = "" no Discount line appears. PricePaymentTitle is the label of the
        ' payment line.
        Add("<div class=""CheckOutPrices"">" & If(InfoShoppingcart, "") & Row("Freight", PriceFreight) & Row(PricePaymentTitle, PricePayment) &
            Row("Discount", PriceDiscount) & Row("Total", PriceTotal) & "</div>", Nothing)
        ' These inputs are posted with the form under the names chkRegister, txtUsername and
        ' txtPassword1.
        If EnableRegistration Then Add("<div class=""CheckOutRegister""><input type=""checkbox"" name=""chkRegister"" /> <input name=""txtUsername"" /> <input type=""password"" name=""txtPassword1"" /></div>", Nothing)
        If StepId = 1 Then
            ' Step 1 posts the form to ?step=validate. Step 2 posts to ?step=valid, and its Back
            ' link goes to "?" with no step.
            Add("<button type=""submit"" class=""CheckOutNext"" formaction=""?step=validate"">Next</button>", Nothing)
        Else
            Add("<a class=""CheckOutBack"" href=""?"">Back</a> <button type=""submit"" class=""CheckOutConfirm"" formaction=""?step=valid"">Confirm order</button>", Nothing)
        End If
        MyBase.OnInit(e)
    End Sub

    ''' <summary>
    ''' Returns "" when Price is Nothing or empty. Otherwise both Title and Price are placed as they
    ''' are inside one price line.
    ''' </summary>
    Private Shared Function Row(Title As String, Price As String) As String
        Return If(String.IsNullOrEmpty(Price), "", "<div class=""CheckOutPrice""><span>" & Title & "</span> " & Price & "</div>")
    End Function

    ''' <summary>
    ''' Adds the markup and then the child, so the child sits right after its opening wrapper. A
    ''' Nothing child adds only the markup.
    ''' </summary>
    Private Sub Add(Html As String, Child As Control)
        Controls.Add(New Literal With {.Text = Html})
        If Child IsNot Nothing Then Controls.Add(Child)
    End Sub
End Class

''' <summary>A list of radio choices that saves the posted choice through the checkout handler and reloads the page.</summary>
Public MustInherit Class CheckoutChoice
    Inherits UserControl
    ''' <summary>
    ''' This is the choice that is saved now. A posted value is saved only when it differs from this
    ''' one.
    ''' </summary>
    Public Property SelectedValue As Integer
    ''' <summary>
    ''' The same name is used for the radio group, the form key read back in OnLoad, and the prefix
    ''' of the item class.
    ''' </summary>
    Protected ReadOnly FieldName As String
    Protected Sub New(Name As String)
        FieldName = Name
    End Sub
    Protected MustOverride Function Items() As IEnumerable(Of KeyValuePair(Of Integer, String))
    Protected MustOverride Sub Save(Id As Integer)

    Protected Overrides Sub OnLoad(e As EventArgs)
        Dim v = HttpContext.Current.Request.Form(FieldName)
        ' Only a numeric posted value that differs from SelectedValue is saved, and then the page
        ' redirects to its own URL so the reload shows the saved state. For example, with
        ' SelectedValue 2: posted "5" calls Save(5) and redirects, while posted "2" or no value
        ' does nothing. Redirect with False does not end the response at this point.
        If IsNumeric(v) AndAlso CInt(v) <> SelectedValue Then Save(CInt(v)) : HttpContext.Current.Response.Redirect(HttpContext.Current.Request.RawUrl, False)
    End Sub

    Protected Overrides Sub Render(w As HtmlTextWriter)
        ' Each item becomes one radio button, checked when its key equals SelectedValue. A click
        ' submits the form, so the new choice reaches OnLoad on the next request. i.Value is
        ' written as HTML, which is why the subclasses encode the names.
        For Each i In Items()
            w.Write("<div class=""" & FieldName & "ItemD1""><label><input type=""radio"" name=""" & FieldName & """ value=""" & i.Key & """" &
                    If(i.Key = SelectedValue, " checked=""checked""", "") & " onclick=""this.form.submit()"" /> " & i.Value & "</label></div>")
        Next
    End Sub
End Class

Public Class DeliveryType01
    Inherits CheckoutChoice
    Public Property DeliveryTypes As List(Of CheckOutHandler.DeliveryTypesHandler)
    Public Sub New()
        MyBase.New("DeliveryType")
    End Sub
    Protected Overrides Function Items() As IEnumerable(Of KeyValuePair(Of Integer, String))
        ' Only the name is encoded. PriceShow and ExtraInfo are placed as HTML.
        Return DeliveryTypes.Select(Function(d) New KeyValuePair(Of Integer, String)(d.DeliveryId, HtmlEncode(d.Name) & " " & d.PriceShow & " " & d.ExtraInfo))
    End Function
    Protected Overrides Sub Save(Id As Integer)
        ' Each save uses a new CheckOutHandler. After the save, OnLoad reloads the page.
        Call New CheckOutHandler().SetValueDeliveryId(Id)
    End Sub
End Class

Public Class PaymentType01
    Inherits CheckoutChoice
    Public Property PaymentTypes As List(Of CheckOutHandler.PaymentTypesHandler)
    Public Sub New()
        MyBase.New("PaymentType")
    End Sub
    Protected Overrides Function Items() As IEnumerable(Of KeyValuePair(Of Integer, String))
        ' AdditionalHTML is added right after ExtraInfo with no space between them.
        Return PaymentTypes.Select(Function(p) New KeyValuePair(Of Integer, String)(p.PaymentId, HtmlEncode(p.Name) & " " & p.PriceShow & " " & p.ExtraInfo & p.AdditionalHTML))
    End Function
    Protected Overrides Sub Save(Id As Integer)
        Call New CheckOutHandler().SetValuePaymentId(Id)
    End Sub
End Class

Public Class BonusPoints01
    Inherits CheckoutChoice
    Public Property BonusList As List(Of CheckOutHandler.BonusHandler)
    Public Sub New()
        MyBase.New("BonusPoints")
    End Sub
    Protected Overrides Function Items() As IEnumerable(Of KeyValuePair(Of Integer, String))
        ' A leading key 0 "-" entry lets the shopper choose no bonus. Picking it when
        ' SelectedValue is non-zero saves 0.
        Return {New KeyValuePair(Of Integer, String)(0, "-")}.Concat(BonusList.Select(Function(b) New KeyValuePair(Of Integer, String)(b.BonusId, b.Text)))
    End Function
    Protected Overrides Sub Save(Id As Integer)
        Call New CheckOutHandler().SetValueBonusId(Id)
    End Sub
End Class

''' <summary>Campaign code input; a posted code is checked and saved through the checkout handler.</summary>
Public Class CampainCode01
    Inherits UserControl
    Public Property CampainCode As String = ""
    ''' <summary>
    ''' This value is passed to the handler together with the code when the code is saved.
    ''' </summary>
    Public Property PriceCart As Double

    Protected Overrides Sub OnLoad(e As EventArgs)
        Dim v = HttpContext.Current.Request.Form("CampainCode")
        ' Any posted value that differs from the current code is saved, including an empty one.
        ' For example, with a current code of "SUMMER" and a posted "", the call is
        ' SetValueCampainCode("", PriceCart), followed by a reload.
        If v IsNot Nothing AndAlso v <> CampainCode Then Call New CheckOutHandler().SetValueCampainCode(v, PriceCart) : HttpContext.Current.Response.Redirect(HttpContext.Current.Request.RawUrl, False)
    End Sub

    Protected Overrides Sub Render(w As HtmlTextWriter)
        w.Write("<input name=""CampainCode"" value=""" & HtmlAttributeEncode(CampainCode) & """ /> <button type=""submit"">OK</button>")
    End Sub
End Class

''' <summary>Address form fields; each change is saved by the checkout script's ValueChange (checkouttemp.system.xml).</summary>
Public MustInherit Class AddressForm
    Inherits UserControl
    Public Property LanguageId As Integer
    Public Property CountriesList As List(Of QuasaDex.DataTypes.Country)
    Public Property OrderData As QuasaDex.DataTypes.Webshop.Order
    Public Property ValidatePno As QuasaDex.DataTypes.Webshop.Settings.tValidatePno
    ''' <summary>
    ''' This order sets the order of the form fields. "Country" becomes a select and every other
    ''' field becomes a text input.
    ''' </summary>
    Protected Shared ReadOnly Fields As String() = {"FirstName", "LastName", "Company", "OrgNo", "PostAddress1", "PostAddress2", "PostZip", "PostCity", "Country", "PhoneNo", "MobileNo", "FaxNo", "Mail"}

    ''' <summary>Inputs named txt/ddl + field inside wrappers Prefix + field, filled from Source (an order or invoice address).</summary>
    Protected Function FieldsHtml(Source As Object, Prefix As String, OnChange As String) As String
        Dim h As New System.Text.StringBuilder
        For Each f In Fields
            ' Reads each value with a late-bound property get. "Address" in a field name is
            ' replaced with "Adress" to match the source's property names, so PostAddress1 reads
            ' PostAdress1. The Source must have a readable property for every name. When Source is
            ' Nothing, all fields start blank.
            Dim v As String = If(Source Is Nothing, "", CStr(CallByName(Source, f.Replace("Address", "Adress"), CallType.Get)))
            ' The wrapper id is Prefix plus the field, for example "CheckOutAddressFirstName". The
            ' input ids and names do not include Prefix.
            h.Append("<div id=""" & Prefix & f & """><label>" & f & "</label> ")
            If f = "Country" Then
                h.Append("<select id=""ddl" & f & """ name=""ddl" & f & """ onchange=""" & OnChange & """>")
                For Each c In CountriesList
                    ' An option is selected when its CountryId, compared as a string, equals the
                    ' value read from Source.
                    h.Append("<option value=""" & c.CountryId & """" & If(CStr(c.CountryId) = v, " selected=""selected""", "") & ">" & HtmlEncode(c.Name) & "</option>")
                Next
                h.Append("</select></div>")
            Else
                ' OnChange is placed into the attribute as it is, so callers pass fixed script
                ' text.
                h.Append("<input id=""txt" & f & """ name=""txt" & f & """ value=""" & HtmlAttributeEncode(v) & """ onchange=""" & OnChange & """ /></div>")
            End If
        Next
        Return h.ToString
    End Function
End Class

Public Class DeliveryAddress01
    Inherits AddressForm
    Public Property AdditionalFields As Object
    Public Property PhoneMandatory As Boolean
    Public Property cmdGetAddress As Button

    Protected Overrides Sub OnInit(e As EventArgs)
        ' The delivery form uses the prefix CheckOutAddress and the handler ValueChange(this). The
        ' order comment follows as an encoded textarea.
        Controls.Add(New Literal With {.Text = FieldsHtml(OrderData, "CheckOutAddress", "ValueChange(this)") &
            "<div id=""CheckOutAddressComment""><textarea id=""txtComment"" name=""txtComment"" onchange=""ValueChange(this)"">" & HtmlEncode(OrderData.Comment) & "</textarea></div>"})
        ' Before the button is added, its Page is set to the current handler cast to Page, so the
        ' handler must be a Page.
        If cmdGetAddress IsNot Nothing Then cmdGetAddress.Page = CType(Context.Handler, Page) : Controls.Add(cmdGetAddress)
        If AdditionalFields IsNot Nothing Then
            ' AdditionalFields is late-bound: each item must have a Headline and a FieldControl,
            ' and a Nothing FieldControl leaves just the label.
            For Each f In AdditionalFields
                Controls.Add(New Literal With {.Text = "<div class=""CheckOutAddition""><label>" & HtmlEncode(f.Headline) & "</label> "})
                If f.FieldControl IsNot Nothing Then Controls.Add(f.FieldControl)
                Controls.Add(New Literal With {.Text = "</div>"})
            Next
        End If
        MyBase.OnInit(e)
    End Sub
End Class

Public Class InvoiceAddress01
    Inherits AddressForm
    Public Property Show As Boolean

    Protected Overrides Sub Render(w As HtmlTextWriter)
        ' Renders nothing unless Show is set.
        If Not Show Then Return
        Dim inv = OrderData.OrderInvoiceAddress(True)
        ' When there is no separate invoice address (inv is Nothing), the "same as delivery" box
        ' is checked, the form is hidden and its fields are blank. Changes in the invoice form
        ' pass 'invoice_address_save' as the third argument of ValueChange.
        w.Write("<div id=""CheckOutInvoiceAddressChoice""><label><input type=""checkbox"" onclick=""ShowInvoiceaddress()""" & If(inv Is Nothing, " checked=""checked""", "") &
                " /> Same as delivery address</label></div><div class=""CheckOutInvoiceAddressForm""" & If(inv Is Nothing, " style=""display:none""", "") & ">" &
                FieldsHtml(inv, "CheckOutInvoiceAddress", "ValueChange(this,undefined,'invoice_address_save')") & "</div>")
    End Sub
End Class

''' <summary>Terms and newsletter checkboxes.</summary>
Public Class CheckBoxes
    Inherits UserControl
    Public Property LanguageId As Integer
    Public Property NewsletteraddAtCheckout As Boolean
    Public Property TermsAndConditions As String = ""
    Public Property NewsletterChecked As Boolean

    Protected Overrides Sub Render(w As HtmlTextWriter)
        ' The terms block appears only when the text is not empty. The text is placed as HTML
        ' inside a hidden div that the link points to through #TermsAndConditions.
        ' TermsAndConditions must not be Nothing, because .Length is read.
        If TermsAndConditions.Length > 0 Then w.Write("<div class=""CheckOutCheckbox""><input type=""checkbox"" id=""chkTerms"" /> <a id=""linkTermsAndConditions"" href=""#TermsAndConditions"">Terms</a><div style=""display:none""><div id=""TermsAndConditions"">" & TermsAndConditions & "</div></div></div>")
        ' Only the newsletter box reports changes through ValueChange. chkTerms has no handler in
        ' this markup.
        If NewsletteraddAtCheckout Then w.Write("<div class=""CheckOutCheckbox""><input type=""checkbox"" id=""chkNewsletterAdd"" onclick=""ValueChange(this)""" & If(NewsletterChecked, " checked=""checked""", "") & " /> Newsletter</div>")
    End Sub
End Class

''' <summary>Read-only summaries of step 2.</summary>
Public Class DeliveryTypeShow01
    Inherits UserControl
    Public Property DeliveryType As CheckOutHandler.DeliveryTypesHandler
    Protected Overrides Sub Render(w As HtmlTextWriter)
        w.Write("<span class=""DeliveryTypeName"">" & HtmlEncode(DeliveryType.Name) & "</span> " & DeliveryType.PriceShow)
    End Sub
End Class

Public Class PaymentTypeShow01
    Inherits UserControl
    Public Property PaymentType As CheckOutHandler.PaymentTypesHandler
    Protected Overrides Sub Render(w As HtmlTextWriter)
        w.Write("<span class=""PaymentTypeName"">" & HtmlEncode(PaymentType.Name) & "</span> " & PaymentType.PriceShow)
    End Sub
End Class

Public Class DeliveryAddressShow01
    Inherits UserControl
    Public Property LanguageId As Integer
    Public Property OrderData As QuasaDex.DataTypes.Webshop.Order
    ''' <summary>
    ''' A hook for the address to show. The invoice subclass overrides it, and a Nothing result
    ''' renders nothing.
    ''' </summary>
    Protected Overridable Function Address() As Object
        Return OrderData
    End Function
    Protected Overrides Sub Render(w As HtmlTextWriter)
        Dim a = Address()
        If a Is Nothing Then Return
        ' Members are resolved late-bound and use the PostAdress1 spelling. Only the first address
        ' line is shown.
        w.Write("<div class=""AddressShow"">" & HtmlEncode(a.FirstName & " " & a.LastName) & "<br />" & HtmlEncode(a.Company) & "<br />" & HtmlEncode(a.PostAdress1) & "<br />" &
                HtmlEncode(a.PostZip & " " & a.PostCity) & "<br />" & HtmlEncode(a.Mail) & "</div>")
    End Sub
End Class

Public Class InvoiceAddressShow01
    Inherits DeliveryAddressShow01
    Protected Overrides Function Address() As Object
        ' Returns Nothing when the order has no separate invoice address, and then Render writes
        ' nothing.
        Return OrderData.OrderInvoiceAddress(True)
    End Function
End Class
