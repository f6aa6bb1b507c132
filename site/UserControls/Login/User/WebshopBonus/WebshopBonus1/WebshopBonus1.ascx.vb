''' <summary>WebshopBonus1.ascx: the member's bonus points balance.</summary>
Public Class BonusBox
    Inherits UserControl

    Public Property LanguageId As Integer
    Public Property MemberBonus As Integer
End Class
