Namespace ekonomi.controls.webshop
    Public Class Settings
        ''' <summary>
        ''' Webshop function ids (tbl_Webshop_Settings.FunctionsAllowed). The admin's function table
        ''' numbers them; src fixes none of these, so the id here is this project's choice.
        ''' </summary>
        Public Enum tFunctions
            ConfirmationSupplier = 30
        End Enum
    End Class
End Namespace
