Option Strict Off
Option Explicit On

Partial Public Class dsWebshopPrint
    Inherits Global.System.Data.DataSet
    
    Partial Public Class tblPrintOrderDetailsDataTable
        Inherits Global.System.Data.TypedTableBase(Of tblPrintOrderDetailsRow)
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Private Sub InitClass()
            Me.columnOrderId = New Global.System.Data.DataColumn("OrderId", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnOrderId)
            Me.columntxtArtNo = New Global.System.Data.DataColumn("txtArtNo", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtArtNo)
            Me.columnArtNo = New Global.System.Data.DataColumn("ArtNo", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnArtNo)
            Me.columntxtProductName = New Global.System.Data.DataColumn("txtProductName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtProductName)
            Me.columnProductName = New Global.System.Data.DataColumn("ProductName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProductName)
            Me.columntxtAmount = New Global.System.Data.DataColumn("txtAmount", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtAmount)
            Me.columnAmount = New Global.System.Data.DataColumn("Amount", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAmount)
            Me.columntxtPriceOut = New Global.System.Data.DataColumn("txtPriceOut", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtPriceOut)
            Me.columnPriceOut = New Global.System.Data.DataColumn("PriceOut", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPriceOut)
            Me.columntxtVat = New Global.System.Data.DataColumn("txtVat", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntxtVat)
            Me.columnVat = New Global.System.Data.DataColumn("Vat", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVat)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function NewtblPrintOrderDetailsRow() As tblPrintOrderDetailsRow
            Return CType(Me.NewRow,tblPrintOrderDetailsRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New tblPrintOrderDetailsRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(tblPrintOrderDetailsRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            RaiseEvent tblPrintOrderDetailsRowChanged(Me, New tblPrintOrderDetailsRowChangeEvent(CType(e.Row,tblPrintOrderDetailsRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            RaiseEvent tblPrintOrderDetailsRowChanging(Me, New tblPrintOrderDetailsRowChangeEvent(CType(e.Row,tblPrintOrderDetailsRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent tblPrintOrderDetailsRowDeleted(Me, New tblPrintOrderDetailsRowChangeEvent(CType(e.Row,tblPrintOrderDetailsRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent tblPrintOrderDetailsRowDeleting(Me, New tblPrintOrderDetailsRowChangeEvent(CType(e.Row,tblPrintOrderDetailsRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub RemovetblPrintOrderDetailsRow(ByVal row As tblPrintOrderDetailsRow)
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
            attribute2.FixedValue = "tblPrintOrderDetailsDataTable"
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
    '''Represents strongly named DataRow class.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Partial Public Class tblPrintOrderRow
        Inherits Global.System.Data.DataRow
        
        Private tabletblPrintOrder As tblPrintOrderDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tabletblPrintOrder = CType(Me.Table,tblPrintOrderDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtHeadline() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtHeadlineColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtHeadline' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtHeadlineColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtOrderId() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtOrderIdColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtOrderId' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtOrderIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property OrderId() As Long
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.OrderIdColumn),Long)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'OrderId' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.OrderIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtOrderDate() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtOrderDateColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtOrderDate' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtOrderDateColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property OrderDate() As Date
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.OrderDateColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'OrderDate' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.OrderDateColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtInvoiceNoFull() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtInvoiceNoFullColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtInvoiceNoFull' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtInvoiceNoFullColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property InvoiceNoFull() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.InvoiceNoFullColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'InvoiceNoFull' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.InvoiceNoFullColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtPrintDate() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtPrintDateColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtPrintDate' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtPrintDateColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PrintDate() As Date
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.PrintDateColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PrintDate' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.PrintDateColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtIP() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtIPColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtIP' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtIPColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property IP() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.IPColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'IP' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.IPColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtStatusName() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtStatusNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtStatusName' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtStatusNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property StatusName() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.StatusNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'StatusName' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.StatusNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtAddress() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtAddressColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtAddress' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtAddressColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Name() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.NameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Name' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.NameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Company() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.CompanyColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Company' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.CompanyColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtOrgNo() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtOrgNoColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtOrgNo' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtOrgNoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property OrgNo() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.OrgNoColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'OrgNo' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.OrgNoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PostAdress1() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.PostAdress1Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PostAdress1' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.PostAdress1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PostAdress2() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.PostAdress2Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PostAdress2' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.PostAdress2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property StateProvince() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.StateProvinceColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'StateProvince' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.StateProvinceColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PostCity() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.PostCityColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PostCity' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.PostCityColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property CountryName() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.CountryNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'CountryName' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.CountryNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtPhoneNo() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtPhoneNoColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtPhoneNo' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtPhoneNoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PhoneNo() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.PhoneNoColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PhoneNo' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.PhoneNoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtMobileNo() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtMobileNoColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtMobileNo' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtMobileNoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property MobileNo() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.MobileNoColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'MobileNo' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.MobileNoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtFaxNo() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtFaxNoColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtFaxNo' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtFaxNoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property FaxNo() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.FaxNoColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'FaxNo' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.FaxNoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtMail() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtMailColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtMail' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtMailColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Mail() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.MailColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Mail' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.MailColumn) = value
            End Set
        End Property
        
    End Class
    
End Class
