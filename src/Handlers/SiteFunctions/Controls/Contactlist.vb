' Builds a contact directory for a web page: a loaded user control receives its settings by
' reflection, plus an optional search form and a list of contacts. GetShowFieldsList builds, once
' per instance, the sorted set of top-level categories and free-text fields. That one set drives
' the search form inputs, the parsing of posted values in SolveForm, and the rows of each contact
' in ListControl. The search form names its controls "Field" + type number + database id, and
' SolveForm reads those names back, so both sides must keep that naming format. The class has no
' input validation of its own: every method wraps failures in an exception carrying a step
' counter.
Namespace Handlers.SiteFunctions.Controls
  Public Class Contactlist
    Inherits System.Web.UI.Page

#Region "Declarations properties, fieldtypes etc."
    ''' <summary>
    ''' Picks which image file ImageUrl builds. Thumb is 0 and Normal is 2; ImageUrl only tests for
    ''' Thumb, so any other value gets the full-size or mobile file.
    ''' </summary>
    Public Enum tImageUrl
      Thumb
      Normal = 2
    End Enum
#Region "Private fields"
    ''' <summary>
    ''' Optional page-wide settings object. ListControl writes to it only when it is set and a
    ''' thumbnail gallery was rendered, to turn on the jQuery and FancyBox settings.
    ''' </summary>
    Private _GlobalData As DataTypes.GlobalData = Nothing

    Private _LanguageId As Integer
    Private _IsMobile As Boolean = False
    ''' <summary>
    ''' When True, ContactControl also builds the search form and hands it to the user control.
    ''' </summary>
    Private _Search As Boolean = False
    ''' <summary>
    ''' Comma-separated category ids that limit the base set of contacts in SearchPerform. Each item
    ''' must convert to Integer, e.g. "3,5"; empty means all active contacts.
    ''' </summary>
    Private _SearchCategory As String = ""
    ''' <summary>
    ''' Comma-separated category ids for the listed contacts. "0" makes ContactControl build no
    ''' list, empty lists all active contacts, and anything else goes through ShowControl's
    ''' per-category filter.
    ''' </summary>
    Private _CategoriesShow As String = ""
    ''' <summary>
    ''' Comma-separated tokens such as "c12,f7" that drop category 12 and field 7 from the shown
    ''' fields. It is read only when GetShowFieldsList first builds its cache.
    ''' </summary>
    Private _HideData As String = ""
    Private _HideImage As Boolean = False
    ''' <summary>
    ''' Used as the link text for e-mail addresses instead of the address itself when not empty. It
    ''' is inserted into the HTML without encoding.
    ''' </summary>
    Private _EmailText As String = "" 'Text shown with email link
#End Region

#Region "Property fields"
    Public WriteOnly Property GlobalData() As DataTypes.GlobalData
      Set(ByVal value As DataTypes.GlobalData)
        _GlobalData = value
      End Set
    End Property

    Public Property LanguageId() As Integer
      Get
        Return _LanguageId
      End Get
      Set(ByVal value As Integer)
        _LanguageId = value
      End Set
    End Property
    Public Property IsMobile() As Boolean
      Get
        Return _IsMobile
      End Get
      Set(ByVal value As Boolean)
        _IsMobile = value
      End Set
    End Property
    Public Property Search() As Boolean
      Get
        Return _Search
      End Get
      Set(ByVal value As Boolean)
        _Search = value
      End Set
    End Property
    Public Property SearchCategory() As String
      Get
        Return _SearchCategory
      End Get
      Set(ByVal value As String)
        _SearchCategory = value
      End Set
    End Property
    Public Property CategoriesShow() As String
      Get
        Return _CategoriesShow
      End Get
      Set(ByVal value As String)
        _CategoriesShow = value
      End Set
    End Property
    Public Property HideData() As String
      Get
        Return _HideData
      End Get
      Set(ByVal value As String)
        _HideData = value
      End Set
    End Property
    Public Property HideImage() As Boolean
      Get
        Return _HideImage
      End Get
      Set(ByVal value As Boolean)
        _HideImage = value
      End Set
    End Property
    Public Property EmailText() As String
      Get
        Return _EmailText
      End Get
      Set(ByVal value As String)
        _EmailText = value
      End Set
    End Property
#End Region

#Region "For html list"
    ''' <summary>
    ''' The numeric values are written into control IDs and CSS class names. SolveForm reads the
    ''' type back as one character, so every value must stay a single digit.
    ''' </summary>
    Private Enum ShowFieldType
      Category = 1
      Field = 2
    End Enum
    ''' <summary>
    ''' One column of the directory: a top-level category (shown as a dropdown of its children) or a
    ''' free-text field, with the label and sort key taken from the data source.
    ''' </summary>
    <Serializable()> _
    Private Structure ShowFields
      Property Type() As ShowFieldType
      Property DatabaseId() As Integer
      Property Name() As String
      Property Sort() As Integer
    End Structure
    ''' <summary>
    ''' Cache filled by GetShowFieldsList on first use and kept for the life of this instance.
    ''' </summary>
    Private _ShowFieldsList As List(Of ShowFields) = Nothing
#End Region

#Region "For performing search"
    ''' <summary>
    ''' One posted search input, rebuilt from a control ID and the value entered. InputValue is
    ''' empty when the user left the input blank or picked the " -- " entry.
    ''' </summary>
    <Serializable()> _
    Private Structure SendFields
      Property Type() As ShowFieldType
      Property DatabaseId() As Integer
      Property InputValue() As String
    End Structure

#End Region

#End Region

#Region "Property readers"
    ''' <summary>
    ''' Loads the Contactlist01 user control and copies settings onto it by property name. Each
    ''' named property must exist on the control, otherwise GetProperty returns Nothing and the call
    ''' fails with the step counter in the message.
    ''' </summary>
    Public ReadOnly Property ContactControl() As Web.UI.Control
      Get
        ' The counter records the last step reached and goes into the wrapped exception message to
        ' show where it failed; the other methods here use the same pattern.
        Dim iCurrentCounter As Integer = 0
        Try
          iCurrentCounter = 10
          Dim MyControl As New Web.UI.UserControl
          MyControl = Me.LoadControl("~/UserControls/SiteFunctions/Contactlist01/Contactlist01.ascx")

          MyControl.GetType().GetProperty("LanguageId").SetValue(MyControl, _LanguageId, Nothing)
          MyControl.GetType().GetProperty("IsMobile").SetValue(MyControl, _IsMobile, Nothing)
          MyControl.GetType().GetProperty("Search").SetValue(MyControl, _Search, Nothing)
          MyControl.GetType().GetProperty("SearchCategory").SetValue(MyControl, _SearchCategory, Nothing)
          MyControl.GetType().GetProperty("HideData").SetValue(MyControl, _HideData, Nothing)
          MyControl.GetType().GetProperty("HideImage").SetValue(MyControl, _HideImage, Nothing)
          ' Reads through the EmailText property rather than the field; both hold the same value.
          MyControl.GetType().GetProperty("EmailText").SetValue(MyControl, EmailText, Nothing)

          iCurrentCounter = 20
          If _Search = True Then
            ' SearchControl is called here, so GetShowFieldsList is built before any HideData
            ' change made later would count.
            MyControl.GetType().GetProperty("SearchControl").SetValue(MyControl, SearchControl, Nothing)
          End If

          iCurrentCounter = 30
          ' Only the exact value "0" suppresses the list; an empty string still lists every active
          ' contact.
          If _CategoriesShow <> "0" Then
            MyControl.GetType().GetProperty("ListControl").SetValue(MyControl, ShowControl, Nothing)
          End If

          iCurrentCounter = 40

          Return MyControl
        Catch ex As System.Exception
          Throw New System.Exception("Unable to generate control (Handlers.SiteFunctions.Controls.Contactlist.ContactControl) [" & iCurrentCounter & "] " & ex.Message, ex)
        End Try
      End Get
    End Property

    ''' <summary>
    ''' Builds one labelled input per shown field, in GetShowFieldsList order, inside a plain
    ''' container with no markup of its own.
    ''' </summary>
    Private Function SearchControl() As Web.UI.Control
      Dim iCurrentCounter As Integer = 0
      Try
        iCurrentCounter = 10
        Dim MyDiv As New Web.UI.Control
        Dim MyCategories As New DataTypes.SiteFunctions.Contactlist.Category

        iCurrentCounter = 20
        For Each MyItem In GetShowFieldsList()
          iCurrentCounter = 50
          Dim newDiv As New Web.UI.HtmlControls.HtmlGenericControl("div")
          ' The CSS class gets the type number and id joined, e.g. category 12 gives
          ' "ContactsSearchFormField112", so each field can be styled on its own.
          newDiv.Attributes.Add("class", "ContactsSearchFormField ContactsSearchFormField" & MyItem.Type & MyItem.DatabaseId)
          Dim divLabel As New Web.UI.HtmlControls.HtmlGenericControl("div")
          iCurrentCounter = 60
          divLabel.Attributes.Add("class", "ContactsSearchFormFieldLabel ContactsSearchFormFieldLabel" & MyItem.Type & MyItem.DatabaseId)
          Dim lblTmp As New Web.UI.WebControls.Label
          lblTmp.Text = MyItem.Name
          divLabel.Controls.Add(lblTmp)
          newDiv.Controls.Add(divLabel)

          iCurrentCounter = 70
          Dim divField As New Web.UI.HtmlControls.HtmlGenericControl("div")
          divField.Attributes.Add("class", "ContactsSearchFormFieldField ContactsSearchFormFieldField" & MyItem.Type & MyItem.DatabaseId)

          iCurrentCounter = 80
          Select Case MyItem.Type
            Case ShowFieldType.Category
              Dim cboTmp As New Web.UI.WebControls.DropDownList()
              ' For category 12 this gives "Field112". SolveForm takes "1" as the type and "12" as
              ' the database id, so this format must not change on one side only.
              cboTmp.ID = "Field" & CInt(MyItem.Type) & MyItem.DatabaseId
              Dim myCategory = MyItem.DatabaseId
              ' The choices are the active, non-hidden child categories of this top-level
              ' category. The value of each choice is the child CategoryId, which SearchPerform
              ' compares with the contact's selections.
              cboTmp.DataSource = MyCategories.CategoryList.FindAll(Function(n) n.Parent = myCategory And n.Active = True And n.Hidden = False)
              cboTmp.DataTextField = "Name"
              cboTmp.DataValueField = "CategoryId"
              cboTmp.DataBind()
              ' The blank first entry has value "", so leaving the dropdown unchanged adds no
              ' filter in SearchPerform.
              cboTmp.Items.Insert(0, New Web.UI.WebControls.ListItem(" -- ", ""))
              divField.Controls.Add(cboTmp)
            Case ShowFieldType.Field
              Dim txtTmp As New Web.UI.WebControls.TextBox()
              txtTmp.ID = "Field" & CInt(MyItem.Type) & MyItem.DatabaseId
              divField.Controls.Add(txtTmp)
          End Select
          newDiv.Controls.Add(divField)

          MyDiv.Controls.Add(newDiv)
        Next

        Return MyDiv
      Catch ex As System.Exception
        Throw New System.Exception("Unable to generate control (Handlers.SiteFunctions.Controls.Contactlist.SearchControl) [" & iCurrentCounter & "] " & ex.Message, ex)
      End Try
    End Function
    ''' <summary>
    ''' Runs a search from a posted control tree and returns either a sorted contact list or a "no
    ''' matches" message. With no non-empty input at all, MatchList stays empty and the message is
    ''' shown instead of every contact.
    ''' </summary>
    Public Function SearchPerform(ByVal SentForm As Web.UI.ControlCollection) As Web.UI.Control
      Dim iCurrentCounter As Integer = 0
      Try
        iCurrentCounter = 10
        ' Create new list with fields specified for sending and stored into it
        Dim SendFieldsList = New List(Of SendFields)
        SolveForm(SentForm, SendFieldsList)

        iCurrentCounter = 20
        ' Create list (MatchList) to store found contacts and contacts to take away
        Dim MatchList = New List(Of DataTypes.SiteFunctions.Contactlist)

        iCurrentCounter = 30
        ' See if any fields were sent at all
        If SendFieldsList.Exists(Function(n) n.InputValue.Length > 0) Then
          iCurrentCounter = 40
          If _SearchCategory.Length > 0 Then
            iCurrentCounter = 50
            Dim TakeAwayList = New List(Of DataTypes.SiteFunctions.Contactlist)
            ' The pool starts with all active contacts. Contacts already moved to MatchList leave
            ' the pool, so each contact is added at most once.
            TakeAwayList.AddRange(New DataTypes.SiteFunctions.Contactlist().Contacts.FindAll(Function(n) n.Active = True))

            iCurrentCounter = 60
            ' Solve categories coming in. This makes it possible to send in with comma separation
            For Each cSearchCategory As String In _SearchCategory.Split(",").ToList()
              iCurrentCounter = 70
              Dim tmpSearchCategory As Integer = cSearchCategory
              iCurrentCounter = 80
              ' Add all contacts with allowed category to MatchList
              MatchList.AddRange(TakeAwayList.FindAll(Function(n) n.CategoriesList.Exists(Function(c) c.Selection = tmpSearchCategory) = True))
              iCurrentCounter = 90
              ' Take awayt matching contacts in MatchList from contacts to take away. Otherwise there might be conflict in found items.
              TakeAwayList.RemoveAll(Function(n) n.CategoriesList.Exists(Function(c) c.Selection = tmpSearchCategory) = True)
              iCurrentCounter = 100
            Next
          Else
            iCurrentCounter = 150
            MatchList.AddRange(New DataTypes.SiteFunctions.Contactlist().Contacts.FindAll(Function(n) n.Active = True))
          End If

          iCurrentCounter = 200
          ' Take away unmatching fields
          For Each ItemField In SendFieldsList.FindAll(Function(n) n.InputValue.Length > 0)
            iCurrentCounter = 210
            Select Case ItemField.Type
              Case ShowFieldType.Category
                iCurrentCounter = 220
                ' For a dropdown the posted value is the chosen child CategoryId; contacts without
                ' that selection in any category are dropped.
                Dim cTmpId As Integer = ItemField.InputValue
                MatchList.RemoveAll(Function(n) n.CategoriesList.Exists(Function(c) c.Selection = cTmpId) = False)
              Case ShowFieldType.Field
                iCurrentCounter = 230
                Dim cTmpId As Integer = ItemField.DatabaseId
                ' Text matching is a case-insensitive substring test on the contact's data for
                ' that one field. E.g. "ost" keeps a contact whose field holds "Boston". A contact
                ' with no data for the field is dropped.
                Dim cTmpField As String = ItemField.InputValue.ToLower
                MatchList.RemoveAll(Function(n) n.FielddataList.Exists(Function(f) f.FieldId = cTmpId And f.Data.ToLower.IndexOf(cTmpField) >= 0) = False)
            End Select
          Next ItemField

          iCurrentCounter = 300
        End If

        iCurrentCounter = 310
        If MatchList.Count > 0 Then
          iCurrentCounter = 320
          ' Results are ordered by ContactSort (Sort, then ContactsId) and rendered with the same
          ' ListControl as the plain list.
          MatchList.Sort(AddressOf ContactSort)
          Return ListControl(MatchList)
        Else
          iCurrentCounter = 330
          Dim NewNoMatch As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
          NewNoMatch.Attributes.Add("class", "ContactsList")
          Dim NewText As New System.Web.UI.WebControls.Label
          Dim Langtext As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}
          ' The message comes from the standard texts in the language set by LanguageId.
          NewText.Text = Langtext.Text(Functions3DG.TextsStandardEnum.Standard.NoMatchesOnSearch, Functions3DG.TextsStandardEnum.Webshop.none)
          NewText.CssClass = "obs ContactsSearchNoMatch"
          NewNoMatch.Controls.Add(NewText)
          Return NewNoMatch
        End If
      Catch ex As System.Exception
        Throw New System.Exception("Unable to perform search (Handlers.SiteFunctions.Controls.Contactlist.SearchPerform) [" & iCurrentCounter & "] " & ex.Message, ex)
      End Try
    End Function
    ''' <summary>
    ''' Walks the control tree depth first and adds one SendFields for every control whose ID starts
    ''' with "Field". It does not descend into a matching control, only into non-matching ones that
    ''' have children.
    ''' </summary>
    Private Sub SolveForm(ByVal CheckControls As Web.UI.ControlCollection, ByRef MyFields As List(Of SendFields))
      Dim iCurrentCounter As Integer = 0
      Try
        iCurrentCounter = 10
        For Each MyControl As Web.UI.Control In CheckControls
          ' Any control whose ID merely starts with "Field" is picked up, so other controls in the
          ' posted tree must avoid that prefix.
          If MyControl.ID IsNot Nothing AndAlso MyControl.ID.StartsWith("Field") = True Then
            ' Create a new item of fields
            Dim MyField = New SendFields

            ' Get type of field
            MyField.Type = CType(MyControl.ID.Replace("Field", "").Substring(0, 1), ShowFieldType)
            ' Get database id of field
            MyField.DatabaseId = MyControl.ID.Replace("Field", "").Substring(1)

            ' The type is matched by its exact full name, so a subclass of TextBox or DropDownList
            ' falls through to Case Else.
            Select Case MyControl.GetType.ToString
              Case "System.Web.UI.WebControls.TextBox"
                MyField.InputValue = CType(MyControl, Web.UI.WebControls.TextBox).Text.Trim
              Case "System.Web.UI.WebControls.DropDownList"
                MyField.InputValue = CType(MyControl, Web.UI.WebControls.DropDownList).SelectedValue
              Case Else
                ' Other control types get a non-empty marker value, so SearchPerform treats them
                ' as filled in.
                MyField.InputValue = "ERROR: " & MyControl.ID.ToString
            End Select

            ' Add field to list of sent fields
            MyFields.Add(MyField)
          ElseIf MyControl.HasControls Then ' Backroute (loops itself) of controls having controls inside it
            ' The same list instance is passed down, so fields from every nesting level end up in
            ' one list in document order.
            SolveForm(MyControl.Controls, MyFields)
          End If
        Next
      Catch ex As System.Exception
        Throw New System.Exception("Unable to solve fields (Handlers.SiteFunctions.Controls.Contactlist.SolveForm) [" & iCurrentCounter & "] " & ex.Message, ex)
      End Try
    End Sub
#End Region

#Region "Generate contact list"
    ''' <summary>
    ''' Builds the plain contact list. With CategoriesShow set, it keeps only active contacts in
    ''' those categories, each contact at most once, sorted by ContactSort.
    ''' </summary>
    Private Function ShowControl() As Web.UI.Control
      Dim iCurrentCounter As Integer = 0
      Try
        iCurrentCounter = 10
        Dim MyDiv As New Web.UI.Control

        iCurrentCounter = 20
        If _CategoriesShow.Length > 0 Then
          iCurrentCounter = 50
          Dim TakeAwayList = New List(Of DataTypes.SiteFunctions.Contactlist)
          TakeAwayList.AddRange(New DataTypes.SiteFunctions.Contactlist().Contacts.FindAll(Function(n) n.Active = True))

          Dim ShowList = New List(Of DataTypes.SiteFunctions.Contactlist)

          iCurrentCounter = 60
          ' Solve categories coming in. This makes it possible to send in with comma separation
          For Each SearchCategory As String In _CategoriesShow.Split(",")
            iCurrentCounter = 70
            ' Each comma-separated item must convert to Integer; a blank item such as the one in
            ' "3,,5" fails here at step 70.
            Dim tmpSearchCategory As Integer = SearchCategory
            iCurrentCounter = 80
            ' Add contacts with allowed category to ShowList
            ShowList.AddRange(TakeAwayList.FindAll(Function(n) n.CategoriesList.Exists(Function(c) c.Selection = tmpSearchCategory) = True))
            iCurrentCounter = 90
            'May have conflict in displayed contacts otherwise. So just take away from the list to take away.
            TakeAwayList.RemoveAll(Function(n) n.CategoriesList.Exists(Function(c) c.Selection = tmpSearchCategory) = True)
            iCurrentCounter = 100
          Next

          iCurrentCounter = 110
          ShowList.Sort(AddressOf ContactSort)

          iCurrentCounter = 120
          MyDiv.Controls.Add(ListControl(ShowList))
        Else
          iCurrentCounter = 150
          ' Without a category filter, all active contacts are listed in the order the data source
          ' returns them; ContactSort is not applied on this path.
          MyDiv.Controls.Add(ListControl(New DataTypes.SiteFunctions.Contactlist().Contacts.FindAll(Function(n) n.Active = True)))
        End If

        iCurrentCounter = 200
        Return MyDiv
      Catch ex As System.Exception
        Throw New System.Exception("Unable to generate control (Handlers.SiteFunctions.Controls.Contactlist.ShowControl) [" & iCurrentCounter & "] " & ex.Message, ex)
      End Try
    End Function

    ''' <summary>
    ''' Renders each contact as an optional image block followed by one row per shown field that has
    ''' a value. Rows follow GetShowFieldsList order, and fields without data get no row.
    ''' </summary>
    Private Function ListControl(ByVal Contacts As List(Of DataTypes.SiteFunctions.Contactlist)) As Web.UI.Control
      Dim iCurrentCounter As Integer = 0
      Try
        iCurrentCounter = 10
        Dim ShowFieldsList = GetShowFieldsList()

        iCurrentCounter = 200
        ' Set once any image has a thumbnail; after the loop it decides whether the page needs the
        ' gallery script settings.
        Dim FacyBoxNeeded As Boolean = False

        Dim newDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
        newDiv.Attributes.Add("class", "ContactsList")
        For Each MyItem In Contacts
          Dim ContactDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
          ContactDiv.Attributes.Add("class", "ContactsListContact")

          'Images
          If _HideImage = False AndAlso MyItem.Images.Length > 0 Then
            Dim ImagesDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            ImagesDiv.Attributes.Add("class", "ContactsListContactImages")
            For Each MyImage As DataTypes.SiteFunctions.Contactlist.UserImages In MyItem.ImagesList
              Dim MyImageDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
              MyImageDiv.Attributes.Add("class", "ContactsListContactImagesItem")
              ' Thumbnails link to the full image with the ContactlistGallery class and rel, which
              ' group them as one gallery. Images without a thumbnail are shown full size and not
              ' linked.
              If MyImage.HasThumb = True Then
                FacyBoxNeeded = True
                MyImageDiv.InnerHtml = "<a href=""" & ImageUrl(MyImage.ImageGuid, tImageUrl.Normal) & """ class=""ContactlistGallery"" rel=""ContactlistGallery"" title=""""><img src=""" & ImageUrl(MyImage.ImageGuid, tImageUrl.Thumb) & """ /></a>"
              Else
                MyImageDiv.InnerHtml = "<img src=""" & ImageUrl(MyImage.ImageGuid, tImageUrl.Normal) & """ />"
              End If
              ImagesDiv.Controls.Add(MyImageDiv)
            Next
            ContactDiv.Controls.Add(ImagesDiv)
          End If

          Dim TextDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
          TextDiv.Attributes.Add("class", "ContactsListContactText")
          For Each MyField In ShowFieldsList
            Dim ContactText As String = ""
            Dim MyDatabaseId As Integer = MyField.DatabaseId ' Variable created, because recogniced database id ends with last item on showing two or more fields
            Select Case MyField.Type
              Case ShowFieldType.Category
                ' Each contact category entry holds the top-level CategoryId and the chosen child
                ' in Selection; a Selection of 0 or less counts as nothing chosen.
                If MyItem.CategoriesList.Exists(Function(n) n.CategoryId = MyDatabaseId And n.Selection > 0) = True Then
                  Dim tmpCategory = MyItem.CategoriesList.Find(Function(n) n.CategoryId = MyDatabaseId)
                  Dim tmpSelection As Integer = tmpCategory.Selection

                  Dim MyCategory As New DataTypes.SiteFunctions.Contactlist.Category
                  ' The text is the name of the chosen child, and only active, non-hidden children
                  ' are searched. A selection pointing to a hidden or inactive child leaves
                  ' ContactText empty, so no row is shown.
                  For Each ContactCategory In MyCategory.CategoryList.FindAll(Function(n) n.Parent = MyDatabaseId And n.Active And Not n.Hidden)
                    If ContactCategory.CategoryId = tmpSelection Then
                      ContactText = ContactCategory.Name
                      Exit For
                    End If
                  Next
                End If
              Case ShowFieldType.Field
                If MyItem.FielddataList.Exists(Function(n) n.FieldId = MyDatabaseId And n.Data.Length > 0) Then
                  ' Find returns the first entry for this field id, even if an entry with data
                  ' appears later.
                  ContactText = MyItem.FielddataList.Find(Function(n) n.FieldId = MyDatabaseId).Data
                End If
            End Select

            If ContactText.Length > 0 Then
              Dim ContactHtml As String
              ' E-mail addresses become mailto links. Their text is EmailText if set, otherwise
              ' the encoded address.
              If Functions3DG.Mail.SharedFunctions.IsEmail(ContactText.Trim) = True Then
                ContactHtml = "<a href=""mailto:" & System.Web.HttpUtility.HtmlAttributeEncode(ContactText.Trim) & """>" & If(EmailText.Length > 0, EmailText, System.Web.HttpUtility.HtmlEncode(ContactText)) & "</a>"
              Else
                If ContactText.StartsWith("www.") = True Then
                  ContactText = "http://" & ContactText
                End If
                ' Web addresses open in a new window; any other text is HTML-encoded as plain
                ' text.
                If ContactText.StartsWith("http://") = True OrElse ContactText.StartsWith("https://") = True Then
                  ContactHtml = "<a href=""" & System.Web.HttpUtility.HtmlAttributeEncode(ContactText) & """ target=""_blank"">" & System.Web.HttpUtility.HtmlEncode(ContactText) & "</a>"
                Else
                  ContactHtml = System.Web.HttpUtility.HtmlEncode(ContactText)
                End If
              End If
              Dim RowDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
              RowDiv.Attributes.Add("class", "ContactsListContactTextRow ContactsListContactTextRow" & MyField.Type & MyField.DatabaseId)
              Dim NewSubheader As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
              NewSubheader.Attributes.Add("class", "ContactsListSubheader ContactsListSubheader" & MyField.Type & MyField.DatabaseId)
              ' The field label is inserted as raw HTML, not encoded.
              NewSubheader.InnerHtml = MyField.Name
              RowDiv.Controls.Add(NewSubheader)
              Dim NewListText As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
              NewListText.Attributes.Add("class", "ContactsListText ContactsListText" & MyField.Type & MyField.DatabaseId)
              NewListText.InnerHtml = ContactHtml
              RowDiv.Controls.Add(NewListText)
              TextDiv.Controls.Add(RowDiv)
            End If
          Next
          ContactDiv.Controls.Add(TextDiv)

          newDiv.Controls.Add(ContactDiv)
        Next

        ' Enables jQuery and FancyBox for the page and names the gallery so the thumbnail links
        ' above open in it.
        If FacyBoxNeeded = True AndAlso _GlobalData IsNot Nothing Then
          _GlobalData.jQuery = True
          _GlobalData.FancyBox = True
          _GlobalData.FancyBoxGalleryName = "ContactlistGallery"
        End If

        Return newDiv
      Catch ex As System.Exception
        Throw New System.Exception("Unable to generate control (Handlers.SiteFunctions.Controls.Contactlist.ListControl) [" & iCurrentCounter & "] " & ex.Message, ex)
      End Try
    End Function
#End Region

#Region "Functions"
    ''' <summary>
    ''' Returns the cached list of shown fields, building it on first call. The top-level categories
    ''' (Parent = 0) and the fields, all active and non-hidden, are merged, filtered by HideData and
    ''' sorted.
    ''' </summary>
    Private Function GetShowFieldsList() As List(Of ShowFields)
      Dim iCurrentCounter As Integer = 0
      Try
        iCurrentCounter = 10
        If _ShowFieldsList Is Nothing Then
          _ShowFieldsList = New List(Of ShowFields)
          iCurrentCounter = 20
          Dim MyCategories As New DataTypes.SiteFunctions.Contactlist.Category
          ' Only top-level categories become columns; their children appear as dropdown choices or
          ' as the displayed selection.
          For Each MyCategory In MyCategories.CategoryList.FindAll(Function(n) n.Parent = 0 And n.Active = True And n.Hidden = False)
            iCurrentCounter = 30
            Dim NewItem As New ShowFields
            NewItem.Type = ShowFieldType.Category
            NewItem.DatabaseId = MyCategory.CategoryId
            NewItem.Name = MyCategory.Name
            NewItem.Sort = MyCategory.Sort
            _ShowFieldsList.Add(NewItem)
          Next

          iCurrentCounter = 40
          Dim MyFields As New DataTypes.SiteFunctions.Contactlist.Fields
          For Each MyField In MyFields.FieldsList.FindAll(Function(n) n.Active = True And n.Hidden = False)
            iCurrentCounter = 50
            Dim NewItem As New ShowFields
            NewItem.Type = ShowFieldType.Field
            NewItem.DatabaseId = MyField.FieldId
            NewItem.Name = MyField.Name
            NewItem.Sort = MyField.Sort
            _ShowFieldsList.Add(NewItem)
          Next

          iCurrentCounter = 60
          If _HideData.Length > 0 Then
            iCurrentCounter = 70
            For Each HideField In _HideData.Split(",")
              iCurrentCounter = 80
              ' A token is a letter c or f (any case) followed by a number. Tokens in any other
              ' form are skipped.
              If HideField.Substring(0, 1).ToLower = "c" AndAlso IsNumeric(HideField.Substring(1)) = True Then
                Dim DatabaseId As Integer = HideField.Substring(1)
                _ShowFieldsList.RemoveAll(Function(n) n.Type = ShowFieldType.Category And n.DatabaseId = DatabaseId)
              ElseIf HideField.Substring(0, 1).ToLower = "f" AndAlso IsNumeric(HideField.Substring(1)) = True Then
                Dim DatabaseId As Integer = HideField.Substring(1)
                _ShowFieldsList.RemoveAll(Function(n) n.Type = ShowFieldType.Field And n.DatabaseId = DatabaseId)
              End If
            Next
          End If

          iCurrentCounter = 100
          ' Sorting by Sort then Type puts a category before a field with equal Sort, and then
          ' sorts by lower id. E.g. category 4 and field 2 both at Sort 10 give category 4 first.
          _ShowFieldsList.Sort(AddressOf ShowFieldsSort)
        End If
        Return _ShowFieldsList
      Catch ex As System.Exception
        Throw New System.Exception("Unable to generate list (Handlers.SiteFunctions.Controls.Contactlist.GetShowFieldsList) [" & iCurrentCounter & "] " & ex.Message, ex)
      End Try
    End Function
#End Region

#Region "Sorting"
    ''' <summary>
    ''' Orders contacts by their Sort value, then by ContactsId, so equal Sort values still give a
    ''' stable, repeatable order.
    ''' </summary>
    Private Function ContactSort(ByVal a As DataTypes.SiteFunctions.Contactlist, ByVal b As DataTypes.SiteFunctions.Contactlist) As Integer
      Dim iReturn As Integer = a.Sort.CompareTo(b.Sort)
      If iReturn = 0 Then
        iReturn = a.ContactsId.CompareTo(b.ContactsId)
      End If
      Return iReturn
    End Function
    Private Function ShowFieldsSort(ByVal a As ShowFields, ByVal b As ShowFields) As Integer
      Dim iReturn As Integer = a.Sort.CompareTo(b.Sort)
      If iReturn = 0 Then
        iReturn = a.Type.CompareTo(b.Type)
        If iReturn = 0 Then
          iReturn = a.DatabaseId.CompareTo(b.DatabaseId)
        End If
      End If
      Return iReturn
    End Function
#End Region

#Region "Image"
    ''' <summary>
    ''' Builds a site-relative gallery path from the file guid. E.g. guid g gives
    ''' ".../gallery/g_tn.jpg" for a thumbnail. Otherwise it gives "g_mobile.jpg" when IsMobile is
    ''' set and that file exists on disk, and "g.jpg" in all other cases.
    ''' </summary>
    Private Function ImageUrl(ByVal FileGuid As String, ByVal ImageType As tImageUrl) As String
      Dim myUrl = "/" & Functions3DG.Files.BaseFolderName & "/gallery/" & FileGuid

      If ImageType = tImageUrl.Thumb Then
        Return myUrl & "_tn.jpg"
      ElseIf _IsMobile = True AndAlso System.IO.File.Exists(System.Web.HttpContext.Current.Server.MapPath("~" & myUrl & "_mobile.jpg")) = True Then
        Return myUrl & "_mobile.jpg"
      Else
        Return myUrl & ".jpg"
      End If
    End Function
#End Region

  End Class
End Namespace
