Partial Public Class dsWebshopPrint
    Inherits Global.System.Data.DataSet
    
    Partial Public Class tblPrintOrderDataTable
        Inherits Global.System.Data.TypedTableBase(Of tblPrintOrderRow)
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Overloads Sub AddtblPrintOrderRow(ByVal row As tblPrintOrderRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Overloads Function AddtblPrintOrderRow(ByVal txtHeadline As String, ByVal txtOrderId As String, ByVal OrderId As Long, ByVal txtOrderDate As String, ByVal OrderDate As Date, ByVal txtInvoiceNoFull As String, ByVal InvoiceNoFull As String, ByVal txtPrintDate As String, ByVal PrintDate As Date, ByVal txtIP As String, ByVal IP As String, ByVal txtStatusName As String, ByVal StatusName As String, ByVal txtAddress As String, ByVal Name As String, ByVal Company As String, ByVal txtOrgNo As String, ByVal OrgNo As String, ByVal PostAdress1 As String, ByVal PostAdress2 As String, ByVal StateProvince As String, ByVal PostCity As String, ByVal CountryName As String, ByVal txtPhoneNo As String, ByVal PhoneNo As String, ByVal txtMobileNo As String, ByVal MobileNo As String, ByVal txtFaxNo As String, ByVal FaxNo As String, ByVal txtMail As String, ByVal Mail As String, ByVal txtComment As String, ByVal Comment As String, ByVal txtCustomerNo As String, ByVal CustomerNo As String, ByVal txtDeliveryName As String, ByVal DeliveryName As String, ByVal txtShipmentId As String, ByVal ShipmentId As String, ByVal txtFreightCost As String, ByVal FreightCost As String, ByVal txtPaymentName As String, ByVal PaymentName As String, ByVal txtPaymentStatusName As String, ByVal PaymentStatusName As String, ByVal txtPaymentCost As String, ByVal PaymentCost As String, ByVal txtDiscount As String, ByVal Discount As String, ByVal txtCampainName As String, ByVal CampainName As String, ByVal txtAdminComment As String, ByVal AdminComment As String, ByVal txtPriceTotal As String, ByVal PriceTotal As String, ByVal txtPriceInclVat As String, ByVal PriceInclVat As String, ByVal txtVatTotal As String, ByVal VatTotal As String, ByVal Logo() As Byte, ByVal ConfirmationExtraInfo As String) As tblPrintOrderRow
            Dim rowtblPrintOrderRow As tblPrintOrderRow = CType(Me.NewRow,tblPrintOrderRow)
            Dim columnValuesArray() As Object = New Object() {txtHeadline, txtOrderId, OrderId, txtOrderDate, OrderDate, txtInvoiceNoFull, InvoiceNoFull, txtPrintDate, PrintDate, txtIP, IP, txtStatusName, StatusName, txtAddress, Name, Company, txtOrgNo, OrgNo, PostAdress1, PostAdress2, StateProvince, PostCity, CountryName, txtPhoneNo, PhoneNo, txtMobileNo, MobileNo, txtFaxNo, FaxNo, txtMail, Mail, txtComment, Comment, txtCustomerNo, CustomerNo, txtDeliveryName, DeliveryName, txtShipmentId, ShipmentId, txtFreightCost, FreightCost, txtPaymentName, PaymentName, txtPaymentStatusName, PaymentStatusName, txtPaymentCost, PaymentCost, txtDiscount, Discount, txtCampainName, CampainName, txtAdminComment, AdminComment, txtPriceTotal, PriceTotal, txtPriceInclVat, PriceInclVat, txtVatTotal, VatTotal, Logo, ConfirmationExtraInfo}
            rowtblPrintOrderRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowtblPrintOrderRow)
            Return rowtblPrintOrderRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As tblPrintOrderDataTable = CType(MyBase.Clone,tblPrintOrderDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New tblPrintOrderDataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Friend Sub InitVars()
            Me.columntxtHeadline = MyBase.Columns("txtHeadline")
            Me.columntxtOrderId = MyBase.Columns("txtOrderId")
            Me.columnOrderId = MyBase.Columns("OrderId")
            Me.columntxtOrderDate = MyBase.Columns("txtOrderDate")
            Me.columnOrderDate = MyBase.Columns("OrderDate")
            Me.columntxtInvoiceNoFull = MyBase.Columns("txtInvoiceNoFull")
            Me.columnInvoiceNoFull = MyBase.Columns("InvoiceNoFull")
            Me.columntxtPrintDate = MyBase.Columns("txtPrintDate")
            Me.columnPrintDate = MyBase.Columns("PrintDate")
            Me.columntxtIP = MyBase.Columns("txtIP")
            Me.columnIP = MyBase.Columns("IP")
            Me.columntxtStatusName = MyBase.Columns("txtStatusName")
            Me.columnStatusName = MyBase.Columns("StatusName")
            Me.columntxtAddress = MyBase.Columns("txtAddress")
            Me.columnName = MyBase.Columns("Name")
            Me.columnCompany = MyBase.Columns("Company")
            Me.columntxtOrgNo = MyBase.Columns("txtOrgNo")
            Me.columnOrgNo = MyBase.Columns("OrgNo")
            Me.columnPostAdress1 = MyBase.Columns("PostAdress1")
            Me.columnPostAdress2 = MyBase.Columns("PostAdress2")
            Me.columnStateProvince = MyBase.Columns("StateProvince")
            Me.columnPostCity = MyBase.Columns("PostCity")
            Me.columnCountryName = MyBase.Columns("CountryName")
            Me.columntxtPhoneNo = MyBase.Columns("txtPhoneNo")
            Me.columnPhoneNo = MyBase.Columns("PhoneNo")
            Me.columntxtMobileNo = MyBase.Columns("txtMobileNo")
            Me.columnMobileNo = MyBase.Columns("MobileNo")
            Me.columntxtFaxNo = MyBase.Columns("txtFaxNo")
            Me.columnFaxNo = MyBase.Columns("FaxNo")
            Me.columntxtMail = MyBase.Columns("txtMail")
            Me.columnMail = MyBase.Columns("Mail")
            Me.columntxtComment = MyBase.Columns("txtComment")
            Me.columnComment = MyBase.Columns("Comment")
            Me.columntxtCustomerNo = MyBase.Columns("txtCustomerNo")
            Me.columnCustomerNo = MyBase.Columns("CustomerNo")
            Me.columntxtDeliveryName = MyBase.Columns("txtDeliveryName")
            Me.columnDeliveryName = MyBase.Columns("DeliveryName")
            Me.columntxtShipmentId = MyBase.Columns("txtShipmentId")
            Me.columnShipmentId = MyBase.Columns("ShipmentId")
            Me.columntxtFreightCost = MyBase.Columns("txtFreightCost")
            Me.columnFreightCost = MyBase.Columns("FreightCost")
            Me.columntxtPaymentName = MyBase.Columns("txtPaymentName")
            Me.columnPaymentName = MyBase.Columns("PaymentName")
            Me.columntxtPaymentStatusName = MyBase.Columns("txtPaymentStatusName")
            Me.columnPaymentStatusName = MyBase.Columns("PaymentStatusName")
            Me.columntxtPaymentCost = MyBase.Columns("txtPaymentCost")
            Me.columnPaymentCost = MyBase.Columns("PaymentCost")
            Me.columntxtDiscount = MyBase.Columns("txtDiscount")
            Me.columnDiscount = MyBase.Columns("Discount")
            Me.columntxtCampainName = MyBase.Columns("txtCampainName")
            Me.columnCampainName = MyBase.Columns("CampainName")
            Me.columntxtAdminComment = MyBase.Columns("txtAdminComment")
            Me.columnAdminComment = MyBase.Columns("AdminComment")
            Me.columntxtPriceTotal = MyBase.Columns("txtPriceTotal")
            Me.columnPriceTotal = MyBase.Columns("PriceTotal")
            Me.columntxtPriceInclVat = MyBase.Columns("txtPriceInclVat")
            Me.columnPriceInclVat = MyBase.Columns("PriceInclVat")
            Me.columntxtVatTotal = MyBase.Columns("txtVatTotal")
            Me.columnVatTotal = MyBase.Columns("VatTotal")
            Me.columnLogo = MyBase.Columns("Logo")
            Me.columnConfirmationExtraInfo = MyBase.Columns("ConfirmationExtraInfo")
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Private Sub InitClass()
            Me.columntxtHeadline = New Global.System.Data.DataColumn("txtHeadline", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtHeadline)
            Me.columntxtOrderId = New Global.System.Data.DataColumn("txtOrderId", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtOrderId)
            Me.columnOrderId = New Global.System.Data.DataColumn("OrderId", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnOrderId)
            Me.columntxtOrderDate = New Global.System.Data.DataColumn("txtOrderDate", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtOrderDate)
            Me.columnOrderDate = New Global.System.Data.DataColumn("OrderDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnOrderDate)
            Me.columntxtInvoiceNoFull = New Global.System.Data.DataColumn("txtInvoiceNoFull", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtInvoiceNoFull)
            Me.columnInvoiceNoFull = New Global.System.Data.DataColumn("InvoiceNoFull", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnInvoiceNoFull)
            Me.columntxtPrintDate = New Global.System.Data.DataColumn("txtPrintDate", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtPrintDate)
            Me.columnPrintDate = New Global.System.Data.DataColumn("PrintDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPrintDate)
            Me.columntxtIP = New Global.System.Data.DataColumn("txtIP", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtIP)
            Me.columnIP = New Global.System.Data.DataColumn("IP", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIP)
            Me.columntxtStatusName = New Global.System.Data.DataColumn("txtStatusName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtStatusName)
            Me.columnStatusName = New Global.System.Data.DataColumn("StatusName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnStatusName)
            Me.columntxtAddress = New Global.System.Data.DataColumn("txtAddress", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtAddress)
            Me.columnName = New Global.System.Data.DataColumn("Name", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnName)
            Me.columnCompany = New Global.System.Data.DataColumn("Company", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCompany)
            Me.columntxtOrgNo = New Global.System.Data.DataColumn("txtOrgNo", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtOrgNo)
            Me.columnOrgNo = New Global.System.Data.DataColumn("OrgNo", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnOrgNo)
            Me.columnPostAdress1 = New Global.System.Data.DataColumn("PostAdress1", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPostAdress1)
            Me.columnPostAdress2 = New Global.System.Data.DataColumn("PostAdress2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPostAdress2)
            Me.columnStateProvince = New Global.System.Data.DataColumn("StateProvince", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnStateProvince)
            Me.columnPostCity = New Global.System.Data.DataColumn("PostCity", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPostCity)
            Me.columnCountryName = New Global.System.Data.DataColumn("CountryName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCountryName)
            Me.columntxtPhoneNo = New Global.System.Data.DataColumn("txtPhoneNo", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtPhoneNo)
            Me.columnPhoneNo = New Global.System.Data.DataColumn("PhoneNo", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPhoneNo)
            Me.columntxtMobileNo = New Global.System.Data.DataColumn("txtMobileNo", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtMobileNo)
            Me.columnMobileNo = New Global.System.Data.DataColumn("MobileNo", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMobileNo)
            Me.columntxtFaxNo = New Global.System.Data.DataColumn("txtFaxNo", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtFaxNo)
            Me.columnFaxNo = New Global.System.Data.DataColumn("FaxNo", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFaxNo)
            Me.columntxtMail = New Global.System.Data.DataColumn("txtMail", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtMail)
            Me.columnMail = New Global.System.Data.DataColumn("Mail", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMail)
            Me.columntxtComment = New Global.System.Data.DataColumn("txtComment", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtComment)
            Me.columnComment = New Global.System.Data.DataColumn("Comment", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnComment)
            Me.columntxtCustomerNo = New Global.System.Data.DataColumn("txtCustomerNo", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtCustomerNo)
            Me.columnCustomerNo = New Global.System.Data.DataColumn("CustomerNo", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCustomerNo)
            Me.columntxtDeliveryName = New Global.System.Data.DataColumn("txtDeliveryName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtDeliveryName)
            Me.columnDeliveryName = New Global.System.Data.DataColumn("DeliveryName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDeliveryName)
            Me.columntxtShipmentId = New Global.System.Data.DataColumn("txtShipmentId", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtShipmentId)
            Me.columnShipmentId = New Global.System.Data.DataColumn("ShipmentId", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnShipmentId)
            Me.columntxtFreightCost = New Global.System.Data.DataColumn("txtFreightCost", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtFreightCost)
            Me.columnFreightCost = New Global.System.Data.DataColumn("FreightCost", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFreightCost)
            Me.columntxtPaymentName = New Global.System.Data.DataColumn("txtPaymentName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtPaymentName)
            Me.columnPaymentName = New Global.System.Data.DataColumn("PaymentName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPaymentName)
            Me.columntxtPaymentStatusName = New Global.System.Data.DataColumn("txtPaymentStatusName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtPaymentStatusName)
            Me.columnPaymentStatusName = New Global.System.Data.DataColumn("PaymentStatusName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPaymentStatusName)
            Me.columntxtPaymentCost = New Global.System.Data.DataColumn("txtPaymentCost", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtPaymentCost)
            Me.columnPaymentCost = New Global.System.Data.DataColumn("PaymentCost", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPaymentCost)
            Me.columntxtDiscount = New Global.System.Data.DataColumn("txtDiscount", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtDiscount)
            Me.columnDiscount = New Global.System.Data.DataColumn("Discount", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDiscount)
            Me.columntxtCampainName = New Global.System.Data.DataColumn("txtCampainName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtCampainName)
            Me.columnCampainName = New Global.System.Data.DataColumn("CampainName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCampainName)
            Me.columntxtAdminComment = New Global.System.Data.DataColumn("txtAdminComment", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtAdminComment)
            Me.columnAdminComment = New Global.System.Data.DataColumn("AdminComment", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAdminComment)
            Me.columntxtPriceTotal = New Global.System.Data.DataColumn("txtPriceTotal", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtPriceTotal)
            Me.columnPriceTotal = New Global.System.Data.DataColumn("PriceTotal", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPriceTotal)
            Me.columntxtPriceInclVat = New Global.System.Data.DataColumn("txtPriceInclVat", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtPriceInclVat)
            Me.columnPriceInclVat = New Global.System.Data.DataColumn("PriceInclVat", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPriceInclVat)
            Me.columntxtVatTotal = New Global.System.Data.DataColumn("txtVatTotal", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtVatTotal)
            Me.columnVatTotal = New Global.System.Data.DataColumn("VatTotal", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVatTotal)
            Me.columnLogo = New Global.System.Data.DataColumn("Logo", GetType(Byte()), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLogo)
            Me.columnConfirmationExtraInfo = New Global.System.Data.DataColumn("ConfirmationExtraInfo", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnConfirmationExtraInfo)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function NewtblPrintOrderRow() As tblPrintOrderRow
            Return CType(Me.NewRow,tblPrintOrderRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New tblPrintOrderRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(tblPrintOrderRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.tblPrintOrderRowChangedEvent) Is Nothing) Then
                RaiseEvent tblPrintOrderRowChanged(Me, New tblPrintOrderRowChangeEvent(CType(e.Row,tblPrintOrderRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.tblPrintOrderRowChangingEvent) Is Nothing) Then
                RaiseEvent tblPrintOrderRowChanging(Me, New tblPrintOrderRowChangeEvent(CType(e.Row,tblPrintOrderRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.tblPrintOrderRowDeletedEvent) Is Nothing) Then
                RaiseEvent tblPrintOrderRowDeleted(Me, New tblPrintOrderRowChangeEvent(CType(e.Row,tblPrintOrderRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.tblPrintOrderRowDeletingEvent) Is Nothing) Then
                RaiseEvent tblPrintOrderRowDeleting(Me, New tblPrintOrderRowChangeEvent(CType(e.Row,tblPrintOrderRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub RemovetblPrintOrderRow(ByVal row As tblPrintOrderRow)
            Me.Rows.Remove(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As dsWebshopPrint = New dsWebshopPrint()
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "tblPrintOrderDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Try 
                    Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                    dsSchema.Write(s1)
                    Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0
                            
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If
                        
                    Loop
                Finally
                    If (Not (s1) Is Nothing) Then
                        s1.Close
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close
                    End If
                End Try
            End If
            xs.Add(dsSchema)
            Return type
        End Function
    End Class
    
End Class
