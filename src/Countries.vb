''' <summary>Country ids of tbl_Country that the code names.</summary>
Public Enum Countries
    Sweden = 43
End Enum
