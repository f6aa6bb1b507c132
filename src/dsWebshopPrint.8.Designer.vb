Option Strict Off
Option Explicit On

Partial Public Class dsWebshopPrint
    Inherits Global.System.Data.DataSet
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Delegate Sub tblPrintOrderRowChangeEventHandler(ByVal sender As Object, ByVal e As tblPrintOrderRowChangeEvent)
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Delegate Sub tblPrintOrderExtrafieldsRowChangeEventHandler(ByVal sender As Object, ByVal e As tblPrintOrderExtrafieldsRowChangeEvent)
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Delegate Sub tblPrintOrderCompanyRowChangeEventHandler(ByVal sender As Object, ByVal e As tblPrintOrderCompanyRowChangeEvent)
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Delegate Sub tblPrintOrderDetailsRowChangeEventHandler(ByVal sender As Object, ByVal e As tblPrintOrderDetailsRowChangeEvent)
    
    Partial Public Class tblPrintOrderCompanyRow
        Inherits Global.System.Data.DataRow
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ShopHomepage() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderCompany.ShopHomepageColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ShopHomepage' in table 'tblPrintOrderCompany' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderCompany.ShopHomepageColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsShopBankgiroNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderCompany.ShopBankgiroColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetShopBankgiroNull()
            Me(Me.tabletblPrintOrderCompany.ShopBankgiroColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsShopPlusgiroNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderCompany.ShopPlusgiroColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetShopPlusgiroNull()
            Me(Me.tabletblPrintOrderCompany.ShopPlusgiroColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsShopIBANNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderCompany.ShopIBANColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetShopIBANNull()
            Me(Me.tabletblPrintOrderCompany.ShopIBANColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsShopOrgnoNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderCompany.ShopOrgnoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetShopOrgnoNull()
            Me(Me.tabletblPrintOrderCompany.ShopOrgnoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsShopFtaxNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderCompany.ShopFtaxColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetShopFtaxNull()
            Me(Me.tabletblPrintOrderCompany.ShopFtaxColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsShopVatRegistrationNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderCompany.ShopVatRegistrationColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetShopVatRegistrationNull()
            Me(Me.tabletblPrintOrderCompany.ShopVatRegistrationColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsShopCompanyNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderCompany.ShopCompanyColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetShopCompanyNull()
            Me(Me.tabletblPrintOrderCompany.ShopCompanyColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsShopAddressNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderCompany.ShopAddressColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetShopAddressNull()
            Me(Me.tabletblPrintOrderCompany.ShopAddressColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsShopCityNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderCompany.ShopCityColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetShopCityNull()
            Me(Me.tabletblPrintOrderCompany.ShopCityColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsShopNameNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderCompany.ShopNameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetShopNameNull()
            Me(Me.tabletblPrintOrderCompany.ShopNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsShopPhoneNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderCompany.ShopPhoneColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetShopPhoneNull()
            Me(Me.tabletblPrintOrderCompany.ShopPhoneColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsShopMailNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderCompany.ShopMailColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetShopMailNull()
            Me(Me.tabletblPrintOrderCompany.ShopMailColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsShopHomepageNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderCompany.ShopHomepageColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetShopHomepageNull()
            Me(Me.tabletblPrintOrderCompany.ShopHomepageColumn) = Global.System.Convert.DBNull
        End Sub
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class tblPrintOrderDetailsRow
        Inherits Global.System.Data.DataRow
        
        Private tabletblPrintOrderDetails As tblPrintOrderDetailsDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tabletblPrintOrderDetails = CType(Me.Table,tblPrintOrderDetailsDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property OrderId() As Long
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderDetails.OrderIdColumn),Long)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'OrderId' in table 'tblPrintOrderDetails' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderDetails.OrderIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtArtNo() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderDetails.txtArtNoColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtArtNo' in table 'tblPrintOrderDetails' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderDetails.txtArtNoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ArtNo() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderDetails.ArtNoColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ArtNo' in table 'tblPrintOrderDetails' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderDetails.ArtNoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtProductName() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderDetails.txtProductNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtProductName' in table 'tblPrintOrderDetails' is DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderDetails.txtProductNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ProductName() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderDetails.ProductNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ProductName' in table 'tblPrintOrderDetails' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderDetails.ProductNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtAmount() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderDetails.txtAmountColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtAmount' in table 'tblPrintOrderDetails' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderDetails.txtAmountColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Amount() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderDetails.AmountColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Amount' in table 'tblPrintOrderDetails' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderDetails.AmountColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtPriceOut() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderDetails.txtPriceOutColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtPriceOut' in table 'tblPrintOrderDetails' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderDetails.txtPriceOutColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PriceOut() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderDetails.PriceOutColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PriceOut' in table 'tblPrintOrderDetails' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderDetails.PriceOutColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property txtVat() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderDetails.txtVatColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'txtVat' in table 'tblPrintOrderDetails' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderDetails.txtVatColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Vat() As String
            Get
                Try 
                    Return CType(Me(Me.tabletblPrintOrderDetails.VatColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Vat' in table 'tblPrintOrderDetails' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tabletblPrintOrderDetails.VatColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsOrderIdNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderDetails.OrderIdColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetOrderIdNull()
            Me(Me.tabletblPrintOrderDetails.OrderIdColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtArtNoNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderDetails.txtArtNoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtArtNoNull()
            Me(Me.tabletblPrintOrderDetails.txtArtNoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsArtNoNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderDetails.ArtNoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetArtNoNull()
            Me(Me.tabletblPrintOrderDetails.ArtNoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtProductNameNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderDetails.txtProductNameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtProductNameNull()
            Me(Me.tabletblPrintOrderDetails.txtProductNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsProductNameNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderDetails.ProductNameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetProductNameNull()
            Me(Me.tabletblPrintOrderDetails.ProductNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtAmountNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderDetails.txtAmountColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtAmountNull()
            Me(Me.tabletblPrintOrderDetails.txtAmountColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsAmountNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderDetails.AmountColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetAmountNull()
            Me(Me.tabletblPrintOrderDetails.AmountColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtPriceOutNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderDetails.txtPriceOutColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtPriceOutNull()
            Me(Me.tabletblPrintOrderDetails.txtPriceOutColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsPriceOutNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderDetails.PriceOutColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetPriceOutNull()
            Me(Me.tabletblPrintOrderDetails.PriceOutColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IstxtVatNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderDetails.txtVatColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SettxtVatNull()
            Me(Me.tabletblPrintOrderDetails.txtVatColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsVatNull() As Boolean
            Return Me.IsNull(Me.tabletblPrintOrderDetails.VatColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetVatNull()
            Me(Me.tabletblPrintOrderDetails.VatColumn) = Global.System.Convert.DBNull
        End Sub
    End Class
    
    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class tblPrintOrderRowChangeEvent
        Inherits Global.System.EventArgs
        
        Private eventRow As tblPrintOrderRow
        
        Private eventAction As Global.System.Data.DataRowAction
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub New(ByVal row As tblPrintOrderRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Row() As tblPrintOrderRow
            Get
                Return Me.eventRow
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
    
    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class tblPrintOrderExtrafieldsRowChangeEvent
        Inherits Global.System.EventArgs
        
        Private eventRow As tblPrintOrderExtrafieldsRow
        
        Private eventAction As Global.System.Data.DataRowAction
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub New(ByVal row As tblPrintOrderExtrafieldsRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Row() As tblPrintOrderExtrafieldsRow
            Get
                Return Me.eventRow
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
    
    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class tblPrintOrderCompanyRowChangeEvent
        Inherits Global.System.EventArgs
        
        Private eventRow As tblPrintOrderCompanyRow
        
        Private eventAction As Global.System.Data.DataRowAction
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub New(ByVal row As tblPrintOrderCompanyRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Row() As tblPrintOrderCompanyRow
            Get
                Return Me.eventRow
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
    
    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class tblPrintOrderDetailsRowChangeEvent
        Inherits Global.System.EventArgs
        
        Private eventRow As tblPrintOrderDetailsRow
        
        Private eventAction As Global.System.Data.DataRowAction
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub New(ByVal row As tblPrintOrderDetailsRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Row() As tblPrintOrderDetailsRow
            Get
                Return Me.eventRow
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
End Class
