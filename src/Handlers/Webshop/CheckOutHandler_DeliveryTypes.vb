' Builds checkout pieces for the webshop: a plain HTML page of terms and conditions, and the list
' of delivery options that fit a given order. The delivery list comes from the handler's default
' indexed property, which checks each customer delivery rule against order amount, weight, user
' type, destination and payment type. It builds one new handler per accepted rule, sets its VAT
' first and its raw price last, and reads no other state between instances. The Price getters then
' turn that raw price into gross, net and VAT figures. PriceShow formats them for the current
' request's language or currency.
Imports System.Web
Imports BrireVio
Imports BrireVio.SharedFunctionsAndConstants
Imports BrireVio.Conversion
Imports BrireVio.Conversion.Currency


Namespace Handlers.Webshop
Partial Public Class CheckOutHandler
    Inherits System.Web.UI.Page

#Region "Subclasses"

    Partial Protected Friend Class Feeds

        ''' <summary>
        ''' Writes a complete HTML document to the response, replacing anything already buffered, so
        ''' the caller should send nothing else for this request. iStep records the last stage
        ''' reached and is put into the wrapped exception message.
        ''' </summary>
        Protected Friend Sub showTerms(ByRef context As HttpContext)
            Dim iStep As Integer = 0

            Try
                iStep = 10
                Dim _LanguageId As Integer = 0
                ' A missing or non-numeric "l" parameter leaves the language at 0, which skips the
                ' language-specific lookup below.
                If context.Request.QueryString("l") IsNot Nothing AndAlso IsNumeric(context.Request.QueryString("l")) Then
                    _LanguageId = CType(context.Request.QueryString("l"), Integer)
                End If

                iStep = 20
                Dim oSettings As New QuasaDex.DataTypes.Webshop.Settings(True)

                ' Stays empty when no language has terms text, giving a page with a heading and an
                ' empty paragraph.
                Dim sTermsAndConditions As String = ""
                'Find terms and conditions text in required langauge in settings
                If _LanguageId > 0 AndAlso oSettings.TextsList.Exists(Function(n) (n.TermsAndConditions.Length > 0 AndAlso n.LanguageId = _LanguageId)) Then
                    sTermsAndConditions = oSettings.TextsList.Find(Function(n) (n.TermsAndConditions.Length > 0 AndAlso n.LanguageId = _LanguageId)).TermsAndConditions
                    'Find terms and conditions text in another langauge in settings
                ElseIf oSettings.TextsList.Exists(Function(n) n.TermsAndConditions.Length > 0) Then
                    ' The fallback takes the first non-empty text in any language and switches
                    ' _LanguageId to that text's language, so the heading below is shown in the
                    ' same language as the terms.
                    sTermsAndConditions = oSettings.TextsList.Find(Function(n) n.TermsAndConditions.Length > 0).TermsAndConditions
                    _LanguageId = oSettings.TextsList.Find(Function(n) n.TermsAndConditions.Length > 0).LanguageId
                End If

                iStep = 30
                oSettings = Nothing


                iStep = 50
                Dim oTexts As New DataTypes.TextsStandard() With {.LanguageId = _LanguageId}

                context.Response.Clear()
                ' Both placeholders reuse {0}, so the translated heading fills the title and the
                ' h1. Line breaks in the terms become <br /> so the paragraph keeps its layout.
                context.Response.Write(String.Format("<html><head><title>{0}</title></head><body><h1>{0}</h1><p>{1}</p></body></html>", oTexts.Text(TextsStandardEnum.Standard.W_TermsAndConditions), sTermsAndConditions.Replace(vbNewLine, "<br />")))
                oTexts = Nothing

            Catch ex As Exception
                Throw New Exception("Unable to show terms (Handlers.Webshop.CheckOutHandler.Feeds.showTerms) [" & iStep & "] " & ex.Message, ex)
            End Try
        End Sub

    End Class


    ''' <summary>
    ''' One handler instance does two jobs: called with the default property, it builds the list,
    ''' and each list item is a new instance that carries a single option's id, name, image and
    ''' price.
    ''' </summary>
    <Serializable>
    Public Class DeliveryTypesHandler

        Private _LanguageId As Integer
        Private _IsMobile As Boolean = False
        ''' <summary>
        ''' The language and mobile flag are copied into every option built by DeliveryTypes, so
        ''' each option formats its price the same way as the instance that built it.
        ''' </summary>
        Public Sub New(ByVal LanguageId As Integer, Optional ByVal IsMobile As Boolean = False)
            _LanguageId = LanguageId
            _IsMobile = IsMobile
        End Sub
        Public Property DeliveryId As Integer
        Public Property Name As String
        Public Property ExtraInfo As String
        Public Property Image As String
        Private _Price As Double
        ''' <summary>
        ''' The setter stores the raw amount and the getter rescales it by (1 + VAT/100) / 1.25.
        ''' With VAT 25 the value comes back unchanged: 125 / 125 * 100 * 1.25 = 125. With VAT 12
        ''' the getter gives 125 / 125 * 100 * 1.12 = 112.
        ''' </summary>
        Public Property Price As Double
            Get
                Return _Price / 125 * 100 * (1 + VAT / 100)
            End Get
            Set(value As Double)
                _Price = value
            End Set
        End Property
        ''' <summary>
        ''' Removes VAT from the gross Price, for example Price 125 with VAT 25 gives 125 / 125 *
        ''' 100 = 100, and PriceVatOnly is then 25.
        ''' </summary>
        Public ReadOnly Property PriceNoVat As Double
            Get
                Return Price / (100 + VAT) * 100
            End Get
        End Property
        Public ReadOnly Property PriceVatOnly As Double
            Get
                Return Price - PriceNoVat
            End Get
        End Property
        ''' <summary>
        ''' Defaults to 25 and is replaced in DeliveryTypes when the destination country has its own
        ''' VAT entry. That changes this instance's VAT as well as the value copied into each
        ''' option.
        ''' </summary>
        Protected Friend Property VAT As Integer = 25
        ''' <summary>
        '''  Returns pricedisplay based on current currency, with or without tax
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property PriceShow As String
            Get
                ' A zero raw price shows as an empty string, not as a formatted zero.
                If _Price = 0 Then
                    Return ""
                ElseIf HttpContext.Current.Request.QueryString("lang") IsNot Nothing AndAlso IsNumeric(HttpContext.Current.Request.QueryString("lang")) Then
                    Return (New ProductHandler With {.LanguageId = HttpContext.Current.Request.QueryString("lang")}).PriceDisplay(PriceNoVat, PriceVatOnly)
                ElseIf _LanguageId > 0 Then
                    Return (New ProductHandler With {.LanguageId = _LanguageId}).PriceDisplay(PriceNoVat, PriceVatOnly)
                Else
                    Return (New ProductHandler).CurrencyCalculate(Price)
                End If
            End Get
        End Property

        ''' <summary>
        ''' -1 means the rule has no free-freight threshold, 0 means the order already qualifies,
        ''' and a positive value is the amount still missing. For example, a threshold of 500 and a
        ''' total of 420 give 80.
        ''' </summary>
        Public Property UntilFree As Double = -1

        ''' <summary>
        ''' Rules are read in list order, and each one that passes every check adds one option.
        ''' Weight limits on a rule are compared against Weight plus FixedFreightWeight, but
        ''' pricelist rows are matched on Weight and Volume alone. A MinAmount, MaxAmount, MinWeight
        ''' or MaxWeight of 0 in the checks below leaves that side unbounded.
        ''' </summary>
        Default Public ReadOnly Property DeliveryTypes(ByVal CountryId As Integer, ByVal PaymentType As Integer, ByVal PriceTotal As Double, ByVal Weight As Int64, ByVal Volume As Double, ByVal FixedFreight As Double, ByVal FixedFreightWeight As Int64, ByVal FixedFreightVolume As Double, ByVal Bulky As Boolean) As List(Of CheckOutHandler.DeliveryTypesHandler)
            Get
                Dim iStep As Integer = 0

                Try
                    iStep = 1
                    Dim OnVolumeAndWeight As Int64 = Weight + FixedFreightWeight
                    Dim OnVolume As Double = Volume

                    Dim List As New List(Of CheckOutHandler.DeliveryTypesHandler)
                    With List


                        Dim oDeliveryTypes As New DataTypes.Webshop.Deliverytypes
                        ' Any non-positive language id is turned into 0 for the lookup of the
                        ' shop's own delivery definitions.
                        Dim oDeliveryTypesOwn As New DataTypes.Webshop.DeliverytypesCustomer.OwnDefinition With {.LanguageId = If(_LanguageId <> 0 AndAlso _LanguageId > 0, _LanguageId, 0)}
                        Dim oDeliveryTypesCustomer As New DataTypes.Webshop.DeliverytypesCustomer
                        Dim oDeliveryPricelist As New DataTypes.Webshop.DeliverytypesPricelist

                        iStep = 5
                        Dim oCountry As DataTypes.Country = New DataTypes.Country().Countries.Find(Function(n) (n.CountryId = CountryId))


                        'Look for vat
                        iStep = 10
                        Dim oVatPerCountry As New DataTypes.Webshop.VatPerCountry
                        ' VAT is set here, before the loop, so every option built below gets the
                        ' destination country's rate.
                        If oVatPerCountry.VatList.Exists(Function(n) n.Country = CountryId) Then
                            VAT = oVatPerCountry.VatList.Find(Function(n) n.Country = CountryId).VAT
                        End If
                        oVatPerCountry = Nothing

                        iStep = 15
                        For Each oDeliveryInfo As DataTypes.Webshop.DeliverytypesCustomer In oDeliveryTypesCustomer.DeliveryList

                            '-- Check if PriceTotal > MinAmount och MaxAmount = 0
                            If oDeliveryInfo.MinAmount <= PriceTotal AndAlso (oDeliveryInfo.MaxAmount = 0 _
                                Or oDeliveryInfo.MaxAmount >= PriceTotal) AndAlso oDeliveryInfo.MinWeight <= OnVolumeAndWeight AndAlso (oDeliveryInfo.MaxWeight = 0 _
                                Or oDeliveryInfo.MaxWeight >= OnVolumeAndWeight) AndAlso CheckUserType(oDeliveryInfo.UserType) Then


                                iStep = 20
                                Dim _DeliveryId As Integer = oDeliveryInfo.DeliveryId
                                'Moved above IF, because the pricelist it sometimes reqired outside IF-Statement
                                Dim oDeliveryTypesFound As DataTypes.Webshop.Deliverytypes = If(_DeliveryId < 1000, oDeliveryTypes.DeliveryTypes.Find(Function(n) ((n.DeliveryId = _DeliveryId))), Nothing)
                                Dim oDeliveryTypesOwnFound As DataTypes.Webshop.DeliverytypesCustomer.OwnDefinition = If(_DeliveryId > 1000, oDeliveryTypesOwn.OwnDefinitionList.Find(Function(n) (n.DefinitionId = _DeliveryId - 1000)), Nothing)
                                ' Keeps pricelist rows for this delivery whose MaxWeight and
                                ' MaxVolume cover the order and whose MasterPrice equals the
                                ' rule's SystemPricelist. The destination area is applied later,
                                ' after the destination and payment checks.
                                Dim oDeliveryPricelistData As List(Of DataTypes.Webshop.DeliverytypesPricelist) = oDeliveryPricelist.PriceList.FindAll(Function(n) ((n.DeliveryId = _DeliveryId) And n.MaxWeight >= Weight And n.MaxVolume >= Volume And n.MasterPrice = oDeliveryInfo.SystemPricelist))
                                Dim SendDomestic As Boolean = If(oDeliveryTypesFound IsNot Nothing, oDeliveryTypesFound.SendDomestic, oDeliveryTypesOwnFound.SendDomestic)
                                Dim SendEurope As Boolean = If(oDeliveryTypesFound IsNot Nothing, oDeliveryTypesFound.SendEurope, oDeliveryTypesOwnFound.SendEurope)
                                Dim SendWorld As Boolean = If(oDeliveryTypesFound IsNot Nothing, oDeliveryTypesFound.SendWorld, oDeliveryTypesOwnFound.SendWorld)


                                'Customer müst be allowed to get ermi
                                iStep = 30
                                ' Country 43 passes if the rule is OnlyDomestic or the type sends
                                ' domestic. Other European countries need SendEurope, and
                                ' countries outside Europe need SendWorld.
                                If (oDeliveryInfo.OnlyDomestic And CountryId = 43) _
                                    OrElse (SendDomestic And CountryId = 43) _
                                    OrElse (SendEurope And oCountry.ContinentId = QuasaDex.DataTypes.Country.tContinent.Europe And CountryId <> 43) _
                                    OrElse (SendWorld And oCountry.ContinentId <> QuasaDex.DataTypes.Country.tContinent.Europe) Then


                                    '-- Check if payment type is allowed
                                    If CheckPayment(PaymentType, If(oDeliveryTypesFound IsNot Nothing, oDeliveryTypesFound.PaymentTypes, oDeliveryTypesOwnFound.PaymentTypes), _DeliveryId) Then

                                        iStep = 40
                                        'Determine where delivery goes to find correct pricelist
                                        If CountryId = 43 Then
                                            ' Narrows the rows to the area matching the
                                            ' destination, using the same country 43 and continent
                                            ' split as the check above.
                                            oDeliveryPricelistData = oDeliveryPricelistData.FindAll(Function(n) (n.Area = QuasaDex.DataTypes.Webshop.DeliverytypesPricelist.eArea.Domestic))
                                        ElseIf oCountry.ContinentId = QuasaDex.DataTypes.Country.tContinent.Europe Then
                                            oDeliveryPricelistData = oDeliveryPricelistData.FindAll(Function(n) (n.Area = QuasaDex.DataTypes.Webshop.DeliverytypesPricelist.eArea.Europe))
                                        Else
                                            oDeliveryPricelistData = oDeliveryPricelistData.FindAll(Function(n) (n.Area = QuasaDex.DataTypes.Webshop.DeliverytypesPricelist.eArea.World))
                                        End If

                                        'Must always have a price, to avoid jumping ahead on freight, free freigt pull or some other case
                                        'Only if a Customer ranges / ... pricelist exists
                                        iStep = 50
                                        ' An option is still offered when it has no pricelist rows
                                        ' at all. When it does have rows but none fit this area,
                                        ' weight and volume, it is dropped.
                                        If oDeliveryPricelistData.Count > 0 OrElse oDeliveryPricelist.PriceList.FindAll(Function(n) (n.DeliveryId = _DeliveryId)).Count = 0 Then

                                            'Sort pricelist on lowest price (volume and weight range not needed here)
                                            oDeliveryPricelistData.Sort(Function(a, b) a.Price.CompareTo(b.Price))

                                            iStep = 60
                                            Dim oDelivery As New DeliveryTypesHandler(_LanguageId, _IsMobile) With {.VAT = VAT}
                                            With oDelivery

                                                .DeliveryId = _DeliveryId
                                                .Name = If(oDeliveryTypesFound IsNot Nothing, oDeliveryTypesFound.FullName, oDeliveryTypesOwnFound.FullName)
                                                .ExtraInfo = oDeliveryInfo.ExtraInfo
                                                .Image = If(oDeliveryTypesFound IsNot Nothing, If(oDeliveryTypesFound.Pic.Length > 0, "/files/css/CheckOutLogo/" & oDeliveryTypesFound.Pic, ""), oDeliveryTypesOwnFound.Pic)

                                                'Calculate price
                                                Dim dPrice As Double = 0
                                                ' When free freight applies, dPrice stays 0, the
                                                ' pricing steps below are skipped, and PriceShow
                                                ' later returns an empty string.
                                                If oDeliveryInfo.FreeFreight > 0 AndAlso PriceTotal >= oDeliveryInfo.FreeFreight Then
                                                    .UntilFree = 0
                                                Else
                                                    If oDeliveryInfo.FixedPrice > 0 Then
                                                        dPrice = oDeliveryInfo.FixedPrice
                                                    Else
                                                        ' A rule's FixedPrice replaces fee, pricelist and
                                                        ' FixedFreight. Otherwise, with Fee 20, cheapest row
                                                        ' 50 and FixedFreight 10, a positive weight gives
                                                        ' 80, while zero weight or no matching row gives 30.
                                                        If oDeliveryPricelistData.Count > 0 AndAlso Weight > 0 Then
                                                            dPrice = oDeliveryInfo.Fee + oDeliveryPricelistData(0).Price + FixedFreight
                                                        Else
                                                            dPrice = oDeliveryInfo.Fee + FixedFreight
                                                        End If
                                                    End If

                                                    'Add the double menas that we need to have the same menas of transportt back
                                                    If Bulky AndAlso oDeliveryInfo.FixedPrice = 0 AndAlso (oDeliveryInfo.DeliveryId = 2 Or oDeliveryInfo.DeliveryId = 3) Then
                                                        Dim oBulkyPricelist As List(Of DataTypes.Webshop.DeliverytypesPricelist) = oDeliveryPricelist.PriceList.FindAll(Function(n) ((n.DeliveryId = 3 And n.Area = QuasaDex.DataTypes.Webshop.DeliverytypesPricelist.eArea.Domestic And n.MasterPrice)))
                                                        oBulkyPricelist.Sort(Function(a, b) a.Price.CompareTo(b.Price))
                                                        dPrice += (oBulkyPricelist(0).Price * 2)
                                                        oBulkyPricelist = Nothing
                                                    End If

                                                    ' UntilFree is only set here when the rule has a
                                                    ' threshold, so rules without one keep -1.
                                                    If oDeliveryInfo.FreeFreight > 0 Then
                                                        .UntilFree = oDeliveryInfo.FreeFreight - PriceTotal
                                                    End If
                                                End If

                                                ' For delivery 1, FixedFreight is taken back out only
                                                ' where it was added, so not with free freight or a
                                                ' fixed price.
                                                If _DeliveryId = 1 AndAlso oDeliveryInfo.FixedPrice = 0 AndAlso Not (oDeliveryInfo.FreeFreight > 0 AndAlso PriceTotal >= oDeliveryInfo.FreeFreight) Then
                                                    dPrice -= FixedFreight
                                                End If

                                                ' MaxPrice caps the result last, after the
                                                ' FixedFreight adjustment. A cap of 60 turns 70 into
                                                ' 60, and a cap of 0 means no cap.
                                                If oDeliveryInfo.MaxPrice > 0 AndAlso dPrice > oDeliveryInfo.MaxPrice Then
                                                    dPrice = oDeliveryInfo.MaxPrice
                                                End If

                                                ' This is set after VAT, so the getter rescales with
                                                ' the option's own rate.
                                                .Price = dPrice
                                            End With

                                            .Add(oDelivery)
                                        End If

                                    End If

                                End If

                            End If

                        Next

                    End With

                    iStep = 100
                    Return List

                Catch ex As Exception
                    Throw New Exception("Unable to get deliverytypes (Handlers.Webshop.CheckOutHandler.DeliveryTypesHandler.DeliveryTypes) [" & iStep & "] " & ex.Message, ex)
                End Try

            End Get
        End Property

        ''' <summary>
        ''' Payment type 0 accepts every delivery. Ids above 1000 look up the shop's own payment
        ''' definition (id minus 1000) and require MyDeliveryId in its semicolon-separated
        ''' DeliveryTypes. Other ids must appear in Allowed, for example 4 with "1;4;7" returns
        ''' true.
        ''' </summary>
        Private Function CheckPayment(ByVal IsSelected As Integer, ByVal Allowed As String, ByVal MyDeliveryId As Integer) As Boolean

            If IsSelected = 0 Then
                Return True
            ElseIf IsSelected > 1000 Then
                'Continue, if only deliverytype is selected
                Return (New DataTypes.Webshop.PaymenttypesCustomer.OwnDefinition).OwnDefinitionList.Exists(Function(n) (n.DefinitionId = (IsSelected - 1000) AndAlso n.DeliveryTypes.Split(";").ToList.Exists(Function(x) (CInt(x) = MyDeliveryId))))
            Else
                Dim Return_Value As Boolean = False

                ' The comparison is between exact strings, so entries with spaces such as " 4" do
                ' not match.
                For Each sTyp As String In Allowed.Split(";")
                    If sTyp = CStr(IsSelected) Then
                        Return True
                    End If
                Next

                Return Return_Value
            End If
        End Function

        ''' <summary>
        ''' Rules for non-resellers pass only when the LoginHandler check for the webshop reseller
        ''' function returns False, rules for resellers only when it returns True, and any other
        ''' user type always passes.
        ''' </summary>
        Private Overloads Function CheckUserType(ByVal UserType As QuasaDex.DataTypes.Webshop.DeliverytypesCustomer.tUserType) As Boolean
            Dim iStep As Integer = 0

            Try
                Select Case UserType
                    Case DataTypes.Webshop.DeliverytypesCustomer.tUserType.NotReseller
                        Return Not (New LoginHandler)(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller)
                    Case DataTypes.Webshop.DeliverytypesCustomer.tUserType.IsReseller
                        Return (New LoginHandler)(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller)
                    Case Else
                        Return True
                End Select

            Catch ex As Exception
                Throw New Exception("Unable to check usertype (Handlers.Webshop.CheckOutHandler.DeliveryTypesHandler.CheckUserType) [" & iStep & "] " & ex.Message, ex)
            End Try

        End Function

    End Class

    <Serializable>
    Partial Public Class PaymentTypesHandler

        ''' <summary>
        ''' The language and mobile flag are set only by the constructor.
        ''' </summary>
        Private _LanguageId As Integer
        Private _IsMobile As Boolean = False

        'Added 20230926 (Payson)
        Private _tOrder As DataTypes.Webshop.Order = Nothing

        ''' <summary>
        ''' Unlike DeliveryTypesHandler, IsMobile has to be given here.
        ''' </summary>
        Public Sub New(ByVal LanguageId As Integer, ByVal IsMobile As Boolean)
            _LanguageId = LanguageId
            _IsMobile = IsMobile
        End Sub

        'Added 20240902
        'To be able to pick up HTML code by Klarna
        Protected _AdditionalHTML As String = Nothing


    End Class

#End Region

End Class
End Namespace
