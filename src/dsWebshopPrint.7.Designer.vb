Option Strict Off
Option Explicit On

Partial Public Class dsWebshopPrint
    Inherits Global.System.Data.DataSet
    
    Partial Public Class tblPrintOrderRow
        Inherits Global.System.Data.DataRow
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetCountryNameNull()
            Me(Me.tabletblPrintOrder.CountryNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtPhoneNoNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtPhoneNoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtPhoneNoNull()
            Me(Me.tabletblPrintOrder.txtPhoneNoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsPhoneNoNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.PhoneNoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetPhoneNoNull()
            Me(Me.tabletblPrintOrder.PhoneNoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtMobileNoNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtMobileNoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtMobileNoNull()
            Me(Me.tabletblPrintOrder.txtMobileNoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsMobileNoNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.MobileNoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetMobileNoNull()
            Me(Me.tabletblPrintOrder.MobileNoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtFaxNoNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtFaxNoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtFaxNoNull()
            Me(Me.tabletblPrintOrder.txtFaxNoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsFaxNoNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.FaxNoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetFaxNoNull()
            Me(Me.tabletblPrintOrder.FaxNoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtMailNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtMailColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtMailNull()
            Me(Me.tabletblPrintOrder.txtMailColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsMailNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.MailColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetMailNull()
            Me(Me.tabletblPrintOrder.MailColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtCommentNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtCommentColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtCommentNull()
            Me(Me.tabletblPrintOrder.txtCommentColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsCommentNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.CommentColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetCommentNull()
            Me(Me.tabletblPrintOrder.CommentColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtCustomerNoNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtCustomerNoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtCustomerNoNull()
            Me(Me.tabletblPrintOrder.txtCustomerNoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsCustomerNoNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.CustomerNoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetCustomerNoNull()
            Me(Me.tabletblPrintOrder.CustomerNoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtDeliveryNameNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtDeliveryNameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtDeliveryNameNull()
            Me(Me.tabletblPrintOrder.txtDeliveryNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsDeliveryNameNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.DeliveryNameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetDeliveryNameNull()
            Me(Me.tabletblPrintOrder.DeliveryNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtShipmentIdNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtShipmentIdColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtShipmentIdNull()
            Me(Me.tabletblPrintOrder.txtShipmentIdColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsShipmentIdNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.ShipmentIdColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetShipmentIdNull()
            Me(Me.tabletblPrintOrder.ShipmentIdColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtFreightCostNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtFreightCostColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtFreightCostNull()
            Me(Me.tabletblPrintOrder.txtFreightCostColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsFreightCostNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.FreightCostColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetFreightCostNull()
            Me(Me.tabletblPrintOrder.FreightCostColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtPaymentNameNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtPaymentNameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtPaymentNameNull()
            Me(Me.tabletblPrintOrder.txtPaymentNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsPaymentNameNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.PaymentNameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetPaymentNameNull()
            Me(Me.tabletblPrintOrder.PaymentNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtPaymentStatusNameNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtPaymentStatusNameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtPaymentStatusNameNull()
            Me(Me.tabletblPrintOrder.txtPaymentStatusNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsPaymentStatusNameNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.PaymentStatusNameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetPaymentStatusNameNull()
            Me(Me.tabletblPrintOrder.PaymentStatusNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtPaymentCostNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtPaymentCostColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtPaymentCostNull()
            Me(Me.tabletblPrintOrder.txtPaymentCostColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsPaymentCostNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.PaymentCostColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetPaymentCostNull()
            Me(Me.tabletblPrintOrder.PaymentCostColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtDiscountNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtDiscountColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtDiscountNull()
            Me(Me.tabletblPrintOrder.txtDiscountColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsDiscountNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.DiscountColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetDiscountNull()
            Me(Me.tabletblPrintOrder.DiscountColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtCampainNameNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtCampainNameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtCampainNameNull()
            Me(Me.tabletblPrintOrder.txtCampainNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsCampainNameNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.CampainNameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetCampainNameNull()
            Me(Me.tabletblPrintOrder.CampainNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtAdminCommentNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtAdminCommentColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtAdminCommentNull()
            Me(Me.tabletblPrintOrder.txtAdminCommentColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsAdminCommentNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.AdminCommentColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetAdminCommentNull()
            Me(Me.tabletblPrintOrder.AdminCommentColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtPriceTotalNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtPriceTotalColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtPriceTotalNull()
            Me(Me.tabletblPrintOrder.txtPriceTotalColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsPriceTotalNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.PriceTotalColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetPriceTotalNull()
            Me(Me.tabletblPrintOrder.PriceTotalColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtPriceInclVatNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtPriceInclVatColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtPriceInclVatNull()
            Me(Me.tabletblPrintOrder.txtPriceInclVatColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsPriceInclVatNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.PriceInclVatColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetPriceInclVatNull()
            Me(Me.tabletblPrintOrder.PriceInclVatColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtVatTotalNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtVatTotalColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtVatTotalNull()
            Me(Me.tabletblPrintOrder.txtVatTotalColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsVatTotalNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.VatTotalColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetVatTotalNull()
            Me(Me.tabletblPrintOrder.VatTotalColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsLogoNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.LogoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetLogoNull()
            Me(Me.tabletblPrintOrder.LogoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsConfirmationExtraInfoNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.ConfirmationExtraInfoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetConfirmationExtraInfoNull()
            Me(Me.tabletblPrintOrder.ConfirmationExtraInfoColumn) = Global.System.Convert.DBNull
        End Sub
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class tblPrintOrderExtrafieldsRow
        Inherits Global.System.Data.DataRow
        
        Private tabletblPrintOrderExtrafields As tblPrintOrderExtrafieldsDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tabletblPrintOrderExtrafields = CType(Me.Table,tblPrintOrderExtrafieldsDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property OrderId() As Long
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderExtrafields.OrderIdColumn),Long)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'OrderId' in table 'tblPrintOrderExtrafields' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderExtrafields.OrderIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtField() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderExtrafields.txtFieldColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtField' in table 'tblPrintOrderExtrafields' is D"& _ 
                            "BNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderExtrafields.txtFieldColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Field() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderExtrafields.FieldColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Field' in table 'tblPrintOrderExtrafields' is DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderExtrafields.FieldColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsOrderIdNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderExtrafields.OrderIdColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetOrderIdNull()
            Me(Me.tabletblPrintOrderExtrafields.OrderIdColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtFieldNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderExtrafields.txtFieldColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtFieldNull()
            Me(Me.tabletblPrintOrderExtrafields.txtFieldColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsFieldNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderExtrafields.FieldColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetFieldNull()
            Me(Me.tabletblPrintOrderExtrafields.FieldColumn) = Global.System.Convert.DBNull
        End Sub
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Partial Public Class tblPrintOrderCompanyRow
        Inherits Global.System.Data.DataRow
        
        Private tabletblPrintOrderCompany As tblPrintOrderCompanyDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tabletblPrintOrderCompany = CType(Me.Table,tblPrintOrderCompanyDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ShopBankgiro() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderCompany.ShopBankgiroColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ShopBankgiro' in table 'tblPrintOrderCompany' is DBN"& _ 
                            "ull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderCompany.ShopBankgiroColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ShopPlusgiro() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderCompany.ShopPlusgiroColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ShopPlusgiro' in table 'tblPrintOrderCompany' is DBN"& _ 
                            "ull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderCompany.ShopPlusgiroColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ShopIBAN() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderCompany.ShopIBANColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ShopIBAN' in table 'tblPrintOrderCompany' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderCompany.ShopIBANColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ShopOrgno() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderCompany.ShopOrgnoColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ShopOrgno' in table 'tblPrintOrderCompany' is DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderCompany.ShopOrgnoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ShopFtax() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderCompany.ShopFtaxColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ShopFtax' in table 'tblPrintOrderCompany' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderCompany.ShopFtaxColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ShopVatRegistration() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderCompany.ShopVatRegistrationColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ShopVatRegistration' in table 'tblPrintOrderCompany'"& _ 
                            " is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderCompany.ShopVatRegistrationColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ShopCompany() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderCompany.ShopCompanyColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ShopCompany' in table 'tblPrintOrderCompany' is DBNu"& _ 
                            "ll.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderCompany.ShopCompanyColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ShopAddress() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderCompany.ShopAddressColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ShopAddress' in table 'tblPrintOrderCompany' is DBNu"& _ 
                            "ll.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderCompany.ShopAddressColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ShopCity() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderCompany.ShopCityColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ShopCity' in table 'tblPrintOrderCompany' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderCompany.ShopCityColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ShopName() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderCompany.ShopNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ShopName' in table 'tblPrintOrderCompany' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderCompany.ShopNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ShopPhone() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderCompany.ShopPhoneColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ShopPhone' in table 'tblPrintOrderCompany' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderCompany.ShopPhoneColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ShopMail() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderCompany.ShopMailColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ShopMail' in table 'tblPrintOrderCompany' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderCompany.ShopMailColumn) = value
            End Set
        End Property
        
    End Class
    
End Class
