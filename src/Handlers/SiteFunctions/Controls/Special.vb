' Loads the customer-specific user control recorded for SpecialId and passes it the language id
' and the Variables string. LanguageId, SpecialId and Variables must all be set before
' SpecialControl is read.
Imports Functions3DG
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Handlers.SiteFunctions.Controls
  Public Class Special
    Inherits Page
    Private _LanguageId As Integer
    Private _GlobalData As DataTypes.GlobalData = Nothing
    Private _SpecialId As Integer = 0, _Variables As String = ""
    Public Property LanguageId() As Integer
      Get
        Return _LanguageId
      End Get
      Set(value As Integer)
        _LanguageId = value
      End Set
    End Property
    Public WriteOnly Property GlobalData As DataTypes.GlobalData
      Set(value As DataTypes.GlobalData)
        _GlobalData = value
      End Set
    End Property
    Public Property SpecialId() As Integer
      Get
        Return _SpecialId
      End Get
      Set(value As Integer)
        _SpecialId = value
      End Set
    End Property
    Public Property Variables() As String
      Get
        Return _Variables
      End Get
      Set(value As String)
        _Variables = value
      End Set
    End Property
    ReadOnly Property SpecialControl As Control
      Get
        Dim vidx As Integer = 0
        Try
          Dim scspecial As New DataTypes.SiteFunctions.Special
          ' An unknown SpecialId gives a visible error label instead of an exception, so the page
          ' still renders.
          If scspecial.SpecialList.Exists(Function(n) n.SpecialId = _SpecialId) = False Then
            Return New Label With {.Text = "Error! Specialsolution not found!"}
          End If
          scspecial = scspecial.SpecialList.Find(Function(n) n.SpecialId = _SpecialId)
          Dim sccontrol As New UserControl
          ' The site-rooted path joins the base folder name, the special-solution folder and the
          ' file name stored on the found record with slashes.
          sccontrol = LoadControl("/" & Files.BaseFolderName & "/" & Files.Special & "/" & scspecial.CustomerFile)
          ' LanguageId, Variables and ReturnValues are reached by reflection, by name, so the
          ' customer control must expose all three, or the call fails and is rethrown inside a
          ' wrapping exception.
          sccontrol.GetType().GetProperty("LanguageId").SetValue(sccontrol, _LanguageId, Nothing)
          sccontrol.GetType().GetProperty("Variables").SetValue(sccontrol, _Variables, Nothing)
          Dim script As String = ""
          script = sccontrol.GetType().GetProperty("ReturnValues").GetValue(sccontrol, Nothing)
          Return sccontrol
        Catch ex As Exception
          Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.Special.SpecialControl) [" & vidx & "] " & ex.Message, ex)
        End Try
      End Get
    End Property
  End Class
End Namespace
