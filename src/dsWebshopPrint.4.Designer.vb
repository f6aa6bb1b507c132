Partial Public Class dsWebshopPrint
    Inherits Global.System.Data.DataSet
    
    Partial Public Class tblPrintOrderCompanyDataTable
        Inherits Global.System.Data.TypedTableBase(Of tblPrintOrderCompanyRow)
        
        Public Event tblPrintOrderCompanyRowDeleting As tblPrintOrderCompanyRowChangeEventHandler
        
        Public Event tblPrintOrderCompanyRowDeleted As tblPrintOrderCompanyRowChangeEventHandler
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Overloads Sub AddtblPrintOrderCompanyRow(ByVal row As tblPrintOrderCompanyRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Overloads Function AddtblPrintOrderCompanyRow(ByVal ShopBankgiro As String, ByVal ShopPlusgiro As String, ByVal ShopIBAN As String, ByVal ShopOrgno As String, ByVal ShopFtax As String, ByVal ShopVatRegistration As String, ByVal ShopCompany As String, ByVal ShopAddress As String, ByVal ShopCity As String, ByVal ShopName As String, ByVal ShopPhone As String, ByVal ShopMail As String, ByVal ShopHomepage As String) As tblPrintOrderCompanyRow
            Dim rowtblPrintOrderCompanyRow As tblPrintOrderCompanyRow = CType(Me.NewRow,tblPrintOrderCompanyRow)
            Dim columnValuesArray() As Object = New Object() {ShopBankgiro, ShopPlusgiro, ShopIBAN, ShopOrgno, ShopFtax, ShopVatRegistration, ShopCompany, ShopAddress, ShopCity, ShopName, ShopPhone, ShopMail, ShopHomepage}
            rowtblPrintOrderCompanyRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowtblPrintOrderCompanyRow)
            Return rowtblPrintOrderCompanyRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As tblPrintOrderCompanyDataTable = CType(MyBase.Clone,tblPrintOrderCompanyDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New tblPrintOrderCompanyDataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Friend Sub InitVars()
            Me.columnShopBankgiro = MyBase.Columns("ShopBankgiro")
            Me.columnShopPlusgiro = MyBase.Columns("ShopPlusgiro")
            Me.columnShopIBAN = MyBase.Columns("ShopIBAN")
            Me.columnShopOrgno = MyBase.Columns("ShopOrgno")
            Me.columnShopFtax = MyBase.Columns("ShopFtax")
            Me.columnShopVatRegistration = MyBase.Columns("ShopVatRegistration")
            Me.columnShopCompany = MyBase.Columns("ShopCompany")
            Me.columnShopAddress = MyBase.Columns("ShopAddress")
            Me.columnShopCity = MyBase.Columns("ShopCity")
            Me.columnShopName = MyBase.Columns("ShopName")
            Me.columnShopPhone = MyBase.Columns("ShopPhone")
            Me.columnShopMail = MyBase.Columns("ShopMail")
            Me.columnShopHomepage = MyBase.Columns("ShopHomepage")
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Private Sub InitClass()
            Me.columnShopBankgiro = New Global.System.Data.DataColumn("ShopBankgiro", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnShopBankgiro)
            Me.columnShopPlusgiro = New Global.System.Data.DataColumn("ShopPlusgiro", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnShopPlusgiro)
            Me.columnShopIBAN = New Global.System.Data.DataColumn("ShopIBAN", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnShopIBAN)
            Me.columnShopOrgno = New Global.System.Data.DataColumn("ShopOrgno", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnShopOrgno)
            Me.columnShopFtax = New Global.System.Data.DataColumn("ShopFtax", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnShopFtax)
            Me.columnShopVatRegistration = New Global.System.Data.DataColumn("ShopVatRegistration", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnShopVatRegistration)
            Me.columnShopCompany = New Global.System.Data.DataColumn("ShopCompany", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnShopCompany)
            Me.columnShopAddress = New Global.System.Data.DataColumn("ShopAddress", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnShopAddress)
            Me.columnShopCity = New Global.System.Data.DataColumn("ShopCity", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnShopCity)
            Me.columnShopName = New Global.System.Data.DataColumn("ShopName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnShopName)
            Me.columnShopPhone = New Global.System.Data.DataColumn("ShopPhone", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnShopPhone)
            Me.columnShopMail = New Global.System.Data.DataColumn("ShopMail", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnShopMail)
            Me.columnShopHomepage = New Global.System.Data.DataColumn("ShopHomepage", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnShopHomepage)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function NewtblPrintOrderCompanyRow() As tblPrintOrderCompanyRow
            Return CType(Me.NewRow,tblPrintOrderCompanyRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New tblPrintOrderCompanyRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(tblPrintOrderCompanyRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.tblPrintOrderCompanyRowChangedEvent) Is Nothing) Then
                RaiseEvent tblPrintOrderCompanyRowChanged(Me, New tblPrintOrderCompanyRowChangeEvent(CType(e.Row,tblPrintOrderCompanyRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.tblPrintOrderCompanyRowChangingEvent) Is Nothing) Then
                RaiseEvent tblPrintOrderCompanyRowChanging(Me, New tblPrintOrderCompanyRowChangeEvent(CType(e.Row,tblPrintOrderCompanyRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.tblPrintOrderCompanyRowDeletedEvent) Is Nothing) Then
                RaiseEvent tblPrintOrderCompanyRowDeleted(Me, New tblPrintOrderCompanyRowChangeEvent(CType(e.Row,tblPrintOrderCompanyRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.tblPrintOrderCompanyRowDeletingEvent) Is Nothing) Then
                RaiseEvent tblPrintOrderCompanyRowDeleting(Me, New tblPrintOrderCompanyRowChangeEvent(CType(e.Row,tblPrintOrderCompanyRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub RemovetblPrintOrderCompanyRow(ByVal row As tblPrintOrderCompanyRow)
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
            attribute2.FixedValue = "tblPrintOrderCompanyDataTable"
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
    
    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0"),  _
     Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Partial Public Class tblPrintOrderDetailsDataTable
        Inherits Global.System.Data.TypedTableBase(Of tblPrintOrderDetailsRow)
        
        Private columnOrderId As Global.System.Data.DataColumn
        
        Private columntxtArtNo As Global.System.Data.DataColumn
        
        Private columnArtNo As Global.System.Data.DataColumn
        
        Private columntxtProductName As Global.System.Data.DataColumn
        
        Private columnProductName As Global.System.Data.DataColumn
        
        Private columntxtAmount As Global.System.Data.DataColumn
        
        Private columnAmount As Global.System.Data.DataColumn
        
        Private columntxtPriceOut As Global.System.Data.DataColumn
        
        Private columnPriceOut As Global.System.Data.DataColumn
        
        Private columntxtVat As Global.System.Data.DataColumn
        
        Private columnVat As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "tblPrintOrderDetails"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property OrderIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnOrderId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property txtArtNoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columntxtArtNo
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property ArtNoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnArtNo
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property txtProductNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columntxtProductName
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property ProductNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProductName
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property txtAmountColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columntxtAmount
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property AmountColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAmount
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property txtPriceOutColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columntxtPriceOut
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property PriceOutColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPriceOut
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property txtVatColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columntxtVat
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property VatColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVat
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Default ReadOnly Property Item(ByVal index As Integer) As tblPrintOrderDetailsRow
            Get
                Return CType(Me.Rows(index),tblPrintOrderDetailsRow)
            End Get
        End Property
        
        Public Event tblPrintOrderDetailsRowChanging As tblPrintOrderDetailsRowChangeEventHandler
        
        Public Event tblPrintOrderDetailsRowChanged As tblPrintOrderDetailsRowChangeEventHandler
        
        Public Event tblPrintOrderDetailsRowDeleting As tblPrintOrderDetailsRowChangeEventHandler
        
        Public Event tblPrintOrderDetailsRowDeleted As tblPrintOrderDetailsRowChangeEventHandler
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Overloads Sub AddtblPrintOrderDetailsRow(ByVal row As tblPrintOrderDetailsRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Overloads Function AddtblPrintOrderDetailsRow(ByVal OrderId As Long, ByVal txtArtNo As String, ByVal ArtNo As String, ByVal txtProductName As String, ByVal ProductName As String, ByVal txtAmount As String, ByVal Amount As String, ByVal txtPriceOut As String, ByVal PriceOut As String, ByVal txtVat As String, ByVal Vat As String) As tblPrintOrderDetailsRow
            Dim rowtblPrintOrderDetailsRow As tblPrintOrderDetailsRow = CType(Me.NewRow,tblPrintOrderDetailsRow)
            Dim columnValuesArray() As Object = New Object() {OrderId, txtArtNo, ArtNo, txtProductName, ProductName, txtAmount, Amount, txtPriceOut, PriceOut, txtVat, Vat}
            rowtblPrintOrderDetailsRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowtblPrintOrderDetailsRow)
            Return rowtblPrintOrderDetailsRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As tblPrintOrderDetailsDataTable = CType(MyBase.Clone,tblPrintOrderDetailsDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New tblPrintOrderDetailsDataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Friend Sub InitVars()
            Me.columnOrderId = MyBase.Columns("OrderId")
            Me.columntxtArtNo = MyBase.Columns("txtArtNo")
            Me.columnArtNo = MyBase.Columns("ArtNo")
            Me.columntxtProductName = MyBase.Columns("txtProductName")
            Me.columnProductName = MyBase.Columns("ProductName")
            Me.columntxtAmount = MyBase.Columns("txtAmount")
            Me.columnAmount = MyBase.Columns("Amount")
            Me.columntxtPriceOut = MyBase.Columns("txtPriceOut")
            Me.columnPriceOut = MyBase.Columns("PriceOut")
            Me.columntxtVat = MyBase.Columns("txtVat")
            Me.columnVat = MyBase.Columns("Vat")
        End Sub
        
    End Class
    
End Class
