' Builds the list of payment types a booking may use for a given order total, and renders that
' list as selectable HTML. The default indexed property reads the customer's booking payment
' entries and keeps those whose amount range covers the total. Each kept entry is resolved against
' the standard payment types (ids below 1000) or the customer's own definitions (ids above 1000,
' offset by 1000), and must pass CheckSettings. Each match becomes a new handler instance holding
' display data. PaymentControl turns that list into a table of radio buttons, and ReplyBooking
' writes a standalone confirmation page that redirects after five seconds.
Option Explicit On
Option Strict On

Imports QuasaDex.DataTypes
Imports Functions3DG

Imports System.Collections.Generic
Imports System.Linq

Namespace Handlers.Booking

    ''' <summary>
    ''' Handles available paymenttypes
    ''' </summary>
    <Serializable()> Public Class PaymentTypesHandler

        ''' <summary>
        ''' Language for the standard text lookups, copied into every item instance that
        ''' PaymentTypes creates.
        ''' </summary>
        Private _LanguageId As Integer
        Private _IsMobile As Boolean = False

        ''' <summary>
        ''' These per-item fields are filled only on the instances that PaymentTypes creates, not on
        ''' the instance used to build the list.
        ''' </summary>
        Private _PaymentId As Integer
        Private _Name As String
        Private _ExtraInfo As String
        Private _Image As String
        Private _Price As Double
        Private _AdditionalHTML As String = Nothing

        ''' <summary>
        ''' One instance serves as the list builder, and the items it produces are new instances
        ''' that carry the same language and mobile flags.
        ''' </summary>
        Public Sub New(ByVal LanguageId As Integer, ByVal IsMobile As Boolean)
            _LanguageId = LanguageId
            _IsMobile = IsMobile
        End Sub

        Public Property PaymentId() As Integer
            Get
                Return _PaymentId
            End Get
            Set(ByVal value As Integer)
                _PaymentId = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        Public Property ExtraInfo() As String
            Get
                Return _ExtraInfo
            End Get
            Set(ByVal value As String)
                _ExtraInfo = value
            End Set
        End Property

        Public Property Image() As String
            Get
                Return _Image
            End Get
            Set(ByVal value As String)
                _Image = value
            End Set
        End Property

        Public Property Price() As Double
            Get
                Return _Price
            End Get
            Set(ByVal value As Double)
                _Price = value
            End Set
        End Property

        ''' <summary>
        ''' A zero fee renders as an empty string. Any other value goes through CStr, which formats
        ''' with the current culture, so a fee of 12.5 may appear as "12.5" or "12,5".
        ''' </summary>
        Public ReadOnly Property PriceShow() As String
            Get
                Return If(_Price = 0, "", CStr(_Price))
            End Get
        End Property

        Public ReadOnly Property AdditionalHTML() As String
            Get
                Return _AdditionalHTML
            End Get
        End Property

        ''' <summary>
        ''' Get list of available paymentTypes by PriceTotal
        ''' </summary>
        ''' <param name="PriceTotal">PriceTotal</param>
        Default Public ReadOnly Property PaymentTypes(ByVal PriceTotal As Double) As List(Of PaymentTypesHandler)
            Get
                ' Step marker that is advanced through the getter and placed in the exception
                ' text, to show how far the work got before a failure.
                Dim i As Integer = 0
                Try
                    i = 1 : Dim myList As New List(Of PaymentTypesHandler)
                    Dim PT As New DataTypes.Webshop.Paymenttypes
                    Dim PTO As New DataTypes.Webshop.PaymenttypesCustomer.OwnDefinition
                    Dim PTC As New DataTypes.Webshop.PaymenttypesCustomer

                    i = 10 : ' Populate paymenttype
                    Dim TxtLang As New TextsStandard
                    TxtLang.LanguageId = _LanguageId
                    ' Only entries flagged for booking use are considered.
                    For Each PTC0 As DataTypes.Webshop.PaymenttypesCustomer In PTC.PaymentList(DataTypes.Webshop.PaymenttypesCustomer.tUseFor.Booking)
                        ' An entry is kept when MinAmount is at most the total and MaxAmount is
                        ' either 0, meaning no upper limit, or at least the total. With a total of
                        ' 250, Min 100 and Max 0 is kept, while Min 0 and Max 200 is dropped.
                        If (PTC0.MinAmount <= PriceTotal) And (PTC0.MaxAmount = 0 Or PTC0.MaxAmount >= PriceTotal) Then
                            ' Is paymenttype or ownpaymenttype, hold on to it
                            i = 20
                            Dim CurrentPaymentId As Integer = PTC0.PaymentId

                            ' Ids below 1000 refer to the standard payment types. An id of exactly
                            ' 1000 matches neither this lookup nor the next, so both stay Nothing
                            ' and the entry is skipped.
                            Dim CurrentPaymentType As DataTypes.Webshop.Paymenttypes = If(CurrentPaymentId < 1000, PT.PaymentTypes.Find(Function(n As DataTypes.Webshop.Paymenttypes) n.PaymentId = CurrentPaymentId), Nothing)
                            ' Ids above 1000 refer to the customer's own definitions after
                            ' subtracting 1000, so payment id 1003 looks up DefinitionId 3.
                            Dim CurrentPaymentTypeOwnDefinition As DataTypes.Webshop.PaymenttypesCustomer.OwnDefinition = If(CurrentPaymentId > 1000, PTO.OwnDefinitionList.Find(Function(n As DataTypes.Webshop.PaymenttypesCustomer.OwnDefinition) n.DefinitionId = (CurrentPaymentId - 1000)), Nothing)

                            i = 50 : ' Set some values that will be used later
                            ' An entry survives only if one of the two lookups found a match and
                            ' the gateway settings for its id are complete.
                            If (CurrentPaymentType IsNot Nothing OrElse CurrentPaymentTypeOwnDefinition IsNot Nothing) AndAlso CheckSettings(CurrentPaymentId) Then
                                i = 100 : ' Add paymenttype
                                Dim dAddPaymenttype As Boolean = True

                                Dim PT1 As New PaymentTypesHandler(_LanguageId, _IsMobile)
                                PT1.PaymentId = CurrentPaymentId
                                ' The two id ranges do not overlap, so exactly one of the lookups
                                ' is non-Nothing here and supplies the name.
                                PT1.Name = If(CurrentPaymentType IsNot Nothing, CurrentPaymentType.FullName, CurrentPaymentTypeOwnDefinition.FullName)
                                PT1.ExtraInfo = PTC0.ExtraInfo
                                ' A standard type's picture name is prefixed with the checkout
                                ' logo folder, and an empty Pic yields an empty string. An own
                                ' definition's Pic is used as stored.
                                PT1.Image = If(CurrentPaymentType IsNot Nothing, If(CurrentPaymentType.Pic.Length > 0, "/files/css/CheckOutLogo/" & CurrentPaymentType.Pic, ""), CurrentPaymentTypeOwnDefinition.Pic)
                                ' The fee is stored as Price and displayed through PriceShow.
                                PT1.Price = PTC0.Fee

                                ' Set additional HTML
                                i = 200

                                i = 300 : ' Add paymenttype until now until final solution is ready
                                If dAddPaymenttype Then myList.Add(PT1)

                                i = 310
                            End If
                        End If
                    Next

                    i = 500 : ' Clean objects
                    PT = Nothing
                    PTO = Nothing
                    PTC = Nothing

                    Return myList
                Catch ex As Exception
                    ' The original exception is kept as the inner exception, and the step marker
                    ' shows which stage failed.
                    Throw New Exception("Unable to get paymenttypes (Handlers.Booking.PaymentTypesHandler.PaymentType) [" & CStr(i) & "] " & ex.Message, ex)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Check if paymenttypeId settings a ok
        ''' </summary>
        ''' <param name="PaymentId">PaymentId</param>
        Private Function CheckSettings(ByVal PaymentId As Integer) As Boolean
            ' Only payment id 7 has its settings validated. Every other id falls through and
            ' returns True.
            Select Case PaymentId
                Case 7 ' Dibs 
                    Dim Dibs As New DataTypes.Webshop.PaymenttypesCustomer.Settings.Dibs(DataTypes.Webshop.PaymenttypesCustomer.tUseFor.Booking)
                    ' The settings pass only if MerchantID has at least 2 characters, MacKey at
                    ' least 60 and Currency at least 2. Any shorter value hides this payment type
                    ' from the list.
                    If Dibs.MerchantID.Length < 2 Or Dibs.MacKey.Length < 60 Or Dibs.Currency.Length < 2 Then
                        Return False
                    End If
                    Dibs = Nothing

                Case Else
            End Select

            Return True
        End Function

        ''' <summary>
        ''' Reply booking
        ''' </summary>
        Protected Friend Sub ReplyBooking(ByRef context As System.Web.HttpContext)
            ' The marker stays at 10 for the whole body, so any failure reports [10].
            Dim i As Integer = 0
            Try
                i = 10
                Dim oStandRows As New TextsStandard
                oStandRows.LanguageId = _LanguageId

                ' Writes a complete HTML document straight into the response.
                context.Response.Write("<html>" & vbNewLine)
                context.Response.Write("<head>" & vbNewLine)
                context.Response.Write("<title>" & oStandRows.Text(TextsStandardEnum.Standard.BookingHasBeenRegistered, TextsStandardEnum.Webshop.None) & "</title>" & vbNewLine)
                context.Response.Write("</head>" & vbNewLine)
                context.Response.Write("<body>" & vbNewLine)
                context.Response.Write("<h1>" & oStandRows.Text(TextsStandardEnum.Standard.BookingHasBeenRegistered, TextsStandardEnum.Webshop.None) & "</h1>" & vbNewLine)
                ' The link and the timed script both target GetFullHost(True, True), so the button
                ' and the automatic redirect lead to the same address.
                context.Response.Write("<a href=""" & Functions3DG.URL.GetFullHost(True, True) & """>" & oStandRows.Text(TextsStandardEnum.Standard.BookingBtnContinue, TextsStandardEnum.Webshop.None) & "</a>" & vbNewLine)
                context.Response.Write("<script type=""text/javascript"">" & vbNewLine)
                ' Redirects the browser automatically after 5000 milliseconds.
                context.Response.Write("setTimeout(function() { window.location = '" & Functions3DG.URL.GetFullHost(True, True) & "'; }, 5000);" & vbNewLine)
                context.Response.Write("</script>" & vbNewLine)
                context.Response.Write("</body>" & vbNewLine)
                context.Response.Write("</html>" & vbNewLine)

                oStandRows = Nothing
            Catch ex As Exception
                Throw New Exception("Unable to create (Handlers.Booking.PaymentTypesHandler.ReplyBooking) [" & CStr(i) & "] " & ex.Message, ex)
            End Try
        End Sub


        ''' <summary>
        ''' Returns Nothing when no payment type fits the total, so callers must handle a Nothing
        ''' control.
        ''' </summary>
        Protected Friend ReadOnly Property PaymentControl(ByVal PriceTotal As Double) As System.Web.UI.Control
            Get
                ' The marker is never advanced in this getter, so its error message always shows
                ' [0].
                Dim i As Integer = 0
                Try
                    Dim ReturnControl As System.Web.UI.Control = Nothing

                    ' Calls the default indexed property on this instance, so the list uses this
                    ' instance's language.
                    Dim PaymentTypes As List(Of PaymentTypesHandler) = Me.PaymentTypes(PriceTotal)
                    If PaymentTypes.Count > 0 Then
                        ReturnControl = New System.Web.UI.Control

                        ' PaymentTypes
                        Dim tblPaymentTypes As New System.Web.UI.HtmlControls.HtmlTable
                        tblPaymentTypes.Border = 0
                        tblPaymentTypes.Attributes.Add("class", "PaymentTypeList")
                        For Each PT As PaymentTypesHandler In PaymentTypes
                            ' Row
                            Dim tRow As New System.Web.UI.HtmlControls.HtmlTableRow

                            Dim tcell As New System.Web.UI.HtmlControls.HtmlTableCell
                            Dim dvC As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                            With dvC
                                .Attributes.Clear()
                                ' The element id embeds the payment id, for example
                                ' PaymentTypeItem1003.
                                .Attributes.Add("id", "PaymentTypeItem" & CStr(PT.PaymentId))
                                .Attributes.Add("class", "PaymentTypeItem")

                                ' div class PaymentTypeItem
                                Dim dvPTI1 As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                                dvPTI1.Attributes.Add("class", "PaymentTypeItemD1")
                                Dim optPT As New System.Web.UI.WebControls.RadioButton
                                ' A shared GroupName makes the radio buttons mutually exclusive
                                ' across all rows.
                                optPT.GroupName = "optPaymentTypeItems"
                                ' The payment id is carried in the value attribute. The onclick
                                ' handler uses jQuery to copy it into the hidden input inside the
                                ' BookingPayment element, which is how the chosen type reaches the
                                ' form.
                                optPT.Attributes("value") = CStr(PT.PaymentId)
                                optPT.Text = "<span class=""PaymentTypeName"">" & PT.Name & "</span>"
                                optPT.Attributes.Add("onclick", "$('.BookingPayment input[type=hidden]').val($(this).val())")
                                dvPTI1.Controls.Add(optPT)
                                With dvPTI1.Controls
                                    Dim ltPT As New System.Web.UI.WebControls.Literal
                                    ' The image tag is emitted only when Image is non-empty, and
                                    ' the payment name doubles as its alt text. The span itself is
                                    ' always written.
                                    ltPT.Text = "<span class=""PaymentTypeImage"">" & If(PT.Image.Length > 0, "<img src=""" & PT.Image & """ alt=""" & PT.Name & """ />", "") & "</span>"
                                    .Add(ltPT)
                                End With
                                dvC.Controls.Add(dvPTI1)
                                Dim dvPTI2 As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                                dvPTI2.Attributes.Add("class", "PaymentTypeItemD2")
                                With dvPTI2.Controls
                                    Dim ltPE As New System.Web.UI.WebControls.Literal
                                    ' The extra info and the price sit side by side, and a zero
                                    ' fee leaves the price span empty.
                                    ltPE.Text = "<span class=""PaymentTypeExtrainfo"">" & PT.ExtraInfo & "</span><span class=""PaymentTypePrice"">" & PT.PriceShow & "</span>"
                                    .Add(ltPE)
                                End With
                                dvC.Controls.Add(dvPTI2)

                                If PT.AdditionalHTML IsNot Nothing Then dvC.Controls.Add(New System.Web.UI.WebControls.Literal With {.ID = "MyExtra" & CStr(PT.PaymentId), .Text = PT.AdditionalHTML})

                            End With
                            tcell.Controls.Add(dvC)
                            tRow.Controls.Add(tcell)

                            tblPaymentTypes.Controls.Add(tRow)
                        Next
                        ' The table is wrapped in a plain container control, so the caller
                        ' receives a single control.
                        ReturnControl.Controls.Add(tblPaymentTypes)
                    End If

                    PaymentTypes = Nothing
                    Return ReturnControl
                Catch ex As Exception
                    Throw New Exception("Unable to create control (Handlers.Booking.PaymentTypesHandler.PaymentControl) [" & CStr(i) & "] " & ex.Message, ex)
                End Try
            End Get
        End Property

    End Class

End Namespace
