' Builds the phone-number sign-up control for the SMS site function. The default property turns a
' comma list of category ids into a category selector, either a hidden field or a drop-down, both
' with ID cCategorySMS. It hands that selector and the language id to the SmsAdd01 user control.
' LanguageId must be set before the property is read, because its value is copied into the user
' control at that moment.
Imports Functions3DG
Imports QuasaDex.DataTypes.SiteFunctions.SMS
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Handlers.SiteFunctions.Controls
  Public Class SMS
    Inherits Page
    Private _LanguageId As Integer = 0, _GlobalData As DataTypes.GlobalData = Nothing, _isMobile As Boolean = False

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


    Public Property isMobile() As Boolean
      Get
        Return _isMobile
      End Get
      Set(value As Boolean)
        _isMobile = value
      End Set
    End Property

    ''' <summary>
    ''' Default property, so an instance is read as sms("3,7"). The selector is chosen in this
    ''' order: with no visible category, a hidden 0; with one requested id, a hidden field with that
    ''' id, visible or not; with exactly one visible category, a hidden field with its id; with
    ''' several requested ids, a drop-down of those that are visible; otherwise a drop-down of all
    ''' visible categories.
    ''' </summary>
    Default ReadOnly Property PhonenumberAdd(Categories As String) As Control
      Get
        ' Each step stores a marker in vidx, so the wrapped exception message shows how far the
        ' build got.
        Dim vidx As Integer = 0
        Try
          vidx = 10
          ' Only digits and commas are kept, so " 3, 7;x" becomes "3,7". A trailing comma, as in
          ' "12,", still splits into two parts and so skips the single-id branch.
          Categories = Text.RegularExpressions.Regex.Replace(Categories, "[^0-9\,]", "")
          vidx = 20
          Dim sccollection As New Category, sccategory As New Control
          vidx = 30
          If Not sccollection.CategoryList.Exists(Function(n) n.Hide = False) Then
            vidx = 40
            sccategory = New HiddenField With {.ID = "cCategorySMS", .Value = 0}
          ElseIf Categories.Length > 0 AndAlso Categories.Split(",").Length = 1 Then
            vidx = 50
            sccategory = New HiddenField With {.ID = "cCategorySMS", .Value = CType(Categories, Integer)}
          Else

            If sccollection.CategoryList.FindAll(Function(n) n.Hide = False).Count = 1 Then
              vidx = 60
              sccategory = New HiddenField With {.ID = "cCategorySMS", .Value = sccollection.CategoryList.Find(Function(n) n.Hide = False).CategoryId}
            ElseIf Categories.Split(",").Length > 1 Then
              vidx = 70
              sccategory = New DropDownList With {.ID = "cCategorySMS"}
              ' The loop variable converts each part to Integer. The drop-down follows the order
              ' of the request, so "7,3" lists 7 before 3, and hidden or unknown ids are dropped.
              For Each catid As Integer In Categories.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                vidx = 80
                If sccollection.CategoryList.Exists(Function(n) n.Hide = False And n.CategoryId = catid) Then
                  Dim scfound As Category = sccollection.CategoryList.Find(Function(n) n.CategoryId = catid)
                  CType(sccategory, DropDownList).Items.Add(New ListItem(scfound.Name, scfound.CategoryId))
                End If
              Next
            Else
              vidx = 90
              sccategory = New DropDownList With {.ID = "cCategorySMS"}
              CType(sccategory, DropDownList).DataSource = sccollection.CategoryList.FindAll(Function(n) n.Hide = False)
              CType(sccategory, DropDownList).DataTextField = "Name"
              CType(sccategory, DropDownList).DataValueField = "CategoryId"
              CType(sccategory, DropDownList).DataBind()
            End If

          End If
          vidx = 100
          Dim scdefaultcontrol As New UserControl
          scdefaultcontrol = LoadControl("~/UserControls/SiteFunctions/SmsAdd01/SmsAdd01.ascx")
          ' Both properties are set by reflection, by name, so the loaded control must expose
          ' LanguageId and Category or the call fails and is rethrown with marker 100.
          scdefaultcontrol.GetType().GetProperty("LanguageId").SetValue(scdefaultcontrol, _LanguageId, Nothing)
          scdefaultcontrol.GetType().GetProperty("Category").SetValue(scdefaultcontrol, sccategory, Nothing)
          Return scdefaultcontrol
        Catch ex As Exception
          Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.SMS.PhonenumberAdd) [" & vidx & "] " & ex.Message, ex)
        End Try
      End Get
    End Property
  End Class
End Namespace
