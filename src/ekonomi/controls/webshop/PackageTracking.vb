Namespace ekonomi.controls.webshop
    ''' <summary>
    ''' Links to a carrier's tracking page. Each carrier's address is an appSettings format string,
    ''' PackageTracking.Schenker / .FedEx / .HTD, with {0} for the shipment id.
    ''' </summary>
    Public Class PackageTracking
        Public Enum tTrackingType
            Unknown
            Schenker
            FedEx
            HTD
        End Enum

        ''' <summary>
        ''' Empty for Unknown or a carrier with no address set.
        ''' </summary>
        Public Shared Function TrackingURL(ShipmentId As String, TrackingType As tTrackingType) As String
            If TrackingType = tTrackingType.Unknown Then Return ""
            Dim format As String = Global.System.Configuration.ConfigurationManager.AppSettings("PackageTracking." & TrackingType.ToString)
            If String.IsNullOrEmpty(format) Then Return ""
            Return String.Format(format, Uri.EscapeDataString(ShipmentId))
        End Function
    End Class
End Namespace
