' Holds URL redirection rules and decides whether a requested URL matches one of them.
' RedirectionList loads the active rules whose time window contains the database's current time,
' ordered by Sort then UrlFrom, and caches them under a fixed key. A caller tests a rule with the
' default property IsMatch, which checks the time window, then the host and protocol through
' DomainMatch, then the path. AddCount records a hit for a rule through a stored procedure, using
' only its RedirectionServiceId.
Imports System.Data.SqlClient
Imports QuasaDex.Functions
Imports QuasaDex.Provider
Imports Site

Namespace DataTypes.SiteFunctions
    <Serializable()> Public Class RedirectionService
        Dim tData As New DataProvider


#Region "Public enums"
        ''' <summary>
        ''' Values equal the HTTP status codes they name. The Type column is cast to this enum
        ''' without checking, so a number such as 307 is kept as a value outside the two named
        ''' members.
        ''' </summary>
        Enum tType
            PermanentRedirect = 301     '301 Moved Permanently
            TemporaryRedirect = 302     '302 Found
        End Enum
#End Region

#Region "Public Properties"
        Property RedirectionServiceId() As Integer = 0
        ''' <summary>
        ''' Id of an entry in Site.Domains; the default 0 makes DomainMatch accept any host.
        ''' </summary>
        Property Domain() As Integer = 0
        Property Type() As tType = tType.TemporaryRedirect
        Property ExactMatch() As Boolean = True
        Property UrlFrom() As String = ""
        Property UrlTo() As String = ""
        Property TimeFrom() As Date = "2010-01-01"
        Property TimeTo() As Date = "2050-01-01"
        Property Sort() As Integer = 1
        Property Counter() As Integer = 0
        Property Active() As Boolean = True
#End Region

#Region " Public Class New "
        Public Sub New()
            Call New Control().CheckCache()
        End Sub
#End Region

#Region "Functions"
        ''' <summary>
        ''' CheckUrlFromFull is the whole URL with scheme and host, and CheckUrlFrom is the path,
        ''' which may start with "~". The first failed check returns False, and any exception is
        ''' rethrown with its step.
        ''' </summary>
        Default ReadOnly Property IsMatch(CheckUrlFromFull As String, CheckUrlFrom As String) As Boolean
            Get
                Dim CheckStep As Integer = 0
                Try
                    CheckStep = 10
                    ' The cached list is filtered by time only when it is loaded, so this recheck
                    ' stops a rule whose TimeTo passes while it is cached from still matching.
                    If TimeFrom > Date.Now Or TimeTo < Date.Now Then
                        Return False
                    End If

                    CheckStep = 20
                    Dim mydomain As String = Text.RegularExpressions.Regex.Replace(CheckUrlFromFull, "(https?://)", "", Text.RegularExpressions.RegexOptions.IgnoreCase).ToString.ToLower
                    mydomain = Text.RegularExpressions.Regex.Replace(mydomain, "(/.*)", "")
                    If Me.DomainMatch(mydomain, If(CheckUrlFromFull.ToLower.StartsWith("https"), "https", "http")) = False Then
                        Return False
                    End If

                    CheckStep = 30
                    ' CheckUrlFrom is passed ByVal, so removing every tilde changes only this
                    ' copy: "~/news/item" becomes "/news/item".
                    CheckUrlFrom = CheckUrlFrom.Replace("~", "")

                    CheckStep = 40
                    ' Path comparisons are case-sensitive, unlike the host. Exact mode needs
                    ' equality. Otherwise an empty UrlFrom matches every path, and a non-empty
                    ' UrlFrom matches wherever it appears, so "/news" matches "/news/item" and
                    ' also "/archive/news".
                    If ExactMatch Then
                        If CheckUrlFrom = UrlFrom Then
                            Return True
                        End If
                    Else
                        If UrlFrom.Length = 0 Then
                            Return True
                        End If
                        If CheckUrlFrom.IndexOf(UrlFrom) >= 0 Then
                            Return True
                        End If
                    End If

                    Return False

                Catch ex As Exception
                    Throw New Exception("Unable to check match (DataTypes.SiteFunctions.RedirectionService.IsMatch)" & " [" & CheckStep & "] " & ex.Message, ex)

                End Try
            End Get
        End Property

        Private ReadOnly Property DomainMatch(MyDomain As String, Optional protocol As String = "http") As Boolean
            Get
                Dim CheckStep As Integer = 0
                Try
                    CheckStep = 10
                    If _Domain = 0 Then
                        Return True
                    End If

                    CheckStep = 20
                    Dim objDomains As New Site.Domains
                    CheckStep = 30
                    ' Returns True only when a dnl entry has this rule's DomainId, a Domain equal
                    ' to the host ignoring case, and a protocol equal to the passed "http" or
                    ' "https" string exactly.
                    If objDomains.dnl.Exists(Function(n) n.DomainId = _Domain) AndAlso objDomains.dnl.Exists(Function(n) n.DomainId = _Domain AndAlso n.Domain.ToLower = MyDomain.ToLower AndAlso n.protocol = protocol) Then
                        Return True
                    End If

                    CheckStep = 40
                    objDomains = Nothing

                    CheckStep = 50
                    Return False

                Catch ex As Exception
                    Throw New Exception("Unable to check if domain match (DataTypes.SiteFunctions.RedirectionService.DomainMatch)" & " [" & CheckStep & "] " & ex.Message, ex)

                End Try
            End Get
        End Property

        ' Get full list
        ReadOnly Property RedirectionList() As List(Of RedirectionService)
            Get
                Dim CheckStep As Integer = 0
                Try
                    If IsNothing(HttpContext.Current.Cache("DataTypes.SiteFunctions.RedirectionService")) Then

                        CheckStep = 10
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        CheckStep = 20
                        ' Active and the time window are checked against the database clock at
                        ' load time. Ordering by Sort, then UrlFrom, means a caller that takes the
                        ' first match in the list gets the rule with the lowest Sort.
                        Dim strSQL As String = "SELECT id, Domain, Type, ExactMatch, UrlFrom, UrlTo, TimeFrom, TimeTo, Sort, Counter, Active " &
                                               "FROM tbl_RedirectionService " &
                                               "WHERE (Active = 1) AND (TimeFrom < GETDATE()) AND TimeTo > GETDATE() " &
                                               "ORDER BY Sort, UrlFrom"

                        Dim dadContent As New SqlDataAdapter(strSQL, tData.objConn)
                        Dim dstContent As New DataSet
                        dadContent.Fill(dstContent, "tblResult")
                        dadContent.Dispose()

                        tData.objConn.Close()

                        CheckStep = 30
                        Dim MyList As New List(Of RedirectionService)

                        For Each objRow As DataRow In dstContent.Tables(0).Rows
                            Dim item As New RedirectionService
                            item.RedirectionServiceId = objRow("id")
                            item.Domain = objRow("Domain")
                            ' CType to an enum does not validate, so an unknown Type number is
                            ' kept as an unnamed value.
                            item.Type = CType(objRow("Type"), RedirectionService.tType)
                            item.ExactMatch = objRow("ExactMatch")
                            item.UrlFrom = objRow("UrlFrom")
                            item.UrlTo = objRow("UrlTo")
                            item.TimeFrom = objRow("TimeFrom")
                            item.TimeTo = objRow("TimeTo")
                            item.Sort = objRow("Sort")
                            item.Counter = objRow("Counter")
                            item.Active = objRow("Active")
                            MyList.Add(item)
                        Next

                        CheckStep = 40
                        ' Sliding expiration, so new or edited rules appear only after the list
                        ' goes unused for Control.CacheExpire.
                        HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.RedirectionService", MyList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
                    End If

                    Return CType(HttpContext.Current.Cache("DataTypes.SiteFunctions.RedirectionService"), List(Of RedirectionService))

                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.RedirectionService.RedirectionList)" & " [" & CheckStep & "] " & ex.Message, ex)

                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Runs spRedirectionService_Counter_Add with this rule's RedirectionServiceId. Nothing in
        ''' memory changes, so Counter here and in the cached list keeps the value it was loaded
        ''' with.
        ''' </summary>
        Public Sub AddCount()
            Dim CheckStep As Integer = 0
            Try
                CheckStep = 10
                Dim objCommand As New SqlCommand
                tData.SetConnection(DataProvider.ConnectionType.Customer)
                tData.objConn.Open()
                CheckStep = 20
                objCommand.Connection = tData.objConn
                objCommand.CommandType = CommandType.StoredProcedure
                objCommand.CommandText = "spRedirectionService_Counter_Add"

                CheckStep = 30
                objCommand.Parameters.Add("@iId", SqlDbType.Int).Value = _RedirectionServiceId

                CheckStep = 40
                objCommand.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue

                CheckStep = 50
                objCommand.ExecuteNonQuery()
                tData.objConn.Close()

                CheckStep = 60

            Catch ex As Exception
                Throw New Exception("Unable to save data to database (DataTypes.SiteFunctions.RedirectionService.AddCount)" & " [" & CheckStep & "] " & ex.Message, ex)

            Finally
                tData.objConn.Close()

            End Try
        End Sub
#End Region


    End Class
End Namespace
