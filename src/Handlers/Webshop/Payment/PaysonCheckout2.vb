' Handles a Payson Checkout callback. It reads the checkout id from the request's "checkout" query
' value and fetches that checkout from Payson, using the stored agent id, API key and test flag.
' It then finds the temporary or final order that holds this id, maps the checkout status onto the
' order's transaction and payment status, copies the customer details and saves the order. A
' temporary order that ends up paid is turned into a final order, and a confirmation report is
' sent to the shop. Each call, including one that exits early or fails, tries to append its query
' string, step log and any error to a daily text file.
Imports QuasaDex.DataTypes.Webshop.PaymenttypesCustomer.Settings
Imports PaysonIntegrationCO2.Models

Namespace Handlers.Webshop.Payment
	Public Class PaysonCheckout2

#Region "Public variables, properties and functions"
		Private Property _LanguageId As Integer = 0
		Public Property LanguageId() As Integer
			Get
				Return _LanguageId
			End Get
			Set(value As Integer)
				_LanguageId = value
			End Set
		End Property
#End Region

#Region "Internal variables, properties and functions"
		''' <summary>
		''' Created on first read so callers never get Nothing; the same instance is returned
		''' afterwards, so values set through the property persist for the life of this handler
		''' object.
		''' </summary>
		Private _tPaysonCheckout2 As DataTypes.Webshop.PaymenttypesCustomer.Settings.PaysonCheckout2 = Nothing
		Protected Friend ReadOnly Property tPaysonCheckout2() As DataTypes.Webshop.PaymenttypesCustomer.Settings.PaysonCheckout2
			Get
				If _tPaysonCheckout2 Is Nothing Then _tPaysonCheckout2 = New DataTypes.Webshop.PaymenttypesCustomer.Settings.PaysonCheckout2
				Return _tPaysonCheckout2
			End Get
		End Property

		''' <summary>
		''' True only when AgentId is non-empty and ApiKey has more than three characters, so an
		''' ApiKey of "abcd" passes and "abc" does not; any exception, such as a Nothing string,
		''' yields False instead of propagating.
		''' </summary>
		Public ReadOnly Property hasSettings() As Boolean
			Get
				Try
					If tPaysonCheckout2.AgentId.Length > 0 AndAlso tPaysonCheckout2.ApiKey.Length > 3 Then
						Return True
					Else
						Return False
					End If
				Catch ex As Exception
					Return False
				End Try
			End Get
		End Property

		''' <summary>
		''' Builds a new Gui on every read with a fixed Swedish locale and an optional phone field;
		''' any GuiColor value not listed, including Nothing, falls back to the gray scheme.
		''' </summary>
		Protected Friend ReadOnly Property GUI() As PaysonIntegrationCO2.Models.Gui
			Get
				Dim tGui = New PaysonIntegrationCO2.Models.Gui() With {.Locale = "sv", .RequestPhone = True, .PhoneOptional = True}
				Select Case tPaysonCheckout2.GuiColor
					Case "Gray"
						tGui.ColorScheme = PaysonIntegrationCO2.Models.Enums.ColorScheme.gray
					Case "Blue"
						tGui.ColorScheme = PaysonIntegrationCO2.Models.Enums.ColorScheme.blue
					Case "White"
						tGui.ColorScheme = PaysonIntegrationCO2.Models.Enums.ColorScheme.white
					Case "GrayTextLogos"
						tGui.ColorScheme = PaysonIntegrationCO2.Models.Enums.ColorScheme.GrayTextLogos
					Case "BlueTextLogos"
						tGui.ColorScheme = PaysonIntegrationCO2.Models.Enums.ColorScheme.BlueTextLogos
					Case "WhiteTextLogos"
						tGui.ColorScheme = PaysonIntegrationCO2.Models.Enums.ColorScheme.WhiteTextLogos
					Case Else
						tGui.ColorScheme = PaysonIntegrationCO2.Models.Enums.ColorScheme.gray
				End Select
				Return tGui
			End Get
		End Property

		''' <summary>
		''' vPhase records the last step reached so a wrapped exception names it, and vLog collects
		''' step messages that the Finally block writes to the log file.
		''' </summary>
		Protected Friend Sub ServerCall(ByRef context As System.Web.HttpContext)
			Dim vPhase As Integer = 0
			Dim vLog As String = ""
			Dim vError As String = ""

			Try
				vPhase = 10
				Dim cnn As PaysonIntegrationCO2.Models.Checkout = Nothing

				Dim api As New PaysonIntegrationCO2.ApiCaller(tPaysonCheckout2.AgentId, tPaysonCheckout2.ApiKey, tPaysonCheckout2.Test)
				vPhase = 20
				' New Guid throws if the "checkout" query value is missing or not a GUID, which
				' surfaces as a wrapped exception reporting phase 20.
				cnn = api.GetCheckout(New Guid(context.Request.QueryString("checkout")))
				vLog &= "Collected data from Payson" & vbNewLine

				vPhase = 30
				Dim tOrder As New DataTypes.Webshop.Order()
				Dim saveTempOrder As Boolean = True

				vPhase = 40
				' Temporary orders are searched before final orders, and both match on
				' TransactCardtype holding the checkout id. If neither matches, the call ends
				' without saving an order.
				If tOrder.TempOrderList.Exists(Function(n) n.TransactCardtype = cnn.Id.ToString) Then
					vPhase = 50
					vLog &= "Found temporary order" & vbNewLine
					tOrder = tOrder.TempOrderList.Find(Function(n) n.TransactCardtype = cnn.Id.ToString)
				ElseIf tOrder.OrderList.Exists(Function(n) n.TransactCardtype = cnn.Id.ToString) Then
					vPhase = 60
					saveTempOrder = False
					vLog &= "Found order" & vbNewLine
					tOrder = tOrder.OrderList.Find(Function(n) n.TransactCardtype = cnn.Id.ToString)
				Else
					' Leaves without saving anything, but the Finally block still runs and logs
					' the query string and steps so far.
					Exit Sub
				End If

				vPhase = 70
				vLog &= $"Order loaded [{tOrder.OrderGuid}]" & vbNewLine

				' PurchaseId is only logged when it is present and numeric; other values are
				' ignored here and below.
				If cnn.PurchaseId IsNot Nothing AndAlso IsNumeric(cnn.PurchaseId) Then
					vLog &= "PurchaseId: " & cnn.PurchaseId & vbNewLine
				End If

				' Only ReadyToShip and the uncredited Shipped and PaidToAccount cases set Payed,
				' which is what later triggers creation of a final order; Expired, Canceled,
				' Denied and unlisted statuses set UnPayed.
				Select Case cnn.Status
					Case PaysonIntegrationCO2.Models.Enums.CheckoutStatus.ReadyToShip
						vLog &= "ReadyToShip" & vbNewLine
						tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.PCO2ReadyToShip
						tOrder.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.Payed
						If cnn.PurchaseId IsNot Nothing AndAlso IsNumeric(cnn.PurchaseId) Then tOrder.Transact = cnn.PurchaseId.Value
					Case PaysonIntegrationCO2.Models.Enums.CheckoutStatus.Shipped
						vLog &= "Shipped" & vbNewLine
						' For example, a Shipped checkout with a credited amount of 50 becomes
						' PCO2Credited and keeps its existing payment status, so it is not newly
						' marked as paid.
						If cnn.Order.TotalCreditedAmount > 0 Then
							vLog &= "Credited amount exists" & vbNewLine
							tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.PCO2Credited
						Else
							tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.PCO2Shipped
							tOrder.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.Payed
						End If
					Case PaysonIntegrationCO2.Models.Enums.CheckoutStatus.PaidToAccount
						vLog &= "PaidToAccount" & vbNewLine
						If cnn.Order.TotalCreditedAmount > 0 Then
							vLog &= "Credited amount exists" & vbNewLine
							tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.PCO2Credited
						Else
							tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.PCO2PaidToAccount
							tOrder.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.Payed
						End If
					Case PaysonIntegrationCO2.Models.Enums.CheckoutStatus.Expired
						vLog &= "Expired" & vbNewLine
						tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.PCO2Expired
						tOrder.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.UnPayed
					Case PaysonIntegrationCO2.Models.Enums.CheckoutStatus.Canceled
						vLog &= "Canceled" & vbNewLine
						tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.PCO2Canceled
						tOrder.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.UnPayed
					Case PaysonIntegrationCO2.Models.Enums.CheckoutStatus.Denied
						vLog &= "Denied" & vbNewLine
						tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.PCO2Denied
						tOrder.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.UnPayed
					Case Else
						vLog &= $"Status not handeled [{cnn.Status.ToString}]" & vbNewLine
						tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.NA
						tOrder.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.UnPayed
				End Select

				vPhase = 100
				vLog &= "Set customer data from checkout" & vbNewLine
				' Customer fields from Payson overwrite the order's values on every callback, not
				' only the first one.
				tOrder.FirstName = cnn.Customer.FirstName
				tOrder.LastName = cnn.Customer.LastName
				tOrder.PostAdress1 = cnn.Customer.Street
				tOrder.PostZip = cnn.Customer.PostalCode
				tOrder.PostCity = cnn.Customer.City
				tOrder.Mail = cnn.Customer.Email
				tOrder.PhoneNo = cnn.Customer.Phone
				tOrder.OrgNo = cnn.Customer.IdentityNumber

				vPhase = 110
				' The country is only looked up when the codes differ ignoring case, so an order
				' holding "se" and a checkout holding "SE" keep the existing Country.
				If Not tOrder.CountryCode.ToUpper = cnn.Customer.CountryCode.ToUpper Then
					tOrder.Country = (New DataTypes.Country().Countries.Find(Function(n) n.CountryCode.ToString.ToUpper = cnn.Customer.CountryCode.ToUpper)).CountryId
				End If

				vLog &= "Time to save" & vbNewLine
				' A temporary order is saved before any conversion, so its new status persists
				' even if CreateOrder later fails; a final order only has its payment status
				' saved.
				If saveTempOrder Then
					vPhase = 200
					tOrder.TempSave()
					vLog &= "Temporary order saved" & vbNewLine

					vPhase = 210
					If tOrder.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.Payed Then
						vPhase = 220
						' CreateOrder returns the final order, which replaces tOrder so the report
						' below uses the final OrderId and LanguageId.
						tOrder = tOrder.CreateOrder()
						vLog &= "Order created" & vbNewLine

						vPhase = 250
						Dim tReport As New Reports.Webshop.Order() With {.OrderId = CInt(tOrder.OrderId), .LanguageId = CInt(tOrder.LanguageId)}
						tReport.ReportType = Reports.Webshop.Order.tReportType.ConfirmationSend
						tReport.SendToShop = True
						tReport.CreateReport(False)
						vLog &= "Confirmation sent" & vbNewLine
					End If
				Else
					vPhase = 300
					tOrder.SaveOrderPaymentstatus()
					vLog &= "Order saved" & vbNewLine
				End If

				tOrder = Nothing
				cnn = Nothing
				api = Nothing

			Catch ex As Exception
				' vError is filled before the rethrow so the Finally block can write it to the
				' log; the message carries the phase, e.g. "[20]" when fetching the checkout
				' failed.
				vError = String.Format("Unable process servercall (Handlers.Webshop.Payment.PaysonCheckout2.ServerCall) [{0}] {1}", vPhase, ex.Message)
				Throw New Exception(String.Format("Unable process servercall (Handlers.Webshop.Payment.PaysonCheckout2.ServerCall) [{0}] {1}", vPhase, ex.Message), ex)
			Finally
				' The inner Try keeps a logging failure from escaping Finally, where it would
				' replace the exception being rethrown or fail a call that succeeded.
				Try
					vPhase = 1000
					' The folder is resolved through HttpContext.Current rather than the passed
					' context and is created on first use.
					Dim vPath = System.Web.HttpContext.Current.Server.MapPath("~/" & Functions3DG.Files.BaseFolderName & "/paymentlog/")
					If Not IO.Directory.Exists(vPath) Then IO.Directory.CreateDirectory(vPath)

					vPhase = 1100
					Dim vContent As String = DateTime.Now & vbNewLine
					vPhase = 1110
					vContent &= "== QSTRING ==" & vbNewLine
					For Each tKey As String In context.Request.QueryString.Keys
						vContent &= tKey & " = " & context.Request.QueryString.Item(tKey) & vbNewLine
					Next
					vContent &= "== LOG ==" & vbNewLine
					vContent &= vLog
					If vError.Length > 0 Then
						vContent &= "== ERROR ==" & vbNewLine
						vContent &= vError & vbNewLine
					End If
					vPhase = 1120

					vPhase = 1130
					vContent &= "####################################" & vbNewLine

					vPhase = 1140
					' The date in the file name gives one log file per day, so all callbacks from
					' the same day are appended to the same file.
					Dim vFileName = vPath & "paysonco2_call_" & DateTime.Now.ToString("yyyyMMdd") & ".txt"
					vPhase = 1150
					' Opens the file with Create when it is absent and Append otherwise, so each
					' call adds its block after the earlier ones.
					Dim fs As New IO.FileStream(vFileName, If(Not IO.File.Exists(vFileName), IO.FileMode.Create, IO.FileMode.Append), IO.FileAccess.Write)
					Dim tFile = New IO.StreamWriter(fs)
					tFile.BaseStream.Seek(0, IO.SeekOrigin.End)
					tFile.WriteLine(vContent)
					tFile.Close()

				Catch ex As Exception

				End Try
			End Try

		End Sub
#End Region

	End Class
End Namespace
