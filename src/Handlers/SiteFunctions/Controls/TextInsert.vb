' Renders one stored text insert, but only when the current request passes two optional filters.
' The first is a comma list of page ids matched against the request's id value. The second is a
' language, given as a number or a global tag, that must equal LanguageId. A filtered-out insert
' gives an empty Control, an unknown insert id gives an error label, and otherwise the text is
' rendered by TextHandler with the same GlobalData and IsMobile.
Imports QuasaDex.DataTypes.SiteFunctions
Imports System.Web

Namespace Handlers.SiteFunctions.Controls
  Public Class TextInsert
    Private _GlobalData As DataTypes.GlobalData = Nothing
    Private _LanguageId As Integer
    Private _IsMobile As Boolean = False
    Private _TextInsertId As Integer = 0
    Private _LanguageRequest As String = "", _PageRequest As String = ""
    Public WriteOnly Property GlobalData As DataTypes.GlobalData
      Set(value As DataTypes.GlobalData)
        _GlobalData = value
      End Set
    End Property
    Public Property LanguageId() As Integer
      Get
        Return _LanguageId
      End Get
      Set(value As Integer)
        _LanguageId = value
      End Set
    End Property
    Public Property IsMobile() As Boolean
      Get
        Return _IsMobile
      End Get
      Set(value As Boolean)
        _IsMobile = value
      End Set
    End Property

    Public Property TextInsertId() As Integer
      Get
        Return _TextInsertId
      End Get
      Set(value As Integer)
        _TextInsertId = value
      End Set
    End Property
    Public Property LanguageRequest() As String
      Get
        Return _LanguageRequest
      End Get
      Set(value As String)
        _LanguageRequest = value
      End Set
    End Property
    Public Property PageRequest() As String
      Get
        Return _PageRequest
      End Get
      Set(value As String)
        _PageRequest = value
      End Set
    End Property

    ''' <summary>
    ''' The filters run before the insert is looked up, so a filtered-out insert never touches the
    ''' text list.
    ''' </summary>
    Protected Friend ReadOnly Property InsertControl() As Web.UI.Control
      Get
        Dim vidx As Integer = 0
        Try
          vidx = 100

          If _PageRequest.Trim.Length > 0 Then
            ' Might be hidden on current page
            Dim scpagerequests As List(Of String) = _PageRequest.Split(",").ToList
            vidx = 110
            ' The default indexer of HttpRequest searches the query string, form, cookies and
            ' server variables for "id".
            Dim scidrequest As String = HttpContext.Current.Request("id")
            Dim scid As Integer
            ' A non-numeric id hides the insert. A missing id leaves scid at 0, so then only a "0"
            ' entry in PageRequest can match. With PageRequest "4,9", id=9 shows the insert and
            ' id=5 hides it.
            If Not Integer.TryParse(scidrequest, scid) AndAlso scidrequest IsNot Nothing Then
              Return New Web.UI.Control
            End If
            vidx = 120
            If Not scpagerequests.Exists(Function(n)
                                           Dim scpageid As Integer
                                           Return Integer.TryParse(n, scpageid) AndAlso scpageid = scid
                                         End Function) Then
              Return New Web.UI.Control
            End If
          End If

          vidx = 200
          Dim sclanguageid As Integer = _LanguageId
          ' A tag that matches no language leaves sclanguageid equal to LanguageId, so the insert
          ' is shown rather than hidden.
          If _LanguageRequest.Trim.Length > 0 Then
            vidx = 210
            If IsNumeric(_LanguageRequest.Trim) Then
              sclanguageid = CType(_LanguageRequest.Trim, Integer)
            Else
              vidx = 220
              Dim sclanguagecollection As New DataTypes.Language
              If sclanguagecollection.Languages.Exists(Function(n) n.GlobalTag = _LanguageRequest.Trim) Then
                sclanguageid = sclanguagecollection.Languages.Find(Function(n) n.GlobalTag = _LanguageRequest.Trim).LanguageId
              End If
              sclanguagecollection = Nothing
            End If
          End If
          vidx = 250
          ' For example, LanguageRequest "2" with LanguageId 1 gives an empty control. An empty
          ' LanguageRequest never filters.
          If Not sclanguageid = _LanguageId Then
            Return New Web.UI.Control
          End If

          vidx = 500
          Dim sctextinsert As New DataTypes.SiteFunctions.TextInsert
          vidx = 510
          If Not sctextinsert.TextInsertList.Exists(Function(n) n.TextInsertId = _TextInsertId) Then
            Return New Web.UI.WebControls.Label With {.Text = "Error! Unable to find textinsert (" & _TextInsertId & ")", .CssClass = "obs"}
          End If
          vidx = 520
          sctextinsert = sctextinsert.TextInsertList.Find(Function(n) n.TextInsertId = _TextInsertId)
          vidx = 530
          Return New TextHandler With {.GlobalData = _GlobalData, .IsMobile = _IsMobile}.Text(sctextinsert.Text, False)

        Catch ex As Exception
          Throw New Exception("Unable to display control (Handlers.SiteFunctions.Controls.TextInsert.InsertControl) [" & vidx & "] " & ex.Message, ex)
        End Try
      End Get
    End Property

  End Class
End Namespace
