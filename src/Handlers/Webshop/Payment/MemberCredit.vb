' Handles paying for webshop orders with a member's stored credit and shows that member their
' balance. Credit looks up the logged-in user's record by login GUID in the member credit list.
' InfoText puts that amount into a standard text chosen by LanguageId. SiteControl wraps the text
' in a div, but only for a logged-in webshop member. ProcessPayment reloads the credit list,
' checks the balance covers the order total, deducts the total and saves. Every member rethrows
' failures with its name and the last step marker it reached.
Imports QuasaDex.DataTypes.Webshop

Namespace Handlers.Webshop.Payment
    Public Class MemberCredit

        ' ************************************************
        ' Property: GlobalData
        ' ************************************************
        Private _GlobalData As DataTypes.GlobalData = Nothing
        Public WriteOnly Property GlobalData As DataTypes.GlobalData
            Set(value As DataTypes.GlobalData)
                _GlobalData = value
            End Set
        End Property
        ' ************************************************
        ' Property: LanguageId
        ' ************************************************
        Private _LanguageId As Integer = Nothing
        ''' <summary>
        ''' Sets the language InfoText passes to the standard texts, so set it before reading
        ''' InfoText or SiteControl.
        ''' </summary>
        Public Property LanguageId As Integer
            Get
                Return _LanguageId
            End Get
            Set(value As Integer)
                _LanguageId = value
            End Set
        End Property
        ' ************************************************
        ' Property: IsMobile
        ' ************************************************
        Private _IsMobile As Boolean = False
        Public Property IsMobile As Boolean
            Get
                Return _IsMobile
            End Get
            Set(value As Boolean)
                _IsMobile = value
            End Set
        End Property

        ' ************************************************
        ' Property: Credit
        ' ************************************************
        Protected Friend ReadOnly Property Credit As Double
            Get
                Const tFunctionName As String = "Credit"
                Dim tLineNumber As Integer = Nothing
                Try
                    tLineNumber = 10
                    Dim tHandler As New LoginHandler
                    Dim tGuid As String = tHandler.GetUserGUID

                    tLineNumber = 20
                    Dim tCredit As New DataTypes.Webshop.Member.MemberCredit
                    ' Exists and Find both match on the same GUID, so Find is only called when a
                    ' record is there. A user with no credit record gets 0 rather than an error.
                    Dim tCreditAmount As Double = If(tCredit.Members.Exists(Function(t) t.LoginGUID = tGuid), tCredit.Members.Find(Function(t) t.LoginGUID = tGuid).Credits, 0)

                    tLineNumber = 30
                    tCredit = Nothing
                    tHandler = Nothing

                    tLineNumber = 40
                    Return tCreditAmount
                Catch ex As Exception
                    ' The message names the property and the step marker last set, and the
                    ' original exception is kept as the inner exception.
                    Throw New Exception("Unable to calculate credit (Handlers.Webshop.Payment.MemberCredit." & tFunctionName & ") [" & tLineNumber & "] " & ex.Message, ex)
                End Try
            End Get
        End Property
        ' ************************************************
        ' Property: InfoText
        ' ************************************************
        Protected Friend ReadOnly Property InfoText As String
            Get
                Const tFunctionName As String = "InfoText"
                Dim tLineNumber As Integer = Nothing
                Try
                    tLineNumber = 10
                    Dim tTextsStandard As New DataTypes.TextsStandard With {
                        .LanguageId = LanguageId
                    }
                    Dim tText As String = tTextsStandard.Text(Functions3DG.TextsStandardEnum.Standard.YourCreditBalance, Nothing)

                    ' Every "%%credit%%" is replaced, in any letter case, with Credit converted by
                    ' Double.ToString under the current culture. For example, a balance of 150.5
                    ' gives "Your balance: 150.5" in a culture that uses a dot. Each read of
                    ' InfoText fetches Credit again.
                    Return System.Text.RegularExpressions.Regex.Replace(tText, "(\%\%credit\%\%)", Credit.ToString, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                Catch ex As Exception
                    Throw New Exception("Unable to create text (Handlers.Webshop.Payment.MemberCredit." & tFunctionName & ") [" & tLineNumber & "] " & ex.Message, ex)
                End Try
            End Get
        End Property

        ' ************************************************
        ' Property: SiteControl
        ' ************************************************
        Protected Friend ReadOnly Property SiteControl As Web.UI.Control
            Get
                Const tFunctionName As String = "SiteControl"
                Dim tLineNumber As Integer = Nothing
                Try
                    tLineNumber = 10
                    Dim tSecurityToken As Handlers.LoginHandler = New Handlers.LoginHandler
                    Dim tReturnValue As New Web.UI.Control
                    ' Anyone not logged in as a webshop member gets an empty Control, so callers
                    ' can always add the result to a page.
                    If tSecurityToken.IsLogedIn(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) = True Then

                        tLineNumber = 20
                        ' The opening tag, the text and the closing tag are added as three
                        ' separate literals in this order, so the text ends up inside the div.
                        tReturnValue.Controls.Add(New Web.UI.WebControls.Literal With {.Text = "<div class=""member-credit-info"">"})
                        tReturnValue.Controls.Add(New Web.UI.WebControls.Literal With {.Text = InfoText})
                        tReturnValue.Controls.Add(New Web.UI.WebControls.Literal With {.Text = "</div>"})

                    End If

                    Return tReturnValue
                Catch ex As Exception
                    Throw New Exception("Unable to create information (Handlers.Webshop.Payment.MemberCredit." & tFunctionName & ") [" & tLineNumber & "] " & ex.Message, ex)
                End Try
            End Get
        End Property
        ' ************************************************
        ' Function: ProcessPayment
        ' ************************************************
        Protected Friend Function ProcessPayment(tOrder As DataTypes.Webshop.Order) As Boolean
            Const tFunctionName As String = "ProcessPayment"
            Dim tLineNumber As Integer = Nothing
            Try
                tLineNumber = 10
                ' VatTotal is added only when the webshop settings flag PriceIncludeVAT is true.
                ' For example, with PriceTotal 100 and VatTotal 25, the total is 125 when the flag
                ' is true and 100 when it is false.
                Dim tTotal As Double = tOrder.PriceTotal + If(New DataTypes.Webshop.Settings(True).PriceIncludeVAT, tOrder.VatTotal, 0)

                tLineNumber = 20
                Dim tUserHandler As New LoginHandler
                Dim tGuid As String = tUserHandler.GetUserGUID

                tLineNumber = 30
                Dim tCredit As New DataTypes.Webshop.Member.MemberCredit
                ' The cache is cleared before Members is read, which the Credit property does not
                ' do before its lookup.
                tCredit.ClearCache()
                Dim tCreditAmount As Double = If(tCredit.Members.Exists(Function(t) t.LoginGUID = tGuid), tCredit.Members.Find(Function(t) t.LoginGUID = tGuid).Credits, 0)

                tLineNumber = 40
                ' A short balance returns False and nothing is saved. For example, a credit of 100
                ' against a total of 125 fails, while equal amounts pass.
                If tCreditAmount < tTotal Then Return False

                tLineNumber = 50
                ' The same variable now holds the member's own record, which is the object that
                ' gets changed and saved.
                tCredit = tCredit.Members.Find(Function(t) t.LoginGUID = tGuid)

                tLineNumber = 60
                ' For example, a credit of 200 paying a total of 125 leaves 75.
                tCredit.Credits -= tTotal

                tLineNumber = 70
                ' The reduced balance is stored only here. If the save throws, the caller gets an
                ' exception rather than False.
                tCredit.Save()

                tLineNumber = 80
                tCredit = Nothing
                tUserHandler = Nothing

                tLineNumber = 90
                Return True
            Catch ex As Exception
                ' Callers get False only for too little credit. Any other failure arrives as this
                ' wrapped exception, which carries the step marker.
                Throw New Exception("Unable to process payment (Handlers.Webshop.Payment.MemberCredit." & tFunctionName & ") [" & tLineNumber & "] " & ex.Message, ex)
            End Try
        End Function

    End Class
End Namespace
