' Lists the bonus rewards the logged-in customer can choose at checkout. BonusList looks up the
' user's points through the LoginHandler GUID, then returns a no-bonus entry followed by each
' affordable reward whose discount fits the given maximum. The Text property turns each entry into
' a localized label, with the discount shown as a formatted currency amount.
Imports System.Web.HttpContext
Imports System.Web
Imports Functions3DG.TextsStandardEnum
Imports QuasaDex.DataTypes.Webshop
Imports QuasaDex.DataTypes
Imports QuasaDex.DataTypes.SiteFunctions
Imports System.Web.UI
Imports System.Web.UI.WebControls


Namespace Handlers.Webshop
Partial Public Class CheckOutHandler
    Inherits System.Web.UI.Page

    <Serializable()>
    Public Class BonusHandler
        ''' <summary>
        ''' Both collections are created with the instance, and each read of BonusList filters them.
        ''' </summary>
        Private tBonusRewards As New BonusRewards
        Private tBonusMembers As New BonusMembers

        Public Property LanguageId() As Integer
        Public Property BonusId() As Integer
        Public Property Points() As Integer
        Public Property Discount() As Integer
        Public ReadOnly Property [Text]() As String
            Get
                Dim objTextsStandard As New TextsStandard With {.LanguageId = LanguageId}
                ' A zero discount shows the "Ordinary" text. Otherwise the label is built from the
                ' points, the lowercased points label, the currency-formatted discount and the
                ' lowercased "discounted" label.
                If Discount = 0 Then Return objTextsStandard.Text(Standard.Standard, Functions3DG.TextsStandardEnum.Webshop.Ordinary) Else Return Points & " " & objTextsStandard.Text(Standard.Standard, Functions3DG.TextsStandardEnum.Webshop.Points).ToLower & ", " & New ProductHandler().CurrencyCalculate(CDbl(Discount), "", -1) & " " & objTextsStandard.Text(Standard.Standard, Functions3DG.TextsStandardEnum.Webshop.Discounted).ToLower
            End Get
        End Property
        ''' <summary>
        ''' This is the class's default property, so an instance can be indexed directly with the
        ''' maximum discount. LanguageId is copied into every returned entry.
        ''' </summary>
        Default Public ReadOnly Property BonusList(MaxBonus As Double) As List(Of CheckOutHandler.BonusHandler)
            Get
                Dim [Step] As Integer = 0
                Try
                    [Step] = 1
                    Dim List As New List(Of CheckOutHandler.BonusHandler)

                    Dim MyPoints As Integer = 0
                    [Step] = 10
                    ' A user with no member record keeps 0 points, so only rewards costing 0
                    ' points can qualify.
                    If tBonusMembers.Bonus.Exists(Function(ByVal n As DataTypes.Webshop.BonusMembers) n.LoginGUID = New LoginHandler().GetUserGUID) Then MyPoints = tBonusMembers.Bonus.Find(Function(ByVal n As DataTypes.Webshop.BonusMembers) n.LoginGUID = New LoginHandler().GetUserGUID).Points

                    [Step] = 20
                    ' The no-bonus option always comes first with id 0, so the list is never
                    ' empty.
                    List.Add(New BonusHandler() With {.BonusId = 0, .Points = 0, .Discount = 0, .LanguageId = LanguageId})
                    [Step] = 30
                    ' MaxBonus is compared as is, without rounding. For example, with 10.5 a
                    ' discount of 10 qualifies and a discount of 11 does not.
                    For Each objTBonusRewards As BonusRewards In tBonusRewards.Bonus.FindAll(Function(ByVal n As BonusRewards) n.Points <= MyPoints And n.Discount <= MaxBonus)
                        [Step] = 40
                        List.Add(New BonusHandler() With {.BonusId = objTBonusRewards.Id, .Points = objTBonusRewards.Points, .Discount = objTBonusRewards.Discount, .LanguageId = LanguageId})
                    Next
                    [Step] = 100
                    Return List
                Catch ex As Exception
                    Throw New Exception("Unable to get bonustypes (Handlers.Webshop.CheckOutHandler.BonusHandler.BonusList) [" & [Step] & "] " & ex.Message, ex)
                End Try
            End Get
        End Property
    End Class
End Class
End Namespace
