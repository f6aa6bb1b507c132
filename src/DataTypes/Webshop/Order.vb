' Handles webshop orders in the Customer database: placed orders, temporary checkout orders, order
' rows, supplier confirmation rows and invoice addresses. Lists are read with SQL, turned into
' objects row by row, and kept either in the ASP.NET cache under keys such as
' "DataTypes.Webshop.Order" and "DataTypes.Webshop.Order.Temp" or in a field of the instance.
' Writes go through stored procedures, and each write drops the matching cache entry so the next
' read goes back to the database. At checkout the temporary row is saved with TempSave and priced
' with TempPriceCalculation. CreateOrder then turns it into a real order and returns that order
' from OrderList. Temporary orders and their cart rows share the same OrderGuid.
Imports System.Web
Imports QuasaDex.DataTypes.SiteFunctions

Namespace DataTypes.Webshop
	''' <summary>
	''' Holds one order's fields, and also serves as the entry point for whole lists. OrderList and
	''' TempOrderList build a new Order for each database row and leave the fields of the calling
	''' instance untouched.
	''' </summary>
	<Serializable()> Public Class Order
		''' <summary>
		''' Each instance has its own provider. Every database member sets the Customer connection,
		''' opens it, and closes it again in its Finally block.
		''' </summary>
		Dim tData As New Provider.DataProvider
		Private _OrderId As Long = 0
		Private _OrderNo As Long = 0
		Private _OrderGuid As String = ""
		''' <summary>
		''' Starts as the moment of construction; rows loaded from the database overwrite it with
		''' their stored date.
		''' </summary>
		Private _OrderDate As Date = Date.Now
		Private _IP As String = ""
		''' <summary>
		''' Stored as an Integer behind the enum-typed Status property, so a number that is not in
		''' tStatus is kept as it is.
		''' </summary>
		Private _Status As Integer = OrderStatus.tStatus.Unmanaged
		Private _StatusName As String = ""
		Private _FirstName As String = ""
		Private _LastName As String = ""
		Private _Company As String = ""
		Private _OrgNo As String = ""
		Private _PostAdress1 As String = ""
		Private _PostAdress2 As String = ""
		Private _StateProvince As String = ""
		Private _PostZip As String = ""
		Private _PostCity As String = ""
		Private _Country As Integer = 0
		Private _CountryName As String = ""
		Private _CountryCode As String = ""
		Private _PhoneNo As String = ""
		Private _MobileNo As String = ""
		Private _FaxNo As String = ""
		Private _Mail As String = ""
		Private _Comment As String = ""
		Private _LoginGUID As String = ""
		Private _Delivery As Integer = 0
		Private _DeliveryName As String = ""
		Private _ShipmentId As String = ""
		Private _FreightCost As Double = 0.0
		Private _Payment As Integer = 0
		Private _PaymentName As String = ""
		Private _PaymentStatus As Integer = 0
		Private _PaymentCost As Double = 0.0
		Private _Transact As Long = 0
		''' <summary>
		''' Has no initializer, so a new order starts at tTransactStatus.NA (0).
		''' </summary>
		Private _TransactStatus As tTransactStatus
		Private _TransactCardtype As String = ""
		Private _InvoiceNo As Integer = 0
		Private _Discount As Double = 0.0
		Private _Campain As Integer = 0
		Private _CampainDiscount As Double = 0.0
		Private _CampainName As String = ""
		Private _AdditionalFieldsData As String = ""
		Private _AdminComment As String = ""
		Private _PriceTotal As Double = 0.0
		Private _VatTotal As Double = 0.0
		''' <summary>
		''' The defaults (language 1, currency "SEK", rate 1) stay in place unless a load or the
		''' caller sets other values.
		''' </summary>
		Private _LanguageId As Integer = 1
		Private _Currency As String = "SEK"
		Private _Rate As Double = 1
		Private _NewsletterAdd As Boolean
		Private _BonusPointsUse As Integer
		''' <summary>
		''' Nothing means "not looked up yet". CustomerNo replaces it with "" before the lookup, so
		''' a failed lookup is not repeated on later reads.
		''' </summary>
		Private _CustomerNo As String = Nothing
		Sub New()
			' Runs for every Order, including each one that the list properties build per database
			' row.
			Call (New Functions.Control).CheckCache()
		End Sub
		''' <summary>
		''' Carrier delivery types: the system DeliveryId (below 1000) that Delivery holds.
		''' </summary>
		Public Enum tDeliveryType
			Postnord = 1
			Bring = 2
			Instabox = 3
			Schenker = 4
			FedEx = 5
			HTDThreeSix = 6
		End Enum
		''' <summary>
		''' Values stored in PaymentStatus. PaymentStatusName has a text only for these two values.
		''' </summary>
		Public Enum tPaymentStatus
			UnPayed = 0
			Payed = 1
		End Enum
		''' <summary>
		''' Values are numbered in blocks (0–6, 101–112, 201–207, 301–350, 401–404). They are
		''' written to the database as plain integers by TempSave and SaveOrderPaymentstatus.
		''' </summary>
		Public Enum tTransactStatus
			NA = 0
			NotPayed = 1
			Payed = 2
			Rejected = 3
			KlarnaReservationAccepted = 4
			KlarnaReservationPending = 5
			KlarnaInvoice = 6

			HandelsbankenExamination = 101
			HandelsbankenApproved = 102
			HandelsbankenReady = 103
			HandelsbankenRejected = 104
			HandelsbankenAnnulled = 105
			HandelsbankenPartialDelivery = 106
			HandelsbankenCompleteDelivery = 107
			HandelsbankenDeliveryStopped = 108
			HandelsbankenTime = 109
			HandelsbankenError = 110
			HandelsbankenCanceled = 111
			HandelsbankenTimeout = 112

			PCO2ReadyToShip = 201
			PCO2Shipped = 202
			PCO2PaidToAccount = 203
			PCO2Credited = 204
			PCO2Expired = 205
			PCO2Canceled = 206
			PCO2Denied = 207

			KcoAUTHORIZED_ACCEPTED = 301
			KcoAUTHORIZED_PENDING = 302
			KcoAUTHORIZED_REJECTED = 303

			KcoPART_CAPTURED = 310
			KcoCAPTURED = 320
			KcoCANCELLED = 330
			KcoEXPIRED = 340
			KcoCLOSED = 350

			NetsEasyACCEPTED = 401
			NetsEasyCAPTURED = 402
			NetsEasyPENDING = 403
			NetsEasyREJECTED = 404

		End Enum
		Public Property OrderId() As Long
			Get
				Return _OrderId
			End Get
			Set(ByVal Value As Long)
				_OrderId = Value
			End Set
		End Property
		Public Property OrderNo() As Long
			Get
				Return _OrderNo
			End Get
			Set(ByVal Value As Long)
				_OrderNo = Value
			End Set
		End Property
		Public Property OrderGuid() As String
			Get
				Return _OrderGuid
			End Get
			Set(ByVal Value As String)
				_OrderGuid = Value
			End Set
		End Property
		Public Property OrderDate() As Date
			Get
				Return _OrderDate
			End Get
			Set(ByVal Value As Date)
				_OrderDate = Value
			End Set
		End Property
		Public Property IP() As String
			Get
				Return _IP
			End Get
			Set(ByVal Value As String)
				_IP = Value
			End Set
		End Property
		''' <summary>
		''' The setter stores the enum's integer value, and the getter converts the stored Integer
		''' back into tStatus without checking it.
		''' </summary>
		Public Property Status() As OrderStatus.tStatus
			Get
				Return _Status
			End Get
			Set(ByVal Value As OrderStatus.tStatus)
				_Status = Value
			End Set
		End Property
		Public ReadOnly Property StatusName() As String
			Get
				' A status without a text in the status list (the return statuses) has no name.
				If _StatusName.Length = 0 AndAlso New OrderStatus().StatusList.Exists(Function(n) n.StatusId = _Status) Then
					' The name is cached in _StatusName, so a Status changed after the first read
					' keeps the old name. The text id comes from the OrderStatus list, and the
					' text is looked up in this order's language.
					_StatusName = (New TextsStandard With {.LanguageId = _LanguageId}).Text(CInt(New OrderStatus().StatusList.Find(Function(n) n.StatusId = _Status).TextId), Nothing)
				End If
				Return _StatusName
			End Get
		End Property
		Public Property FirstName() As String
			Get
				Return _FirstName
			End Get
			Set(ByVal Value As String)
				_FirstName = Value
			End Set
		End Property
		Public Property LastName() As String
			Get
				Return _LastName
			End Get
			Set(ByVal Value As String)
				_LastName = Value
			End Set
		End Property
		Public Property Company() As String
			Get
				Return _Company
			End Get
			Set(ByVal Value As String)
				_Company = Value
			End Set
		End Property
		Public Property OrgNo() As String
			Get
				Return _OrgNo
			End Get
			Set(ByVal Value As String)
				_OrgNo = Value
			End Set
		End Property
		Public Property PostAdress1() As String
			Get
				Return _PostAdress1
			End Get
			Set(ByVal Value As String)
				_PostAdress1 = Value
			End Set
		End Property
		Public Property PostAdress2() As String
			Get
				Return _PostAdress2
			End Get
			Set(ByVal Value As String)
				_PostAdress2 = Value
			End Set
		End Property
		Public Property StateProvince() As String
			Get
				Return _StateProvince
			End Get
			Set(ByVal Value As String)
				_StateProvince = Value
			End Set
		End Property
		Public Property PostZip() As String
			Get
				Return _PostZip
			End Get
			Set(ByVal Value As String)
				_PostZip = Value
			End Set
		End Property
		Public Property PostCity() As String
			Get
				Return _PostCity
			End Get
			Set(ByVal Value As String)
				_PostCity = Value
			End Set
		End Property
		Public Property Country() As Integer
			Get
				Return _Country
			End Get
			Set(ByVal Value As Integer)
				_Country = Value
			End Set
		End Property
		Public ReadOnly Property CountryName() As String
			Get
				' Looked up once from the country list and then cached. If no country has the id
				' in _Country, Find returns Nothing and reading Name throws a
				' NullReferenceException.
				If _CountryName.Length = 0 Then
					_CountryName = (New Country().Countries.Find(Function(n) n.CountryId = _Country).Name)
				End If
				Return _CountryName
			End Get
		End Property
		Public ReadOnly Property CountryCode() As String
			Get
				' Follows the same lazy, cached lookup as CountryName, but reads CountryCode from
				' the matching country.
				If _CountryCode.Length = 0 Then
					_CountryCode = (New Country().Countries.Find(Function(n) n.CountryId = _Country).CountryCode)
				End If
				Return _CountryCode
			End Get
		End Property
		Public Property PhoneNo() As String
			Get
				Return _PhoneNo
			End Get
			Set(ByVal Value As String)
				_PhoneNo = Value
			End Set
		End Property
		Public Property MobileNo() As String
			Get
				Return _MobileNo
			End Get
			Set(ByVal Value As String)
				_MobileNo = Value
			End Set
		End Property
		Public Property FaxNo() As String
			Get
				Return _FaxNo
			End Get
			Set(ByVal Value As String)
				_FaxNo = Value
			End Set
		End Property
		Public Property Mail() As String
			Get
				Return _Mail.Trim
			End Get
			Set(ByVal Value As String)
				_Mail = Value.Trim
			End Set
		End Property
		Public Property Comment() As String
			Get
				Return _Comment
			End Get
			Set(ByVal Value As String)
				_Comment = Value
			End Set
		End Property
		Public Property LoginGUID() As String
			Get
				Return _LoginGUID
			End Get
			Set(ByVal Value As String)
				_LoginGUID = Value
			End Set
		End Property
		Public Property Delivery() As Integer
			Get
				Return _Delivery
			End Get
			Set(ByVal Value As Integer)
				_Delivery = Value
			End Set
		End Property
		Public ReadOnly Property DeliveryName() As String
			Get
				' Looked up once by DeliveryId in the delivery type list and cached. A Delivery
				' with no match makes Find return Nothing, and reading FullName then throws.
				If _DeliveryName.Length = 0 Then
					_DeliveryName = (New Deliverytypes().DeliveryTypes.Find(Function(n) n.DeliveryId = _Delivery).FullName)
				End If
				Return _DeliveryName
			End Get
		End Property
		Public Property ShipmentId() As String
			Get
				Return _ShipmentId
			End Get
			Set(ByVal Value As String)
				_ShipmentId = Value
			End Set
		End Property
		Public Property FreightCost() As Double
			Get
				Return _FreightCost
			End Get
			Set(ByVal Value As Double)
				_FreightCost = Value
			End Set
		End Property
		Public ReadOnly Property FreightCostDisplay() As String
			Get
				' Formatted through ProductHandler.CurrencyCalculate on every read; the result is
				' not cached.
				Return (New Handlers.Webshop.ProductHandler).CurrencyCalculate(_FreightCost, "", -1)
			End Get
		End Property
		Public Property Payment() As Integer
			Get
				Return _Payment
			End Get
			Set(ByVal Value As Integer)
				_Payment = Value
			End Set
		End Property
		Public ReadOnly Property PaymentName() As String
			Get
				' Looked up lazily by PaymentId and cached, in the same way as DeliveryName.
				If _PaymentName.Length = 0 Then
					_PaymentName = (New Paymenttypes().PaymentTypes.Find(Function(n) n.PaymentId = _Payment).FullName)
				End If
				Return _PaymentName
			End Get
		End Property
		Public Property PaymentStatus() As tPaymentStatus
			Get
				Return _PaymentStatus
			End Get
			Set(ByVal Value As tPaymentStatus)
				_PaymentStatus = Value
			End Set
		End Property
		Public ReadOnly Property PaymentStatusName() As String
			Get
				' Returns a text in this order's language for the two known statuses, and "" for
				' any other stored value.
				Select Case _PaymentStatus
					Case tPaymentStatus.Payed
						Return (New TextsStandard With {.LanguageId = _LanguageId}).Text(Nothing, CType(129, Functions3DG.TextsStandardEnum.Webshop))
					Case tPaymentStatus.UnPayed
						Return (New TextsStandard With {.LanguageId = _LanguageId}).Text(Nothing, CType(131, Functions3DG.TextsStandardEnum.Webshop))
					Case Else
						Return ""
				End Select
			End Get
		End Property
		Public Property PaymentCost() As Double
			Get
				Return _PaymentCost
			End Get
			Set(ByVal Value As Double)
				_PaymentCost = Value
			End Set
		End Property
		Public ReadOnly Property PaymentCostDisplay() As String
			Get
				' Recomputed on every read through ProductHandler.CurrencyCalculate, like
				' FreightCostDisplay.
				Return (New Handlers.Webshop.ProductHandler).CurrencyCalculate(_PaymentCost, "", -1)
			End Get
		End Property
		Public Property Transact() As Long
			Get
				Return _Transact
			End Get
			Set(ByVal Value As Long)
				_Transact = Value
			End Set
		End Property
		Public Property TransactStatus() As tTransactStatus
			Get
				Return _TransactStatus
			End Get
			Set(ByVal Value As tTransactStatus)
				_TransactStatus = Value
			End Set
		End Property
		Public Property TransactCardtype() As String
			Get
				Return _TransactCardtype
			End Get
			Set(ByVal Value As String)
				_TransactCardtype = Value
			End Set
		End Property
		''' <summary>
		''' Decided by the value of _Payment. A Payment of 5 gives -1. A Payment of 13 reads a
		''' number from TransactCardtype. Any other Payment gives 0.
		''' </summary>
		Protected Friend ReadOnly Property KlarnaPclass As Integer
			Get
				If _Payment = 5 Then
					Return -1
				ElseIf _Payment = 13 Then
					' Expects text such as "Pclass:1234;rest". Removing "Pclass:" gives
					' "1234;rest", and the part before the first ";" is "1234", which is returned
					' as 1234. Text without the prefix, or a non-numeric part, gives 0. Replace
					' removes every "Pclass:" in the text, not only the leading one.
					If _TransactCardtype.Length > 0 AndAlso _TransactCardtype.StartsWith("Pclass:") AndAlso IsNumeric(_TransactCardtype.Replace("Pclass:", "").Split(";"c)(0)) Then
						Return CInt(_TransactCardtype.Replace("Pclass:", "").Split(";"c)(0))
					Else
						Return 0
					End If
				Else									'Other
					Return 0
				End If
			End Get
		End Property
		''' <summary>
		''' Uses the same scheme as KlarnaPclass, keyed on other Payment values. A Payment of 11
		''' gives -1, a Payment of 12 parses "Extcampid:&lt;n&gt;;…", and any other Payment gives 0.
		''' </summary>
		Protected Friend ReadOnly Property HandelsbankenExtcampid As Integer
			Get
				If _Payment = 11 Then
					Return -1
				ElseIf _Payment = 12 Then
					' For example, "Extcampid:7;abc" gives 7. "Extcampid:x;abc" fails IsNumeric
					' and gives 0.
					If _TransactCardtype.Length > 0 AndAlso _TransactCardtype.StartsWith("Extcampid:") AndAlso IsNumeric(_TransactCardtype.Replace("Extcampid:", "").Split(";"c)(0)) Then
						Return CInt(_TransactCardtype.Replace("Extcampid:", "").Split(";"c)(0))
					Else
						Return 0
					End If
				Else									'Other
					Return 0
				End If
			End Get
		End Property
		Protected Friend ReadOnly Property KlarnaPaymentsSessionId As String
			Get
				' Applies only to a Payment of 19 or 20.
				If _Payment = 19 Or _Payment = 20 Then
					' Splits TransactCardtype on ";" and takes the first piece that contains
					' "sessionid:" anywhere, with the marker removed. "Pclass:0;sessionid:abc"
					' gives "abc". A missing, empty or whitespace-only value gives Nothing.
					If _TransactCardtype.Length > 0 AndAlso _TransactCardtype.Contains("sessionid:") AndAlso Not String.IsNullOrWhiteSpace(_TransactCardtype.Split(";"c).FirstOrDefault(Function(str) str.Contains("sessionid:"))?.Replace("sessionid:", "")) Then
						Return _TransactCardtype.Split(";"c).FirstOrDefault(Function(str) str.Contains("sessionid:"))?.Replace("sessionid:", "")
					Else
						Return Nothing
					End If
				Else		 											'Other
					Return Nothing
				End If
			End Get
		End Property
		Public Property InvoiceNo() As Integer
			Get
				Return _InvoiceNo
			End Get
			Set(ByVal Value As Integer)
				_InvoiceNo = Value
			End Set
		End Property
		Public ReadOnly Property InvoiceNoFull As String
			Get
				' Builds prefix & OrderNo & "-" & InvoiceNo. With prefix "F", OrderNo 1001 and
				' InvoiceNo 3 this is "F1001-3". An InvoiceNo of 0 or below gives "". The prefix
				' is read from a new Settings object on every call.
				If _InvoiceNo > 0 Then
					Return (New PaymenttypesCustomer.Settings).InvoiceSettings.Prefix & _OrderNo & "-" & _InvoiceNo
				Else
					Return ""
				End If
			End Get
		End Property
		Public Property Discount() As Double
			Get
				Return _Discount
			End Get
			Set(ByVal Value As Double)
				_Discount = Value
			End Set
		End Property
		Public ReadOnly Property DiscountDisplay() As String
			Get
				' Formats the discount amount in the same way as the other Display properties.
				Return (New Handlers.Webshop.ProductHandler).CurrencyCalculate(_Discount, "", -1)
			End Get
		End Property
		Public Property Campain() As Integer
			Get
				Return _Campain
			End Get
			Set(ByVal Value As Integer)
				_Campain = Value
			End Set
		End Property
		Public Property CampainDiscount() As Double
			Get
				Return _CampainDiscount
			End Get
			Set(ByVal Value As Double)
				_CampainDiscount = Value
			End Set
		End Property
		Public ReadOnly Property CampainName() As String
			Get
				' Looked up only when Campain is above 0, so an order without a campaign returns
				' "" and no lookup is made.
				If _CampainName.Length = 0 AndAlso _Campain > 0 Then
					_CampainName = (New Campain().CampainList.Find(Function(n) n.CampainId = _Campain).Name)
				End If
				Return _CampainName
			End Get
		End Property
		Public Property AdditionalFieldsData() As String
			Get
				Return _AdditionalFieldsData
			End Get
			Set(ByVal Value As String)
				_AdditionalFieldsData = Value
			End Set
		End Property
		Public Property AdminComment() As String
			Get
				Return _AdminComment
			End Get
			Set(ByVal Value As String)
				_AdminComment = Value
			End Set
		End Property
		Public Property PriceTotal() As Double
			Get
				Return _PriceTotal
			End Get
			Set(ByVal Value As Double)
				_PriceTotal = Value
			End Set
		End Property
		Public ReadOnly Property PriceTotalDisplay() As String
			Get
				' Recomputed on every read, so a changed PriceTotal shows at once.
				Return (New Handlers.Webshop.ProductHandler).CurrencyCalculate((_PriceTotal), "", -1)
			End Get
		End Property
		Public Property VatTotal() As Double
			Get
				Return _VatTotal
			End Get
			Set(ByVal Value As Double)
				_VatTotal = Value
			End Set
		End Property
		Public ReadOnly Property VatTotalDisplay() As String
			Get
				Return (New Handlers.Webshop.ProductHandler).CurrencyCalculate((_VatTotal), "", -1)
			End Get
		End Property
		''' <summary>
		''' Typed String while the field is an Integer. The setter converts the text implicitly ("2"
		''' becomes 2, and non-numeric text throws InvalidCastException), and the getter returns the
		''' number as text.
		''' </summary>
		Public Property LanguageId() As String
			Get
				Return _LanguageId
			End Get
			Set(ByVal Value As String)
				_LanguageId = Value
			End Set
		End Property
		Public Property Currency() As String
			Get
				Return _Currency
			End Get
			Set(ByVal Value As String)
				_Currency = Value
			End Set
		End Property
		Public Property Rate() As Double
			Get
				Return _Rate
			End Get
			Set(ByVal Value As Double)
				_Rate = Value
			End Set
		End Property
		Public Property NewsletterAdd() As Boolean
			Get
				Return _NewsletterAdd
			End Get
			Set(ByVal Value As Boolean)
				_NewsletterAdd = Value
			End Set
		End Property
		Public Property BonusPointsUse() As Integer
			Get
				Return _BonusPointsUse
			End Get
			Set(ByVal Value As Integer)
				_BonusPointsUse = Value
			End Set
		End Property
		''' <summary>
		''' Resolved once per instance. Members are searched first and resellers second, and the
		''' first match on LoginGUID wins. With no LoginGUID, or no match in either list, the value
		''' is "".
		''' </summary>
		Public ReadOnly Property CustomerNo() As String
			Get
				If _CustomerNo Is Nothing Then
					_CustomerNo = ""
					If _LoginGUID.Length > 0 Then
						Dim DataMembers As New Member
						Dim DataResellers As New Reseller
						If DataMembers.Members.Exists(Function(n) n.LoginGUID = _LoginGUID) Then				'Check Members
							_CustomerNo = DataMembers.Members.Find(Function(n) n.LoginGUID = _LoginGUID).CustomerNo
						ElseIf DataResellers.Resellers.Exists(Function(n) n.LoginGUID = _LoginGUID) Then		'Check resellers
							_CustomerNo = DataResellers.Resellers.Find(Function(n) n.LoginGUID = _LoginGUID).CustomerNo
						End If
					End If
				End If
				Return _CustomerNo
			End Get
		End Property
		''' <summary>
		''' Returns every placed order, newest first, with ties ordered by id. The list object is
		''' shared through the cache, so changing it or its items changes what every later caller
		''' sees until the entry is removed.
		''' </summary>
		Public ReadOnly Property OrderList() As List(Of Order)
			Get
				Try
					' On a cache hit the stored list is returned directly, and no database work is
					' done.
					Dim CachedList As Object = HttpContext.Current.Cache("DataTypes.Webshop.Order")
					If CachedList Is Nothing Then
						Call tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
						tData.objConn.Open()
						' Every column is assigned straight into a typed property, so a NULL in
						' any of them cannot be converted, and the whole read fails with the
						' wrapped exception.
						Dim strSQL = "SELECT id, OrderNo, OrderGuid, OrderDate, IP, Status, " &
									 "FirstName, LastName, Company, OrgNo, PostAdress1, PostAdress2, StateProvince, PostZip, PostCity, Country, PhoneNo, MobileNo, FaxNo, Mail, Comment, LoginGUID, " &
									 "Delivery, ShipmentId, FreightCost, Payment, PaymentStatus, PaymentCost, Transact, TransactStatus, TransactCardtype, InvoiceNo, " &
									 "Discount, Campain, CampainDiscount, AdditionalFieldsData, AdminComment, " &
									 "PriceTotal, VatTotal, LanguageId, Currency, Rate " &
									 "FROM tbl_Webshop_Order ORDER BY OrderDate DESC, id"
						Dim objDA As New SqlClient.SqlDataAdapter(strSQL, tData.objConn)
						Dim myDataSet As New DataSet
						objDA.Fill(myDataSet, "tblResult")
						objDA.Dispose()
						' The connection is closed as soon as the data is filled. The Finally
						' block closes it again, which a closed SqlConnection accepts.
						tData.objConn.Close()
						Dim ReturnList As New List(Of Order)
						For Each objRow As DataRow In myDataSet.Tables(0).Rows
							Dim tClass As New Order
							With tClass
								.OrderId = objRow.Item("id")
								.OrderNo = objRow.Item("OrderNo")
								.OrderGuid = objRow.Item("OrderGuid")
								.OrderDate = objRow.Item("OrderDate")
								.IP = objRow.Item("IP")
								.Status = objRow.Item("Status")
								.FirstName = objRow.Item("FirstName")
								.LastName = objRow.Item("LastName")
								.Company = objRow.Item("Company")
								.OrgNo = objRow.Item("OrgNo")
								.PostAdress1 = objRow.Item("PostAdress1")
								.PostAdress2 = objRow.Item("PostAdress2")
								.StateProvince = objRow.Item("StateProvince")
								.PostZip = objRow.Item("PostZip")
								.PostCity = objRow.Item("PostCity")
								.Country = objRow.Item("Country")
								.PhoneNo = objRow.Item("PhoneNo")
								.MobileNo = objRow.Item("MobileNo")
								.FaxNo = objRow.Item("FaxNo")
								.Mail = objRow.Item("Mail")
								.Comment = objRow.Item("Comment")
								.LoginGUID = objRow.Item("LoginGUID")
								.Delivery = objRow.Item("Delivery")
								.ShipmentId = objRow.Item("ShipmentId")
								.FreightCost = objRow.Item("FreightCost")
								.Payment = objRow.Item("Payment")
								.PaymentStatus = objRow.Item("PaymentStatus")
								.PaymentCost = objRow.Item("PaymentCost")
								.Transact = objRow.Item("Transact")
								.TransactStatus = objRow.Item("TransactStatus")
								.TransactCardtype = objRow.Item("TransactCardtype")
								.InvoiceNo = objRow.Item("InvoiceNo")
								.Discount = objRow.Item("Discount")
								.Campain = objRow.Item("Campain")
								.CampainDiscount = objRow.Item("CampainDiscount")
								.AdditionalFieldsData = objRow.Item("AdditionalFieldsData")
								.AdminComment = objRow.Item("AdminComment")
								.PriceTotal = objRow.Item("PriceTotal")
								.VatTotal = objRow.Item("VatTotal")
								.LanguageId = objRow.Item("LanguageId")
								.Currency = objRow.Item("Currency")
								.Rate = objRow.Item("Rate")
							End With
							ReturnList.Add(tClass)
						Next
						' Cached with no absolute expiry and a sliding expiry of
						' Functions.Control.CacheExpire, so the list stays cached while it keeps
						' being read.
						Call HttpContext.Current.Cache.Insert("DataTypes.Webshop.Order", ReturnList, Nothing, Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
						CachedList = ReturnList
					End If
					Return CachedList
				Catch ex As Exception
					' Adds the property name to the message and keeps the original error as the
					' inner exception.
					Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Order.OrderList) " & ex.Message, ex)
				Finally
					tData.objConn.Close()
				End Try
			End Get
		End Property
		''' <summary>
		''' Removes the cached order list so the next OrderList read reloads it from the database.
		''' Always returns True.
		''' </summary>
		Protected Friend Function ClearOrderListVariables() As Boolean
			Call HttpContext.Current.Cache.Remove("DataTypes.Webshop.Order")
			Return True
		End Function
		Public ReadOnly Property AdditionalFieldsDataList() As List(Of AdditionalFields.AddtionalFieldsWithValues)
			Get
				Dim ReturnList As New List(Of AdditionalFields.AddtionalFieldsWithValues)
				' Empty field data gives an empty list. Otherwise the text is parsed by the
				' default member of AddtionalFieldsWithValues in this order's language. A new list
				' is built on every call.
				If _AdditionalFieldsData.Length > 0 AndAlso ReturnList.Count = 0 Then
					ReturnList = (New AdditionalFields.AddtionalFieldsWithValues With {.LanguageId = _LanguageId})(_AdditionalFieldsData)
				End If
				Return ReturnList
			End Get
		End Property
		''' <summary>
		''' Builds a fresh OrderDetail on each call, so every read queries the database again. An
		''' OverrideLanguageId of 0 means the order's own language. An order whose _OrderId is still
		''' 0 gets the rows of all orders, because OrderDetail then reads without a WHERE clause.
		''' </summary>
		Public ReadOnly Property OrderDetailList(Optional OverrideLanguageId As Integer = 0) As List(Of OrderDetail)
			Get
				Dim ReturnList As New List(Of OrderDetail)
				If ReturnList Is Nothing OrElse ReturnList.Count = 0 Then
					If OverrideLanguageId = 0 Then OverrideLanguageId = _LanguageId
					ReturnList = (New OrderDetail With {.OrderId = _OrderId, .LanguageId = OverrideLanguageId}).OrderDetailList
				End If
				Return ReturnList
			End Get
		End Property
		''' <summary>
		''' Default member, so order(2) returns the rows with product texts in language 2, and
		''' order(0) uses the order's own language.
		''' </summary>
		Default Public ReadOnly Property Item(LanguageId As Integer) As List(Of OrderDetail)
			Get
				Return OrderDetailList(LanguageId)
			End Get
		End Property
		''' <summary>
		''' Reads every temporary order, newest TempDate first, into the
		''' "DataTypes.Webshop.Order.Temp" cache entry with a 10-minute sliding expiry. OrderId is
		''' set to 0 and OrderDate comes from TempDate. Status, ShipmentId, InvoiceNo and
		''' AdminComment are not read and keep their defaults.
		''' </summary>
		Public ReadOnly Property TempOrderList() As List(Of Order)
			Get
				Try
					Dim CachedList As Object = HttpContext.Current.Cache("DataTypes.Webshop.Order.Temp")
					If CachedList Is Nothing Then
						' The generation is captured before the query. For example, a reader
						' captures 5, and while it reads, TempSave bumps the counter to 6. The
						' reader then finds 6 ≠ 5, so its list goes back only to its own caller
						' and is not cached.
						Dim tGeneration As Integer = TempGeneration
						Call tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
						tData.objConn.Open()
						Dim strSQL = "SELECT OrderGuid, OrderNo, TempDate, IP, " &
									 "FirstName, LastName, Company, OrgNo, PostAdress1, PostAdress2, StateProvince, PostZip, PostCity, Country, PhoneNo, MobileNo, FaxNo, Mail, Comment, LoginGUID, " &
									 "Delivery, FreightCost, Payment, PaymentStatus, PaymentCost, Transact, TransactStatus, TransactCardtype, " &
									 "Discount, Campain, CampainDiscount, AdditionalFieldsData, BonusPointsUse, NewsletterAdd, " &
									 "PriceTotal, VatTotal, LanguageId, Currency, Rate " &
									 "FROM tbl_Webshop_Order_Temp ORDER BY TempDate DESC, OrderGuid"
						Dim objDA As New SqlClient.SqlDataAdapter(strSQL, tData.objConn)
						Dim myDataSet As New DataSet
						objDA.Fill(myDataSet, "tblResult")
						objDA.Dispose()
						tData.objConn.Close()
						Dim ReturnList As New List(Of Order)
						For Each objRow As DataRow In myDataSet.Tables(0).Rows
							Dim tClass As New Order
							With tClass
								.OrderId = 0
								.OrderGuid = objRow.Item("OrderGuid")
								.OrderNo = objRow.Item("OrderNo")
								.OrderDate = objRow.Item("TempDate")
								.IP = objRow.Item("IP")
								.FirstName = objRow.Item("FirstName")
								.LastName = objRow.Item("LastName")
								.Company = objRow.Item("Company")
								.OrgNo = objRow.Item("OrgNo")
								.PostAdress1 = objRow.Item("PostAdress1")
								.PostAdress2 = objRow.Item("PostAdress2")
								.StateProvince = objRow.Item("StateProvince")
								.PostZip = objRow.Item("PostZip")
								.PostCity = objRow.Item("PostCity")
								.Country = objRow.Item("Country")
								.PhoneNo = objRow.Item("PhoneNo")
								.MobileNo = objRow.Item("MobileNo")
								.FaxNo = objRow.Item("FaxNo")
								.Mail = objRow.Item("Mail")
								.Comment = objRow.Item("Comment")
								.LoginGUID = objRow.Item("LoginGUID")
								.Delivery = objRow.Item("Delivery")
								.FreightCost = objRow.Item("FreightCost")
								.Payment = objRow.Item("Payment")
								.PaymentStatus = objRow.Item("PaymentStatus")
								.PaymentCost = objRow.Item("PaymentCost")
								.Transact = objRow.Item("Transact")
								.TransactStatus = objRow.Item("TransactStatus")
								.TransactCardtype = objRow.Item("TransactCardtype")
								.Discount = objRow.Item("Discount")
								.Campain = objRow.Item("Campain")
								.CampainDiscount = objRow.Item("CampainDiscount")
								.AdditionalFieldsData = objRow.Item("AdditionalFieldsData")
								.BonusPointsUse = objRow.Item("BonusPointsUse")
								.NewsletterAdd = objRow.Item("NewsletterAdd")
								.PriceTotal = objRow.Item("PriceTotal")
								.VatTotal = objRow.Item("VatTotal")
								.LanguageId = objRow.Item("LanguageId")
								.Currency = objRow.Item("Currency")
								.Rate = objRow.Item("Rate")
							End With
							ReturnList.Add(tClass)
						Next
						' A list read before a temp order was saved is not cached: it may hold the old copy.
						SyncLock TempLock
							If tGeneration = TempGeneration Then HttpContext.Current.Cache.Insert("DataTypes.Webshop.Order.Temp", ReturnList, Nothing, Caching.Cache.NoAbsoluteExpiration, New TimeSpan(0, 10, 0))
						End SyncLock
						' A list that was read but left uncached is still returned, so the caller
						' always gets data from this read.
						Return ReturnList
					End If
					Return CachedList
				Catch ex As Exception
					Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Order.TempOrderList) " & ex.Message, ex)
				Finally
					tData.objConn.Close()
				End Try
			End Get
		End Property
		''' <summary>
		''' The cart rows of a temporary order are the shopping cart rows whose CartGuid equals this
		''' order's OrderGuid.
		''' </summary>
		Protected Friend ReadOnly Property TempOrderDetailList() As List(Of ShoppingCart)
			Get
				Dim DataShoppingCart As New ShoppingCart
				Return DataShoppingCart.ShoppingCartList.FindAll(Function(n) n.CartGuid = _OrderGuid)
			End Get
		End Property
		Protected Friend Sub TempSave()
			Try
				Dim objCommand As New SqlClient.SqlCommand
				Call tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
				tData.objConn.Open()
				objCommand.Connection = tData.objConn
				objCommand.CommandType = CommandType.StoredProcedure
				objCommand.CommandText = "spWebshop_Order_Temp_Save"
				objCommand.Parameters.Add("@OrderGuid", SqlDbType.NVarChar).Value = _OrderGuid
				With objCommand.Parameters.Add("@OrderNo", SqlDbType.BigInt)
					.Direction = Data.ParameterDirection.InputOutput
					.Value = _OrderNo
				End With
				' The IP is taken from the current request at save time, not from the _IP field,
				' so the method needs a live HttpContext.
				objCommand.Parameters.Add("@IP", SqlDbType.NVarChar).Value = HttpContext.Current.Request.UserHostAddress
				objCommand.Parameters.Add("@FirstName", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_FirstName, False, False)
				objCommand.Parameters.Add("@LastName", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_LastName, False, False)
				objCommand.Parameters.Add("@Company", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_Company, False, False)
				objCommand.Parameters.Add("@OrgNo", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_OrgNo, False, False)
				objCommand.Parameters.Add("@PostAdress1", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_PostAdress1, False, False)
				objCommand.Parameters.Add("@PostAdress2", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_PostAdress2, False, False)
				objCommand.Parameters.Add("@StateProvince", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_StateProvince, False, False)
				objCommand.Parameters.Add("@PostZip", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_PostZip, False, False)
				objCommand.Parameters.Add("@PostCity", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_PostCity, False, False)
				objCommand.Parameters.Add("@Country", SqlDbType.Int).Value = _Country
				objCommand.Parameters.Add("@PhoneNo", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_PhoneNo, False, False)
				objCommand.Parameters.Add("@MobileNo", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_MobileNo, False, False)
				objCommand.Parameters.Add("@FaxNo", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_FaxNo, False, False)
				objCommand.Parameters.Add("@Mail", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_Mail, False, False)
				objCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_Comment, False, False)
				objCommand.Parameters.Add("@LoginGUID", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_LoginGUID, False, False)
				objCommand.Parameters.Add("@Delivery", SqlDbType.Int).Value = _Delivery
				objCommand.Parameters.Add("@FreightCost", SqlDbType.Money).Value = _FreightCost
				objCommand.Parameters.Add("@Payment", SqlDbType.Int).Value = _Payment
				objCommand.Parameters.Add("@PaymentStatus", SqlDbType.Int).Value = _PaymentStatus
				objCommand.Parameters.Add("@PaymentCost", SqlDbType.Money).Value = _PaymentCost
				objCommand.Parameters.Add("@Transact", SqlDbType.BigInt).Value = _Transact
				objCommand.Parameters.Add("@TransactStatus", SqlDbType.Int).Value = _TransactStatus
				objCommand.Parameters.Add("@TransactCardtype", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_TransactCardtype, False, False)
				objCommand.Parameters.Add("@Discount", SqlDbType.Money).Value = _Discount
				objCommand.Parameters.Add("@Campain", SqlDbType.Int).Value = _Campain
				' After encoding, "&#164;" is turned back into the literal "¤", so that character
				' survives in the stored field data.
				objCommand.Parameters.Add("@AdditionalFieldsData", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_AdditionalFieldsData, False, False).Replace("&#164;", "¤")
				objCommand.Parameters.Add("@BonusPointsUse", SqlDbType.Int).Value = _BonusPointsUse
				objCommand.Parameters.Add("@NewsletterAdd", SqlDbType.Bit).Value = _NewsletterAdd
				objCommand.Parameters.Add("@LanguageId", SqlDbType.Int).Value = _LanguageId
				' Currency goes through DataSafePage rather than SafeHTML, unlike the other text
				' fields.
				objCommand.Parameters.Add("@Currency", SqlDbType.NVarChar).Value = Functions3DG.Security.DataSafePage(_Currency)
				objCommand.Parameters.Add("@Rate", SqlDbType.Money).Value = _Rate
				objCommand.Parameters.Add("return_value", SqlDbType.Int).Direction = Data.ParameterDirection.ReturnValue
				objCommand.ExecuteNonQuery()
				tData.objConn.Close()
				' An output parameter holds its value only after ExecuteNonQuery has run, so
				' OrderNo is read here. A first save sent with 0 comes back with the number the
				' procedure assigned.
				_OrderNo = objCommand.Parameters("@OrderNo").Value
				TempDropCache()
			Catch ex As Exception
				Throw New Exception("Unable to save data to database (DataTypes.Webshop.Order.SaveTemp) " & ex.Message, ex)
			Finally
				tData.objConn.Close()
			End Try
		End Sub
		''' <summary>
		''' Shared by all instances in the application. It is bumped under TempLock each time the
		''' temporary cache is dropped, so TempOrderList can tell whether a save happened while it
		''' was reading.
		''' </summary>
		Private Shared TempGeneration As Integer = 0
		''' <summary>
		''' Guards both the generation bump and the compare-then-insert in TempOrderList, so neither
		''' can run in the middle of the other.
		''' </summary>
		Private Shared ReadOnly TempLock As New Object
		''' <summary>
		''' Drops the cached temp-order list; a list being read from the database meanwhile is not cached.
		''' </summary>
		Private Shared Sub TempDropCache()
			SyncLock TempLock
				TempGeneration += 1
				HttpContext.Current.Cache.Remove("DataTypes.Webshop.Order.Temp")
			End SyncLock
		End Sub
		''' <summary>
		''' Drops the cached temporary order list and then has ShoppingCart clear its own cache, so
		''' both sides of a temporary order reload together.
		''' </summary>
		Protected Friend Sub TempClearCache()
			TempDropCache()
			Dim DataShoppingCart As New ShoppingCart
			DataShoppingCart.ClearCache()
		End Sub
		''' <summary>
		''' Runs spWebshop_Order_Temp_Price_Full for this OrderGuid and then copies the campaign
		''' discount, price total and VAT total from the freshly read temporary row into this
		''' instance. The temporary row must already exist (for example after TempSave). If it does
		''' not, Find returns Nothing and the copy throws inside the wrapped error.
		''' </summary>
		Protected Friend Sub TempPriceCalculation(Optional checkVatPerCountry As Boolean = False)
			Try
				Dim objCommand As New SqlClient.SqlCommand
				Call tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
				tData.objConn.Open()
				objCommand.Connection = tData.objConn
				objCommand.CommandType = CommandType.StoredProcedure
				objCommand.CommandText = "spWebshop_Order_Temp_Price_Full"
				objCommand.Parameters.Add("@OrderGuid", SqlDbType.NVarChar).Value = _OrderGuid
				' With checkVatPerCountry set, a VAT value registered for the order's country is
				' sent as @overrideVAT. If the country has no entry, the parameter is left out.
				If checkVatPerCountry Then
					Dim DataVatPerCountry As New VatPerCountry
					If DataVatPerCountry.VatList.Exists(Function(n) n.Country = Country) Then
						objCommand.Parameters.Add("@overrideVAT", SqlDbType.Int).Value = DataVatPerCountry.VatList.Find(Function(n) n.Country = Country).VAT
					End If
					DataVatPerCountry = Nothing
				End If
				objCommand.Parameters.Add("return_value", SqlDbType.Int).Direction = Data.ParameterDirection.ReturnValue
				objCommand.ExecuteNonQuery()
				tData.objConn.Close()
				' The caches are cleared before the reload, so TempOrderList reads the totals the
				' procedure has just written instead of an older cached copy.
				Call TempClearCache()
				Dim tClass As Order = TempOrderList.Find(Function(n) n.OrderGuid = _OrderGuid)
				_CampainDiscount = tClass.CampainDiscount
				_PriceTotal = tClass.PriceTotal
				_VatTotal = tClass.VatTotal
			Catch ex As Exception
				Throw New Exception("Unable to calculate price in database (DataTypes.Webshop.Order.TempPriceCalculation) " & ex.Message, ex)
			Finally
				tData.objConn.Close()
			End Try
		End Sub
		''' <summary>
		''' Turns the temporary order into a placed order. The steps run in this order: bonus
		''' points, newsletter signup, cache removal, the create procedure, the cache key saves, and
		''' wishlist cleanup. The result is the new order as read from OrderList. errorLocation
		''' appears in brackets in the wrapped message. For example, "[165]" means the failure
		''' happened while a cart row was being handled.
		''' </summary>
		Protected Friend Function CreateOrder() As Order
			Dim errorLocation As Integer = 0
			Try
				errorLocation = 10
				Dim DataSettings As New Settings(True)
				errorLocation = 15
				'Bonus points
				If DataSettings.IsFunctionAllowed(1) AndAlso _LoginGUID.Length > 0 Then
					If (New Handlers.LoginHandler With {.UserGuidOverride = _LoginGUID})(PasswordProtection.tFromFunction.WebshopMember, 0) Then
						errorLocation = 20
						Dim tText As New TextsStandard With {.LanguageId = _LanguageId}
						Dim DataMembers As New BonusMembers
						Dim DataBonus As New BonusPoints
						errorLocation = 30
						' Uses the member's existing bonus record. If there is none, a new record
						' for this LoginGUID with 0 points is built and created when Save runs.
						If DataMembers.Bonus.Exists(Function(n) n.LoginGUID = _LoginGUID) Then
							errorLocation = 40
							DataMembers = DataMembers.Bonus.Find(Function(n) n.LoginGUID = _LoginGUID)
						Else
							errorLocation = 50
							DataMembers.LoginGUID = _LoginGUID
							DataMembers.Points = 0
						End If
						'..Use bonus
						errorLocation = 100
						' BonusPointsUse holds a reward Id. That reward's points are subtracted,
						' and a text line with the point count plus two blank lines is put in
						' front of the comment. TempSave then stores the new comment in the
						' temporary row, the only key the create procedure gets.
						If BonusPointsUse > 0 Then
							errorLocation = 110
							Dim tBonusPointsRewards As New BonusRewards
							tBonusPointsRewards = tBonusPointsRewards.Bonus.Find(Function(n) n.Id = BonusPointsUse)
							errorLocation = 120
							DataMembers.Points -= tBonusPointsRewards.Points
							_Comment = tText.Text(Nothing, CType(215, Functions3DG.TextsStandardEnum.Webshop)) & " " & tBonusPointsRewards.Points & vbNewLine & vbNewLine & Comment
							Call TempSave()
						End If
						errorLocation = 150
						' The amount that earns points leaves out payment and freight costs.
						' Assigning to an Integer rounds it. For example, 800 + 200 − 29 − 49
						' gives 922.
						Dim PriceCurr As Integer = PriceTotal + VatTotal - PaymentCost - FreightCost		'Payment, Freight and VAT
						errorLocation = 160
						For Each dbRow In TempOrderDetailList
							errorLocation = 165
							' A product with its own bonus points adds BonusPoints × Amount and is
							' taken out of the amount that earns points, so it does not earn
							' twice. For example, 10 points × 2 gives +20, and a row of 160 + 40
							' lowers 922 to 722.
							If dbRow.Product.BonusPoints > 0 Then
								errorLocation = 166
								DataMembers.Points += (dbRow.Product.BonusPoints * dbRow.Amount)
								PriceCurr = PriceCurr - (dbRow.RowPrice + dbRow.RowVat)
							End If
							errorLocation = 167
						Next
						errorLocation = 168
						' Finds the bonus band whose PriceFrom and PriceTo enclose the remaining
						' amount, and adds amount × PointsPerSEK. With 722 in a band of 0.1, that
						' adds 72.2. If no band encloses the amount, no points come from it.
						If DataBonus.Bonus.Exists(Function(n) n.PriceFrom <= PriceCurr And n.PriceTo >= PriceCurr) Then
							errorLocation = 170
							DataBonus = DataBonus.Bonus.Find(Function(n) n.PriceFrom <= PriceCurr And n.PriceTo >= PriceCurr)
							errorLocation = 180
							DataMembers.Points += (PriceCurr * DataBonus.PointsPerSEK)
						End If
						errorLocation = 200
						' The member's points are saved before the order exists, so a later
						' failure in this method does not undo them.
						Call DataMembers.Save()
					End If
				End If
				errorLocation = 250
				' Adds the buyer's name and mail to the newsletter only when the setting allows it
				' and the order asked for it.
				If DataSettings.NewsletteraddAtCheckout AndAlso NewsletterAdd Then
					errorLocation = 260
					Call (New Newsletter.Address With {.Name = FirstName & " " & LastName, .Mail = Mail}).Save()
				End If
				errorLocation = 300
				' The order and order-row lists are dropped before the insert, so the OrderList
				' reads further down load from the database and include the new order.
				If HttpContext.Current.Cache("DataTypes.Webshop.Order") IsNot Nothing Then
					Call HttpContext.Current.Cache.Remove("DataTypes.Webshop.Order")
				End If
				If HttpContext.Current.Cache("DataTypes.Webshop.OrderDetail") IsNot Nothing Then
					Call HttpContext.Current.Cache.Remove("DataTypes.Webshop.OrderDetail")
				End If
				errorLocation = 320
				Dim objCommand As New SqlClient.SqlCommand
				Call tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
				tData.objConn.Open()
				objCommand.Connection = tData.objConn
				objCommand.CommandType = CommandType.StoredProcedure
				objCommand.CommandText = "spWebshop_Order_Create"
				objCommand.Parameters.Add("@OrderGuid", SqlDbType.NVarChar).Value = _OrderGuid
				' Sent as 0, and read back after execution as the id of the created order.
				With objCommand.Parameters.Add("@OrderId", SqlDbType.Int)
					.Direction = Data.ParameterDirection.InputOutput
					.Value = 0
				End With
				' When settings function 26 is allowed, the country VAT override is passed in the
				' same way as in TempPriceCalculation.
				If DataSettings.IsFunctionAllowed(26) Then
					Dim DataVatPerCountry As New VatPerCountry
					If DataVatPerCountry.VatList.Exists(Function(n) n.Country = Country) Then
						objCommand.Parameters.Add("@overrideVAT", SqlDbType.Int).Value = DataVatPerCountry.VatList.Find(Function(n) n.Country = Country).VAT
					End If
					DataVatPerCountry = Nothing
				End If
				objCommand.Parameters.Add("return_value", SqlDbType.Int).Direction = Data.ParameterDirection.ReturnValue
				objCommand.ExecuteNonQuery()
				tData.objConn.Close()
				_OrderId = objCommand.Parameters("@OrderId").Value
				errorLocation = 400
				' Saves the five keys the new order touches through Functions.Cache, one call per
				' key.
				Call (New Functions.Cache With {.CacheKey = "DataTypes.Webshop.Order"}).Save()
				Call (New Functions.Cache With {.CacheKey = "DataTypes.Webshop.OrderDetail"}).Save()
				Call (New Functions.Cache With {.CacheKey = "DataTypes.Webshop.Order.Temp"}).Save()
				Call (New Functions.Cache With {.CacheKey = "DataTypes.Webshop.ShoppingCart"}).Save()
				Call (New Functions.Cache With {.CacheKey = "DataTypes.Webshop.Product"}).Save()
				errorLocation = 500
				' When settings function 3 is allowed and the login check passes, wishlist entries
				' for products that are now in the order are deleted.
				If DataSettings.IsFunctionAllowed(3) AndAlso LoginGUID.Length > 0 Then
					If (New Handlers.LoginHandler With {.UserGuidOverride = LoginGUID})(PasswordProtection.tFromFunction.WebshopMember, 0) Then
						errorLocation = 510
						For Each dbRow In (New MemberWishlist).Wishlist.FindAll(Function(n) n.LoginGUID = LoginGUID)
							errorLocation = 520
							' Each wishlist entry finds the new order in OrderList again and reads
							' its rows in the order's language through OrderDetailList(0), which
							' queries the database on every call.
							If OrderList.Find(Function(n) n.OrderId = _OrderId).OrderDetailList(0).Exists(Function(n) n.ProductId = dbRow.ProductId) Then
								Call dbRow.Delete()
							End If
						Next
					End If
				End If
				errorLocation = 600
				' If the new id is not in the list, Find returns Nothing, and the caller receives
				' Nothing.
				Return OrderList.Find(Function(n) n.OrderId = _OrderId)
			Catch ex As Exception
				Throw New Exception("Unable to create order in database (DataTypes.Webshop.Order.CreateOrder) [" & errorLocation & "]" & ex.Message, ex)
			Finally
				tData.objConn.Close()
			End Try
		End Function
		''' <summary>
		''' Updates only the payment fields (PaymentStatus, Transact, TransactStatus and
		''' TransactCardtype) of the placed order with this OrderId. The cached OrderList is left in
		''' place and keeps the old values until it expires or ClearOrderListVariables runs.
		''' </summary>
		Protected Friend Sub SaveOrderPaymentstatus()
			Try
				Dim objCommand As New SqlClient.SqlCommand
				Call tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
				tData.objConn.Open()
				objCommand.Connection = tData.objConn
				objCommand.CommandType = CommandType.StoredProcedure
				objCommand.CommandText = "spWebshop_Order_Payment_Save"
				objCommand.Parameters.Add("@OrderId", SqlDbType.Int).Value = _OrderId
				objCommand.Parameters.Add("@PaymentStatus", SqlDbType.Int).Value = _PaymentStatus
				objCommand.Parameters.Add("@Transact", SqlDbType.BigInt).Value = _Transact
				objCommand.Parameters.Add("@TransactStatus", SqlDbType.Int).Value = _TransactStatus
				objCommand.Parameters.Add("@TransactCardtype", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_TransactCardtype, False, False)
				objCommand.Parameters.Add("return_value", SqlDbType.Int).Direction = Data.ParameterDirection.ReturnValue
				objCommand.ExecuteNonQuery()
				tData.objConn.Close()
			Catch ex As Exception
				Throw New Exception("Unable to save data to database (DataTypes.Webshop.Order.SaveOrderPaymentstatus) " & ex.Message, ex)
			Finally
				tData.objConn.Close()
			End Try
		End Sub
		''' <summary>
		''' Returns the first invoice address stored for this OrderGuid, from the temporary table by
		''' default or from the final table when TemporaryAddress is False. It returns Nothing when
		''' the OrderGuid is empty or no row exists. Each call builds a new InvoiceAddress, so each
		''' call reads the database.
		''' </summary>
		Public ReadOnly Property OrderInvoiceAddress(Optional ByVal TemporaryAddress As Boolean = True) As InvoiceAddress
			Get
				If _OrderGuid.Length > 0 Then
					Dim DataInvoiceAddress As New InvoiceAddress With {.OrderGuid = _OrderGuid}
					If TemporaryAddress AndAlso DataInvoiceAddress.TempAddressList.Count > 0 Then
						Return DataInvoiceAddress.TempAddressList(0)
					End If
					If Not TemporaryAddress AndAlso DataInvoiceAddress.AddressList.Count > 0 Then
						Return DataInvoiceAddress.AddressList(0)
					End If
					DataInvoiceAddress = Nothing
				End If
				Return Nothing
			End Get
		End Property
		''' <summary>
		''' A fixed list of order statuses. Each entry has a built-in name and the TextId that
		''' Order.StatusName uses for the localized text.
		''' </summary>
		<Serializable()> Public Class OrderStatus
			Public Enum tStatus
				Unmanaged = 1
				Cancelled = 2
				Processing = 3
				Done = 4
				DoneAndSent = 5
				ReturnOrder = 6
				ReturnReceived = 7
				Preorder = 8
			End Enum
			Private _StatusId As Integer = 0
			Private _Name As String = ""
			Private _TextId As Integer = 0
			Private _StatusList As New List(Of OrderStatus)
			Public Property StatusId() As Integer
				Get
					Return _StatusId
				End Get
				Set(ByVal Value As Integer)
					_StatusId = Value
				End Set
			End Property
			Public Property Name() As String
				Get
					Return _Name
				End Get
				Set(ByVal Value As String)
					_Name = Value
				End Set
			End Property
			Public Property TextId() As Integer
				Get
					Return _TextId
				End Get
				Set(ByVal Value As Integer)
					_TextId = Value
				End Set
			End Property
			Public ReadOnly Property StatusList() As List(Of OrderStatus)
				Get
					Dim errorLocation As Integer = 0
					Try
						errorLocation = 10
						' Filled once per instance. Each "New OrderStatus()" builds the list
						' again, so callers pay for the fill each time they create one.
						If Me._StatusList Is Nothing OrElse Me._StatusList.Count = 0 Then
							errorLocation = 20
							' Six of the eight tStatus values are listed. ReturnOrder and
							' ReturnReceived have no entry, so a lookup for them finds nothing.
							Me._StatusList.Add(New OrderStatus With {.StatusId = OrderStatus.tStatus.Unmanaged, .Name = "Obehandlad", .TextId = 122})
							Me._StatusList.Add(New OrderStatus With {.StatusId = OrderStatus.tStatus.Cancelled, .Name = "Makulerad", .TextId = 123})
							Me._StatusList.Add(New OrderStatus With {.StatusId = OrderStatus.tStatus.Processing, .Name = "Bearbetas", .TextId = 124})
							Me._StatusList.Add(New OrderStatus With {.StatusId = OrderStatus.tStatus.Done, .Name = "Klar", .TextId = 125})
							Me._StatusList.Add(New OrderStatus With {.StatusId = OrderStatus.tStatus.DoneAndSent, .Name = "Klar - Skickad", .TextId = 126})
							Me._StatusList.Add(New OrderStatus With {.StatusId = OrderStatus.tStatus.Preorder, .Name = "Förbeställning", .TextId = 321})
							errorLocation = 50
						End If
						errorLocation = 60
						Return Me._StatusList
					Catch ex As Exception
						Throw New Exception("Unable to create list (DataTypes.Webshop.Order.OrderStatus.SatusList) [" & errorLocation & "] " & ex.Message, ex)
					End Try
				End Get
			End Property
		End Class
		''' <summary>
		''' One row of a placed order. Its product texts and VAT come from the current product data
		''' through ProductHandler, not from the stored row.
		''' </summary>
		<Serializable()> Public Class OrderDetail
			Dim tData As New Provider.DataProvider
			Private _LanguageId As Integer = 1
			Private _DetailId As Integer = 0
			Private _OrderId As Integer = 0
			Private _ProductId As Integer = 0
			Private _ArtNo As String = ""
			Private _ProductName As String = ""
			Private _PriceOut As Double = 0.0
			Private _Amount As Integer = 1
			Private _Status As Integer = DetailStatus.tStatus.Unmanaged
			Private _StatusName As String = ""
			Private _Attribute As String = ""
			''' <summary>
			''' The default of 25 is overwritten by the product's VAT for each row loaded through
			''' OrderDetailList.
			''' </summary>
			Private _VAT As Integer = 25
			Private _RowPrice As Double = 0.0
			Private _RowVat As Double = 0.0
			Private _MailExtra As String = ""
			''' <summary>
			''' Starts empty. OrderDetailList fills it on the first read that finds rows, and later
			''' reads return it unchanged.
			''' </summary>
			Private _OrderDetailList As New List(Of OrderDetail)
			Sub New()
				Call (New Functions.Control).CheckCache()
			End Sub
			Public Property LanguageId() As Integer
				Get
					Return _LanguageId
				End Get
				Set(ByVal Value As Integer)
					_LanguageId = Value
				End Set
			End Property
			Public Property DetailId() As Integer
				Get
					Return _DetailId
				End Get
				Set(ByVal Value As Integer)
					_DetailId = Value
				End Set
			End Property
			Public Property OrderId() As Integer
				Get
					Return _OrderId
				End Get
				Set(ByVal Value As Integer)
					_OrderId = Value
				End Set
			End Property
			Public Property ProductId() As Integer
				Get
					Return _ProductId
				End Get
				Set(ByVal Value As Integer)
					_ProductId = Value
				End Set
			End Property
			Public ReadOnly Property ArtNo() As String
				Get
					Return _ArtNo
				End Get
			End Property
			Public ReadOnly Property ProductName() As String
				Get
					Return _ProductName
				End Get
			End Property
			Public Property PriceOut() As Double
				Get
					Return _PriceOut
				End Get
				Set(ByVal Value As Double)
					_PriceOut = Value
				End Set
			End Property
			Public Property Amount() As Integer
				Get
					Return _Amount
				End Get
				Set(ByVal Value As Integer)
					_Amount = Value
				End Set
			End Property
			Public Property Status() As DetailStatus.tStatus
				Get
					Return _Status
				End Get
				Set(ByVal Value As DetailStatus.tStatus)
					_Status = Value
				End Set
			End Property
			Public ReadOnly Property StatusName() As String
				Get
					' Cached after the first read. A Status of 0 is changed to 1 (Unmanaged)
					' before the lookup, and because the field itself is changed, Status also
					' reads 1 afterwards.
					If _StatusName.Length = 0 Then
						If _Status = 0 Then
							_Status = 1
						End If
						_StatusName = (New DetailStatus().StatusList.Find(Function(n) n.StatusId = _Status).Name)
					End If
					Return _StatusName
				End Get
			End Property
			Public Property Attribute() As String
				Get
					Return _Attribute
				End Get
				Set(ByVal Value As String)
					_Attribute = Value
				End Set
			End Property
			Public Property VAT() As Integer
				Get
					Return _VAT
				End Get
				Set(ByVal Value As Integer)
					_VAT = Value
				End Set
			End Property
			Public Property RowPrice() As Double
				Get
					Return _RowPrice
				End Get
				Set(ByVal Value As Double)
					_RowPrice = Value
				End Set
			End Property
			Public Property RowVat() As Double
				Get
					Return _RowVat
				End Get
				Set(ByVal Value As Double)
					_RowVat = Value
				End Set
			End Property
			Protected Friend ReadOnly Property MailExtra() As String
				Get
					Return _MailExtra
				End Get
			End Property
			''' <summary>
			''' Reads the rows of this OrderId, or of every order when OrderId is 0, in two passes.
			''' The first pass collects all ProductIds for one product query. The second builds the
			''' rows and fills ArtNo, ProductName, VAT and MailExtra from the matching product. When
			''' the query finds no rows, the list stays empty, so the next read queries again.
			''' </summary>
			Public ReadOnly Property OrderDetailList() As List(Of OrderDetail)
				Get
					Dim errorLocation As Integer = 0
					Try
						errorLocation = 10
						If Me._OrderDetailList Is Nothing OrElse Me._OrderDetailList.Count = 0 Then
							errorLocation = 20
							Call tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
							tData.objConn.Open()
							errorLocation = 30
							Dim strSQL = "SELECT id, OrderId, ProductId, PriceOut, Amount, Status, Attribute, RowPrice, RowVat " &
										 "FROM tbl_Webshop_Order_Detail " & If(_OrderId > 0, "WHERE (OrderId = " & _OrderId & ")", "")
							Dim objDA As New SqlClient.SqlDataAdapter(strSQL, tData.objConn)
							Dim myDataSet As New DataSet
							objDA.Fill(myDataSet, "tblResult")
							objDA.Dispose()
							tData.objConn.Close()
							errorLocation = 100
							Dim ProductList As New List(Of Product)
							Dim IdList As New List(Of Integer)
							For Each objRow As DataRow In myDataSet.Tables(0).Rows
								IdList.Add(objRow.Item("ProductId"))
							Next
							' With no rows there are no ids, so the product query is skipped and
							' an empty product list is used.
							If IdList.Count > 0 Then
								ProductList = Product.setListFromDatatable((New Product).ProductsDataTable(Product.tListType.ProductsWithText, True, 0, Nothing, 0, IdList, _LanguageId, "", 0))
							Else
								ProductList = New List(Of Product)
							End If
							errorLocation = 200
							For Each objRow As DataRow In myDataSet.Tables(0).Rows
								With Me._OrderDetailList
									.Add(New OrderDetail)
									' Sets the fields of the row just added. The private fields
									' can be set here because the row is the same class.
									With .Item(.Count - 1)
										.DetailId = objRow.Item("id")
										.OrderId = objRow.Item("OrderId")
										.ProductId = objRow.Item("ProductId")
										.PriceOut = objRow.Item("PriceOut")
										.Amount = objRow.Item("Amount")
										.Status = objRow.Item("Status")
										.Attribute = objRow.Item("Attribute")
										.RowPrice = objRow.Item("RowPrice")
										.RowVat = objRow.Item("RowVat")
										' The handler is built from the product in the batch with
										' this row's ProductId, in the detail list's language.
										Dim tclass As Handlers.Webshop.ProductHandler = New Handlers.Webshop.ProductHandler(ProductList.Find(Function(n) n.ProductId = .ProductId)) With {.LanguageId = _LanguageId}
										._ArtNo = tclass.ArtNo
										._ProductName = tclass.Name
										.VAT = tclass.VATproduct
										._MailExtra = tclass.MailExtra
										tclass = Nothing
									End With
								End With
							Next
						End If
						Return Me._OrderDetailList
					Catch ex As Exception
						Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Order.OrderDetail.OrderDetailList) [" & errorLocation & "] " & ex.Message, ex)
					Finally
						tData.objConn.Close()
					End Try
				End Get
			End Property
			''' <summary>
			''' Three fixed row statuses with built-in names only. Unlike OrderStatus, there is no
			''' text id for translation.
			''' </summary>
			<Serializable()> Public Class DetailStatus
				Public Enum tStatus
					Unmanaged = 1
					Delivered = 2
					Backordered = 3
				End Enum
				Private _StatusId As Integer = 0
				Private _Name As String = ""
				Private _StatusList As New List(Of DetailStatus)
				Public Property StatusId() As Integer
					Get
						Return _StatusId
					End Get
					Set(ByVal Value As Integer)
						_StatusId = Value
					End Set
				End Property
				Public Property Name() As String
					Get
						Return _Name
					End Get
					Set(ByVal Value As String)
						_Name = Value
					End Set
				End Property
				Public ReadOnly Property StatusList() As List(Of DetailStatus)
					Get
						Dim errorLocation As Integer = 0
						Try
							errorLocation = 10
							If Me._StatusList Is Nothing OrElse Me._StatusList.Count = 0 Then
								errorLocation = 20
								Me._StatusList.Add(New DetailStatus With {.StatusId = 1, .Name = "Obehandlad"})
								Me._StatusList.Add(New DetailStatus With {.StatusId = 2, .Name = "Levererad"})
								Me._StatusList.Add(New DetailStatus With {.StatusId = 3, .Name = "Restnoterad"})
								errorLocation = 50
							End If
							errorLocation = 60
							Return Me._StatusList
						Catch ex As Exception
							Throw New Exception("Unable to create list (DataTypes.Webshop.Order.OrderDetail.OrderStatus.SatusList) [" & errorLocation & "] " & ex.Message, ex)
						End Try
					End Get
				End Property
			End Class
		End Class
		''' <summary>
		''' The rows of one order whose supplier takes order confirmations, with the supplier's name
		''' and mail. Unlike OrderDetail, a Nothing field marks "not loaded", so an empty result is
		''' also kept and not queried again.
		''' </summary>
		<Serializable()> Public Class SupplierOrderConfirmationDetail
			Dim tData As New Provider.DataProvider
			Private _LanguageId As Integer = 1
			Private _DetailId As Integer = 0
			Private _OrderId As Integer = 0
			Private _ProductId As Integer = 0
			Private _ArtNo As String = ""
			Private _ArtNoSupplier As String = ""
			Private _ProductName As String = ""
			Private _Amount As Integer = 1
			Private _Attribute As String = ""
			Private _SupplierName As String = ""
			Private _SupplierMail As String = ""
			Private _OrderDetailList As List(Of SupplierOrderConfirmationDetail) = Nothing
			Public Property LanguageId() As Integer
				Get
					Return _LanguageId
				End Get
				Set(ByVal Value As Integer)
					_LanguageId = Value
				End Set
			End Property
			Public Property DetailId() As Integer
				Get
					Return _DetailId
				End Get
				Set(ByVal Value As Integer)
					_DetailId = Value
				End Set
			End Property
			Public Property OrderId() As Integer
				Get
					Return _OrderId
				End Get
				Set(ByVal Value As Integer)
					_OrderId = Value
				End Set
			End Property
			Public Property ProductId() As Integer
				Get
					Return _ProductId
				End Get
				Set(ByVal Value As Integer)
					_ProductId = Value
				End Set
			End Property
			Public ReadOnly Property ArtNo() As String
				Get
					Return _ArtNo
				End Get
			End Property
			Public ReadOnly Property ArtNoSupplier() As String
				Get
					Return _ArtNoSupplier
				End Get
			End Property
			Public ReadOnly Property ProductName() As String
				Get
					Return _ProductName
				End Get
			End Property
			Public Property Amount() As Integer
				Get
					Return _Amount
				End Get
				Set(ByVal Value As Integer)
					_Amount = Value
				End Set
			End Property
			Public Property Attribute() As String
				Get
					Return _Attribute
				End Get
				Set(ByVal Value As String)
					_Attribute = Value
				End Set
			End Property
			Public Property SupplierName() As String
				Get
					Return _SupplierName
				End Get
				Set(ByVal Value As String)
					_SupplierName = Value
				End Set
			End Property
			Public Property SupplierMail() As String
				Get
					Return _SupplierMail
				End Get
				Set(ByVal Value As String)
					_SupplierMail = Value
				End Set
			End Property
			Public ReadOnly Property OrderDetailList() As List(Of SupplierOrderConfirmationDetail)
				Get
					Dim errorLocation As Integer = 0
					Try
						errorLocation = 10
						If _OrderDetailList Is Nothing Then
							errorLocation = 20
							Call tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
							tData.objConn.Open()
							errorLocation = 30
							' The supplier comes from the product's own supplier when that
							' supplier has a name, and otherwise from the parent product's
							' supplier. The same choice decides which OrderConfirmation and Active
							' flags must both be 1.
							Dim strSQL = "SELECT tbl_Webshop_Order_Detail.id, tbl_Webshop_Order_Detail.OrderId, tbl_Webshop_Order_Detail.ProductId, tbl_Webshop_Order_Detail.Amount, tbl_Webshop_Order_Detail.Attribute, " &
										 "CASE WHEN tbl_Webshop_Products_Supplier_1.Name IS NOT NULL THEN tbl_Webshop_Products_Supplier_1.Name ELSE tbl_Webshop_Products_Supplier.Name END AS Name, " &
										 "CASE WHEN tbl_Webshop_Products_Supplier_1.Name IS NOT NULL THEN tbl_Webshop_Products_Supplier_1.Mail ELSE tbl_Webshop_Products_Supplier.Mail END AS Mail " &
										 "FROM tbl_Webshop_Products_Supplier RIGHT OUTER JOIN " &
										 "tbl_Webshop_Products AS tbl_Webshop_Products_1 ON tbl_Webshop_Products_Supplier.id = tbl_Webshop_Products_1.Supplier RIGHT OUTER JOIN " &
										 "tbl_Webshop_Order_Detail INNER JOIN " &
										 "tbl_Webshop_Products ON tbl_Webshop_Order_Detail.ProductId = tbl_Webshop_Products.id LEFT OUTER JOIN " &
										 "tbl_Webshop_Products_Supplier AS tbl_Webshop_Products_Supplier_1 ON " &
										 "tbl_Webshop_Products.Supplier = tbl_Webshop_Products_Supplier_1.id ON tbl_Webshop_Products_1.id = tbl_Webshop_Products.ParentProduct " &
										 "WHERE (tbl_Webshop_Order_Detail.OrderId = " & _OrderId & ") AND (CASE WHEN tbl_Webshop_Products_Supplier_1.Name IS NOT NULL THEN tbl_Webshop_Products_Supplier_1.OrderConfirmation ELSE tbl_Webshop_Products_Supplier.OrderConfirmation END = 1) " &
										 "AND (CASE WHEN tbl_Webshop_Products_Supplier_1.Name IS NOT NULL THEN tbl_Webshop_Products_Supplier_1.Active ELSE tbl_Webshop_Products_Supplier.Active END = 1)"
							Dim objDA As New SqlClient.SqlDataAdapter(strSQL, tData.objConn)
							Dim myDataSet As New DataSet
							objDA.Fill(myDataSet, "tblResult")
							objDA.Dispose()
							tData.objConn.Close()
							_OrderDetailList = New List(Of SupplierOrderConfirmationDetail)
							For Each objRow As DataRow In myDataSet.Tables(0).Rows
								' Each row builds its own ProductHandler by ProductId to fill the
								' article number, the supplier article number and the product name
								' in the chosen language.
								Dim tClass As New Handlers.Webshop.ProductHandler With {.ProductId = objRow.Item("ProductId"), .LanguageId = _LanguageId}
								_OrderDetailList.Add(New SupplierOrderConfirmationDetail With {.DetailId = objRow.Item("id"), .OrderId = objRow.Item("OrderId"), .ProductId = objRow.Item("ProductId"), ._ArtNo = tClass.ArtNoAlways, ._ArtNoSupplier = tClass.ArtNoSupplier(True), ._ProductName = tClass.Name, .Amount = objRow.Item("Amount"), .Attribute = objRow.Item("Attribute"), .SupplierName = objRow.Item("Name"), .SupplierMail = objRow.Item("Mail")})
								tClass = Nothing
							Next
						End If
						Return _OrderDetailList
					Catch ex As Exception
						Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Order.SupplierOrderConfirmationDetail.OrderDetailList) [" & errorLocation & "] " & ex.Message, ex)
					Finally
						tData.objConn.Close()
					End Try
				End Get
			End Property
		End Class
		''' <summary>
		''' An invoice address tied to an order by OrderGuid. It is stored either in a temporary
		''' table during checkout or in the final table.
		''' </summary>
		<Serializable()> Public Class InvoiceAddress
			Dim tData As New Provider.DataProvider
			Private _OrderGuid As String = ""
			Private _FirstName As String = ""
			Private _LastName As String = ""
			Private _Company As String = ""
			Private _OrgNo As String = ""
			Private _PostAdress1 As String = ""
			Private _PostAdress2 As String = ""
			Private _StateProvince As String = ""
			Private _PostZip As String = ""
			Private _PostCity As String = ""
			Private _Country As Integer = 0
			Private _CountryName As String = ""
			Private _PhoneNo As String = ""
			Private _MobileNo As String = ""
			Private _FaxNo As String = ""
			Private _Mail As String = ""
			''' <summary>
			''' For both lists, Nothing means "not read yet". An empty list means the read is done
			''' and found no rows.
			''' </summary>
			Private _TempAddressList As List(Of InvoiceAddress) = Nothing
			Private _AddressList As List(Of InvoiceAddress) = Nothing
			Sub New()
				Call (New Functions.Control).CheckCache()
			End Sub
			Public Property OrderGuid() As String
				Get
					Return _OrderGuid
				End Get
				Set(ByVal Value As String)
					_OrderGuid = Value
				End Set
			End Property
			Public Property FirstName() As String
				Get
					Return _FirstName
				End Get
				Set(ByVal Value As String)
					_FirstName = Value
				End Set
			End Property
			Public Property LastName() As String
				Get
					Return _LastName
				End Get
				Set(ByVal Value As String)
					_LastName = Value
				End Set
			End Property
			Public Property Company() As String
				Get
					Return _Company
				End Get
				Set(ByVal Value As String)
					_Company = Value
				End Set
			End Property
			Public Property OrgNo() As String
				Get
					Return _OrgNo
				End Get
				Set(ByVal Value As String)
					_OrgNo = Value
				End Set
			End Property
			Public Property PostAdress1() As String
				Get
					Return _PostAdress1
				End Get
				Set(ByVal Value As String)
					_PostAdress1 = Value
				End Set
			End Property
			Public Property PostAdress2() As String
				Get
					Return _PostAdress2
				End Get
				Set(ByVal Value As String)
					_PostAdress2 = Value
				End Set
			End Property
			Public Property StateProvince() As String
				Get
					Return _StateProvince
				End Get
				Set(ByVal Value As String)
					_StateProvince = Value
				End Set
			End Property
			Public Property PostZip() As String
				Get
					Return _PostZip
				End Get
				Set(ByVal Value As String)
					_PostZip = Value
				End Set
			End Property
			Public Property PostCity() As String
				Get
					Return _PostCity
				End Get
				Set(ByVal Value As String)
					_PostCity = Value
				End Set
			End Property
			Public Property Country() As Integer
				Get
					Return _Country
				End Get
				Set(ByVal Value As Integer)
					_Country = Value
				End Set
			End Property
			Public ReadOnly Property CountryName() As String
				Get
					If _CountryName.Length = 0 Then
						_CountryName = (New Country().Countries.Find(Function(n) n.CountryId = _Country).Name)
					End If
					Return _CountryName
				End Get
			End Property
			Public Property PhoneNo() As String
				Get
					Return _PhoneNo
				End Get
				Set(ByVal Value As String)
					_PhoneNo = Value
				End Set
			End Property
			Public Property MobileNo() As String
				Get
					Return _MobileNo
				End Get
				Set(ByVal Value As String)
					_MobileNo = Value
				End Set
			End Property
			Public Property FaxNo() As String
				Get
					Return _FaxNo
				End Get
				Set(ByVal Value As String)
					_FaxNo = Value
				End Set
			End Property
			Public Property Mail() As String
				Get
					Return _Mail
				End Get
				Set(ByVal Value As String)
					_Mail = Value
				End Set
			End Property
			Public ReadOnly Property TempAddressList() As List(Of InvoiceAddress)
				Get
					Dim errorLocation As Integer = 0
					Try
						errorLocation = 10
						If Me._TempAddressList Is Nothing Then
							errorLocation = 20
							' The list is assigned before the query runs. If the query fails,
							' later reads return this empty or partly filled list and do not query
							' again.
							Me._TempAddressList = New List(Of InvoiceAddress)
							errorLocation = 30
							Call tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
							tData.objConn.Open()
							Dim strSQL = "SELECT OrderGuid, FirstName, LastName, Company, OrgNo, PostAdress1, PostAdress2, StateProvince, PostZip, PostCity, Country, PhoneNo, MobileNo, FaxNo, Mail FROM tbl_Webshop_Order_InvoiceAddress_Temp " &
										 If(_OrderGuid.Length > 0, "WHERE (OrderGuid = @OrderGuid)", "")
							Dim objDA As New SqlClient.SqlDataAdapter(strSQL, tData.objConn)
							If _OrderGuid.Length > 0 Then
								objDA.SelectCommand.Parameters.Add("@OrderGuid", SqlDbType.NVarChar).Value = _OrderGuid
							End If
							Dim myDataSet As New DataSet
							objDA.Fill(myDataSet, "tblResult")
							objDA.Dispose()
							tData.objConn.Close()
							For Each objRow As DataRow In myDataSet.Tables(0).Rows
								Dim tClass As New InvoiceAddress
								With tClass
									.OrderGuid = objRow.Item("OrderGuid")
									.FirstName = objRow.Item("FirstName")
									.LastName = objRow.Item("LastName")
									.Company = objRow.Item("Company")
									.OrgNo = objRow.Item("OrgNo")
									.PostAdress1 = objRow.Item("PostAdress1")
									.PostAdress2 = objRow.Item("PostAdress2")
									.StateProvince = objRow.Item("StateProvince")
									.PostZip = objRow.Item("PostZip")
									.PostCity = objRow.Item("PostCity")
									.Country = objRow.Item("Country")
									.PhoneNo = objRow.Item("PhoneNo")
									.MobileNo = objRow.Item("MobileNo")
									.FaxNo = objRow.Item("FaxNo")
									.Mail = objRow.Item("Mail")
								End With
								Me._TempAddressList.Add(tClass)
							Next
						End If
						Return Me._TempAddressList
					Catch ex As Exception
						Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Order.InvoiceAddress.TempAddressList) [" & errorLocation & "] " & ex.Message, ex)
					Finally
						tData.objConn.Close()
					End Try
				End Get
			End Property
			''' <summary>
			''' Does the same as TempAddressList, but reads from the final invoice address table.
			''' </summary>
			Public ReadOnly Property AddressList() As List(Of InvoiceAddress)
				Get
					Dim errorLocation As Integer = 0
					Try
						errorLocation = 10
						If Me._AddressList Is Nothing Then
							errorLocation = 20
							Me._AddressList = New List(Of InvoiceAddress)
							errorLocation = 30
							Call tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
							tData.objConn.Open()
							Dim strSQL = "SELECT OrderGuid, FirstName, LastName, Company, OrgNo, PostAdress1, PostAdress2, StateProvince, PostZip, PostCity, Country, PhoneNo, MobileNo, FaxNo, Mail FROM tbl_Webshop_Order_InvoiceAddress " &
										 If(_OrderGuid.Length > 0, "WHERE (OrderGuid = @OrderGuid)", "")
							Dim objDA As New SqlClient.SqlDataAdapter(strSQL, tData.objConn)
							If _OrderGuid.Length > 0 Then
								objDA.SelectCommand.Parameters.Add("@OrderGuid", SqlDbType.NVarChar).Value = _OrderGuid
							End If
							Dim myDataSet As New DataSet
							objDA.Fill(myDataSet, "tblResult")
							objDA.Dispose()
							tData.objConn.Close()
							For Each objRow As DataRow In myDataSet.Tables(0).Rows
								Dim tClass As New InvoiceAddress
								With tClass
									.OrderGuid = objRow.Item("OrderGuid")
									.FirstName = objRow.Item("FirstName")
									.LastName = objRow.Item("LastName")
									.Company = objRow.Item("Company")
									.OrgNo = objRow.Item("OrgNo")
									.PostAdress1 = objRow.Item("PostAdress1")
									.PostAdress2 = objRow.Item("PostAdress2")
									.StateProvince = objRow.Item("StateProvince")
									.PostZip = objRow.Item("PostZip")
									.PostCity = objRow.Item("PostCity")
									.Country = objRow.Item("Country")
									.PhoneNo = objRow.Item("PhoneNo")
									.MobileNo = objRow.Item("MobileNo")
									.FaxNo = objRow.Item("FaxNo")
									.Mail = objRow.Item("Mail")
								End With
								Me._AddressList.Add(tClass)
							Next
						End If
						Return Me._AddressList
					Catch ex As Exception
						Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Order.InvoiceAddress.AddressList) [" & errorLocation & "] " & ex.Message, ex)
					Finally
						tData.objConn.Close()
					End Try
				End Get
			End Property
			''' <summary>
			''' Chooses the temporary or the final save procedure with one flag. The text fields are
			''' passed through SafeHTML, and Country is sent as is.
			''' </summary>
			Protected Friend Sub Save(Optional ByVal TemporaryAddress As Boolean = True)
				Try
					Dim objCommand As New SqlClient.SqlCommand
					Call tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
					tData.objConn.Open()
					objCommand.Connection = tData.objConn
					objCommand.CommandType = CommandType.StoredProcedure
					objCommand.CommandText = If(TemporaryAddress, "spWebshop_Order_InvoiceAddress_Temp_Save", "spWebshop_Order_InvoiceAddress_Save")
					objCommand.Parameters.Add("@OrderGuid", SqlDbType.NVarChar).Value = _OrderGuid
					objCommand.Parameters.Add("@FirstName", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_FirstName, False, False)
					objCommand.Parameters.Add("@LastName", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_LastName, False, False)
					objCommand.Parameters.Add("@Company", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_Company, False, False)
					objCommand.Parameters.Add("@OrgNo", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_OrgNo, False, False)
					objCommand.Parameters.Add("@PostAdress1", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_PostAdress1, False, False)
					objCommand.Parameters.Add("@PostAdress2", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_PostAdress2, False, False)
					objCommand.Parameters.Add("@StateProvince", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_StateProvince, False, False)
					objCommand.Parameters.Add("@PostZip", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_PostZip, False, False)
					objCommand.Parameters.Add("@PostCity", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_PostCity, False, False)
					objCommand.Parameters.Add("@Country", SqlDbType.Int).Value = _Country
					objCommand.Parameters.Add("@PhoneNo", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_PhoneNo, False, False)
					objCommand.Parameters.Add("@MobileNo", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_MobileNo, False, False)
					objCommand.Parameters.Add("@FaxNo", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_FaxNo, False, False)
					objCommand.Parameters.Add("@Mail", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_Mail, False, False)
					objCommand.Parameters.Add("return_value", SqlDbType.Int).Direction = Data.ParameterDirection.ReturnValue
					objCommand.ExecuteNonQuery()
					tData.objConn.Close()
				Catch ex As Exception
					Throw New Exception("Unable to save data to database (DataTypes.Webshop.Order.InvoiceAddress.Save) " & ex.Message, ex)
				Finally
					tData.objConn.Close()
				End Try
			End Sub
			''' <summary>
			''' Drops this instance's cached temporary list, so the next TempAddressList read
			''' reloads it. It then saves through the temporary procedure with Country set to 0, and
			''' the other fields are sent unchanged.
			''' </summary>
			Protected Friend Sub DeleteTemp()
				_Country = 0
				_TempAddressList = Nothing
				Call Save()
			End Sub
		End Class
	End Class
End Namespace
