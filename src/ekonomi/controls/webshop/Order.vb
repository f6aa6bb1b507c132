Namespace ekonomi.controls.webshop
    Public Class Order
        ''' <summary>
        ''' The PDF kind passed as ?s= to the order report; numbered as the report's own
        ''' Reports.Webshop.Order.tReportType.
        ''' </summary>
        Public Enum tPdfReportType
            DeliveryNote = 2
            DeliveryNoteSend = 6
        End Enum
    End Class
End Namespace
