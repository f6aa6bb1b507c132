' Builds, for one language, the ASP.NET controls for the webshop's extra checkout fields, each
' paired with a validator where one is needed. The Fields property reads every field definition
' from DataTypes.Webshop.AdditionalFields and keeps those whose Language equals LanguageId. It
' then maps each field type to a matching control. Mandatory text boxes get a
' RequiredFieldValidator, and mandatory checkboxes get a container holding a client script and a
' CustomValidator. All validators use the "vgCheckOut" validation group, so the page must validate
' with that group for them to fire. A Step counter records progress and is written into the
' wrapping exception's message.
Imports System.Web.HttpContext
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Functions3DG.TextsStandardEnum
Imports QuasaDex.DataTypes.SiteFunctions.Forms.Fields

Namespace Handlers.Webshop
Partial Public Class CheckOutHandler
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each instance holds one field's definition together with its built control and optional
    ''' validator. Set LanguageId before reading Fields, because the filter and every resulting
    ''' entry use it.
    ''' </summary>
    <Serializable()>
    Public Class AdditionalFields
        Public Property LanguageId() As Integer
        Public Property FieldId() As Integer = 0
        Public Property Headline() As String
        Public Property FieldControl() As Control = Nothing
        Public Property RFV() As Control = Nothing
        Public Property Type() As DataTypes.SiteFunctions.Forms.Fields.tFieldType
        Public ReadOnly Property Fields() As List(Of CheckOutHandler.AdditionalFields)
            Get
                ' Updated before each stage so that a failure reports where it happened; for
                ' example, "[50]" means building a single-line text box failed.
                Dim [Step] As Integer = 0
                Try
                    [Step] = 1
                    Dim List As New List(Of CheckOutHandler.AdditionalFields)

                    [Step] = 10
                    For Each objTAdditionalFields As DataTypes.Webshop.AdditionalFields In New DataTypes.Webshop.AdditionalFields().Fields.FindAll(Function(ByVal n As DataTypes.Webshop.AdditionalFields) n.Language = _LanguageId)
                        [Step] = 20
                        ' A field type with no matching Case below still goes into the list, but
                        ' its FieldControl and RFV stay Nothing.
                        Dim AddField As New AdditionalFields
                        With AddField
                            .LanguageId = _LanguageId
                            .FieldId = objTAdditionalFields.FieldsId
                            .Headline = objTAdditionalFields.Name
                            .Type = objTAdditionalFields.FieldType
                        End With

                        [Step] = 30
                        ' For example, FieldsId 7 gives "Addition7". Validators refer to this ID,
                        ' and the checkbox script matches rendered ids that end with it.
                        Dim ControlId As String = "Addition" & objTAdditionalFields.FieldsId
                        Select Case objTAdditionalFields.FieldType
                            Case tFieldType.Hidden
                                [Step] = 40
                                AddField.FieldControl = New HiddenField With {.ID = ControlId, .Value = objTAdditionalFields.FieldValues(0).ReturnValue}

                            Case tFieldType.TextboxSingleline
                                [Step] = 50
                                Dim fld As New TextBox With {.ID = ControlId}
                                ' Only a positive width is applied; zero keeps the control's
                                ' default width.
                                If objTAdditionalFields.Width > 0 Then fld.Width = objTAdditionalFields.Width
                                ' The first stored value becomes the initial text; with no values
                                ' the box starts empty.
                                If objTAdditionalFields.FieldValues.Count > 0 Then fld.Text = objTAdditionalFields.FieldValues(0).ReturnValue
                                If objTAdditionalFields.JavascriptEvent.Length > 0 Then fld.Attributes.Add("onchange", objTAdditionalFields.JavascriptEvent)
                                AddField.FieldControl = fld
                                ' Only the two text box types get a RequiredFieldValidator.
                                ' Mandatory dropdowns and option lists get none here.
                                If objTAdditionalFields.Mandatory Then AddField.RFV = GetRequiredFieldValidator(fld.ID)

                            Case tFieldType.TextboxMultiline
                                [Step] = 60
                                Dim fld As New TextBox With {.ID = ControlId, .TextMode = TextBoxMode.MultiLine}
                                If objTAdditionalFields.Width > 0 Then fld.Width = objTAdditionalFields.Width
                                If objTAdditionalFields.Height > 0 Then fld.Height = objTAdditionalFields.Height
                                If objTAdditionalFields.FieldValues.Count > 0 Then fld.Text = objTAdditionalFields.FieldValues(0).ReturnValue
                                If objTAdditionalFields.JavascriptEvent.Length > 0 Then fld.Attributes.Add("onchange", objTAdditionalFields.JavascriptEvent)
                                AddField.FieldControl = fld
                                If objTAdditionalFields.Mandatory Then AddField.RFV = GetRequiredFieldValidator(fld.ID)

                            Case tFieldType.Dropdown
                                [Step] = 70
                                Dim fld As New DropDownList With {.ID = ControlId}
                                If objTAdditionalFields.Width > 0 Then fld.Width = objTAdditionalFields.Width
                                If objTAdditionalFields.JavascriptEvent.Length > 0 Then fld.Attributes.Add("onchange", objTAdditionalFields.JavascriptEvent)
                                ' Each stored value becomes one item that shows Text and posts
                                ' back ReturnValue, in the stored order.
                                For Each objTAdditionalFieldsValue As DataTypes.Webshop.AdditionalFields.Values In objTAdditionalFields.FieldValues
                                    fld.Items.Add(New ListItem(objTAdditionalFieldsValue.Text, objTAdditionalFieldsValue.ReturnValue))
                                Next
                                AddField.FieldControl = fld

                            Case tFieldType.Checkbox
                                [Step] = 80
                                Dim fld As New CheckBox With {.ID = ControlId}
                                ' A checkbox reacts on click rather than on change, so the script
                                ' is bound to onclick.
                                If objTAdditionalFields.JavascriptEvent.Length > 0 Then fld.Attributes.Add("onclick", objTAdditionalFields.JavascriptEvent)
                                AddField.FieldControl = fld
                                If objTAdditionalFields.Mandatory Then AddField.RFV = GetCustomFieldvalidatorCheckbox(fld.ID)

                            Case tFieldType.Options
                                [Step] = 90
                                ' Flow layout with horizontal direction renders the options side
                                ' by side with no table around them.
                                Dim fld As New RadioButtonList With {.ID = ControlId, .RepeatLayout = RepeatLayout.Flow, .RepeatDirection = RepeatDirection.Horizontal}
                                For Each objTAdditionalFieldsValue As DataTypes.Webshop.AdditionalFields.Values In objTAdditionalFields.FieldValues
                                    fld.Items.Add(New ListItem(objTAdditionalFieldsValue.Text, objTAdditionalFieldsValue.ReturnValue))
                                Next
                                ' The handler is put on each item rather than on the list, so
                                ' clicking any single option triggers it.
                                If objTAdditionalFields.JavascriptEvent.Length > 0 Then
                                    For Each item As ListItem In fld.Items
                                        item.Attributes.Add("onClick", objTAdditionalFields.JavascriptEvent)
                                    Next
                                End If
                                AddField.FieldControl = fld
                        End Select
                        [Step] = 100
                        List.Add(AddField)

                    Next
                    [Step] = 200
                    Return List
                Catch ex As Exception
                    ' The original exception is kept as the inner exception, and its message is
                    ' appended after the step number.
                    Throw New Exception("Unable to get additional fields (Handlers.Webshop.CheckOutHandler.AdditionalFields.Fields) [" & [Step] & "] " & ex.Message, ex)
                End Try
            End Get
        End Property

        Private Function GetRequiredFieldValidator(ControlToValidate As String) As RequiredFieldValidator
            ' Setting ForeColor to Nothing leaves no inline color, so the "*" marker is styled
            ' only by the "obs" CSS class. Dynamic display takes up space only when the error
            ' shows.
            Return New RequiredFieldValidator With {.CssClass = "obs", .ErrorMessage = "*", .ForeColor = Nothing, .SetFocusOnError = True, .Display = ValidatorDisplay.Dynamic, .ValidationGroup = "vgCheckOut", .ControlToValidate = ControlToValidate}
        End Function

        ''' <summary>
        ''' A required checkbox cannot use a RequiredFieldValidator, so this pairs a generated
        ''' client function with a CustomValidator. The result is returned as one container so it
        ''' fits into the single RFV slot.
        ''' </summary>
        Private Function GetCustomFieldvalidatorCheckbox(ControlId As String) As Control
            Dim Control As New Control
            ' The script starts with IsValid set to false. It scans every input on the page and
            ' copies the checked state of any checkbox whose id ends with ControlId, because the
            ' rendered id carries naming-container prefixes. If no checkbox matches, validation
            ' fails; if several match, the last one decides.
            Control.Controls.Add(New Literal With {.Text = "<script type=""text/javascript"">" & Chr(13) & Chr(10) & "function CheckValid" & ControlId & "(source, clientside_arguments) { " & Chr(13) & Chr(10) & "clientside_arguments.IsValid = false;" & "var FindField = '" & ControlId & "';" & "var e = document.getElementsByTagName('input');" & Chr(13) & Chr(10) & "for (var i = 0; i < e.length; i++) {" & "if (e[i].type == 'checkbox' && e[i].id.substr(e[i].id.length - FindField.length) == FindField) { clientside_arguments.IsValid = e[i].checked; }" & "}" & Chr(13) & Chr(10) & "}" & Chr(13) & Chr(10) & "</script>"})
            ' No ControlToValidate is set, so the client function runs on each validation of the
            ' group regardless of which field changed.
            Control.Controls.Add(New CustomValidator With {.CssClass = "obs", .ErrorMessage = "*", .ForeColor = Nothing, .Display = ValidatorDisplay.Dynamic, .ValidationGroup = "vgCheckOut",
                                                           .ClientValidationFunction = "CheckValid" & ControlId})

            Return Control
        End Function

    End Class

End Class
End Namespace
