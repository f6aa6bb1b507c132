' Stands in for the maker's library BrireVio (not available here); written from the project's callers in src/.
' Ids in the same tbl_Texts_Standard id space as Functions3DG.TextsStandardEnum (numbered from 3001).
Namespace BrireVio
    Public Module TextsStandardEnum
        Public Enum Standard As Integer
            CookieInfo_Bar_Button_Accept = 3001
            CookieInfo_Bar_Message = 3002
            CookieInfo_Link_Read_About_Cookies = 3003
            CookieInfo_Text = 3004
            CookieInfo_Text_Klarna = 3005
            W_TermsAndConditions = 3006
        End Enum
    End Module
End Namespace
