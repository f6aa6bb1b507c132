' Keeps one order's checkout choices in step with the page. Each setter writes one value onto the
' shared tOrder and, where something changed, calls TempSave. Delivery and payment setters return
' False when nothing changed or on any exception. Address and payment-plan setters return an empty
' string on success and the exception message otherwise. A campaign code is resolved to an id
' here, and CampainDiscount turns that id plus the cart rows into an amount, while invoice address
' edits go to a separate InvoiceAddress object tied to the order by its guid.
Imports QuasaDex.DataTypes.Webshop

Namespace Handlers.Webshop


	Partial Public Class CheckOutHandler
		Inherits System.Web.UI.Page


		Private tSettings As Settings = New Settings(True)
		''' <summary>
		''' The single order instance that every setter edits; most of them save through its
		''' TempSave.
		''' </summary>
		Private tOrder As New Order
		Private _LanguageId As Integer
		Private _GlobalData As DataTypes.GlobalData = Nothing
		Private _IsMobile As Boolean = False

		Public Sub New()
			' Runs at construction, so the setters below work on whatever GetOrderValues leaves in
			' tOrder.
			GetOrderValues()

		End Sub


		Public Property LanguageId() As Integer
			Get
				Return _LanguageId
			End Get
			Set(value As Integer)
				_LanguageId = value
				' Saves only on a real change, so setting the same language again causes no write.
				If tOrder.LanguageId <> _LanguageId Then
					tOrder.LanguageId = _LanguageId
					tOrder.TempSave()
				End If
			End Set
		End Property

		Public WriteOnly Property GlobalData As DataTypes.GlobalData
			Set(value As DataTypes.GlobalData)
				_GlobalData = value
			End Set
		End Property
		Public Property IsMobile As Boolean
			Get
				Return _IsMobile
			End Get
			Set(value As Boolean)
				_IsMobile = value
			End Set
		End Property

		Public Function SetValueDeliveryId(ByVal DeliveryId As Integer) As Boolean
			Try
				' An unchanged id returns False without saving, the same result as a failure, so
				' callers cannot tell the two apart.
				If tOrder.Delivery = DeliveryId Then Return False
				tOrder.Delivery = DeliveryId
				tOrder.TempSave()
				Return True
			Catch ex As Exception
				Return False
			End Try

		End Function
		Public Function SetValuePaymentId(ByVal PaymentId As Integer) As Boolean
			Try
				If tOrder.Payment = PaymentId Then Return False
				tOrder.Payment = PaymentId
				tOrder.TempSave()
				Return True
			Catch ex As Exception
				Return False
			End Try

		End Function
		Public Function SetValueCampainCode(ByVal CampainCode As String, ByVal PriceCart As Double) As Boolean
			Try

				' A fresh Campain instance supplies the list of codes to match against. An unknown
				' code clears any campaign already on the order and returns False; a known one
				' stores its CampainId.
				Dim tCampain As New DataTypes.Webshop.Campain

				'Kolla om kamapgnkoden finns i listan...
				If tCampain.CampainList.Exists(Function(n) n.Code = CampainCode) = False Then
					'Kampangnkoden fanns inte...
					If tOrder.Campain > 0 Then
						'Men verkar ha varit satt, nolla nu...
						tOrder.Campain = 0
						tOrder.TempSave()
					End If
					Return False
				End If

				tOrder.Campain = tCampain.CampainList.Find(Function(n) n.Code = CampainCode).CampainId
				tOrder.TempSave()
				Return True

			Catch ex As Exception
				' Unlike the other setters, failures here are rethrown with context instead of
				' being returned.
				Throw New Exception("Unable to validate campain (Handlers.Webshop.CheckOutHandler.SetValueCampainCode) " & ex.Message, ex)
			End Try
		End Function
		Private Function CampainDiscount(ByVal dblPriceCart As Double, ByVal cartRows As List(Of ShoppingCartHandler.cartdata)) As Double
			' Records the last step reached, and the number appears in brackets in the exception
			' message, e.g. [150] for a failure in the per-row percent branch.
			Dim err_position As Integer = 0
			Try
				err_position = 10
				' No campaign on the order means no discount.
				If tOrder.Campain = Nothing OrElse tOrder.Campain = 0 Then Return 0

				err_position = 20
				Dim tCampain As New DataTypes.Webshop.Campain
				Dim tCampainLimit As New DataTypes.Webshop.Campain.CampainLimits

				Dim fCampainDiscount As Double = 0

				tCampain = tCampain.CampainList.Find(Function(n) n.CampainId = tOrder.Campain)
				If tCampain Is Nothing Then Return 0
				err_position = 30
				' When the campaign has limits, only cart rows matching one of them count; if no
				' row matches, the loop never runs and the result is 0.
				If tCampainLimit.CampainLimitsList.Exists(Function(n) n.CampainId = tOrder.Campain) Then
					'Villkor för antal...
					err_position = 100
					' A row matches when a limit has a positive ProductId equal to the row's
					' ProductId or MainId, or a positive CategoryId equal to the row's CategoryId.
					For Each tRow As ShoppingCartHandler.cartdata In cartRows.FindAll(Function(n) tCampainLimit.CampainLimitsList.Exists(Function(l) l.CampainId = tOrder.Campain AndAlso ((l.ProductId > 0 AndAlso (l.ProductId = n.ProductId OrElse l.ProductId = n.MainId)) OrElse (l.CategoryId > 0 AndAlso l.CategoryId = n.CategoryId))))
						err_position = 110
						Select Case tCampain.Type
							Case DataTypes.Webshop.Campain.CampainType.Procent
								err_position = 150
								' Only rows the campaign's limits name count. Example: 10 percent on a row
								' priced 200 adds 20.
								fCampainDiscount += tRow.PriceActual * (tCampain.Discount / 100)
							Case DataTypes.Webshop.Campain.CampainType.Kronor
								err_position = 160
								' The fixed amount replaces the running total rather than adding
								' per row, so three matching rows still give the campaign's amount
								' once.
								fCampainDiscount = tCampain.Discount
						End Select
					Next
				Else
					err_position = 300
					Select Case tCampain.Type
						Case DataTypes.Webshop.Campain.CampainType.Procent
							err_position = 310
							' Without limits the whole cart counts: 10 percent on a cart of 500
							' gives 50, and a fixed campaign adds its Discount once.
							fCampainDiscount += dblPriceCart * (tCampain.Discount / 100)
						Case DataTypes.Webshop.Campain.CampainType.Kronor
							err_position = 320
							fCampainDiscount += tCampain.Discount
					End Select
				End If
				err_position = 500
				tCampain = Nothing
				tCampainLimit = Nothing
				Return fCampainDiscount
			Catch ex As Exception
				Throw New Exception(String.Format("Unable to calculate campain discount (Handlers.Webshop.CheckOutHandler.CampainDiscount) [{0}] {1}", err_position, ex.Message), ex)
			End Try
		End Function
		Public Function SetValueBonusId(ByVal BonusId As Integer) As Boolean
			Try

				' Saves without comparing to the current value, so it returns True even when
				' nothing changed.
				tOrder.BonusPointsUse = BonusId
				tOrder.TempSave()
				Return True

			Catch ex As Exception
				Return False
			End Try
		End Function
		Public Function SetValueAddress(ByVal Field As String, ByVal Value As String) As String
			Try

				Dim bChanged As Boolean = False

				Select Case Field
					Case "FirstName" : tOrder.FirstName = Value : bChanged = True
					Case "LastName" : tOrder.LastName = Value : bChanged = True
					Case "Company" : tOrder.Company = Value : bChanged = True
					Case "OrgNo" : tOrder.OrgNo = Value : bChanged = True
					Case "PostAddress1" : tOrder.PostAdress1 = Value : bChanged = True
					Case "PostAddress2" : tOrder.PostAdress2 = Value : bChanged = True
					Case "PostZip" : tOrder.PostZip = Value : bChanged = True
					Case "PostCity" : tOrder.PostCity = Value : bChanged = True
					Case "Country" : tOrder.Country = Value : bChanged = True
					Case "PhoneNo" : tOrder.PhoneNo = Value : bChanged = True
					Case "MobileNo" : tOrder.MobileNo = Value : bChanged = True
					Case "FaxNo" : tOrder.FaxNo = Value : bChanged = True
					Case "Mail" : tOrder.Mail = Value : bChanged = True
					Case "Comment" : tOrder.Comment = Value : bChanged = True
					Case "NewsletterAdd" : tOrder.NewsletterAdd = Value : bChanged = True
					Case Else
						' Any other field must be named Addition followed by an additional-field
						' id, e.g. Addition5; any other name becomes an error message returned to
						' the caller.
						If Not (Field.StartsWith("Addition")) Then
							Throw New Exception("Unable to resolve field """ & Field & """")
						End If
						Field = Field.Replace("Addition", "")
						' AdditionalFieldsData holds id¤value pairs joined by |. The entry for
						' this id is dropped, the rest are rebuilt with trailing separators, and
						' then the new pair is appended: 3¤a|5¤b with Addition5 = c becomes
						' 3¤a|5¤c.
						If tOrder.AdditionalFieldsData.Length > 0 Then
							Dim strAddition As String = ""
							For Each tF As DataTypes.Webshop.AdditionalFields.AddtionalFieldsWithValues In tOrder.AdditionalFieldsDataList
								' A non-numeric id makes CInt throw, and the caller gets that
								' message back.
								If tF.FieldsId <> CInt(Field) Then
									strAddition &= tF.FieldsId & "¤" & tF.OrderValue & "|"
								End If
							Next
							tOrder.AdditionalFieldsData = strAddition
						End If
						tOrder.AdditionalFieldsData &= Field & "¤" & Value
						bChanged = True
				End Select

				If bChanged Then tOrder.TempSave()
				Return ""

			Catch ex As Exception
				Return ex.Message
			End Try
		End Function

		Protected Friend Function SetValueInvoiceAddress(ByVal Field As String, ByVal Value As String) As String
			Try
				Dim bChanged As Boolean = False
				Dim bDeleteTemp As Boolean = False
				' Starts from the order's existing invoice address or, if there is none, a new one
				' linked by OrderGuid.
				Dim tInv As Order.InvoiceAddress = tOrder.OrderInvoiceAddress(True)
				If tInv Is Nothing Then
					tInv = New Order.InvoiceAddress With {.OrderGuid = tOrder.OrderGuid}
				End If

				Select Case Field
					Case "FirstName" : tInv.FirstName = Value : bChanged = True
					Case "LastName" : tInv.LastName = Value : bChanged = True
					Case "Company" : tInv.Company = Value : bChanged = True
					Case "OrgNo" : tInv.OrgNo = Value : bChanged = True
					Case "PostAddress1" : tInv.PostAdress1 = Value : bChanged = True
					Case "PostAddress2" : tInv.PostAdress2 = Value : bChanged = True
					Case "PostZip" : tInv.PostZip = Value : bChanged = True
					Case "PostCity" : tInv.PostCity = Value : bChanged = True
					Case "Country" : tInv.Country = Value : bChanged = True
					Case "PhoneNo" : tInv.PhoneNo = Value : bChanged = True
					Case "MobileNo" : tInv.MobileNo = Value : bChanged = True
					Case "FaxNo" : tInv.FaxNo = Value : bChanged = True
					Case "Mail" : tInv.Mail = Value : bChanged = True
					' Delete removes the temporary invoice address; unknown field names fall
					' through and return success without saving.
					Case "Delete" : bDeleteTemp = True
				End Select


				If bChanged Then tInv.Save(True)
				If bDeleteTemp Then tInv.DeleteTemp()
				Return ""

			Catch ex As Exception
				Return ex.Message
			End Try
		End Function

		Protected Friend Function SetKlarnaPclass(ByVal SelectedPclass As Integer) As String
			Try

				If SelectedPclass = Nothing OrElse SelectedPclass = 0 Then
					' TransactCardtype holds either Pclass:n or Extcampid:n. Clearing with 0 only
					' wipes a value of this kind, so a stored Extcampid survives a call with 0,
					' while setting a class overwrites whatever was there.
					If tOrder.TransactCardtype.StartsWith("Pclass") = False Then Return ""
					tOrder.TransactCardtype = ""
				Else
					tOrder.TransactCardtype = "Pclass:" & SelectedPclass
				End If
				tOrder.TempSave()
				Return ""

			Catch ex As Exception
				Return ex.Message
			End Try
		End Function
		Protected Friend Function SetHandelsbankenExtcampid(ByVal SelectedExtcampid As Integer) As String
			Try

				If SelectedExtcampid = Nothing OrElse SelectedExtcampid = 0 Then
					' Mirrors SetKlarnaPclass on the same field, so choosing an Extcampid replaces
					' a stored Pclass.
					If tOrder.TransactCardtype.StartsWith("Extcampid") = False Then Return ""
					tOrder.TransactCardtype = ""
				Else
					tOrder.TransactCardtype = "Extcampid:" & SelectedExtcampid
				End If
				tOrder.TempSave()
				Return ""

			Catch ex As Exception
				Return ex.Message
			End Try
		End Function

	End Class



End Namespace
