Imports ErrorHandler
Imports System.Collections.Generic
Imports System.IO
Imports System.Web
Imports QuasaDex.DataTypes.SiteFunctions
Imports QuasaDex.DataTypes
Imports QuasaDex.Functions.Files
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports QuasaDex.Functions
Imports System.Web.UI
Imports Functions3DG

Namespace Handlers.SiteFunctions.Controls
	''' <summary>
	''' Page-derived helper that builds a visitor form from a stored form definition chosen by
	''' FormsId and later reads the posted controls back to mail, and optionally save, the answers.
	''' FormControl gives every input the ID "Field" plus the field id, and SolveForm depends on
	''' that prefix to find the inputs again on postback.
	''' </summary>
	Public Class Forms
		Inherits System.Web.UI.Page

#Region "Declarations"

		''' <summary>
		''' Only reachable through the write-only GlobalData property. FormControl writes to it when
		''' UseCaptcha is true, so it must be assigned before FormControl is read in that case.
		''' </summary>
		Private _GlobalData As DataTypes.GlobalData = Nothing
		Private _LanguageId As Integer

		Private _IsMobile As Boolean = False
		''' <summary>
		''' Selects the form definition in both FormControl and SendForm. It is also part of every
		''' validation group name, so a page can validate two forms separately.
		''' </summary>
		Private _FormsId As Integer = 0

		Private _UseCaptcha As Boolean = False

#End Region

#Region "Properties"

		Public WriteOnly Property GlobalData As DataTypes.GlobalData
			Set(value As DataTypes.GlobalData)
				_GlobalData = value
			End Set
		End Property

		Public Property LanguageId() As Integer
			Set(ByVal value As Integer)
				_LanguageId = value
			End Set
			Get
				Return _LanguageId
			End Get
		End Property

		Public Property IsMobile() As Boolean
			Set(ByVal value As Boolean)
				_IsMobile = value
			End Set
			Get
				Return _IsMobile
			End Get
		End Property

		Public Property FormsId() As Integer
			Set(ByVal value As Integer)
				_FormsId = value
			End Set
			Get
				Return _FormsId
			End Get
		End Property

		Public Property UseCaptcha() As Boolean
			Set(ByVal value As Boolean)
				_UseCaptcha = value
			End Set
			Get
				Return _UseCaptcha
			End Get
		End Property

		''' <summary>
		''' Each read builds a new control tree from the definition whose FormsId matches. It
		''' returns Nothing when no such form exists. errPos records the last step reached so the
		''' wrapped exception names it.
		''' </summary>
		Public ReadOnly Property FormControl() As System.Web.UI.Control
			Get
				Dim errPos As Integer = 0
				Try
					errPos = 10
					' This instance only gives access to FormsList. It is replaced by the matching
					' entry once the existence check has passed.
					Dim MyForm As New QuasaDex.DataTypes.SiteFunctions.Forms
					If Not MyForm.FormsList.Exists(Function(n As QuasaDex.DataTypes.SiteFunctions.Forms)
														Return n.FormsId = _FormsId
													End Function) Then
						Return Nothing
					End If

					' The captcha and jQuery flags go to shared page data, not to the control, so
					' the hosting page can add the scripts they need.
					If UseCaptcha Then
						_GlobalData.useCaptcha = True
						_GlobalData.jQuery = True
					End If

					errPos = 20
					MyForm = MyForm.FormsList.Find(Function(n As QuasaDex.DataTypes.SiteFunctions.Forms)
													   Return n.FormsId = _FormsId
												   End Function)

					errPos = 30
					Dim MyControl As New System.Web.UI.Control

					For Each MyField As QuasaDex.DataTypes.SiteFunctions.Forms.Fields In MyForm.FormFields
						errPos = 40
						Dim MyDiv As New HtmlGenericControl("div")
						' For field 7 of type TextboxSingleline marked mandatory, the class
						' becomes "SendFormField SendFormField7
						' SendFormFieldType_TextboxSingleline SendFormField_Mandatory".
						MyDiv.Attributes.Add("class", "SendFormField SendFormField" & MyField.FieldsId & " SendFormFieldType_" & MyField.FieldType.ToString & If(MyField.Mandatory, " SendFormField_Mandatory", ""))

						errPos = 50
						' Hidden and Subject fields render no label div. Every other type gets one
						' before its input div.
						Select Case MyField.FieldType
							Case DataTypes.SiteFunctions.Forms.Fields.tFieldType.Hidden, DataTypes.SiteFunctions.Forms.Fields.tFieldType.Subject
							Case Else
								Dim MyDivLabel As New HtmlGenericControl("div")
								MyDivLabel.Attributes.Add("class", "SendFormFieldLabel SendFormFieldLabel" & MyField.FieldsId)

								' A DivText field whose first value is not empty shows that value
								' as a Literal, so its markup is output as written. Otherwise the
								' field name is shown in a Label. The AndAlso chain keeps the
								' index from being read on an empty value list.
								If MyField.FieldType = DataTypes.SiteFunctions.Forms.Fields.tFieldType.DivText AndAlso MyField.FieldValues.Count > 0 AndAlso MyField.FieldValues(0).ReturnValue.Length > 0 Then
									MyDivLabel.Controls.Add(New Literal With {.Text = MyField.FieldValues(0).ReturnValue})
								Else
									MyDivLabel.Controls.Add(New Label With {.Text = MyField.Name})
								End If
								MyDiv.Controls.Add(MyDivLabel)
						End Select

						errPos = 60
						Dim MyDivField As New HtmlGenericControl("div")
						MyDivField.Attributes.Add("class", "SendFormFieldField SendFormFieldField" & MyField.FieldsId)

						errPos = 70
						Select Case MyField.FieldType
							Case DataTypes.SiteFunctions.Forms.Fields.tFieldType.Hidden
								errPos = 80
								' The first value, or an empty string, is posted back unchanged.
								' For Subject fields, SendForm later uses this value as the mail
								' subject.
								MyDivField.Controls.Add(New HiddenField With {.ID = "Field" & MyField.FieldsId, .Value = If(MyField.FieldValues.Count > 0, MyField.FieldValues(0).ReturnValue, "")})

							Case DataTypes.SiteFunctions.Forms.Fields.tFieldType.Subject
								errPos = 85
								MyDivField.Controls.Add(New HiddenField With {.ID = "Field" & MyField.FieldsId, .Value = If(MyField.FieldValues.Count > 0, MyField.FieldValues(0).ReturnValue, "")})

							Case DataTypes.SiteFunctions.Forms.Fields.tFieldType.TextboxSingleline, DataTypes.SiteFunctions.Forms.Fields.tFieldType.DatePicker
								errPos = 90
								' The "Field" plus id naming is the contract that SolveForm parses
								' back into a field id.
								Dim MyTextbox As New TextBox With {.ID = "Field" & MyField.FieldsId}
								' A single-line TextBox renders MaxLength natively, so the
								' property is enough here, unlike the multiline case.
								If MyField.MaxLength > 0 Then
									MyTextbox.MaxLength = MyField.MaxLength
								End If
								If MyField.FieldValues.Count > 0 Then MyTextbox.Text = MyField.FieldValues(0).ReturnValue
								' A width of 0 means 100 percent of the container. Any other
								' number becomes a pixel Unit.
								MyTextbox.Width = If(MyField.Width = 0, Unit.Percentage(100), MyField.Width)
								If MyField.JavascriptEvent.Length > 0 Then
									MyTextbox.Attributes.Add("onchange", MyField.JavascriptEvent)
								End If
								If MyField.Placeholder.Length > 0 Then
									MyTextbox.Attributes.Add("placeholder", MyField.Placeholder)
								End If
								MyDivField.Controls.Add(MyTextbox)

								If MyField.Mandatory = True Then
									MyDivField.Controls.Add(GetRequiredFieldValidator(MyTextbox.ID))
								End If

								' The date picker is the same textbox with a CalendarExtender
								' attached through the textbox ID. It therefore posts and
								' validates exactly like a single-line field.
								If MyField.FieldType = DataTypes.SiteFunctions.Forms.Fields.tFieldType.DatePicker Then
									Dim MyCalendar As New AjaxControlToolkit.CalendarExtender With {.ID = "calPicker" & MyField.FieldsId}
									MyCalendar.PopupPosition = AjaxControlToolkit.CalendarPosition.BottomLeft
									MyCalendar.TargetControlID = MyTextbox.ID

									MyDivField.Controls.Add(MyCalendar)
								End If

							Case DataTypes.SiteFunctions.Forms.Fields.tFieldType.TextboxMultiline
								errPos = 100
								' A multiline TextBox does not render its MaxLength property, so
								' the limit is written as a maxlength attribute. An onkeyup
								' handler also truncates the text. With MaxLength 200, every
								' keystroke cuts the value back to 200 characters.
								Dim MyTextbox As New TextBox With {.ID = "Field" & MyField.FieldsId, .TextMode = TextBoxMode.MultiLine}
								If MyField.MaxLength > 0 Then
									MyTextbox.Attributes.Add("maxlength", MyField.MaxLength)
									MyTextbox.Attributes.Add("onkeyup", "if(this.value.length > " & MyField.MaxLength & "){this.value = this.value.substr(0," & MyField.MaxLength & ");}")
								End If
								If MyField.FieldValues.Count > 0 Then MyTextbox.Text = MyField.FieldValues(0).ReturnValue
								MyTextbox.Width = If(MyField.Width = 0, Unit.Percentage(100), MyField.Width)
								' A height of 0 becomes 100 percent, the same way as the width.
								MyTextbox.Height = If(MyField.Height = 0, Unit.Percentage(100), MyField.Height)
								If MyField.JavascriptEvent.Length > 0 Then
									MyTextbox.Attributes.Add("onchange", MyField.JavascriptEvent)
								End If
								If MyField.Placeholder.Length > 0 Then
									MyTextbox.Attributes.Add("placeholder", MyField.Placeholder)
								End If
								MyDivField.Controls.Add(MyTextbox)

								If MyField.Mandatory = True Then
									MyDivField.Controls.Add(GetRequiredFieldValidator(MyTextbox.ID))
								End If

							Case DataTypes.SiteFunctions.Forms.Fields.tFieldType.Dropdown
								errPos = 110
								' Dropdowns get no validator, even when marked mandatory. Each
								' FieldValues entry becomes an item whose visible text is Text and
								' whose posted value is ReturnValue.
								Dim MyDropdownlist As New DropDownList With {.ID = "Field" & MyField.FieldsId}
								MyDropdownlist.Width = If(MyField.Width = 0, Unit.Percentage(100), MyField.Width)
								If MyField.JavascriptEvent.Length > 0 Then
									MyDropdownlist.Attributes.Add("onchange", MyField.JavascriptEvent)
								End If
								For Each MyValue As QuasaDex.DataTypes.SiteFunctions.Forms.Values In MyField.FieldValues
									MyDropdownlist.Items.Add(New ListItem(MyValue.Text, MyValue.ReturnValue))
								Next
								MyDivField.Controls.Add(MyDropdownlist)

							Case DataTypes.SiteFunctions.Forms.Fields.tFieldType.Checkbox
								errPos = 120
								Dim MyCheckbox As New CheckBox With {.ID = "Field" & MyField.FieldsId}
								If MyField.JavascriptEvent.Length > 0 Then
									MyCheckbox.Attributes.Add("onclick", MyField.JavascriptEvent)
								End If
								MyDivField.Controls.Add(MyCheckbox)

								' A RequiredFieldValidator cannot target a CheckBox, so a
								' client-side custom validator checks the box instead.
								If MyField.Mandatory = True Then
									MyDivField.Controls.Add(GetCustomFieldvalidatorCheckbox(MyCheckbox.ID))
								End If

							Case DataTypes.SiteFunctions.Forms.Fields.tFieldType.Options
								errPos = 130
								Dim MyOption As New RadioButtonList With {.ID = "Field" & MyField.FieldsId}
								MyOption.RepeatLayout = System.Web.UI.WebControls.RepeatLayout.Table
								MyOption.RepeatDirection = RepeatDirection.Horizontal
								If MyField.JavascriptEvent.Length > 0 Then
									MyOption.Attributes.Add("onchange", MyField.JavascriptEvent)
								End If
								For Each MyValue As QuasaDex.DataTypes.SiteFunctions.Forms.Values In MyField.FieldValues
									MyOption.Items.Add(New ListItem(MyValue.Text, MyValue.ReturnValue))
								Next
								' The first option is preselected only on the initial request, so
								' a posted choice is not overwritten when the tree is rebuilt on
								' postback.
								If Not IsPostBack Then
									MyOption.SelectedIndex = 0
								End If
								MyDivField.Controls.Add(MyOption)

								If MyField.Mandatory = True Then
									MyDivField.Controls.Add(GetRequiredFieldValidator(MyOption.ID))
								End If

							Case DataTypes.SiteFunctions.Forms.Fields.tFieldType.File
								errPos = 140
								Dim MyFile As New FileUpload With {.ID = "Field" & MyField.FieldsId}
								MyFile.Width = If(MyField.Width = 0, Unit.Percentage(100), MyField.Width)
								If MyField.JavascriptEvent.Length > 0 Then
									MyFile.Attributes.Add("onchange", MyField.JavascriptEvent)
								End If
								MyDivField.Controls.Add(MyFile)

								If MyField.Mandatory = True Then
									' The file input must have a client-side value of at least 4
									' characters before the form passes client validation.
									MyDivField.Controls.Add(GetCustomFieldvalidatorValue(MyFile.ID, 4))
								End If
						End Select

						MyDiv.Controls.Add(MyDivField)

						MyControl.Controls.Add(MyDiv)
					Next

					errPos = 200
					' The new UserControl is discarded at once, because LoadControl's result
					' replaces it.
					Dim MyForms01 As New System.Web.UI.UserControl
					MyForms01 = LoadControl("~/UserControls/SiteFunctions/Forms01/Forms01.ascx")
					' Properties are set by reflection, so each property name must exist on the
					' loaded control's type. If one is missing, GetProperty returns Nothing, and
					' the call fails and is reported with errPos 200.
					MyForms01.GetType.GetProperty("LanguageId").SetValue(MyForms01, _LanguageId, Nothing)
					MyForms01.GetType.GetProperty("FormsId").SetValue(MyForms01, _FormsId, Nothing)

					Dim CopyChoice As Boolean = False
					' CopyChoice is true only for UserChoice, letting the visitor decide about a
					' copy. The Yes setting is applied later in SendForm regardless of that
					' choice.
					If MyForm.SenderCopy = QuasaDex.DataTypes.SiteFunctions.Forms.tSenderCopy.UserChoice Then
						CopyChoice = True
					End If
					MyForms01.GetType.GetProperty("CopyChoice").SetValue(MyForms01, CopyChoice, Nothing)

					MyForms01.GetType.GetProperty("Javascript").SetValue(MyForms01, MyForm.Javascript, Nothing)
					' The generated field tree is handed to the user control, which is responsible
					' for placing it in the page.
					MyForms01.GetType.GetProperty("FormControls").SetValue(MyForms01, MyControl, Nothing)
					MyForms01.GetType.GetProperty("UseCaptcha").SetValue(MyForms01, _UseCaptcha, Nothing)

					Return MyForms01
				Catch Excep As Exception
					' The step number is embedded in the message. For example, "[110]" means the
					' failure happened while building a dropdown.
					Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.Forms.FormControl) [" & errPos & "] " & Excep.Message, Excep)
				End Try
			End Get
		End Property

		''' <summary>
		''' The group name is "vgSendForm" plus the form id, for example "vgSendForm3", matching the
		''' custom validators below. Color.Empty leaves no inline colour, so the "obs" class
		''' controls how the "*" marker looks.
		''' </summary>
		Private Function GetRequiredFieldValidator(ControlToValidate As String) As RequiredFieldValidator
			Dim MyRequiredFieldvalidator As New RequiredFieldValidator With {.CssClass = "obs", .ErrorMessage = "*", .ForeColor = System.Drawing.Color.Empty, .SetFocusOnError = True, .Display = ValidatorDisplay.Dynamic, .ValidationGroup = "vgSendForm" & _FormsId, .ControlToValidate = ControlToValidate}

			Return MyRequiredFieldvalidator
		End Function

		''' <summary>
		''' Returns a container holding an inline script that defines CheckValid plus the control
		''' ID, and a CustomValidator that calls that function. No ControlToValidate is set, so the
		''' check runs on every validation of the group.
		''' </summary>
		Private Function GetCustomFieldvalidatorCheckbox(ControlId As String) As System.Web.UI.Control
			Dim MyReturnControl As New System.Web.UI.Control()

			MyReturnControl.Controls.Add(New Literal With {.Text = "<script type=""text/javascript"">" & vbNewLine &
			"function CheckValid" & ControlId & "(source, clientside_arguments) { " & vbNewLine &
			"clientside_arguments.IsValid = false;" &
			"var FindField = '" & ControlId & "';" &
			"var e = document.getElementsByTagName('input');" & vbNewLine &
			"for (var i = 0; i < e.length; i++) {" &
			"if (e[i].type == 'checkbox' && e[i].id.substr(e[i].id.length - FindField.length) == FindField) { clientside_arguments.IsValid = e[i].checked; }}" & vbNewLine &
			"}" & vbNewLine &
"</script>"})

			MyReturnControl.Controls.Add(New CustomValidator With {.CssClass = "obs", .ErrorMessage = "*", .ForeColor = System.Drawing.Color.Empty, .Display = ValidatorDisplay.Dynamic, .ValidationGroup = "vgSendForm" & _FormsId, .ClientValidationFunction = "CheckValid" & ControlId})

			Return MyReturnControl
		End Function

		''' <summary>
		''' Works like the checkbox validator but tests value length on any matching input, whatever
		''' its type. With valueminlength 4, a value of "a.b" (3 characters) is invalid and "a.pdf"
		''' is valid.
		''' </summary>
		Private Function GetCustomFieldvalidatorValue(ControlId As String, Optional valueminlength As Integer = 1) As System.Web.UI.Control
			Dim MyReturnControl As New System.Web.UI.Control()

			MyReturnControl.Controls.Add(New Literal With {.Text = "<script type=""text/javascript"">" & vbNewLine &
			"function CheckValid" & ControlId & "(source, clientside_arguments) { " & vbNewLine &
			"clientside_arguments.IsValid = false;" &
			"var FindField = '" & ControlId & "';" &
			"var e = document.getElementsByTagName('input');" & vbNewLine &
			"for (var i = 0; i < e.length; i++) {" &
			"if (e[i].id.substr(e[i].id.length - FindField.length) == FindField) { clientside_arguments.IsValid = (e[i].value.length < " & valueminlength & " ? false : true); }}" & vbNewLine &
			"}" & vbNewLine &
"</script>"})

			MyReturnControl.Controls.Add(New CustomValidator With {.CssClass = "obs", .ErrorMessage = "*", .ForeColor = System.Drawing.Color.Empty, .Display = ValidatorDisplay.Dynamic, .ValidationGroup = "vgSendForm" & _FormsId, .ClientValidationFunction = "CheckValid" & ControlId})

			Return MyReturnControl
		End Function

		''' <summary>
		''' One entry per posted "Field" control, holding the parsed field id and its value as text.
		''' File entries store the saved file name.
		''' </summary>
		<Serializable> Private Class SendFields
			Public Property FieldId As Integer = 0
			Public Property InputValue As String = ""

			Private _IsFile As Boolean = False
			Public Property IsFile As Boolean
				Get
					Return _IsFile
				End Get
				Set(value As Boolean)
					_IsFile = True
				End Set
			End Property
		End Class

		''' <summary>
		''' Reads the posted values, checks mandatory fields, builds an HTML mail, resolves
		''' recipients, sends, and optionally stores the result. On a handled problem it returns
		''' False with the message in Reply; on success it returns True with a localized
		''' confirmation. Unexpected errors are rethrown with the errPos step.
		''' </summary>
		Public Function SendForm(SentForm As ControlCollection, CopySend As Boolean, ByRef Reply As String) As Boolean
			Dim errPos As Integer = 0
			Try
				errPos = 10
				Dim ErrorMessage As String = ""

				Dim MyForm As New QuasaDex.DataTypes.SiteFunctions.Forms

				If Not MyForm.FormsList.Exists(Function(n As QuasaDex.DataTypes.SiteFunctions.Forms)
													Return n.FormsId = _FormsId
												End Function) Then
					Reply = "Form not found!"
					Return False
				End If

				errPos = 20
				MyForm = MyForm.FormsList.Find(Function(n As QuasaDex.DataTypes.SiteFunctions.Forms)
												   Return n.FormsId = _FormsId
											   End Function)

				errPos = 30
				' The form setting Yes forces a sender copy, whatever value the caller passed in.
				If MyForm.SenderCopy = QuasaDex.DataTypes.SiteFunctions.Forms.tSenderCopy.Yes Then
					CopySend = True
				End If

				errPos = 40
				Dim CollectForm As New List(Of SendFields)
				' SolveForm must receive the same rebuilt control tree that FormControl produced,
				' or no field ids will be found.
				SolveForm(SentForm, CollectForm)

				errPos = 50
				If MyForm.FormFields.Exists(Function(n As QuasaDex.DataTypes.SiteFunctions.Forms.Fields)
												Return n.Mandatory = True
											End Function) Then
					errPos = 60
					Dim ExistsContent As Boolean = False
					Dim ExistsContentFieldName As String = ""
					' A mandatory field counts as missing when it has no collected entry, when its
					' value is empty, or when it is a checkbox with the value "False". If "Name"
					' and "Phone" are both missing, Reply becomes "Name, Phone is required!".
					For Each MyField As QuasaDex.DataTypes.SiteFunctions.Forms.Fields In MyForm.FormFields.FindAll(Function(n As QuasaDex.DataTypes.SiteFunctions.Forms.Fields)
																													 Return n.Mandatory = True
																												 End Function)
						Dim FieldId As Integer = MyField.FieldsId
						errPos = 70
						If CollectForm.Exists(Function(n As SendFields)
												  Return n.FieldId = FieldId
											  End Function) Then
							Dim ControlValue As SendFields = CollectForm.Find(Function(n As SendFields)
																				  Return n.FieldId = FieldId
																			  End Function)
							' The empty checkbox branch falls through to the missing-field code.
							' Only a non-empty value reaches Continue For.
							If MyField.FieldType = QuasaDex.DataTypes.SiteFunctions.Forms.Fields.tFieldType.Checkbox AndAlso
								ControlValue.InputValue.ToLower = False.ToString.ToLower Then
							ElseIf Not ControlValue.InputValue Is Nothing AndAlso ControlValue.InputValue.Length > 0 Then
								Continue For
							End If
						End If

						ExistsContent = True
						ExistsContentFieldName &= If(ExistsContentFieldName.Length > 0, ", ", "") & MyField.Name
					Next

					errPos = 90
					If ExistsContent = True Then
						Reply = ExistsContentFieldName & " is required!"
						Return False
					End If
				End If

				errPos = 100
				' Builds the mail body in field order. Posted values go through SafeHTML before
				' insertion. DivText fields act as bold section headings with a larger top margin
				' and no colon.
				Dim MyContent As String = "<h1>" & MyForm.Name & "</h1><div style=""font-family: Calibri, Arial, 'sans-serif';font-size:11pt;"">"
				For Each MyField As QuasaDex.DataTypes.SiteFunctions.Forms.Fields In MyForm.FormFields
					Dim FieldId As Integer = MyField.FieldsId
					Dim My_FieldContent As String = "<div style=""" & If(MyField.FieldType = QuasaDex.DataTypes.SiteFunctions.Forms.Fields.tFieldType.DivText, "margin-top:20px;", "margin-top:5px;") & "font-size:11pt;"">" &
						"<span style=""" & If(MyField.FieldType = QuasaDex.DataTypes.SiteFunctions.Forms.Fields.tFieldType.DivText, "font-weight:bold;", "") & "font-size:11pt;"">" & MyField.Name & If(MyField.FieldType = QuasaDex.DataTypes.SiteFunctions.Forms.Fields.tFieldType.DivText, "", ":") & " </span> "
					If CollectForm.Exists(Function(n As SendFields)
											  Return n.FieldId = FieldId
										  End Function) Then
						Dim ControlValue As SendFields = CollectForm.Find(Function(n As SendFields)
																			  Return n.FieldId = FieldId
																		  End Function)
						' An unchecked checkbox is left out entirely. A checked one shows its
						' first value's ReturnValue, or "Vald" when the field has no values. A
						' Subject value is kept for the mail subject and left out of the body.
						If MyField.FieldType = QuasaDex.DataTypes.SiteFunctions.Forms.Fields.tFieldType.Checkbox AndAlso
							ControlValue.InputValue.ToLower = False.ToString.ToLower Then
							My_FieldContent = ""
						ElseIf MyField.FieldType = QuasaDex.DataTypes.SiteFunctions.Forms.Fields.tFieldType.Checkbox Then
							My_FieldContent &= "<span style=""font-size:11pt;"">" & Functions3DG.Security.SafeHTML(If(MyField.FieldValues.Count > 0, MyField.FieldValues(0).ReturnValue, "Vald"), True, False) & "</span>"
						ElseIf MyField.FieldType = DataTypes.SiteFunctions.Forms.Fields.tFieldType.Subject Then
							ErrorMessage = Functions3DG.Security.SafeHTML(ControlValue.InputValue, True, False)
							My_FieldContent = ""
						Else
							My_FieldContent &= "<span style=""font-size:11pt;"">" & Functions3DG.Security.SafeHTML(ControlValue.InputValue, True, False) & "</span>"
						End If
					End If
					' Entries emptied above get no closing tag, so no stray div is written.
					If My_FieldContent.Length > 0 Then My_FieldContent &= "</div>"
					MyContent &= My_FieldContent
				Next
				' The visitor's host address and the server's local time are added under a rule
				' for tracing.
				MyContent &= "</div><hr /><br />" & HttpContext.Current.Request.UserHostAddress & "<br />" & DateTime.Now.ToString

				errPos = 200
				Dim MySender As New Functions3DG.Mail.Sender

				errPos = 210
				Dim ErrorHandlerTexts As New ErrorHandler

				errPos = 220
				Dim Sendmails As New List(Of String)
				If MyForm.RecipientMail.Length > 0 Then
					errPos = 230
					' Comma-separated lists are split and trimmed, so two addresses separated by
					' ", " give two entries.
					If MyForm.RecipientMail.IndexOf(",") >= 0 Then
						errPos = 240
						For i As Integer = 0 To MyForm.RecipientMail.Split(",").Length - 1
							Sendmails.Add(Trim(MyForm.RecipientMail.Split(",")(i)))
						Next
					Else
						errPos = 250
						Sendmails.Add(Trim(MyForm.RecipientMail))
					End If
					errPos = 260
				End If
				errPos = 270
				' A form field can add recipients chosen by the visitor, split on commas the same
				' way.
				If MyForm.RecipientMailField > 0 Then
					errPos = 280
					Dim FieldId As Integer = MyForm.RecipientMailField
					Dim ControlValue As SendFields = CollectForm.Find(Function(n As SendFields)
																		  Return n.FieldId = FieldId
																	  End Function)
					errPos = 290
					If ControlValue.InputValue.Length > 0 Then
						errPos = 300
						If ControlValue.InputValue.IndexOf(",") >= 0 Then
							errPos = 310
							For i As Integer = 0 To ControlValue.InputValue.Split(",").Length - 1
								Sendmails.Add(Trim(ControlValue.InputValue.Split(",")(i)))
							Next
						Else
							errPos = 320
							Sendmails.Add(Trim(ControlValue.InputValue))
						End If
						errPos = 330
					End If
					errPos = 340
				End If
				errPos = 350
				' The loop runs over a copy so entries can be removed from Sendmails while
				' iterating. Each invalid entry, duplicates included, is removed on its own
				' iteration.
				For Each SendMail As String In New List(Of String)(Sendmails)
					errPos = 360
					If MySender.IsEmail(SendMail) = False Then
						Sendmails.Remove(SendMail)
					End If
				Next
				errPos = 370
				If Sendmails.Count = 0 Then
					Reply = ErrorHandlerTexts.MailAddressMissing
					Return False
				End If
				errPos = 380
				For Each MySendMail As String In Sendmails
					MySender.AddAddress(MySendMail, "", Functions3DG.Mail.Sender.tAddressType.To)
				Next

				errPos = 390
				' The copy goes to the address in the sender field as CC. Any failure is
				' swallowed, so a bad copy address never stops the main mail.
				If CopySend = True Then
					If MyForm.SenderMailField > 0 Then
						Try
							Dim FieldId As Integer = MyForm.SenderMailField
							Dim ControlValue As SendFields = CollectForm.Find(Function(n As SendFields)
																				  Return n.FieldId = FieldId
																			  End Function)

							If MySender.IsEmail(ControlValue.InputValue) Then
								MySender.AddAddress(ControlValue.InputValue, "", Functions3DG.Mail.Sender.tAddressType.CC)
							End If
						Catch ErrExc As Exception
						End Try
					End If
				End If

				errPos = 400
				Dim MyTexts As New DataTypes.TextsStandard
				MyTexts.LanguageId = _LanguageId

				Dim MySettings As New DataTypes.Settings(True)

				errPos = 410
				MySender.UseSystemAddress = False
				MySender.IsHTML = True
				MySender.Priority = System.Net.Mail.MailPriority.Normal
				MySender.FromName = MySettings.Title

				errPos = 420
				' The Subject field's value is used when it is not blank; otherwise the form name
				' is the subject.
				MySender.Subject = If(ErrorMessage.Trim.Length = 0, MyForm.Name, ErrorMessage)
				errPos = 430
				MySender.Message = MyContent

				errPos = 440
				Dim Mail As New QuasaDex.Functions.Mail
				MySender.AddHTML = Mail.HasMailextras
				MySender.Header = Mail.MailHeader
				MySender.CSS = Mail.MailCSS
				MySender.Footer = Mail.MailFooter
				MySender.SMTP_Account = Mail.MailSettings
				Mail = Nothing

				errPos = 450
				If CollectForm.Exists(Function(n As SendFields)
										  Return n.IsFile = True
									  End Function) Then
					errPos = 460
					' Attachments point to the temp upload folder where SolveForm stored each file
					' under its final unique name.
					Dim FilePath As String = HttpContext.Current.Server.MapPath((New Functions.Files)(False))
					Dim FileList As New List(Of String)

					For Each MyFile As SendFields In CollectForm.FindAll(Function(n As SendFields)
																			 Return n.IsFile = True
																		 End Function)
						FileList.Add(FilePath & MyFile.InputValue)
					Next
					MySender.FileAttachment = FileList.ToArray
				End If

				errPos = 500
				' When the visitor's address should be the sender, any CC copy is first sent as
				' its own mail to those addresses using the current account. The original To list
				' is then restored. After that the account is switched to the system SMTP settings
				' from appSettings, with the visitor's address as sender.
				If MyForm.UseSenderMail AndAlso MyForm.SenderMailField > 0 Then
					errPos = 510
					Dim FieldId As Integer = MyForm.SenderMailField
					Dim ControlValue As SendFields = CollectForm.Find(Function(n As SendFields)
																		  Return n.FieldId = FieldId
																	  End Function)
					If MySender.IsEmail(ControlValue.InputValue) Then
						errPos = 520
						If MySender.ToMailCC.Count > 0 Then
							errPos = 530
							Dim KeepOriginalTo As New System.Net.Mail.MailAddressCollection
							For Each MyAddress As System.Net.Mail.MailAddress In MySender.ToMail
								KeepOriginalTo.Add(MyAddress)
							Next
							MySender.ToMail.Clear()
							For Each MyAddress As System.Net.Mail.MailAddress In MySender.ToMailCC
								MySender.ToMail.Add(MyAddress)
							Next
							MySender.ToMailCC.Clear()
							' This extra send happens before the account switch, so the copy goes
							' out through the site's own mail settings.
							MySender.SendMail()
							MySender.ClearAddress()
							For Each MyAddress As System.Net.Mail.MailAddress In KeepOriginalTo
								MySender.ToMail.Add(MyAddress)
							Next
						End If
						errPos = 540
						MySender.SMTP_Account = New Functions3DG.Mail.SMTP With {
							.Server = System.Web.Configuration.WebConfigurationManager.AppSettings("Admin3DG.SystemSMTP.Server"),
							.SSL = CBool(System.Web.Configuration.WebConfigurationManager.AppSettings("Admin3DG.SystemSMTP.SSL")),
							.Port = CInt(System.Web.Configuration.WebConfigurationManager.AppSettings("Admin3DG.SystemSMTP.Port"))
						}
						errPos = 550
						MySender.SMTP_Account.Account = ""
						MySender.SMTP_Account.Address = ControlValue.InputValue
						MySender.FromName = ""
					End If
				End If
				errPos = 570
				' Only this send decides success. A failure returns the error text, and nothing is
				' saved.
				If MySender.SendMail Then
					Reply = MyTexts.Text(Functions3DG.TextsStandardEnum.Standard.Mailsent, Functions3DG.TextsStandardEnum.Webshop.none)
				Else
					Reply = ErrorHandlerTexts.MailSendError
					Return False
				End If
				MySender = Nothing

				errPos = 600
				' The stored record keeps the recipients joined by ", " and the same HTML body
				' that was mailed.
				If MyForm.SaveResult Then
					errPos = 610
					Dim MySaved As New QuasaDex.DataTypes.SiteFunctions.Forms.Saved With {.SavedId = 0}
					MySaved.FormName = MyForm.Name

					MySaved.MailTo = ""
					errPos = 620
					For Each MySend As String In Sendmails
						If MySaved.MailTo.Length > 0 Then MySaved.MailTo &= ", "
						MySaved.MailTo &= MySend
					Next
					errPos = 630
					MySaved.MailContent = MyContent
					errPos = 640
					If CollectForm.Exists(Function(n As SendFields)
											  Return n.IsFile
										  End Function) Then
						errPos = 650
						Dim MyFiles As New QuasaDex.Functions.Files
						Dim FilePath As String = HttpContext.Current.Server.MapPath(MyFiles(False))
						Dim FilePathUser As String = HttpContext.Current.Server.MapPath(MyFiles.Folder_MailFiles)
						Dim Unic_Folder As String
						Dim Unic_Link As String
						' A GUID without dashes names a new subfolder per submission, so files
						' from different submissions cannot overwrite each other.
						Unic_Folder = System.Guid.NewGuid.ToString.Replace("-", "")
						If Not Directory.Exists(FilePathUser) Then Directory.CreateDirectory(FilePathUser)
						FilePathUser &= "\" & Unic_Folder
						If Not Directory.Exists(FilePathUser) Then Directory.CreateDirectory(FilePathUser)
						' The public link is the full host, then the mail-files folder with "~"
						' removed, then the new subfolder and a trailing slash. Each file name is
						' appended to it on its own line.
						Unic_Link = Functions3DG.URL.GetFullHost(True, True) & MyFiles.Folder_MailFiles.Replace("~", "") & Unic_Folder & "/"

						MySaved.MailContent &= "<br /><br /><span style=""font-weight:bold;"">Filer</span><br />"
						For Each MyFile As SendFields In CollectForm.FindAll(Function(n As SendFields)
																				 Return n.IsFile
																			 End Function)
							System.IO.File.Copy(FilePath & "\" & MyFile.InputValue, FilePathUser & "\" & MyFile.InputValue)
							MySaved.MailContent &= Unic_Link & MyFile.InputValue & "<br />"
						Next
						MyFiles = Nothing
					End If
					MySaved.Save()
				End If

				errPos = 700
				Return True

			Catch Excep As Exception
				Throw New Exception("Unable to send form (Handlers.SiteFunctions.Controls.Forms.SendForm) [" & errPos & "] " & Excep.Message, Excep)
			End Try
		End Function

		''' <summary>
		''' Walks the control tree depth first. A control whose ID starts with "Field" is read and
		''' its children are not searched. Any other control with children is searched recursively.
		''' Results are appended to MyFields in document order.
		''' </summary>
		Private Sub SolveForm(ByVal CheckControls As System.Web.UI.ControlCollection, ByRef MyFields As List(Of SendFields))
			Dim errPos As Integer = 0
			Try
				errPos = 10
				For Each c As System.Web.UI.Control In CheckControls
					If Not c.ID Is Nothing AndAlso c.ID.StartsWith("Field") Then
						Dim MyField As New SendFields
						' "Field12" gives field id 12. Replace removes every "Field" occurrence,
						' and an id whose remainder is not numeric makes CInt throw, which is
						' rethrown as a SolveForm error.
						MyField.FieldId = CInt(c.ID.Replace("Field", ""))
						' Types are matched by exact name, so a subclass of a listed control falls
						' to Case Else and its value becomes an "ERROR:" text.
						Select Case c.GetType.ToString
							Case GetType(HiddenField).ToString
								MyField.InputValue = CType(c, HiddenField).Value
							Case GetType(TextBox).ToString
								MyField.InputValue = CType(c, TextBox).Text
							Case GetType(CheckBox).ToString
								MyField.InputValue = CType(c, CheckBox).Checked.ToString
							Case GetType(DropDownList).ToString
								MyField.InputValue = CType(c, DropDownList).SelectedValue
							Case GetType(RadioButtonList).ToString
								MyField.InputValue = CType(c, RadioButtonList).SelectedValue
							Case GetType(FileUpload).ToString
								Dim MyControl As FileUpload = CType(c, FileUpload)

								' With no file, or with a file name IsServerScriptName accepts,
								' the entry keeps an empty value and is not marked as a file. The
								' mandatory check then treats it as missing.
								If MyControl.HasFile AndAlso Not IsServerScriptName(Path.GetFileName(MyControl.PostedFile.FileName)) Then
									Dim PostedName As String = Path.GetFileName(MyControl.PostedFile.FileName)
									' "report.pdf" splits into "report" and ".pdf". A name without
									' a dot keeps the whole name and an empty suffix.
									Dim DotPos As Integer = PostedName.LastIndexOf(".")
									If DotPos < 0 Then DotPos = PostedName.Length
									Dim FileNameOnly As String = PostedName.Substring(0, DotPos)
									Dim FileSuffix As String = PostedName.Substring(DotPos)
									Dim MyFiles As New QuasaDex.Functions.Files
									' The temp folder is cleared before the new upload is saved
									' into it.
									MyFiles.ClearTemp()
									Dim FilePath As String = HttpContext.Current.Server.MapPath(MyFiles(False))
									Dim FileCounter As Integer = 1
									Dim FileDisplayName As String = FileNameOnly & FileSuffix

									' If "report.pdf" already exists, "report(1).pdf" is tried,
									' then "report(2).pdf", until a free name is found.
									Do Until File.Exists(FilePath & FileDisplayName) = False
										FileDisplayName = FileNameOnly & "(" & FileCounter & ")" & FileSuffix
										FileCounter += 1
									Loop

									MyControl.PostedFile.SaveAs(FilePath & FileDisplayName)
									MyField.InputValue = FileDisplayName
									MyField.IsFile = True
									MyFiles = Nothing
								End If

								MyControl = Nothing
							Case Else
								MyField.InputValue = "ERROR: " & c.ID.ToString & " - " & c.GetType.ToString
						End Select
						MyFields.Add(MyField)
					ElseIf c.HasControls Then
						SolveForm(c.Controls, MyFields)
					End If
				Next

			Catch Excep As Exception
				Throw New Exception("Unable to solve fields (Handlers.SiteFunctions.Controls.Forms.SolveForm) [" & errPos & "] " & Excep.Message, Excep)
			End Try
		End Sub

		''' <summary>
		''' Returns True when the extension appears in the list. Trailing dots and spaces are
		''' trimmed first and case is ignored, so "page.ASPX. " gives ".aspx" and returns True.
		''' </summary>
		Private Function IsServerScriptName(FileName As String) As Boolean
			Dim Suffix As String = Path.GetExtension(FileName.TrimEnd("."c, " "c)).ToLowerInvariant
			Return Array.IndexOf(New String() {".aspx", ".asp", ".asa", ".ashx", ".asmx", ".ascx", ".axd", ".svc", ".soap", ".rem", ".cer", ".cdx", ".master", ".config", ".cshtml", ".vbhtml", ".shtml", ".shtm", ".stm", ".php", ".htm", ".html", ".xhtml", ".svg", ".js"}, Suffix) >= 0
		End Function

#End Region

	End Class
End Namespace
