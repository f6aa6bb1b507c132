' Creates the site search box as a control. SearchControl returns a placeholder label when the
' GoogleSearch site function is not allowed. Otherwise it loads the search user control by path
' and uses reflection to copy the language, button and watermark options plus the current host
' onto it.
Namespace Handlers.SiteFunctions.Controls
<Serializable()>
Public Class GoogleSearch
    Inherits System.Web.UI.Page

#Region "Members"
    Dim _GlobalData As DataTypes.GlobalData = Nothing
    ''' <summary>
    ''' Has no default, so 0 is passed unless set.
    ''' </summary>
    Dim _LanguageId As Integer
    Dim _IsMobile As Boolean = False
    ''' <summary>
    ''' By default the button and watermark are shown and the watermark text is empty; these values
    ''' are forwarded unchanged.
    ''' </summary>
    Dim _ButtonShow As Boolean = True
    Dim _WatermarkShow As Boolean = True
    Dim _WatermarkText As String = ""

#End Region

#Region "Properties"
    Public WriteOnly Property GlobalData As DataTypes.GlobalData
        Set(value As DataTypes.GlobalData)
            _GlobalData = value
        End Set
    End Property
    Public Property LanguageId As Integer
        Get
            Return _LanguageId
        End Get
        Set(value As Integer)
            _LanguageId = value
        End Set
    End Property
    Public Property IsMobile As Boolean
        Get
            Return _IsMobile
        End Get
        Set(value As Boolean)
            _IsMobile = value
        End Set
    End Property
    Public Property ButtonShow As Boolean
        Get
            Return _ButtonShow
        End Get
        Set(value As Boolean)
            _ButtonShow = value
        End Set
    End Property
    Public Property WatermarkShow As Boolean
        Get
            Return _WatermarkShow
        End Get
        Set(value As Boolean)
            _WatermarkShow = value
        End Set
    End Property
    Public Property WatermarkText As String
        Get
            Return _WatermarkText
        End Get
        Set(value As String)
            _WatermarkText = value
        End Set
    End Property
#End Region

#Region "Functions"
    ''' <summary>
    ''' Get search control
    ''' </summary>
    Public Function SearchControl() As System.Web.UI.Control
        Dim intLocation As Integer = 0
        Dim cSettingsSiteFunctions As New DataTypes.Settings.SiteFunctions(False)

        Try

            ' When the function is disabled the result is a visible label with CSS class obs, not
            ' an empty control or an exception.
            If Not cSettingsSiteFunctions.IsFunctionAllowed(SiteFunctionType.GoogleSearch) Then Return New System.Web.UI.WebControls.Label With {.CssClass = "obs", .Text = "[Function not active!]"}

            Dim uscControl As New System.Web.UI.UserControl
            uscControl = LoadControl("~/UserControls/SiteFunctions/GoogleSearch01/GoogleSearch01.ascx")
            ' The loaded control must have public settable properties with these exact names. A
            ' missing one makes GetProperty return Nothing and SetValue throw, which the Catch
            ' wraps.
            uscControl.GetType.GetProperty("LanguageId").SetValue(uscControl, _LanguageId, Nothing)
            uscControl.GetType.GetProperty("ButtonShow").SetValue(uscControl, _ButtonShow, Nothing)
            uscControl.GetType.GetProperty("WatermarkShow").SetValue(uscControl, _WatermarkShow, Nothing)
            uscControl.GetType.GetProperty("WatermarkText").SetValue(uscControl, _WatermarkText, Nothing)
            ' DomainSearch is filled from Functions3DG.URL.GetFullHost, evaluated on each call.
            uscControl.GetType.GetProperty("DomainSearch").SetValue(uscControl, Functions3DG.URL.GetFullHost(False, False), Nothing)

            Return uscControl
        Catch ex As Exception
            ' intLocation is never advanced here, so the marker reads [0]; the inner exception
            ' carries the detail.
            Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.GoogleSearch.SearchControl) [" & intLocation & "] " & ex.Message, ex)
        Finally
            cSettingsSiteFunctions = Nothing
        End Try
    End Function
#End Region


End Class
End Namespace
