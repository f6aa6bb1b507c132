' Builds a language switcher. With no LanguageTag, it is a drop-down of all languages whose item
' values are URLs, and changing the selection navigates to that URL. With a LanguageTag, it is
' just the URL of the language with that global tag as text, or an empty text when no language
' matches. GetUrl derives each URL from MainHandler for the given language id.
#Region " Imports "

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext

#End Region

Namespace Handlers.SiteFunctions.Controls

#Region " Begin Class "

    <Serializable()> _
    Public Class LanguageSelect

#Region " Declarations "

        Private _GlobalData As DataTypes.GlobalData = Nothing

#End Region '" Declarations "

#Region " Properties "

        Public Property LanguageId As Integer

        Public WriteOnly Property GlobalData As DataTypes.GlobalData
            Set(value As DataTypes.GlobalData)
                _GlobalData = value
            End Set
        End Property

        Public Property IsMobile() As Boolean = False
        Public Property LanguageTag As String = ""

#End Region '" Properties "

#Region " Constructors "

        Public ReadOnly Property LanguageControl As Control
            Get
                If LanguageTag.Length = 0 Then
                    Dim cLanguage As New DataTypes.Language
                    Dim ddl As New DropDownList
                    ddl.Attributes.Add("onchange", "window.location = this.value;")
                    For Each l As DataTypes.Language In cLanguage.Languages
                        ddl.Items.Add(New ListItem(l.NameDomestic, GetUrl(l.LanguageId)))
                        If l.LanguageId = LanguageId Then
                            ' Preselects the item just added when it is the current language.
                            ddl.SelectedIndex = ddl.Items.Count - 1
                        End If
                    Next

                    Return ddl
                Else
                    Dim cLanguage As New DataTypes.Language
                    Dim tUrl As String = ""
                    If cLanguage.Languages.Exists(Function(n) n.GlobalTag = LanguageTag) Then
                        tUrl = GetUrl(cLanguage.Languages.Find(Function(n) n.GlobalTag = LanguageTag).LanguageId)
                    End If

                    Return New Literal With {.Text = tUrl}
                End If
            End Get
        End Property

        ''' <summary>
        ''' Takes the redirect URL from MainHandler for the given language and strips "~". When it
        ''' contains "/.", only the first three characters are kept, for example "~/de/.html"
        ''' becomes "/de/.html" and then "/de".
        ''' </summary>
        Private Function GetUrl(UrlLanguageId As Integer) As String
            Dim h As New MainHandler With {._LanguageId = UrlLanguageId}
            Dim tUrl As String = h.UrlRedirect.Replace("~", "")
            If tUrl.IndexOf("/.") >= 0 Then
                tUrl = tUrl.Substring(0, 3)
            End If

            Return tUrl
        End Function

#End Region '" Constructors "

    End Class

#End Region '" End Class "

End Namespace
