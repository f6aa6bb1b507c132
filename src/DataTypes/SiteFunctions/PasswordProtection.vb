Imports System.Web
Imports Functions3DG

Namespace DataTypes.SiteFunctions
    <Serializable()>
    Public Class PasswordProtection


        ''' <summary>
        ''' Each instance creates its own DataProvider, including every row object built by Users.
        ''' Users, Save and LogIn each call SetConnection before opening objConn, and close it again
        ''' in their Finally blocks.
        ''' </summary>
        Private tData As New Provider.DataProvider
        'Holds data
        Private _LoginGUID As String = ""
        Private _DateReg As DateTime
        Private _FirstName As String = ""
        Private _LastName As String = ""
        Private _Company As String = ""
        Private _OrgNo As String = ""
        Private _PostAdress1 As String = ""
        Private _PostAdress2 As String = ""
        Private _StateProvince As String = ""
        Private _PostZip As String = ""
        Private _PostCity As String = ""
        ''' <summary>
        ''' Default country id sent by Save when Country is never set.
        ''' </summary>
        Private _Country As Integer = 43
        Private _PhoneNo As String = ""
        Private _MobileNo As String = ""
        Private _FaxNo As String = ""
        Private _Mail As String = ""
        Private _MailAlternative As String = ""
        Private _Homepage As String = ""
        Private _Note As String = ""
        ''' <summary>
        ''' _UserName and _Password start as Nothing, unlike the other text fields. Save and LogIn
        ''' pass them on to Security.SafeHTML and Security.Encrypt as they are.
        ''' </summary>
        Private _UserName As String
        Private _Password As String
        Private _LoginGroup As Integer = 0
        ''' <summary>
        ''' Backed by an Integer, so any value read from the FromFunction column fits, even one with
        ''' no tFromFunction name. The property converts in both directions.
        ''' </summary>
        Private _FromFunction As Integer
        Private _Active As Boolean
        ''' <summary>
        ''' Runs Functions.Control's CheckCache on every construction, including once for each row
        ''' object Users builds while filling its list.
        ''' </summary>
        Public Sub New()
            Call New Functions.Control().CheckCache()
        End Sub
        '------------------------------------------------------------
        'User data
        '------------------------------------------------------------
        Public Property LoginGUID() As String
            Get
                Return _LoginGUID
            End Get
            Set(ByVal value As String)
                _LoginGUID = value
            End Set
        End Property
        Public Property DateReg() As DateTime
            Get
                Return _DateReg
            End Get
            Set(ByVal value As DateTime)
                _DateReg = value
            End Set
        End Property
        Public Property FirstName() As String
            Get
                Return _FirstName
            End Get
            Set(ByVal value As String)
                _FirstName = value
            End Set
        End Property
        Public Property LastName() As String
            Get
                Return _LastName
            End Get
            Set(ByVal value As String)
                _LastName = value
            End Set
        End Property
        Public Property Company() As String
            Get
                Return _Company
            End Get
            Set(ByVal value As String)
                _Company = value
            End Set
        End Property
        Public Property OrgNo() As String
            Get
                Return _OrgNo
            End Get
            Set(ByVal value As String)
                _OrgNo = value
            End Set
        End Property
        Public Property PostAdress1() As String
            Get
                Return _PostAdress1
            End Get
            Set(ByVal value As String)
                _PostAdress1 = value
            End Set
        End Property
        Public Property PostAdress2() As String
            Get
                Return _PostAdress2
            End Get
            Set(ByVal value As String)
                _PostAdress2 = value
            End Set
        End Property
        Public Property StateProvince() As String
            Get
                Return _StateProvince
            End Get
            Set(ByVal value As String)
                _StateProvince = value
            End Set
        End Property
        Public Property PostZip() As String
            Get
                Return _PostZip
            End Get
            Set(ByVal value As String)
                _PostZip = value
            End Set
        End Property
        Public Property PostCity() As String
            Get
                Return _PostCity
            End Get
            Set(ByVal value As String)
                _PostCity = value
            End Set
        End Property
        Public Property Country() As Integer
            Get
                Return _Country
            End Get
            Set(ByVal value As Integer)
                _Country = value
            End Set
        End Property
        Public Property PhoneNo() As String
            Get
                Return _PhoneNo
            End Get
            Set(ByVal value As String)
                _PhoneNo = value
            End Set
        End Property
        Public Property MobileNo() As String
            Get
                Return _MobileNo
            End Get
            Set(ByVal value As String)
                _MobileNo = value
            End Set
        End Property
        Public Property FaxNo() As String
            Get
                Return _FaxNo
            End Get
            Set(ByVal value As String)
                _FaxNo = value
            End Set
        End Property
        Public Property Mail() As String
            Get
                Return _Mail
            End Get
            Set(ByVal value As String)
                _Mail = value
            End Set
        End Property
        Public Property MailAlternative() As String
            Get
                Return _MailAlternative
            End Get
            Set(ByVal value As String)
                _MailAlternative = value
            End Set
        End Property
        Public Property Homepage() As String
            Get
                Return _Homepage
            End Get
            Set(ByVal value As String)
                _Homepage = value
            End Set
        End Property
        Public Property Note() As String
            Get
                Return _Note
            End Get
            Set(ByVal value As String)
                _Note = value
            End Set
        End Property
        Public Property UserName() As String
            Get
                Return _UserName
            End Get
            Set(ByVal value As String)
                _UserName = value
            End Set
        End Property
        ''' <summary>
        ''' Holds the plain value. Save and LogIn pass it through Security.Encrypt before sending
        ''' it. Users passes the stored column through Security.Decrypt, so objects in the cached
        ''' list carry the result of that call.
        ''' </summary>
        Public Property Password() As String
            Get
                Return _Password
            End Get
            Set(ByVal value As String)
                _Password = value
            End Set
        End Property
        Public Property LoginGroup() As Integer
            Get
                Return _LoginGroup
            End Get
            Set(ByVal value As Integer)
                _LoginGroup = value
            End Set
        End Property
        ''' <summary>
        ''' Returns the stored Integer as tFromFunction without checking that it is a defined
        ''' member, so a value such as 9 passes through unchanged.
        ''' </summary>
        Public Property FromFunction() As tFromFunction
            Get
                Return _FromFunction
            End Get
            Set(ByVal value As tFromFunction)
                _FromFunction = value
            End Set
        End Property
        ''' <summary>
        ''' These numbers are what Save writes to and Users reads from the FromFunction column, so
        ''' existing members must keep their values.
        ''' </summary>
        Public Enum tFromFunction
            None = 0
            WebshopMember = 1
            WebshopReseller = 2
            Forum = 3
            Booking = 4
            Chat = 5
        End Enum
        ''' <summary>
        ''' Finds the forum member whose LoginGUID equals this user's. When none matches, the fresh
        ''' Forum.Member created for the search is returned instead of Nothing, so callers always
        ''' receive an object. With an empty _LoginGUID, a member whose LoginGUID is also empty
        ''' would match.
        ''' </summary>
        Public ReadOnly Property ForumData() As Forum.Member
            Get
                Dim tmp As New Forum.Member
                ' Exists is checked first because Find yields Nothing when nothing matches, which
                ' would otherwise replace tmp with Nothing.
                If tmp.Members.Exists(Function(n) n.LoginGUID = _LoginGUID) Then
                    tmp = tmp.Members.Find(Function(n) n.LoginGUID = _LoginGUID)
                End If
                Return tmp
            End Get
        End Property
        Public Property Active() As Boolean
            Get
                Return _Active
            End Get
            Set(ByVal value As Boolean)
                _Active = value
            End Set
        End Property
        ''' <summary>
        ''' Returns every user, loading tbl_Login_Users only when the "DataTypes.Users" cache entry
        ''' is missing. Later calls share the cached list until it expires or Save removes it. Rows
        ''' come ordered by LastName, FirstName, Username, DateReg and LoginGUID.
        ''' </summary>
        Public ReadOnly Property Users() As List(Of PasswordProtection)
            Get
                ' PnId records the last step reached, and the wrapped exception message shows it:
                ' 1 opening the connection, 2 running the query, 3 copying rows, 4 storing in the
                ' cache.
                Dim PnId As Integer = 0
                Try
                    If HttpContext.Current.Cache("DataTypes.Users") Is Nothing Then
                        PnId = 1
                        ' The connection is opened only on a cache miss, so a cache hit never
                        ' touches the database.
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        PnId = 2
                        Dim strSQL As String = "SELECT LoginGUID, DateReg, FirstName, LastName, Company, OrgNo, PostAdress1, PostAdress2, StateProvince, PostZip, PostCity, Country, " _
                                             & "PhoneNo, MobileNo, FaxNo, Mail, MailAlternative, Homepage, Note, UserName, Password, LoginGroup, FromFunction, Active " _
                                             & "FROM tbl_Login_Users ORDER BY LastName, FirstName, Username, DateReg, LoginGUID"
                        Dim cmd2 As New SqlClient.SqlDataAdapter(strSQL, tData.objConn)
                        Dim objDS As New DataSet
                        ' The adapter fills the DataSet on the already opened connection, which is
                        ' closed straight afterwards. The Finally block closes it again, which has
                        ' no effect on a closed SqlConnection.
                        cmd2.Fill(objDS, "tblResult")
                        cmd2.Dispose()
                        tData.objConn.Close()

                        PnId = 3
                        Dim val As New List(Of PasswordProtection)
                        ' Each row becomes a new PasswordProtection. A DBNull in any column cannot
                        ' be converted by these assignments and throws, and the error is reported
                        ' with step 3.
                        For Each R As DataRow In objDS.Tables(0).Rows
                            Dim tmp As New PasswordProtection
                            tmp.LoginGUID = R.Item("LoginGUID")
                            tmp.DateReg = R.Item("DateReg")
                            tmp.FirstName = R.Item("FirstName")
                            tmp.LastName = R.Item("LastName")
                            tmp.Company = R.Item("Company")
                            tmp.OrgNo = R.Item("OrgNo")
                            tmp.PostAdress1 = R.Item("PostAdress1")
                            tmp.PostAdress2 = R.Item("PostAdress2")
                            tmp.StateProvince = R.Item("StateProvince")
                            tmp.PostZip = R.Item("PostZip")
                            tmp.PostCity = R.Item("PostCity")
                            tmp.Country = R.Item("Country")
                            tmp.PhoneNo = R.Item("PhoneNo")
                            tmp.MobileNo = R.Item("MobileNo")
                            tmp.FaxNo = R.Item("FaxNo")
                            tmp.Mail = R.Item("Mail")
                            tmp.MailAlternative = R.Item("MailAlternative")
                            tmp.Homepage = R.Item("Homepage")
                            tmp.Note = R.Item("Note")
                            tmp.UserName = R.Item("UserName")
                            ' The password is the only column that goes through a conversion on
                            ' load. Save and LogIn use Security.Encrypt on the way in.
                            tmp.Password = Security.Decrypt(R.Item("Password"))
                            tmp.LoginGroup = R.Item("LoginGroup")
                            tmp.FromFunction = R.Item("FromFunction")
                            tmp.Active = R.Item("Active")
                            val.Add(tmp)
                        Next

                        PnId = 4
                        ' Insert with NoAbsoluteExpiration and the Functions.Control.CacheExpire
                        ' interval gives a sliding expiration. The entry stays as long as it keeps
                        ' being read within that interval.
                        HttpContext.Current.Cache.Insert("DataTypes.Users", val, Nothing, Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                    End If
                    ' The list is read back from the cache rather than returned from val, so a hit
                    ' and a miss share the same return path.
                    Return HttpContext.Current.Cache("DataTypes.Users")
                Catch ex As Exception
                    ' The original exception is kept as InnerException and the step is added in
                    ' brackets. For example, a DBNull Country value during copying reports "[3]".
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.PasswordProtection.Users) [" & PnId & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Sends every field to the spLogin_User_Save stored procedure and takes back the user name
        ''' the procedure returns. It then drops the cached user list, so the next Users call
        ''' rereads the table.
        ''' </summary>
        Public Sub Save()
            Dim PnId As Integer = 0
            Try
                ' Steps here are numbered 10 to 70 and appear in brackets in the wrapped error
                ' message.
                PnId = 10
                Dim cmd As New SqlClient.SqlCommand
                tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                tData.objConn.Open()
                cmd.Connection = tData.objConn
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "spLogin_User_Save"

                PnId = 20
                ' A record without a LoginGUID gets a new one here, kept in the field so the
                ' caller can read the identifier afterwards. A LoginGUID of Nothing fails on
                ' Length and is reported with step 20.
                If _LoginGUID.Length < 1 Then _LoginGUID = Guid.NewGuid.ToString
                cmd.Parameters.Add("@LoginGUID", SqlDbType.NVarChar).Value = _LoginGUID
                ' Text fields go through Security.SafeHTML with both flags False before being
                ' sent. Country, LoginGroup, FromFunction and Active are sent as they are.
                cmd.Parameters.Add("@FirstName", SqlDbType.NVarChar).Value = Security.SafeHTML(_FirstName, False, False)
                cmd.Parameters.Add("@LastName", SqlDbType.NVarChar).Value = Security.SafeHTML(_LastName, False, False)
                cmd.Parameters.Add("@Company", SqlDbType.NVarChar).Value = Security.SafeHTML(_Company, False, False)
                cmd.Parameters.Add("@OrgNo", SqlDbType.NVarChar).Value = Security.SafeHTML(_OrgNo, False, False)
                cmd.Parameters.Add("@PostAdress1", SqlDbType.NVarChar).Value = Security.SafeHTML(_PostAdress1, False, False)
                cmd.Parameters.Add("@PostAdress2", SqlDbType.NVarChar).Value = Security.SafeHTML(_PostAdress2, False, False)
                cmd.Parameters.Add("@StateProvince", SqlDbType.NVarChar).Value = Security.SafeHTML(_StateProvince, False, False)
                cmd.Parameters.Add("@PostZip", SqlDbType.NVarChar).Value = Security.SafeHTML(_PostZip, False, False)
                cmd.Parameters.Add("@PostCity", SqlDbType.NVarChar).Value = Security.SafeHTML(_PostCity, False, False)
                cmd.Parameters.Add("@Country", SqlDbType.Int).Value = _Country
                cmd.Parameters.Add("@PhoneNo", SqlDbType.NVarChar).Value = Security.SafeHTML(_PhoneNo, False, False)
                cmd.Parameters.Add("@MobileNo", SqlDbType.NVarChar).Value = Security.SafeHTML(_MobileNo, False, False)
                cmd.Parameters.Add("@FaxNo", SqlDbType.NVarChar).Value = Security.SafeHTML(_FaxNo, False, False)
                cmd.Parameters.Add("@Mail", SqlDbType.NVarChar).Value = Security.SafeHTML(_Mail, False, False)
                cmd.Parameters.Add("@MailAlternative", SqlDbType.NVarChar).Value = Security.SafeHTML(_MailAlternative, False, False)
                cmd.Parameters.Add("@Homepage", SqlDbType.NVarChar).Value = Security.SafeHTML(_Homepage, False, False)
                ' Note is the only field sent as NText. The other text fields are NVarChar with no
                ' size given.
                cmd.Parameters.Add("@Note", SqlDbType.NText).Value = Security.SafeHTML(_Note, False, False)
                ' The username is InputOutput, so the value the procedure leaves in it replaces
                ' _UserName once the command has run.
                Dim objUsername As SqlClient.SqlParameter = cmd.Parameters.Add("@Username", SqlDbType.NVarChar)
                objUsername.Direction = ParameterDirection.InputOutput
                objUsername.Value = Security.SafeHTML(_UserName, False, False)
                ' The stored password is Security.Encrypt of the value in _Password, the same call
                ' LogIn makes before comparing.
                cmd.Parameters.Add("@Password", SqlDbType.NVarChar).Value = Security.Encrypt(_Password)
                cmd.Parameters.Add("@LoginGroup", SqlDbType.Int).Value = _LoginGroup
                cmd.Parameters.Add("@FromFunction", SqlDbType.Int).Value = _FromFunction
                cmd.Parameters.Add("@Active", SqlDbType.Bit).Value = _Active

                PnId = 30
                '------------------------------------------------------------
                'Return value
                '------------------------------------------------------------
                With cmd.Parameters.Add("return_value", SqlDbType.Int)
                    .Direction = ParameterDirection.ReturnValue
                End With

                PnId = 40
                cmd.ExecuteNonQuery()

                PnId = 50
                tData.objConn.Close()

                PnId = 60
                ' Read only after ExecuteNonQuery, because output values are set when the command
                ' completes. A DBNull here fails the String conversion and reports step 60.
                _UserName = objUsername.Value

                PnId = 70
                ' Removing the entry rather than updating it means the next Users call reloads all
                ' users from the table, this one included.
                HttpContext.Current.Cache.Remove("DataTypes.Users")
            Catch ex As Exception
                Throw New Exception("Unable to save data to database (DataTypes.SiteFunctions.PasswordProtection.Save) [" & PnId & "] " & ex.Message, ex)
            Finally
                tData.objConn.Close()
            End Try
        End Sub
        ''' <summary>
        ''' Checks a username and password through spLogin_User_Login. It returns True only when the
        ''' procedure's return code is non-zero, and on that path _LoginGUID takes the GUID the
        ''' procedure hands back.
        ''' </summary>
        Public Function LogIn() As Boolean
            Dim PnId As Integer = 0
            Try
                PnId = 10
                Dim cmd As New SqlClient.SqlCommand
                tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                tData.objConn.Open()
                cmd.Connection = tData.objConn
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "spLogin_User_Login"

                PnId = 20
                ' Sized 50 and sent as an empty string so the procedure can write the user's GUID
                ' into it.
                Dim paramLoginGUID As SqlClient.SqlParameter = cmd.Parameters.Add("@LoginGUID", SqlDbType.NVarChar, 50)
                paramLoginGUID.Direction = ParameterDirection.InputOutput
                paramLoginGUID.Value = ""
                ' The username gets the same SafeHTML call and the password the same Encrypt call
                ' as in Save, so the values sent have the same form as those Save stores.
                cmd.Parameters.Add("@Username", SqlDbType.NVarChar).Value = Security.SafeHTML(_UserName, False, False)
                cmd.Parameters.Add("@Password", SqlDbType.NVarChar).Value = Security.Encrypt(_Password)
                ' The client address of the current request is sent as @IP. Like the cache access
                ' elsewhere in this class, this needs HttpContext.Current, so LogIn must run
                ' inside a web request.
                cmd.Parameters.Add("@IP", SqlDbType.NVarChar).Value = HttpContext.Current.Request.UserHostAddress

                PnId = 30
                With cmd.Parameters.Add("return_value", SqlDbType.Int)
                    .Direction = ParameterDirection.ReturnValue
                End With

                PnId = 40
                cmd.ExecuteNonQuery()
                tData.objConn.Close()

                PnId = 50
                ' The return code decides the outcome. A 0 gives False and leaves _LoginGUID as it
                ' was, while any other number, such as 1, goes on to read the GUID.
                If cmd.Parameters("return_value").Value = 0 Then
                    PnId = 60
                    Return False
                Else
                    PnId = 70
                    '------------------------------------------------------------
                    'Fill return value
                    '------------------------------------------------------------
                    _LoginGUID = paramLoginGUID.Value
                    ' A GUID shorter than five characters after a non-zero return code is treated
                    ' as an error. For example, an empty value throws "GUID: " and is reported as
                    ' step 70.
                    If _LoginGUID.Length < 5 Then
                        Throw New Exception("GUID: " & _LoginGUID)
                    End If
                    Return True
                End If
            Catch ex As Exception
                ' Every failure, including the short GUID case, arrives as this wrapped exception,
                ' so a caller sees True, False or an exception.
                Throw New Exception("Unable to complete login (DataTypes.SiteFunctions.PasswordProtection.LogIn) [" & PnId & "] " & ex.Message, ex)
            Finally
                tData.objConn.Close()
            End Try
        End Function
        ''' <summary>
        ''' A login group with its feature flags. Instances come from GroupsList, which loads
        ''' tbl_Login_Groups ordered by Name and then id.
        ''' </summary>
        <Serializable()>
        Public Class Groups
            ''' <summary>
            ''' Separate connection holder, used only by GroupsList.
            ''' </summary>
            Private tData As New Provider.DataProvider
            '------------------------------------------------------------
            'Holds data
            '------------------------------------------------------------
            Private _GroupId As Integer = 0
            ''' <summary>
            ''' Calls CheckCache like the outer class, so each row object GroupsList builds triggers
            ''' it once.
            ''' </summary>
            Public Sub New()
                Call New Functions.Control().CheckCache()
            End Sub
            Public Property GroupId() As Integer
                Get
                    Return _GroupId
                End Get
                Set(ByVal value As Integer)
                    _GroupId = value
                End Set
            End Property
            Private _Name As String = ""
            Public Property Name() As String
                Get
                    Return _Name
                End Get
                Set(ByVal value As String)
                    _Name = value
                End Set
            End Property
            ''' <summary>
            ''' These numbers match the Registration column read in GroupsList.
            ''' </summary>
            Public Enum tRegistration
                ByAdmin = 0
                OnSite = 1
                OnSiteVerify = 2
            End Enum
            ''' <summary>
            ''' Stored as an Integer, so a Registration value with no tRegistration name still loads
            ''' and is returned unchanged.
            ''' </summary>
            Private _Registration As Integer = 0
            Public Property Registration() As tRegistration
                Get
                    Return _Registration
                End Get
                Set(ByVal value As tRegistration)
                    _Registration = value
                End Set
            End Property
            Private _AutoConnect As Boolean = False
            Public Property AutoConnect() As Boolean
                Get
                    Return _AutoConnect
                End Get
                Set(ByVal value As Boolean)
                    _AutoConnect = value
                End Set
            End Property
            Private _WebshopUsers As Boolean = False
            Public Property WebshopUsers() As Boolean
                Get
                    Return _WebshopUsers
                End Get
                Set(ByVal value As Boolean)
                    _WebshopUsers = value
                End Set
            End Property
            Private _WebshopResellers As Boolean = False
            Public Property WebshopResellers() As Boolean
                Get
                    Return _WebshopResellers
                End Get
                Set(ByVal value As Boolean)
                    _WebshopResellers = value
                End Set
            End Property
            Private _Forum As Boolean = False
            Public Property Forum() As Boolean
                Get
                    Return _Forum
                End Get
                Set(ByVal value As Boolean)
                    _Forum = value
                End Set
            End Property
            Private _Booking As Boolean = False
            Public Property Booking() As Boolean
                Get
                    Return _Booking
                End Get
                Set(ByVal value As Boolean)
                    _Booking = value
                End Set
            End Property
            Private _Chat As Boolean = False
            Public Property Chat() As Boolean
                Get
                    Return _Chat
                End Get
                Set(ByVal value As Boolean)
                    _Chat = value
                End Set
            End Property
            ''' <summary>
            ''' Starts as an empty list, which makes the first Texts read load from GroupsTexts.
            ''' </summary>
            Private _Texts As New List(Of GroupsTexts)
            Public Property Texts() As List(Of GroupsTexts)
                Get
                    ' Loads lazily: when the list is Nothing or empty, it takes every GroupsTexts
                    ' row with this GroupId from the cached TextsList. A group with no texts stays
                    ' empty, so each read repeats the search, and assigning an empty list behaves
                    ' like never assigning one. GroupId must be set before the first read, or the
                    ' texts of group 0 are taken.
                    If _Texts Is Nothing OrElse _Texts.Count = 0 Then
                        ' FindAll returns a new list, so this group's list is separate from the
                        ' cached TextsList while holding the same GroupsTexts objects.
                        _Texts = New GroupsTexts().TextsList.FindAll(Function(n) n.GroupId = _GroupId)
                    End If
                    Return _Texts
                End Get
                Set(ByVal value As List(Of GroupsTexts))
                    _Texts = value
                End Set
            End Property
            Private _Mail As String = ""
            Public Property Mail() As String
                Get
                    Return _Mail
                End Get
                Set(ByVal value As String)
                    _Mail = value
                End Set
            End Property
            ''' <summary>
            ''' Same cache-then-load pattern as Users, under the key
            ''' "DataTypes.PasswordProtection.Groups". Any Groups instance can be used to call it,
            ''' since its own field values play no part.
            ''' </summary>
            Public ReadOnly Property GroupsList() As List(Of Groups)
                Get
                    Dim PnId As Integer = 0
                    Try
                        ' Step numbers 1 to 4 have the same meaning as in Users: connection,
                        ' query, copying, cache.
                        If HttpContext.Current.Cache("DataTypes.PasswordProtection.Groups") Is Nothing Then
                            PnId = 1
                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            PnId = 2
                            Dim strSQL As String = "SELECT id, Name, Registration, AutoConnect, WebshopUsers, WebshopResellers, Forum, Booking, Chat, Mail" _
                            & " FROM tbl_Login_Groups ORDER BY Name, id"
                            Dim cmd2 As New SqlClient.SqlDataAdapter(strSQL, tData.objConn)
                            Dim objDS As New DataSet
                            cmd2.Fill(objDS, "tblResult")
                            cmd2.Dispose()
                            tData.objConn.Close()

                            PnId = 3
                            Dim val As New List(Of Groups)
                            For Each R As DataRow In objDS.Tables(0).Rows
                                Dim tmp As New Groups
                                tmp.GroupId = R.Item("id")
                                tmp.Name = R.Item("Name")
                                ' The raw column value is converted to tRegistration here and back
                                ' to Integer by the setter.
                                tmp.Registration = R.Item("Registration")
                                tmp.AutoConnect = R.Item("AutoConnect")
                                tmp.WebshopUsers = R.Item("WebshopUsers")
                                tmp.WebshopResellers = R.Item("WebshopResellers")
                                tmp.Forum = R.Item("Forum")
                                tmp.Booking = R.Item("Booking")
                                tmp.Chat = R.Item("Chat")
                                tmp.Mail = R.Item("Mail")
                                val.Add(tmp)
                            Next

                            PnId = 4
                            ' Sliding expiration as in Users. Nothing in this file removes this
                            ' entry, unlike the user list, which Save clears.
                            HttpContext.Current.Cache.Insert("DataTypes.PasswordProtection.Groups", val, Nothing, Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        End If
                        Return HttpContext.Current.Cache("DataTypes.PasswordProtection.Groups")
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.PasswordProtection.Groups.GroupsList) [" & PnId & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property
        End Class
        ''' <summary>
        ''' Login and registration text for one group in one language. Instances come from
        ''' TextsList, and Groups.Texts picks them out per group.
        ''' </summary>
        <Serializable()>
        Public Class GroupsTexts
            Private tData As New Provider.DataProvider
            '------------------------------------------------------------
            'Holds data
            '------------------------------------------------------------
            Private _TextId As Integer = 0
            ''' <summary>
            ''' Calls CheckCache like the other constructors, once for each row object TextsList
            ''' builds.
            ''' </summary>
            Public Sub New()
                Call New Functions.Control().CheckCache()
            End Sub
            Public Property TextId() As Integer
                Get
                    Return _TextId
                End Get
                Set(ByVal value As Integer)
                    _TextId = value
                End Set
            End Property
            Private _GroupId As Integer = 0
            Public Property GroupId() As Integer
                Get
                    Return _GroupId
                End Get
                Set(ByVal value As Integer)
                    _GroupId = value
                End Set
            End Property
            ''' <summary>
            ''' Default language id for a text created without setting Language.
            ''' </summary>
            Private _Language As Integer = 1
            Public Property Language() As Integer
                Get
                    Return _Language
                End Get
                Set(ByVal value As Integer)
                    _Language = value
                End Set
            End Property
            Private _LoginText As String = ""
            Public Property LoginText() As String
                Get
                    Return _LoginText
                End Get
                Set(ByVal value As String)
                    _LoginText = value
                End Set
            End Property
            Private _RegistrationTerms As String = ""
            Public Property RegistrationTerms() As String
                Get
                    Return _RegistrationTerms
                End Get
                Set(ByVal value As String)
                    _RegistrationTerms = value
                End Set
            End Property
            ''' <summary>
            ''' Loads all rows of tbl_Login_Groups_Texts once into the
            ''' "DataTypes.PasswordProtection.GroupsTexts" cache entry. The GroupId, Language, id
            ''' ordering carries through to Groups.Texts, because FindAll keeps list order, so a
            ''' group's texts come sorted by Language and then id.
            ''' </summary>
            Public ReadOnly Property TextsList() As List(Of GroupsTexts)
                Get
                    Dim PnId As Integer = 0
                    Try
                        If HttpContext.Current.Cache("DataTypes.PasswordProtection.GroupsTexts") Is Nothing Then
                            PnId = 1
                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            PnId = 2
                            Dim strSQL As String = "SELECT id, GroupId, Language, LoginText, RegistrationTerms" _
                            & " FROM tbl_Login_Groups_Texts ORDER BY GroupId, Language, id"
                            Dim cmd2 As New SqlClient.SqlDataAdapter(strSQL, tData.objConn)
                            Dim objDS As New DataSet
                            cmd2.Fill(objDS, "tblResult")
                            cmd2.Dispose()
                            tData.objConn.Close()

                            PnId = 3
                            Dim val As New List(Of GroupsTexts)
                            For Each R As DataRow In objDS.Tables(0).Rows
                                Dim tmp As New GroupsTexts
                                tmp.TextId = R.Item("id")
                                tmp.GroupId = R.Item("GroupId")
                                tmp.Language = R.Item("Language")
                                ' LoginText and RegistrationTerms must be non-null in the table. A
                                ' DBNull here throws and is reported with step 3.
                                tmp.LoginText = R.Item("LoginText")
                                tmp.RegistrationTerms = R.Item("RegistrationTerms")
                                val.Add(tmp)
                            Next

                            PnId = 4
                            ' Same sliding expiration and interval as the user and group lists.
                            HttpContext.Current.Cache.Insert("DataTypes.PasswordProtection.GroupsTexts", val, Nothing, Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        End If
                        Return HttpContext.Current.Cache("DataTypes.PasswordProtection.GroupsTexts")
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.PasswordProtection.GroupsTexts.TextsList) [" & PnId & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property
        End Class
    End Class
End Namespace
