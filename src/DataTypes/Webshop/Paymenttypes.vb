Imports System.Collections.Generic
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports Functions3DG
Imports QuasaDex.Provider

Namespace DataTypes.Webshop
	<Serializable> Public Class Paymenttypes
#Region " Class Member Declarations "
		Private tData As New DataProvider
		Private _PaymentId As Integer
		Private _Name As String
		Private _TextId As Integer
		Private _Company As String
		Private _Pic As String
		Private _Sort As String
		Private _DeliveryTypes As String
		Private _OnlyDomestic As Boolean
		Private _HasSettings As Boolean
		Private _Active As Boolean

#End Region
  Public Sub New()
    'Check the cache for the articles in the webshop
    Dim tCache As New QuasaDex.Functions.Control : tCache.CheckCache()
  End Sub

  ''' <summary>The unique id of the payment type.</summary>
  Public Property PaymentId() As Integer
    Get
      Return _PaymentId
    End Get
    Set(ByVal Value As Integer)
      _PaymentId = Value
    End Set
  End Property
  
  ''' <summary>A name of the payment type</summary>
  Public Property Name() As String
    Get
      Return _Name
    End Get
    Set(ByVal Value As String)
      _Name = Value
    End Set
  End Property

  ''' <summary>Contains the text id in table tbl_textsstandard_webshop for this paymenttype with different names and descriptions.</summary>
  Public Property TextId() As Integer
    Get
      Return _TextId
    End Get
    Set(ByVal Value As Integer)
      _TextId = Value
    End Set
  End Property

  ''' <summary>The company of the payment type.
  ''' <example>
  ''' <code>company="" name="check"</code>
  ''' </example></summary>
  Public Property Company() As String
    Get
      Return _Company
    End Get
    Set(ByVal Value As String)
      _Company = Value
    End Set
  End Property

  ''' <summary>An imageurl to show the paymentlogo.</summary>
  Public Property Pic() As String
    Get
      Return _Pic
    End Get
    Set(ByVal Value As String)
      _Pic = Value
    End Set
  End Property

  ''' <summary>A sort id to sort the paymenttypes</summary>
  Public Property Sort() As String
    Get
      Return _Sort
    End Get
    Set(ByVal Value As String)
      _Sort = Value
    End Set
  End Property

  ''' <summary>All valid deliverytypeid for this payment:</summary>
  ''' <example><code>1/2/3</code>meaning
  ''' <code>1</code> mail 
  ''' <code>2</code> personal 
  ''' <code>3</code> transport company
  ''' </example>
  Public Property DeliveryTypes() As String
    Get
      Return _DeliveryTypes
    End Get
    Set(ByVal Value As String)
      _DeliveryTypes = Value
    End Set
  End Property

  ''' <summary>If this payment will only be handled on domestic sales</summary>
  Public Property OnlyDomestic() As Boolean
    Get
      Return _OnlyDomestic
    End Get
    Set(ByVal Value As Boolean)
      _OnlyDomestic = Value
    End Set
  End Property

  ''' <summary>Deprecated Otherwise it is handled as a pay on delivery.
  ''' TRUE doesn't work/exist, so script developers does not work</summary>
  Public Property HasSettings() As Boolean
    Get
      Return _HasSettings
    End Get
    Set(ByVal Value As Boolean)
      _HasSettings = Value
    End Set
  End Property

  ''' <summary>If this payment is active.</summary>
  Public Property Active() As Boolean
    Get
      Return _Active
    End Get
    Set(ByVal Value As Boolean)
      _Active = Value
    End Set
  End Property

  ''' <summary>The name of the payment type with any translated name.</summary>
  Public ReadOnly Property FullName() As String
    Get
      Dim tValue As String = _Name
      Dim tLangId As Integer
      ' Nothing compares equal to "" in VB, so a missing lang parameter keeps the stored name. A
      ' non-numeric lang also keeps the stored name.
      If HttpContext.Current.Request.QueryString("lang") <> "" AndAlso Integer.TryParse(HttpContext.Current.Request.QueryString("lang"), tLangId) Then
        Dim tTextStandard As New TextsStandard
        tTextStandard.LanguageId = tLangId
        ' With a language given, the translated text replaces the name completely rather than
        ' being added to it.
        tValue = tTextStandard.Text(TextsStandardEnum.Standard.Webshop, _TextId)
      End If

      ' Company must not be Nothing here; an empty string adds no suffix.
      If _Company.Length > 0 Then tValue &= " " & _Company
      Return tValue
    End Get
  End Property

  ''' <summary>A generic list with all paymentTypes</summary>
  Public ReadOnly Property PaymentTypes As List(Of Paymenttypes)
    Get
      Try
        ' The list is built once and shared by every request through this cache key. Callers get
        ' the same list instance, so changing it changes what all requests see.
        If HttpContext.Current.Cache("DataTypes.Webshop.Paymenttypes") Is Nothing Then
          'Connect to the admin database
          tData.SetConnection(DataProvider.ConnectionType.Admin)

          tData.objConn.Open()
          ' There is no filter or ORDER BY, so inactive types are included and order is whatever
          ' the database returns.
          Dim SQL As String = "SELECT id, Name, TextId, Company, Pic, Sort, DeliveryTypes, OnlyDomestic, HasSettings, Active FROM tbl_Webshop_PaymentTypes "
          Dim myDataAdapter = New SqlDataAdapter(SQL, tData.objConn)
          Dim tblResult As New DataSet()
          myDataAdapter.Fill(tblResult, "tblResult")
          myDataAdapter.Dispose()
          tData.objConn.Close()

          Dim tLst As New List(Of Paymenttypes)
          For Each tblRow As DataRow In tblResult.Tables(0).Rows
            ' Each item runs the constructor, so CheckCache is called once per row.
            Dim tItem As New Paymenttypes
            ' CInt, CStr and CBool throw on DBNull, so these columns must hold values. Any such
            ' failure is wrapped below.
            tItem.PaymentId = CInt(tblRow("id"))
            tItem.Name = CStr(tblRow("Name"))
            tItem.TextId = CInt(tblRow("TextId"))
            tItem.Company = CStr(tblRow("Company"))
            tItem.Pic = CStr(tblRow("Pic"))
            tItem.Sort = CStr(tblRow("Sort"))
            tItem.DeliveryTypes = CStr(tblRow("DeliveryTypes"))
            tItem.OnlyDomestic = CBool(tblRow("OnlyDomestic"))
            tItem.HasSettings = CBool(tblRow("HasSettings"))
            tItem.Active = CBool(tblRow("Active"))

            tLst.Add(tItem)
          Next

          ' The expiration is sliding only, so database edits show up only after the entry sits
          ' unused for CacheExpire.
          HttpContext.Current.Cache.Insert("DataTypes.Webshop.Paymenttypes", tLst, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)

        End If
        Return CType(HttpContext.Current.Cache("DataTypes.Webshop.Paymenttypes"), List(Of Paymenttypes))
      Catch ex As Exception
        ' The original exception is kept as InnerException.
        Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Paymenttypes.PaymentTypes) " & ex.Message, ex)
      Finally
        ' This runs on both paths. Closing an already closed SqlConnection is harmless.
        tData.objConn.Close()
      End Try
    End Get
  End Property

End Class
End Namespace
