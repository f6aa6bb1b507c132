' Builds the checkout page's delivery and invoice address sections and prepares the order data
' they show. Each address property loads a user control with LoadControl and sets its properties
' by name through reflection. It then returns the control in a plain container Control, behind a
' literal holding generated client script. That script posts field edits to
' checkouttemp.system.xml; when Klarna or PayPal credentials are set, it also adds address lookup
' or field hiding tied to the chosen payment. GetOrderValues loads or creates the temporary order
' tOrder for the current cart, fills it from a logged-in member and saves it only when something
' changed, and the address properties read tOrder as it leaves it.
Imports System.Web
Imports System.Web.HttpContext
Imports QuasaDex.DataTypes
Imports QuasaDex.DataTypes.Payment
Imports QuasaDex.DataTypes.Webshop.PaymenttypesCustomer.Settings
Imports QuasaDex.Handlers.Webshop.ShoppingCartHandler
Imports QuasaDex.Versioning
Imports Functions3DG
Imports Functions3DG.Validation
Imports QuasaDex.DataTypes.Webshop
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QuasaDex.DataTypes.Mail
Imports QuasaDex.DataTypes.SiteHandler

Namespace Handlers.Webshop
Partial Public Class CheckOutHandler
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns a container holding the script literal and then the delivery address control.
    ''' iCurrent records the last step reached, so a wrapped exception shows where it failed; for
    ''' example, an error while setting OrderData reports [220], because 220 is set just before that
    ''' call.
    ''' </summary>
    Private ReadOnly Property DeliveryAddressControl As Control
        Get
            Dim tReturn As Control = Nothing
            Dim iCurrent As Integer = 0
            Try
                iCurrent = 10
                ' The Klarna and PayPal settings are only checked for credential length. A value
                ' counts as configured when it is longer than two characters, so a three-character
                ' Eid passes and a two-character one does not; every value in the set must pass.
                Dim client As New QuasaDex.DataTypes.Webshop.PaymenttypesCustomer.Settings.Klarna
                Dim payPal As New QuasaDex.DataTypes.Webshop.PaymenttypesCustomer.Settings.PayPal
                iCurrent = 20
                ' ValueChange reads the sender's value, or its checked state when the id part
                ' after the last underscore starts with "chk". Without an explicit id, it strips
                ' txt, ddl or chk from that part, so "ctl00_txtFirstName" posts field "FirstName".
                ' The action defaults to delivery_address_save, and any reply whose status is not
                ' "ok" raises an alert. PaymentChange calls the Klarna or PayPal functions only
                ' under the same credential tests that emit those functions below.
                Dim vSourcejs As String = "
<script type=""text/javascript"">
	function ValueChange(sender, id, c_type) {" & vbNewLine &
"var value = (sender == null ? '' : sender.value);" & vbNewLine &
"if (sender != null && sender.id.substr(sender.id.lastIndexOf('_') + 1,3)=='chk') { value = sender.checked; }" & vbNewLine &
"if (typeof (id) == 'undefined') {id = sender.id.substring(sender.id.lastIndexOf('_') + 1).replace(/(txt|ddl|chk)/gi, ''); }" & vbNewLine &
"$.ajax({" & vbNewLine &
"url: 'checkouttemp.system.xml', " & vbNewLine &
"dataType: 'xml', " & vbNewLine &
"type: 'POST', " & vbNewLine &
"data: {" & vbNewLine &
"a: (c_type == null ? 'delivery_address_save' : c_type), " & vbNewLine &
"field: id, " & vbNewLine &
"value: value" & vbNewLine &
"}, " & vbNewLine &
"success: function(doc) {" & vbNewLine &
"try {" & vbNewLine &
"if($(doc).find('status').text() != 'ok'){alert('Kunde inte spara temporär data: ' + $(doc).find('Error').text());}" & vbNewLine &
"}catch(err){ alert('Kunde inte läsa data: ' + err.message); }" & vbNewLine &
"}, " & vbNewLine &
"error: function(jqXHR, textStatus, errorThrown) { alert('Kunde inte hämta data: ' + textStatus + ' ' + errorThrown); }" & vbNewLine &
"});" & vbNewLine &
"}
	" & jsFuncValidMail(True) & vbNewLine &
"	function DeliveryChange(){}" & vbNewLine &
"	function PaymentChange(){" &
If(client.Eid.Length > 2 And client.Key.Length > 2, "KlarnaCheckAddressRemoval();", "") &
If(payPal.Username.Length > 2 And payPal.Password.Length > 2 And payPal.Signature.Length > 2, "PaypalCheckFieldsVisibility();", "") &
"}" & vbNewLine &
"</script>
"

                iCurrent = 100
                'GetAddress
                Dim cmdGetAddress As Button = Nothing
                ' The lookup button exists only when Klarna credentials pass. Otherwise
                ' cmdGetAddress stays Nothing and the control's cmdGetAddress property is never
                ' set.
                If client.Eid.Length > 2 And client.Key.Length > 2 Then

                    If client.Eid.Length > 2 And client.Key.Length > 2 Then
                        ' KlarnaCollectAddress does nothing until the org number input holds at
                        ' least 10 characters. It posts that number to
                        ' getaddress-klarna.system.xml and copies only non-empty returned fields
                        ' into the form, so typed values survive blanks. KlarnaCheckAddressRemoval
                        ' acts only after such a lookup when the checked payment value is neither
                        ' 5 nor 13. It posts again with unselect true, overwrites every field
                        ' (empty ones too) and reloads the page, with errors silenced.
                        vSourcejs &= "
<script type=""text/javascript"">
	var KlarnaCollected = false;
	function KlarnaCollectAddress(){" & vbNewLine &
"if(String($('#CheckOutAddressOrgNo input').val()).length<10){return false;}" & vbNewLine &
"$.ajax({" & vbNewLine &
"url: 'getaddress-klarna.system.xml', " & vbNewLine &
"dataType: 'xml', " & vbNewLine &
"type: 'POST', " & vbNewLine &
"data: {" & vbNewLine &
"nr: $('#CheckOutAddressOrgNo input').val()" & vbNewLine &
"}, " & vbNewLine &
"success: function(doc) {" & vbNewLine &
"try {" & vbNewLine &
"if(String($(doc).find('Firstname').text()).length != 0){$('#CheckOutAddressFirstName input').val($(doc).find('Firstname').text());}" & vbNewLine &
"if(String($(doc).find('Lastname').text()).length != 0){$('#CheckOutAddressLastName input').val($(doc).find('Lastname').text());}" & vbNewLine &
"if(String($(doc).find('Company').text()).length != 0){$('#CheckOutAddressCompany input').val($(doc).find('Company').text());}" & vbNewLine &
"if(String($(doc).find('Street').text()).length != 0){$('#CheckOutAddressPostAddress1 input').val($(doc).find('Street').text());}" & vbNewLine &
"if(String($(doc).find('ZipCode').text()).length != 0){$('#CheckOutAddressPostZip input').val($(doc).find('ZipCode').text());}" & vbNewLine &
"if(String($(doc).find('City').text()).length != 0){$('#CheckOutAddressPostCity input').val($(doc).find('City').text());}" & vbNewLine &
"KlarnaCollected = true;" & vbNewLine &
"}catch(err){ alert('Kunde inte läsa data: ' + err.message); }" & vbNewLine &
"}, " & vbNewLine &
"error: function(jqXHR, textStatus, errorThrown) { alert('Kunde inte hämta data: ' + textStatus + ' ' + errorThrown); }" & vbNewLine &
"});" & vbNewLine &
"}
	function KlarnaCheckAddressRemoval(){" & vbNewLine &
"if($('.PaymentTypeItemD1 input:checked').val() != 5 && $('.PaymentTypeItemD1 input:checked').val() != 13 && KlarnaCollected == true){" & vbNewLine &
"KlarnaCollected = false;" & vbNewLine &
"if(String($('#CheckOutAddressOrgNo input').val()).length<10){return false;}" & vbNewLine &
"$.ajax({" & vbNewLine &
"url: 'getaddress-klarna.system.xml', " & vbNewLine &
"dataType: 'xml', " & vbNewLine &
"type: 'POST', " & vbNewLine &
"data: {" & vbNewLine &
"nr: $('#CheckOutAddressOrgNo input').val(), unselect: true" & vbNewLine &
"}, " & vbNewLine &
"success: function(doc) {" & vbNewLine &
"try {" & vbNewLine &
"$('#CheckOutAddressFirstName input').val($(doc).find('Firstname').text());" & vbNewLine &
"$('#CheckOutAddressLastName input').val($(doc).find('Lastname').text());" & vbNewLine &
"$('#CheckOutAddressCompany input').val($(doc).find('Company').text());" & vbNewLine &
"$('#CheckOutAddressPostAddress1 input').val($(doc).find('Street').text());" & vbNewLine &
"$('#CheckOutAddressPostZip input').val($(doc).find('ZipCode').text());" & vbNewLine &
"$('#CheckOutAddressPostCity input').val($(doc).find('City').text());" & vbNewLine &
"location.reload();" & vbNewLine &
"}catch(err){ /*alert('Kunde inte läsa data: ' + err.message);*/ }" & vbNewLine &
"}, " & vbNewLine &
"error: function(jqXHR, textStatus, errorThrown) { /*alert('Kunde inte hämta data: ' + textStatus + ' ' + errorThrown);*/ }" & vbNewLine &
"});" & vbNewLine &
"}" & vbNewLine &
"}
</script>
"
                    End If
                    ' The button caption comes from the standard webshop texts in the page
                    ' language.
                    Dim tTexts As New TextsStandard With {.LanguageId = Me.LanguageId}
                    cmdGetAddress = New Button With {.Visible = True, .CssClass = "button getaddressbutton", .Text = tTexts.Text(TextsStandardEnum.Standard.Webshop, TextsStandardEnum.Webshop.DeliveryAddress_05)}
                    ' The button is always handed to the control once created. It triggers the
                    ' lookup only for Klarna or KlarnaCheckout payment on a Swedish order; any
                    ' other case hides it with an inline style, and a later payment change reaches
                    ' the server before it can show.
                    If (tOrder.Payment = DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.KlarnaCheckout Or tOrder.Payment = DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Klarna) And tOrder.Country = Countries.Sweden And (client.Eid.Length > 2 And client.Key.Length > 2) Then
                        cmdGetAddress.Attributes.Add("onclick", "KlarnaCollectAddress();return false;")
                    Else
                        cmdGetAddress.Attributes.Add("style", "display:none;")
                    End If
                    tTexts = Nothing
                End If
                'PayPal
                If payPal.Username.Length > 2 And payPal.Password.Length > 2 And payPal.Signature.Length > 2 Then
                    ' PayPal script runs on document ready and from PaymentChange. When the
                    ' checked payment value is 14, it adds the paypalhide class (display:none) to
                    ' the listed address wrappers. Any other value removes the class from every
                    ' element that carries it.
                    vSourcejs &= "
<script type=""text/javascript"">
	$(document).ready(function(){PaypalCheckFieldsVisibility();});
	function PaypalCheckFieldsVisibility(){" & vbNewLine &
"if($('.PaymentTypeItemD1 input:checked').val() != 14){" & vbNewLine &
"$('.paypalhide').removeClass('paypalhide');" & vbNewLine &
"}else{" & vbNewLine &
"$('#CheckOutAddressFirstName, #CheckOutAddressLastName, #CheckOutAddressCompany, #CheckOutAddressPostAddress1, #CheckOutAddressPostAddress2, #CheckOutAddressPostZip, #CheckOutAddressPostCity, #CheckOutAddressCountry, #CheckOutAddressMail').addClass('paypalhide');" & vbNewLine &
"}" & vbNewLine &
"}
</script>
<style type=""text/css"">.paypalhide{display:none;}</style>"
                End If
                client = Nothing
                payPal = Nothing
                iCurrent = 200
                ' Properties are set by reflection, so the loaded control must expose public
                ' properties with exactly these names. If a name is missing, GetProperty returns
                ' Nothing and SetValue throws, which the Catch reports with the current iCurrent.
                Dim controlAddress = New UserControl
                controlAddress = CType(Me.LoadControl("~/UserControls/Webshop/CheckOut/DeliveryAddress01/DeliveryAddress01.ascx"), UserControl)
                controlAddress.GetType.GetProperty("LanguageId").SetValue(controlAddress, Me.LanguageId, Nothing)
                iCurrent = 210
                ' CountriesList is rebuilt on each call, so the delivery and invoice forms each
                ' get their own list from the current settings.
                controlAddress.GetType.GetProperty("CountriesList").SetValue(controlAddress, CountriesList(), Nothing)
                iCurrent = 220
                controlAddress.GetType.GetProperty("OrderData").SetValue(controlAddress, tOrder, Nothing)
                iCurrent = 230
                ' The additional fields are resolved in the page language before being passed on.
                Dim tAdditionalFields As New AdditionalFields
                tAdditionalFields.LanguageId = Me.LanguageId
                controlAddress.GetType.GetProperty("AdditionalFields").SetValue(controlAddress, tAdditionalFields.Fields, Nothing)
                iCurrent = 300
                ' Phone and personal-number validation rules come straight from the shop settings
                ' in tSettings.
                controlAddress.GetType.GetProperty("PhoneMandatory").SetValue(controlAddress, tSettings.PhoneMandatory, Nothing)
                controlAddress.GetType.GetProperty("ValidatePno").SetValue(controlAddress, tSettings.ValidatePno, Nothing)
                If cmdGetAddress IsNot Nothing Then
                    controlAddress.GetType.GetProperty("cmdGetAddress").SetValue(controlAddress, cmdGetAddress, Nothing)
                End If
                iCurrent = 310
                ' The literal is added before the control, so the script is rendered ahead of the
                ' form markup that calls it.
                tReturn = New Control
                tReturn.Controls.Add(New Literal With {.Text = vSourcejs})
                tReturn.Controls.Add(controlAddress)
            Catch ex As Exception
                Throw New Exception("Unable to get addresscontrol (Handlers.Webshop.CheckOutHandler.DeliveryAddressControl) [" & iCurrent & "] " & ex.Message, ex)
            End Try

            Return tReturn
        End Get
    End Property
    ''' <summary>
    ''' Returns a container with the invoice script literal and the invoice address control, using
    ''' iCurrent step markers the same way as the delivery control.
    ''' </summary>
    Private ReadOnly Property InvoiceAddressControl As Control
        Get
            Dim tReturn As Control = Nothing
            Dim iCurrent As Integer = 0
            Try
                iCurrent = 10
                ' ShowInvoiceaddress checks the choice checkbox. When checked, it hides the
                ' invoice form, clears its inputs and calls ValueChange with action
                ' invoice_address_delete, so the delivery script's ValueChange must also be on the
                ' page. When unchecked, it shows the form and copies the delivery country into the
                ' invoice country select, firing its change. InvoiceTextfieldValidate treats a
                ' field as valid when the checkbox is checked or the field is non-empty.
                Dim vSourcejs As String = "
<script type=""text/javascript"">
	function ShowInvoiceaddress() {if($('#CheckOutInvoiceAddressChoice input').is(':checked')){$('.CheckOutInvoiceAddressForm').hide('blind');$('.CheckOutInvoiceAddressForm input').val('');ValueChange(null,'','invoice_address_delete');}else{$('.CheckOutInvoiceAddressForm').show('blind');$('#CheckOutInvoiceAddressCountry select').val($('#CheckOutAddressCountry select').val());$('#CheckOutInvoiceAddressCountry select').change();}}
function InvoiceTextfieldValidate(source, clientside_arguments) { clientside_arguments.IsValid = ($('#CheckOutInvoiceAddressChoice input').is(':checked') || String($('#' + source.controltovalidate).val()).length != 0 ? true : false);}</script>
"


                iCurrent = 20
                Dim controlAddress As New UserControl
                controlAddress = CType(Me.LoadControl("~/UserControls/Webshop/CheckOut/InvoiceAddress01/InvoiceAddress01.ascx"), UserControl)
                controlAddress.GetType.GetProperty("LanguageId").SetValue(controlAddress, Me.LanguageId, Nothing)
                iCurrent = 50
                controlAddress.GetType.GetProperty("CountriesList").SetValue(controlAddress, CountriesList(), Nothing)
                iCurrent = 60
                controlAddress.GetType.GetProperty("OrderData").SetValue(controlAddress, tOrder, Nothing)
                iCurrent = 70
                ' The invoice form is shown only for Invoice payment. For any other payment, each
                ' build of this control also deletes the stored invoice address through
                ' SetValueInvoiceAddress.
                Dim tshowInvoice As Boolean = tOrder.Payment = DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Invoice
                controlAddress.GetType.GetProperty("Show").SetValue(controlAddress, tshowInvoice, Nothing)
                If tshowInvoice = False Then SetValueInvoiceAddress("Delete", "")
                iCurrent = 100
                controlAddress.GetType.GetProperty("ValidatePno").SetValue(controlAddress, tSettings.ValidatePno, Nothing)
                iCurrent = 200

                tReturn = New Control
                tReturn.Controls.Add(New Literal With {.Text = vSourcejs})
                tReturn.Controls.Add(controlAddress)
            Catch ex As Exception
                Throw New Exception("Unable to get addresscontrol (Handlers.Webshop.CheckOutHandler.DeliveryAddressControl) [" & iCurrent & "] " & ex.Message, ex)
            End Try
            Return tReturn
        End Get
    End Property

    ''' <summary>
    ''' True only in a MixShop when neither the member check nor the reseller check on the
    ''' LoginHandler passes, which means an anonymous visitor. Any other shop type gives False
    ''' without consulting login state.
    ''' </summary>
    Private ReadOnly Property EnableRegistration As Boolean
        Get
            Dim tReturn As Boolean = False
            If tSettings.Type = QuasaDex.DataTypes.Webshop.Settings.tType.MixShop Then
                Dim L As New LoginHandler
                If L(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) = False AndAlso L(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) = False Then
                    tReturn = True
                End If
                L = Nothing
            End If

            Return tReturn
        End Get
    End Property

    ''' <summary>
    ''' Leaves tOrder as the temporary order for the current cart, with defaults and login data
    ''' applied. It calls TempSave only when bSave was set along the way.
    ''' </summary>
    Private Sub GetOrderValues()
        Dim iCurrent As Integer = 0
        Try
            iCurrent = 10
            Dim bGuid As String
            Dim bSave As Boolean = False
            bGuid = (New ShoppingCartHandler).CartGuid(False)
            iCurrent = 20
            ' The temporary-order cache is cleared before TempOrderList is searched for this
            ' cart's guid.
            tOrder.TempClearCache()
            iCurrent = 25
            ' An existing temp order replaces tOrder entirely. Otherwise the current tOrder takes
            ' the cart guid plus the first selected delivery and payment, if any. bSave is set so
            ' that the new order is stored even if nothing below changes.
            If tOrder.TempOrderList.Exists(Function(n) n.OrderGuid = bGuid) Then
                iCurrent = 30
                tOrder = tOrder.TempOrderList.Find(Function(n) n.OrderGuid = bGuid)
            Else  'Setting default values
                iCurrent = 40
                bSave = True
                tOrder.OrderGuid = bGuid
                Dim tDeliveryCollection As New DeliverytypesCustomer
                If tDeliveryCollection.DeliveryList.Exists(Function(n) n.Selected = True) Then
                    tOrder.Delivery = tDeliveryCollection.DeliveryList.Find(Function(n) n.Selected = True).DeliveryId
                End If
                tDeliveryCollection = Nothing
                Dim tPaymentCollection As New PaymenttypesCustomer
                If tPaymentCollection(PaymenttypesCustomer.tUseFor.Webshop).Exists(Function(n) n.Selected = True) Then
                    tOrder.Payment = tPaymentCollection(PaymenttypesCustomer.tUseFor.Webshop).Find(Function(n) n.Selected = True).PaymentId
                End If
                tPaymentCollection = Nothing
            End If
            iCurrent = 100
            Dim tLogin As New LoginHandler
            ' A member or reseller login fills the order from the user profile; a visitor with
            ' neither goes to the Else branch.
            If tLogin(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) Or tLogin(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) Then
                iCurrent = 110
                ' The user is matched on LoginGUID. If none matches, Find returns Nothing and the
                ' next property access throws, which is reported with step [110].
                Dim tUser As DataTypes.SiteFunctions.PasswordProtection = (New DataTypes.SiteFunctions.PasswordProtection).Users.Find(Function(n) n.LoginGUID = tLogin.GetUserGUID)
                ' Each field follows the same rule. If the order belongs to a different or empty
                ' login, the field is overwritten from the profile, even with an empty value. If
                ' it is the same login, only an empty order field is filled, and only from a
                ' non-empty profile value. For example, a same-login order with an empty FirstName
                ' takes the profile's FirstName, while a non-empty FirstName is kept.
                If tOrder.LoginGUID.Equals(tUser.LoginGUID) = False Or (tOrder.FirstName.Length = 0 And tUser.FirstName.Length > 0) Then
                    tOrder.FirstName = tUser.FirstName
                    bSave = True
                End If
                If tOrder.LoginGUID.Equals(tUser.LoginGUID) = False Or (tOrder.LastName.Length = 0 And tUser.LastName.Length > 0) Then
                    tOrder.LastName = tUser.LastName
                    bSave = True
                End If
                If tOrder.LoginGUID.Equals(tUser.LoginGUID) = False Or (tOrder.Company.Length = 0 And tUser.Company.Length > 0) Then
                    tOrder.Company = tUser.Company
                    bSave = True
                End If
                If tOrder.LoginGUID.Equals(tUser.LoginGUID) = False Or (tOrder.OrgNo.Length = 0 And tUser.OrgNo.Length > 0) Then
                    tOrder.OrgNo = tUser.OrgNo
                    bSave = True
                End If
                If tOrder.LoginGUID.Equals(tUser.LoginGUID) = False Or (tOrder.PostAdress1.Length = 0 And tUser.PostAdress1.Length > 0) Then
                    tOrder.PostAdress1 = tUser.PostAdress1
                    bSave = True
                End If
                If tOrder.LoginGUID.Equals(tUser.LoginGUID) = False Or (tOrder.PostAdress2.Length = 0 And tUser.PostAdress2.Length > 0) Then
                    tOrder.PostAdress2 = tUser.PostAdress2
                    bSave = True
                End If
                If tOrder.LoginGUID.Equals(tUser.LoginGUID) = False Or (tOrder.StateProvince.Length = 0 And tUser.StateProvince.Length > 0) Then
                    tOrder.StateProvince = tUser.StateProvince
                    bSave = True
                End If
                If tOrder.LoginGUID.Equals(tUser.LoginGUID) = False Or (tOrder.PostZip.Length = 0 And tUser.PostZip.Length > 0) Then
                    tOrder.PostZip = tUser.PostZip
                    bSave = True
                End If
                If tOrder.LoginGUID.Equals(tUser.LoginGUID) = False Or (tOrder.PostCity.Length = 0 And tUser.PostCity.Length > 0) Then
                    tOrder.PostCity = tUser.PostCity
                    bSave = True
                End If
                ' Country uses 0 as unset instead of an empty string, so a same-login order with
                ' any country other than 0 keeps it.
                If tOrder.LoginGUID.Equals(tUser.LoginGUID) = False Or tOrder.Country = 0 Then
                    tOrder.Country = tUser.Country
                    bSave = True
                End If
                If tOrder.LoginGUID.Equals(tUser.LoginGUID) = False Or (tOrder.PhoneNo.Length = 0 And tUser.PhoneNo.Length > 0) Then
                    tOrder.PhoneNo = tUser.PhoneNo
                    bSave = True
                End If
                If tOrder.LoginGUID.Equals(tUser.LoginGUID) = False Or (tOrder.MobileNo.Length = 0 And tUser.MobileNo.Length > 0) Then
                    tOrder.MobileNo = tUser.MobileNo
                    bSave = True
                End If
                If tOrder.LoginGUID.Equals(tUser.LoginGUID) = False Or (tOrder.FaxNo.Length = 0 And tUser.FaxNo.Length > 0) Then
                    tOrder.FaxNo = tUser.FaxNo
                    bSave = True
                End If
                If tOrder.LoginGUID.Equals(tUser.LoginGUID) = False Or (tOrder.Mail.Length = 0 And tUser.Mail.Length > 0) Then
                    tOrder.Mail = tUser.Mail
                    bSave = True
                End If
                ' LoginGUID is changed last, so every comparison above still sees the order's
                ' previous login. Moving this earlier would turn the full overwrite into the
                ' fill-empty rule.
                If tOrder.LoginGUID.Equals(tUser.LoginGUID) = False Then
                    tOrder.LoginGUID = tUser.LoginGUID
                    bSave = True
                End If
                iCurrent = 120
            Else
                ' Without a member or reseller login, any stored login guid is cleared and a
                ' discount above 0 is reset to 0.
                iCurrent = 130
                If tOrder.LoginGUID.Length > 0 Then
                    tOrder.LoginGUID = ""
                    bSave = True
                End If
                If tOrder.Discount > 0 Then
                    tOrder.Discount = 0
                    bSave = True
                End If
            End If
            iCurrent = 150
            ' The settings' default country applies only after the login step, so a logged-in
            ' user's country takes precedence over it.
            If tOrder.Country = 0 Then
                tOrder.Country = tSettings.CountryDefault
                bSave = True
            End If
            iCurrent = 160
            If bSave = True Then
                tOrder.TempSave()
            End If
        Catch ex As Exception
            Throw New Exception("Unable to retrive ordervalues (Handlers.Webshop.CheckOutHandler.GetOrderValues) [" & iCurrent & "] " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' If Sweden is a selected sell-to region, the list holds only the active Sweden entry and all
    ''' continent settings are ignored. Otherwise, it appends the active countries of each selected
    ''' continent in the fixed order Europe, Africa, Asia, North America, South America, Oceania.
    ''' With no continent selected, the list is empty.
    ''' </summary>
    Protected Friend Function CountriesList() As List(Of QuasaDex.DataTypes.Country)
        Dim tReturn As List(Of QuasaDex.DataTypes.Country)
        Try
            tReturn = New List(Of QuasaDex.DataTypes.Country)
            Dim tCountries As New QuasaDex.DataTypes.Country
            If tSettings.IsSellToContinent(QuasaDex.DataTypes.Webshop.Settings.tContinent.Sweden) Then
                tReturn.AddRange(tCountries.Countries.FindAll(Function(n) n.Active = True And n.CountryId = Countries.Sweden))
            Else
                If tSettings.IsSellToContinent(QuasaDex.DataTypes.Webshop.Settings.tContinent.Europe) Then tReturn.AddRange(tCountries.Countries.FindAll(Function(n) n.Active = True And n.ContinentId = QuasaDex.DataTypes.Country.tContinent.Europe))
                If tSettings.IsSellToContinent(QuasaDex.DataTypes.Webshop.Settings.tContinent.Africa) Then tReturn.AddRange(tCountries.Countries.FindAll(Function(n) n.Active = True And n.ContinentId = QuasaDex.DataTypes.Country.tContinent.Africa))
                If tSettings.IsSellToContinent(QuasaDex.DataTypes.Webshop.Settings.tContinent.Asia) Then tReturn.AddRange(tCountries.Countries.FindAll(Function(n) n.Active = True And n.ContinentId = QuasaDex.DataTypes.Country.tContinent.Asia))
                If tSettings.IsSellToContinent(QuasaDex.DataTypes.Webshop.Settings.tContinent.NorthAmerica) Then tReturn.AddRange(tCountries.Countries.FindAll(Function(n) n.Active = True And n.ContinentId = QuasaDex.DataTypes.Country.tContinent.NorthAmerica))
                If tSettings.IsSellToContinent(QuasaDex.DataTypes.Webshop.Settings.tContinent.SouthAmerica) Then tReturn.AddRange(tCountries.Countries.FindAll(Function(n) n.Active = True And n.ContinentId = QuasaDex.DataTypes.Country.tContinent.SouthAmerica))
                If tSettings.IsSellToContinent(QuasaDex.DataTypes.Webshop.Settings.tContinent.Oceania) Then tReturn.AddRange(tCountries.Countries.FindAll(Function(n) n.Active = True And n.ContinentId = QuasaDex.DataTypes.Country.tContinent.Oceania))
            End If

        Catch ex As Exception
            ' Unlike the other members, this wrapped error carries no step number, only the inner
            ' message.
            Throw New Exception("Unable to list countries (Handlers.Webshop.CheckOutHandler.CountriesList) " & ex.Message, ex)
        End Try


        Return tReturn
    End Function

End Class
End Namespace
