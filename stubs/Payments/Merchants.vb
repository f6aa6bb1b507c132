' Part of the payment providers' stand-in (see Program.vb): the merchants each provider knows and the key
' (or API password) it shares with each, read from merchants.txt beside the program, one
' "<provider> <merchant id or user> <key>" a line. The shop holds the same id and key in its payment
' settings (tbl_Webshop_DeliveryPayment.Settings); the tests write those rows to match this file.
Module Merchants
    Function MerchantKey(provider As String, merchant As String) As String
        For Each line In IO.File.ReadAllLines(IO.Path.Combine(AppContext.BaseDirectory, "merchants.txt"))
            Dim p = line.Split(" "c)
            If p.Length = 3 AndAlso p(0) = provider AndAlso p(1) = merchant Then Return p(2)
        Next
        Return Nothing
    End Function
End Module
