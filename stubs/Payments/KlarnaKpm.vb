' Stands in for Klarna's KPM server (the legacy invoice/part-payment API over XML-RPC): get_addresses,
' get_pclasses and reserve_amount. Written from the project's callers: the Klarna.Core stand-in
' (stubs/Klarna/KlarnaCore.vb) used by Payment/Klarna.vb. Each call's digest (Base64 SHA-512 of the
' fields and the merchant's secret, "klarna <eid> <secret>" in merchants.txt) is checked. Persons and
' plans are this server's records in merchants.txt ("klarna-person <pno> first;last;street;zip;city;country",
' "klarna-pclass <eid> id;description;months;startfee;invoicefee;interest;minamount;country;type;expire").
' reserve_amount checks that the goods add up to the amount and reserves it (status 1 = OK) only for a
' personal number a test approved; otherwise KPM refuses with a fault.
Imports System.Globalization
Imports System.Net
Imports System.Security.Cryptography
Imports System.Xml.Linq

Module KlarnaKpm
    Sub Handle(ctx As HttpListenerContext, rest As String)
        Dim doc = XElement.Parse(Body(ctx))
        Dim p = doc.Element("params").Elements("param").Select(Function(x) FromValue(x.Element("value"))).ToArray()
        Try
            Select Case doc.Element("methodName").Value
                Case "get_addresses" ' version, client, pno, eid, digest, encoding, flag, ip
                    CheckDigest(p(3), p(4), p(3), p(2))
                    Answer(ctx, Records("klarna-person", p(2)).Select(Function(r) ToValue(r.Split(";"c))).ToArray())
                Case "get_pclasses" ' version, client, eid, currency, digest, country, language
                    CheckDigest(p(2), p(4), p(2), p(3))
                    Answer(ctx, Records("klarna-pclass", p(2)).Select(Function(r) ToValue(r.Split(";"c).Select(Function(v, i) If(i = 0 OrElse (i > 1 AndAlso i < 9), CObj(CInt(v)), v)).ToArray())).ToArray())
                Case "reserve_amount" ' version, client, pno, gender, amount, .., orderid1 (7), .., eid (16), digest (17), .., goods (20)
                    CheckDigest(p(16), p(17), p(16), p(2), p(4))
                    Dim sum = CType(p(20), Object()).Sum(Function(x As Object) As Double
                                                             Dim g = CType(x, Dictionary(Of String, Object)), a = CType(g("goods"), Dictionary(Of String, Object))
                                                             Return CInt(g("qty")) * CInt(a("price")) * If((CInt(a("flags")) And 32) = 32, 1, 1 + CDbl(a("vat")) / 100)
                                                         End Function)
                    If Math.Abs(sum - CInt(p(4))) > CType(p(20), Object()).Length Then Throw New KpmFault(3304, "Amount does not match the goods")
                    If Not Approved.ContainsKey(CStr(p(2))) Then Throw New KpmFault(2303, "Klarna can not approve this purchase")
                    Answer(ctx, ToValue(New Object() {Random.Shared.NextInt64(1000000000, 9999999999).ToString, "1"}))
                Case Else
                    Throw New KpmFault(9101, "Unknown method")
            End Select
        Catch ex As KpmFault
            Reply(ctx, "<?xml version=""1.0""?><methodResponse><fault>" & ToValue(New Dictionary(Of String, Object) From {{"faultCode", ex.Code}, {"faultString", ex.Message}}).ToString() & "</fault></methodResponse>", 200, "text/xml")
        End Try
    End Sub

    Class KpmFault
        Inherits Exception
        Public ReadOnly Code As Integer
        Sub New(code As Integer, message As String)
            MyBase.New(message)
            Me.Code = code
        End Sub
    End Class

    Sub Answer(ctx As HttpListenerContext, value As Object)
        Dim v = If(TypeOf value Is XElement, CType(value, XElement), ToValue(value))
        Reply(ctx, "<?xml version=""1.0""?><methodResponse><params><param>" & v.ToString(SaveOptions.DisableFormatting) & "</param></params></methodResponse>", 200, "text/xml")
    End Sub

    ''' <summary>The merchant's secret for eid; the digest is over the fields and the secret joined by ":".</summary>
    Sub CheckDigest(eid As Object, digest As Object, ParamArray fields() As Object)
        Dim secret = MerchantKey("klarna", CStr(eid))
        If secret Is Nothing Then Throw New KpmFault(8101, "Unknown merchant")
        Dim joined = String.Join(":", fields.Select(Function(f) Convert.ToString(f, CultureInfo.InvariantCulture)).Append(secret))
        If Convert.ToBase64String(SHA512.HashData(Text.Encoding.Latin1.GetBytes(joined))) <> CStr(digest) Then Throw New KpmFault(8102, "Bad digest")
    End Sub

    ''' <summary>The values of "kind key values" lines in merchants.txt (values may hold spaces).</summary>
    Function Records(kind As String, key As Object) As IEnumerable(Of String)
        Return IO.File.ReadAllLines(IO.Path.Combine(AppContext.BaseDirectory, "merchants.txt")).Select(Function(l) l.Split(" "c, 3)).
            Where(Function(x) x.Length = 3 AndAlso x(0) = kind AndAlso x(1) = CStr(key)).Select(Function(x) x(2)).ToList()
    End Function

    Function ToValue(v As Object) As XElement
        Dim inner As XElement
        If TypeOf v Is Integer Then
            inner = New XElement("int", v)
        ElseIf TypeOf v Is Dictionary(Of String, Object) Then
            inner = New XElement("struct", CType(v, Dictionary(Of String, Object)).Select(Function(kv) New XElement("member", New XElement("name", kv.Key), ToValue(kv.Value))))
        ElseIf TypeOf v Is XElement Then
            Return CType(v, XElement)
        ElseIf TypeOf v Is Array Then
            inner = New XElement("array", New XElement("data", CType(v, IEnumerable).Cast(Of Object).Select(Function(x) ToValue(x))))
        Else
            inner = New XElement("string", CStr(v))
        End If
        Return New XElement("value", inner)
    End Function

    Function FromValue(v As XElement) As Object
        Dim t = v.Elements().FirstOrDefault()
        If t Is Nothing Then Return v.Value
        Select Case t.Name.LocalName
            Case "int", "i4" : Return CInt(t.Value)
            Case "double" : Return Double.Parse(t.Value, CultureInfo.InvariantCulture)
            Case "boolean" : Return t.Value = "1"
            Case "array" : Return t.Element("data").Elements("value").Select(Function(x) FromValue(x)).ToArray()
            Case "struct" : Return t.Elements("member").ToDictionary(Function(m) m.Element("name").Value, Function(m) FromValue(m.Element("value")))
            Case Else : Return t.Value
        End Select
    End Function
End Module
