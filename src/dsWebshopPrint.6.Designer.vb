Partial Public Class dsWebshopPrint
    Inherits Global.System.Data.DataSet
    
    Partial Public Class tblPrintOrderRow
        Inherits Global.System.Data.DataRow
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtComment() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtCommentColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtComment' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtCommentColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Comment() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.CommentColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Comment' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.CommentColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtCustomerNo() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtCustomerNoColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtCustomerNo' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtCustomerNoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property CustomerNo() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.CustomerNoColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'CustomerNo' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.CustomerNoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtDeliveryName() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtDeliveryNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtDeliveryName' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtDeliveryNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property DeliveryName() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.DeliveryNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DeliveryName' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.DeliveryNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtShipmentId() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtShipmentIdColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtShipmentId' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtShipmentIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ShipmentId() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.ShipmentIdColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ShipmentId' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.ShipmentIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtFreightCost() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtFreightCostColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtFreightCost' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtFreightCostColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property FreightCost() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.FreightCostColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'FreightCost' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.FreightCostColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtPaymentName() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtPaymentNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtPaymentName' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtPaymentNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PaymentName() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.PaymentNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PaymentName' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.PaymentNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtPaymentStatusName() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtPaymentStatusNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtPaymentStatusName' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtPaymentStatusNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PaymentStatusName() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.PaymentStatusNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PaymentStatusName' in table 'tblPrintOrder' is DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.PaymentStatusNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtPaymentCost() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtPaymentCostColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtPaymentCost' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtPaymentCostColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PaymentCost() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.PaymentCostColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PaymentCost' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.PaymentCostColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtDiscount() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtDiscountColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtDiscount' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtDiscountColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Discount() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.DiscountColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Discount' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.DiscountColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtCampainName() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtCampainNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtCampainName' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtCampainNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property CampainName() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.CampainNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'CampainName' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.CampainNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtAdminComment() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtAdminCommentColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtAdminComment' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtAdminCommentColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property AdminComment() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.AdminCommentColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AdminComment' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.AdminCommentColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtPriceTotal() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtPriceTotalColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtPriceTotal' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtPriceTotalColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PriceTotal() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.PriceTotalColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PriceTotal' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.PriceTotalColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtPriceInclVat() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtPriceInclVatColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtPriceInclVat' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtPriceInclVatColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PriceInclVat() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.PriceInclVatColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PriceInclVat' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.PriceInclVatColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtVatTotal() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.txtVatTotalColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtVatTotal' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.txtVatTotalColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property VatTotal() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.VatTotalColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'VatTotal' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.VatTotalColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Logo() As Byte()
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.LogoColumn),Byte())
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Logo' in table 'tblPrintOrder' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.LogoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ConfirmationExtraInfo() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrder.ConfirmationExtraInfoColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ConfirmationExtraInfo' in table 'tblPrintOrder' is DBNu"& _ 
                            "ll.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrder.ConfirmationExtraInfoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtHeadlineNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtHeadlineColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtHeadlineNull()
            Me(Me.tabletblPrintOrder.txtHeadlineColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtOrderIdNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtOrderIdColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtOrderIdNull()
            Me(Me.tabletblPrintOrder.txtOrderIdColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsOrderIdNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.OrderIdColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetOrderIdNull()
            Me(Me.tabletblPrintOrder.OrderIdColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtOrderDateNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtOrderDateColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtOrderDateNull()
            Me(Me.tabletblPrintOrder.txtOrderDateColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsOrderDateNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.OrderDateColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetOrderDateNull()
            Me(Me.tabletblPrintOrder.OrderDateColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtInvoiceNoFullNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtInvoiceNoFullColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtInvoiceNoFullNull()
            Me(Me.tabletblPrintOrder.txtInvoiceNoFullColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsInvoiceNoFullNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.InvoiceNoFullColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetInvoiceNoFullNull()
            Me(Me.tabletblPrintOrder.InvoiceNoFullColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtPrintDateNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtPrintDateColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtPrintDateNull()
            Me(Me.tabletblPrintOrder.txtPrintDateColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsPrintDateNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.PrintDateColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetPrintDateNull()
            Me(Me.tabletblPrintOrder.PrintDateColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtIPNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtIPColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtIPNull()
            Me(Me.tabletblPrintOrder.txtIPColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsIPNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.IPColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetIPNull()
            Me(Me.tabletblPrintOrder.IPColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtStatusNameNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtStatusNameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtStatusNameNull()
            Me(Me.tabletblPrintOrder.txtStatusNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsStatusNameNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.StatusNameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetStatusNameNull()
            Me(Me.tabletblPrintOrder.StatusNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtAddressNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtAddressColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtAddressNull()
            Me(Me.tabletblPrintOrder.txtAddressColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsNameNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.NameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetNameNull()
            Me(Me.tabletblPrintOrder.NameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsCompanyNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.CompanyColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetCompanyNull()
            Me(Me.tabletblPrintOrder.CompanyColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtOrgNoNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.txtOrgNoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtOrgNoNull()
            Me(Me.tabletblPrintOrder.txtOrgNoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsOrgNoNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.OrgNoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetOrgNoNull()
            Me(Me.tabletblPrintOrder.OrgNoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsPostAdress1Null() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.PostAdress1Column)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetPostAdress1Null()
            Me(Me.tabletblPrintOrder.PostAdress1Column) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsPostAdress2Null() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.PostAdress2Column)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetPostAdress2Null()
            Me(Me.tabletblPrintOrder.PostAdress2Column) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsStateProvinceNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.StateProvinceColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetStateProvinceNull()
            Me(Me.tabletblPrintOrder.StateProvinceColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsPostCityNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.PostCityColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetPostCityNull()
            Me(Me.tabletblPrintOrder.PostCityColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsCountryNameNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrder.CountryNameColumn)
        End Function
        
    End Class
    
End Class
