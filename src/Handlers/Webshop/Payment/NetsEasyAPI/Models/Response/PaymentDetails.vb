Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Response
    ''' <summary>
    ''' MaskedPan and ExpiryDate are kept as the provider sends them, with no parsing.
    ''' </summary>
    Public Class CardDetails
        <JsonProperty("maskedPan")>
        Public Property MaskedPan As String
        <JsonProperty("expiryDate")>
        Public Property ExpiryDate As String
    End Class

    ''' <summary>
    ''' DueDate is a plain String, so no date conversion happens here.
    ''' </summary>
    Public Class InvoiceDetails
        ''' <summary>
        ''' The day were the latest payment is expected to occure, i.e. the day on the invoice
        ''' </summary>
        <JsonProperty("dueDate")>
        Public Property DueDate As String
        ''' <summary>
        ''' The id number of the invoice
        ''' </summary>
        <JsonProperty("invoiceNumber")>
        Public Property InvoiceNumber As String
        ''' <summary>
        ''' OCR number (billing number) if exists
        ''' </summary>
        <JsonProperty("ocr")>
        Public Property Ocr As String
        ''' <summary>
        ''' Pdf Link of the invoice
        ''' </summary>
        <JsonProperty("pdfLink")>
        Public Property PdfLink As String

    End Class

    ''' <summary>
    ''' Each details object is Nothing when absent from the JSON.
    ''' </summary>
    Public Class PaymentDetails
        <JsonProperty("cardDetails")>
        Public Property CardDetails As CardDetails
        <JsonProperty("invoiceDetails")>
        Public Property InvoiceDetails As InvoiceDetails
        <JsonProperty("paymentMethod")>
        Public Property PaymentMethod As String
        <JsonProperty("paymentType")>
        Public Property PaymentType As String
    End Class
End Namespace
