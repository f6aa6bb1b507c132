Imports System.Web

Namespace Hooks

    Public Class Cache
        ''' <summary>
        ''' Clears the application cache
        ''' </summary>
        Public Function Clear() As Boolean
            ' Any failure while clearing is reported as False and never thrown to the caller.
            Try
                Dim tCache As New QuasaDex.Functions.Cache
                tCache.ClearCache()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Clears a string from the application cache
        ''' </summary>
        ''' <param name="key">String in all caps</param>
        ''' <returns>Bool</returns>
        Public Function Clear(ByVal key As String) As Boolean
            Try
                ' Outside a request HttpContext.Current is Nothing, so the lookup throws, which is
                ' caught and returned as False.
                If Not HttpContext.Current.Cache.Item(key) Is Nothing Then
                    HttpContext.Current.Cache.Remove(key)
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class
    Public Class Database

        ''' <summary>
        ''' One provider per Database instance, reopened and closed on every call.
        ''' </summary>
        Private tData As New QuasaDex.Provider.DataProvider

        ''' <summary>
        ''' The value is always held as a string and converted to paramType inside PostSP.
        ''' </summary>
        Public Class spParams
            Public Property paramType As SqlDbType
            Public Property paramName As String
            Public Property paramValue As String
            Public Property paramDirection As ParameterDirection = ParameterDirection.Input
        End Class

        ''' <summary>
        ''' Posts to database with stored procedures. Support Integer, Date, Bit and String and returns updated paramlist
        ''' </summary>
        ''' <param name="ProcedureName">Name of stored procedure</param>
        ''' <param name="PostParams">Parameter list, with type, name and value</param>
        ''' <returns>Boolean</returns>
        Public Function PostSP(ByVal ProcedureName As String, ByRef PostParams As List(Of spParams)) As Boolean
            ' Step code put into the error message: 10 is setup, 100+n is the n-th parameter, 1000
            ' is execution and 1100+n is the n-th write-back. For example "E: 103" means the third
            ' parameter failed.
            Dim intDebug As Integer = 0
            Try
                intDebug = 10
                Dim cmd As New SqlClient.SqlCommand
                Dim tParamOutputs As New List(Of SqlClient.SqlParameter)
                tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                tData.objConn.Open()
                cmd.Connection = tData.objConn
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = ProcedureName
                intDebug = 100

                For Each tPostParam In PostParams
                    intDebug += 1
                    ' The prefix is written back into the caller's spParams object. The write-back
                    ' lookup below depends on this, because SqlParameter names carry the "@".
                    If Not tPostParam.paramName.StartsWith("@") Then
                        tPostParam.paramName = "@" & tPostParam.paramName
                    End If
                    Dim ParamOutput As SqlClient.SqlParameter = cmd.Parameters.Add(tPostParam.paramName, tPostParam.paramType)
                    ParamOutput.Direction = tPostParam.paramDirection
                    ' Only Bit, Int, SmallDateTime and Date are converted. Every other type is
                    ' sent as the raw string. A value that cannot convert, such as "abc" for Int,
                    ' throws and is rewrapped with the current step code.
                    Select Case tPostParam.paramType
                        Case SqlDbType.Bit
                            ParamOutput.Value = CType(tPostParam.paramValue, Boolean)
                        Case SqlDbType.Int
                            ParamOutput.Value = CType(tPostParam.paramValue, Integer)
                        Case SqlDbType.SmallDateTime, SqlDbType.Date
                            ParamOutput.Value = CType(tPostParam.paramValue, Date)
                        Case Else
                            ParamOutput.Value = CType(tPostParam.paramValue, String)
                    End Select
                    tParamOutputs.Add(ParamOutput)
                Next
                intDebug = 1000
                Dim rparam = cmd.Parameters.Add("return_value", SqlDbType.Int)
                rparam.Direction = ParameterDirection.ReturnValue
                cmd.ExecuteNonQuery()
                tData.objConn.Close()
                intDebug = 1100
                ' Only InputOutput parameters are copied back into PostParams, as strings, matched
                ' by their "@" name.
                For Each tOutput In tParamOutputs.FindAll(Function(n) n.Direction = ParameterDirection.InputOutput)
                    intDebug += 1
                    PostParams.Find(Function(n) n.paramName = tOutput.ParameterName).paramValue = If(IsDBNull(tOutput.Value), Nothing, CType(tOutput.Value, String))
                Next
                Return True
            Catch ex As Exception
                ' The procedure name, step code and inner message are kept so a failing call can
                ' be traced from the log alone.
                Throw New Exception("Unable to save data to database (Hooks.Database.PostSP) [SP: " & ProcedureName & " E: " & intDebug & "] " & ex.Message, ex)
            Finally
                ' Runs after both success and failure. Closing an already closed SqlConnection is
                ' allowed, so the earlier Close does not conflict.
                tData.objConn.Close()
            End Try
        End Function
        ''' <summary>
        ''' Returns databased data based on SQLSelect
        ''' </summary>
        ''' <param name="SQLselect">SQL Select statement</param>
        ''' <returns>DataTable</returns>
        Public Function DataSelection(ByVal SQLselect As String) As System.Data.DataTable
            Dim dsT As System.Data.DataSet
            Dim dadT As System.Data.SqlClient.SqlDataAdapter
            ' Step codes: 10 connect, 20 build adapter, 30 fill, 50 return.
            Dim intDebug As Integer = 0
            Try
                intDebug = 10
                tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                tData.objConn.Open()


                intDebug = 20
                dadT = New System.Data.SqlClient.SqlDataAdapter(SQLselect, tData.objConn)
                dsT = New System.Data.DataSet

                intDebug = 30
                ' The first result set becomes "tblResult". A query with no rows still returns an
                ' empty table with its columns.
                dadT.Fill(dsT, "tblResult")
                dadT.Dispose()
                tData.objConn.Close()

                intDebug = 50
                ' Only the first table is returned. Further result sets from the statement are
                ' dropped.
                Return dsT.Tables(0)
            Catch ex As Exception
                ' The full SQL text goes into the message, so the exception text can be as long as
                ' the query.
                Throw New Exception("Unable to get data from database (Hooks.Database.DataSelection) [SQL: " & SQLselect & " E: " & intDebug & "] " & ex.Message, ex)
            Finally
                tData.objConn.Close()
            End Try
        End Function

    End Class
    ''' <summary>
    ''' Collects subject, body and recipients, then sends them through the Functions3DG sender using
    ''' the site's mail settings.
    ''' </summary>
    Public Class Mail
        Public Class structToMail
            Public Property Mail As String = ""
            Public Property Name As String = ""
            ''' <summary>
            ''' A recipient is a To address unless AddressType is changed.
            ''' </summary>
            Public Property AddressType As Functions3DG.Mail.Sender.tAddressType = Functions3DG.Mail.Sender.tAddressType.TO_ADDRESS
        End Class
        Private _encEncodeing As System.Text.Encoding = System.Text.Encoding.Default
        Private _FromName As String = ""
        Private _Subject As String = ""
        Private _Message As String = ""
        Private _FileAttachment As String() = Nothing
        Private _ToMail As New List(Of structToMail)

        Public Property FromName() As String
            Get
                Return _FromName
            End Get
            Set(value As String)
                _FromName = value
            End Set
        End Property

        Public Property Subject() As String
            Get
                Return _Subject
            End Get
            Set(value As String)
                _Subject = value
            End Set
        End Property

        Public Property Message() As String
            Get
                Return _Message
            End Get
            Set(value As String)
                _Message = value
            End Set
        End Property

        Public Property FileAttachment() As String()
            Get
                Return _FileAttachment
            End Get
            Set(value As String())
                _FileAttachment = value
            End Set
        End Property

        Public Property ToMail() As List(Of structToMail)
            Get
                Return _ToMail
            End Get
            Set(value As List(Of structToMail))
                _ToMail = value
            End Set
        End Property

        Public Property IsHTML As Boolean = True

        ''' <summary>
        ''' Empties the recipient list so one instance can send several mails to different
        ''' recipients.
        ''' </summary>
        Public Sub ClearAddress()
            _ToMail.Clear()
        End Sub

        Public Function SendMail() As Boolean
            Dim intDebug As Integer = 0
            Try
                intDebug = 10
                Dim tMail As New Functions3DG.Mail.Sender
                intDebug = 20
                Dim tSettings As New QuasaDex.Functions.Mail
                ' Header, CSS, footer and SMTP account always come from site settings and cannot
                ' be set per mail.
                tMail.AddHTML = tSettings.HasMailextras
                tMail.Header = tSettings.MailHeader
                tMail.CSS = tSettings.MailCSS
                tMail.Footer = tSettings.MailFooter
                tMail.SMTP_Account = tSettings.MailSettings
                tMail.UseSystemAddress = False
                tMail.IsHTML = Me.IsHTML
                tMail.Priority = System.Net.Mail.MailPriority.Normal
                tSettings = Nothing
                intDebug = 50
                tMail.FromName = Me.FromName
                tMail.Subject = Me.Subject
                tMail.Message = Me.Message
                intDebug = 60
                For Each mailTo In _ToMail
                    ' Addresses that fail IsEmail are skipped without notice. If none pass,
                    ' sending is still attempted.
                    If tMail.IsEmail(mailTo.Mail) Then
                        tMail.AddAddress(mailTo.Mail, mailTo.Name, mailTo.AddressType)
                    End If
                Next
                intDebug = 70
                ' Without attachments the sender's own default is left untouched.
                If Not _FileAttachment Is Nothing Then
                    tMail.FileAttachment = Me.FileAttachment
                End If
                intDebug = 80
                ' A False result from the sender is passed through as is. Only exceptions are
                ' wrapped.
                Return tMail.SendMail
            Catch ex As Exception
                ' Step codes: 10 sender, 20 settings, 50 content, 60 recipients, 70 attachments,
                ' 80 sending.
                Throw New Exception("Unable to send mail (Hooks.Mail.SendMail) [" & intDebug & "] " & ex.Message, ex)
            End Try
        End Function

    End Class
    ''' <summary>
    ''' Thin wrapper over the Dibs handler that carries the language and mobile flags.
    ''' </summary>
    Public Class Payment
        Public Property LanguageId As Integer
        Public Property IsMobile As Boolean = False
        ''' <summary>
        ''' Generates the Dibs Payment window on your webpage, 
        ''' notify and accept url MUST respond with "OK" to finish the order
        ''' If credit card is recurring, it should be number 6
        ''' </summary>
        ''' <param name="MerchantID">Your merchant id</param>
        ''' <param name="MacKey">Your MacKey</param>
        ''' <param name="InstantCapture">Is instant capture enabled (true or false)</param>
        ''' <param name="Test">Is test (true or false)</param>
        ''' <param name="OrderId">Your on orderId (Note: at least 3 numerics defined by Dibs)</param>
        ''' <param name="ItemList">List of all items</param>
        ''' <param name="acceptReturnUrl">Url to respond to if payment was successfull</param>
        ''' <param name="cancelreturnurl">Url to respond if order was canceled, blank if equal to acceptretunurl</param>
        ''' <param name="billingFirstName">First name of customer, if possible billing address</param>
        ''' <param name="billingLastName">Last name of customer, if possible billing address</param>
        ''' <param name="billingAddress">Address of customer, if possible billing address</param>
        ''' <param name="billingAddress2">Extended 2 of address of customer, if possible billing address</param>
        ''' <param name="billingPostalCode">Estate Zip code of customer, if possible billing address</param>
        ''' <param name="billingPostalPlace">Place of the customer, if possible billing address</param>
        ''' <param name="billingEmail">Email of customer, if possible billing address</param>
        ''' <param name="AutoPost">Instant actions</param>
        ''' <param name="NotifyURL">Enter if you want to overwrite Dibs RefererPage</param>
        ''' <returns>Javascript</returns>
        Public Function DibsWindow(ByVal MerchantID As String, ByVal MacKey As String, ByVal InstantCapture As Boolean, ByVal Test As Boolean, ByVal OrderId As String, ByVal ItemList As List(Of QuasaDex.Handlers.Webshop.Payment.Dibs.structGenericWindowProducts), ByVal acceptReturnUrl As String, ByVal cancelreturnurl As String, ByVal billingFirstName As String, ByVal billingLastName As String, ByVal billingAddress As String, ByVal billingAddress2 As String, ByVal billingPostalCode As String, ByVal billingPostalPlace As String, ByVal billingEmail As String, ByVal billingMobile As String, Optional ByVal AutoPost As Boolean = True, Optional ByVal NotifyURL As String = "") As String
            Dim tDibs As New QuasaDex.Handlers.Webshop.Payment.Dibs
            ' Set LanguageId and IsMobile before calling, because they are copied onto a new
            ' handler on each call.
            tDibs.LanguageId = _LanguageId
            tDibs.IsMobile = _IsMobile
            Return tDibs.GenericWindow(MerchantID, MacKey, InstantCapture, Test, OrderId, ItemList, acceptReturnUrl, cancelreturnurl, billingFirstName, billingLastName, billingAddress, billingAddress2, billingPostalCode, billingPostalPlace, billingEmail, billingMobile, AutoPost, NotifyURL)
        End Function
    End Class

End Namespace
