' Loads site-wide page settings, mobile settings, stylesheet records, extra content blocks and the
' list of permitted functions from database tables, and keeps each set in the ASP.NET application
' cache under its own key with a sliding expiry. Each loader first reads its cache key. Only on a
' miss does it run a query, build fresh holder objects from the rows with their own auto-loading
' switched off, and insert them into the cache. It then reads from that cached result. The outer
' Settings class and the nested MobileSettings and SiteFunctions copy the cached values into the
' instance being constructed, while Extradiv and CSS return the cached list from a read-only
' property on any instance. Any exception inside a loader is rethrown as a new exception that
' names the failing member and keeps the original as its inner exception.
Imports System.Web
Namespace DataTypes
    <Serializable()>
    Public Class Settings

        ''' <summary>
        ''' Used only by Fill to obtain a connection. Its objConn is closed right after the query
        ''' and again in Fill's Finally block.
        ''' </summary>
        Private tData As New Provider.DataProvider

        ''' <summary>
        ''' These defaults are what a caller sees when Update is False, or when the settings table
        ''' returns no rows, because Fill then leaves the fields untouched. For example, Layout
        ''' stays 1 and Language stays the text "1", not a number.
        ''' </summary>
        Private _Language As String = "1"
        Private _Layout As Integer = 1
        Private _LayoutWebshopMenu As Boolean = False
        Private _LayoutWebshopMenuMyPages As Boolean = False
        Private _MenuType As Integer = 1
        Private _MenuTypeWebshop As Integer = 1
        Private _Title As String = ""
        Private _Contents_Top As String = ""
        Private _Contents_Head As String = ""
        Private _Contents_Body As String = ""
        Private _Contents_Footer As String = ""
        Private _Meta_Keywords As String = ""
        Private _Meta_Description As String = ""
        Private _Meta_Top As String = ""
        Private _MailMasterType As Integer = 0
        Private _MailMasterAddress As String = ""
        Private _MailMasterAccount As String = ""
        Private _MailMasterPassword As String = ""
        Private _MailMasterServer As String = ""
        Private _MailMasterSSL As Boolean = False
        ''' <summary>
        ''' The value 25 survives only when no settings row is loaded; a loaded row always
        ''' overwrites it with the MailMasterPort column.
        ''' </summary>
        Private _MailMasterPort As Integer = 25
        Private _MailMasterCSS As String = ""
        Private _MailMasterHeader As String = ""
        Private _MailMasterFooter As String = ""

        ''' <summary>
        ''' Fill passes False here when it builds the object it caches. Without that, constructing
        ''' the holder would call Fill again, and with an empty cache each nested call would run the
        ''' query once more and build yet another holder. With Update False the CheckCache call is
        ''' skipped as well.
        ''' </summary>
        Sub New(Optional Update As Boolean = True)
            If Update Then
                Dim objControl As New Functions.Control
                ' CheckCache runs before Fill reads the cache, so anything it changes in the cache
                ' is already visible to the lookup that follows.
                objControl.CheckCache()

                Call Fill()
            End If
        End Sub

        Public Property Language As String
            Set(value As String)
                _Language = value
            End Set
            Get
                Return _Language
            End Get
        End Property

        Public Property Layout As Integer
            Set(value As Integer)
                _Layout = value
            End Set
            Get
                Return _Layout
            End Get
        End Property

        Public Property LayoutWebshopMenu As Boolean
            Set(value As Boolean)
                _LayoutWebshopMenu = value
            End Set
            Get
                Return _LayoutWebshopMenu
            End Get
        End Property

        Public Property LayoutWebshopMenuMyPages As Boolean
            Set(value As Boolean)
                _LayoutWebshopMenuMyPages = value
            End Set
            Get
                Return _LayoutWebshopMenuMyPages
            End Get
        End Property

        Public Property MenuType As Integer
            Set(value As Integer)
                _MenuType = value
            End Set
            Get
                Return _MenuType
            End Get
        End Property

        Public Property MenuTypeWebshop As Integer
            Set(value As Integer)
                _MenuTypeWebshop = value
            End Set
            Get
                Return _MenuTypeWebshop
            End Get
        End Property

        Public Property Title As String
            Set(value As String)
                _Title = value
            End Set
            Get
                Return _Title
            End Get
        End Property

        Public Property Contents_Top As String
            Set(value As String)
                _Contents_Top = value
            End Set
            Get
                Return _Contents_Top
            End Get
        End Property

        Public Property Contents_Head As String
            Set(value As String)
                _Contents_Head = value
            End Set
            Get
                Return _Contents_Head
            End Get
        End Property

        Public Property Contents_Body As String
            Set(value As String)
                _Contents_Body = value
            End Set
            Get
                Return _Contents_Body
            End Get
        End Property

        Public Property Contents_Footer As String
            Set(value As String)
                _Contents_Footer = value
            End Set
            Get
                Return _Contents_Footer
            End Get
        End Property

        Public Property Meta_Keywords As String
            Set(value As String)
                _Meta_Keywords = value
            End Set
            Get
                Return _Meta_Keywords
            End Get
        End Property

        Public Property Meta_Description As String
            Set(value As String)
                _Meta_Description = value
            End Set
            Get
                Return _Meta_Description
            End Get
        End Property

        Public Property Meta_Top As String
            Set(value As String)
                _Meta_Top = value
            End Set
            Get
                Return _Meta_Top
            End Get
        End Property

        Public Property MailMasterType As Integer
            Set(value As Integer)
                _MailMasterType = value
            End Set
            Get
                Return _MailMasterType
            End Get
        End Property

        Public Property MailMasterAddress As String
            Set(value As String)
                _MailMasterAddress = value
            End Set
            Get
                Return _MailMasterAddress
            End Get
        End Property

        Public Property MailMasterAccount As String
            Set(value As String)
                _MailMasterAccount = value
            End Set
            Get
                Return _MailMasterAccount
            End Get
        End Property

        ''' <summary>
        ''' After Fill this holds the decrypted text, because Fill passes the stored column through
        ''' Decrypt before caching.
        ''' </summary>
        Public Property MailMasterPassword As String
            Set(value As String)
                _MailMasterPassword = value
            End Set
            Get
                Return _MailMasterPassword
            End Get
        End Property

        Public Property MailMasterServer As String
            Set(value As String)
                _MailMasterServer = value
            End Set
            Get
                Return _MailMasterServer
            End Get
        End Property

        Public Property MailMasterSSL As Boolean
            Set(value As Boolean)
                _MailMasterSSL = value
            End Set
            Get
                Return _MailMasterSSL
            End Get
        End Property

        Public Property MailMasterPort As Integer
            Set(value As Integer)
                _MailMasterPort = value
            End Set
            Get
                Return _MailMasterPort
            End Get
        End Property

        Public Property MailMasterCSS As String
            Set(value As String)
                _MailMasterCSS = value
            End Set
            Get
                Return _MailMasterCSS
            End Get
        End Property

        Public Property MailMasterHeader As String
            Set(value As String)
                _MailMasterHeader = value
            End Set
            Get
                Return _MailMasterHeader
            End Get
        End Property

        Public Property MailMasterFooter As String
            Set(value As String)
                _MailMasterFooter = value
            End Set
            Get
                Return _MailMasterFooter
            End Get
        End Property

        ''' <summary>
        ''' Follows a cache-aside flow. It reads "DataTypes.Settings", and on a miss it queries
        ''' tbl_Page_Settings and caches a holder object. Whether the holder came from the cache or
        ''' was just built, its values are then copied into this instance's fields, so every
        ''' Settings object shares the same values but is a separate object.
        ''' </summary>
        Private Sub Fill()
            Dim SQLquery As String
            Try
                ' The CType yields Nothing both when the key was never set and when the sliding
                ' expiry has evicted the entry. Either case triggers the reload below.
                Dim CachedData As Settings = CType(System.Web.HttpContext.Current.Cache("DataTypes.Settings"), Settings)
                If CachedData Is Nothing Then
                    ' No explicit Open follows here. SqlDataAdapter.Fill opens a closed connection
                    ' itself and returns it to the closed state when done.
                    tData.SetConnection(QuasaDex.Provider.DataProvider.ConnectionType.Customer)

                    SQLquery = "SELECT id, Layout, LayoutWebshopMenu, MenuType, MenuTypeWebshop, Language, Title," &
                                    " Contents_Top, Contents_Head, Contents_Body, Contents_Footer," &
                                    " Meta_Keywords, Meta_Description, Meta_Top," &
                                    " MailMasterType, MailMasterAddress, MailMasterAccount, MailMasterPassword," &
                                    " MailMasterServer, MailMasterSSL, MailMasterPort, MailMasterCSS, MailMasterHeader, MailMasterFooter, LayoutWebshopMenuMyPages" &
                               " FROM tbl_Page_Settings"

                    Dim Adapter As New SqlClient.SqlDataAdapter(SQLquery, tData.objConn)
                    Dim tblResult As New DataSet()
                    ' The DataSet is new and receives only this one table, so the table named
                    ' "tblResult" is also Tables(0) in the loop below.
                    Adapter.Fill(tblResult, "tblResult")
                    Adapter.Dispose()

                    ' Closing here and again in Finally raises no error, because Close on an
                    ' already closed SqlConnection does nothing.
                    tData.objConn.Close()

                    ' Each row replaces both the cache entry and CachedData, so with several rows
                    ' the last one returned wins. With no rows nothing is cached, CachedData stays
                    ' Nothing, the fields keep their defaults, and the next Settings constructed
                    ' queries again.
                    For Each tableRow As DataRow In tblResult.Tables(0).Rows
                        ' New(False) keeps the holder from checking the cache or filling itself;
                        ' see the constructor for the recursion this avoids.
                        Dim objNewData As New Settings(False)

                        ' CInt, CBool and CStr throw InvalidCastException on DBNull. A NULL in any
                        ' column read here therefore ends in the Catch block, and the whole load
                        ' fails instead of falling back to a default.
                        objNewData.Layout = CInt(tableRow("Layout"))
                        objNewData.LayoutWebshopMenu = CBool(tableRow("LayoutWebshopMenu"))
                        objNewData.LayoutWebshopMenuMyPages = CBool(tableRow("LayoutWebshopMenuMyPages"))
                        objNewData.MenuType = CInt(tableRow("MenuType"))
                        objNewData.MenuTypeWebshop = CInt(tableRow("MenuTypeWebshop"))
                        objNewData.Title = CStr(tableRow("Title"))
                        objNewData.Contents_Top = CStr(tableRow("Contents_Top"))
                        objNewData.Contents_Head = CStr(tableRow("Contents_Head"))
                        objNewData.Contents_Body = CStr(tableRow("Contents_Body"))
                        objNewData.Contents_Footer = CStr(tableRow("Contents_Footer"))
                        objNewData.Meta_Keywords = CStr(tableRow("Meta_Keywords"))
                        objNewData.Meta_Description = CStr(tableRow("Meta_Description"))
                        objNewData.Meta_Top = CStr(tableRow("Meta_Top"))
                        objNewData.Language = CStr(tableRow("Language"))
                        objNewData.MailMasterType = CInt(tableRow("MailMasterType"))
                        objNewData.MailMasterAddress = CStr(tableRow("MailMasterAddress"))
                        objNewData.MailMasterAccount = CStr(tableRow("MailMasterAccount"))
                        ' The stored value goes through Decrypt before caching. The cached holder,
                        ' and every Settings copied from it, therefore carry the decrypted
                        ' password.
                        objNewData.MailMasterPassword = Functions3DG.Security.Decrypt(CStr(tableRow("MailMasterPassword")))
                        objNewData.MailMasterServer = CStr(tableRow("MailMasterServer"))
                        objNewData.MailMasterSSL = CBool(tableRow("MailMasterSSL"))
                        objNewData.MailMasterPort = CInt(tableRow("MailMasterPort"))
                        objNewData.MailMasterCSS = CStr(tableRow("MailMasterCSS"))
                        objNewData.MailMasterHeader = CStr(tableRow("MailMasterHeader"))
                        objNewData.MailMasterFooter = CStr(tableRow("MailMasterFooter"))

                        ' Insert uses NoAbsoluteExpiration and a sliding TimeSpan from
                        ' CacheExpire. The entry stays while it keeps being read within that span,
                        ' and it is dropped after a full span without access, which forces the
                        ' next reader back to the database.
                        System.Web.HttpContext.Current.Cache.Insert("DataTypes.Settings", objNewData, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        CachedData = objNewData
                    Next

                End If

                ' The values are copied field by field because a constructor cannot swap the
                ' object being built for the cached holder. The holder itself is never handed out
                ' by this class.
                If CachedData Is Nothing = False Then

                    _Layout = CachedData.Layout
                    _LayoutWebshopMenu = CachedData.LayoutWebshopMenu
                    _LayoutWebshopMenuMyPages = CachedData.LayoutWebshopMenuMyPages
                    _MenuType = CachedData.MenuType
                    _MenuTypeWebshop = CachedData.MenuTypeWebshop
                    _Title = CachedData.Title
                    _Contents_Top = CachedData.Contents_Top
                    _Contents_Head = CachedData.Contents_Head
                    _Contents_Body = CachedData.Contents_Body
                    _Contents_Footer = CachedData.Contents_Footer
                    _Meta_Keywords = CachedData.Meta_Keywords
                    _Meta_Description = CachedData.Meta_Description
                    _Meta_Top = CachedData.Meta_Top
                    _Language = CachedData.Language
                    _MailMasterType = CachedData.MailMasterType
                    _MailMasterAddress = CachedData.MailMasterAddress
                    _MailMasterAccount = CachedData.MailMasterAccount
                    _MailMasterPassword = CachedData.MailMasterPassword
                    _MailMasterServer = CachedData.MailMasterServer
                    _MailMasterSSL = CachedData.MailMasterSSL
                    _MailMasterPort = CachedData.MailMasterPort
                    _MailMasterCSS = CachedData.MailMasterCSS
                    _MailMasterHeader = CachedData.MailMasterHeader
                    _MailMasterFooter = CachedData.MailMasterFooter
                End If

            Catch ex As Exception
                ' The database error's message is appended, and the original exception is kept as
                ' InnerException, so callers see both this location and the underlying cause.
                Throw New Exception("Unable to get sites settings (DataTypes.Settings.Fill) " & ex.Message, ex)
            Finally
                tData.objConn.Close()
            End Try
        End Sub

        <Serializable()>
        Public Class Extradiv

            Private tData As New Provider.DataProvider

            Private _ExtradivId As Integer
            Private _DivContent As String = ""

            Sub New()
                ' Every construction calls CheckCache, including each row object built inside
                ' ExtradivList. Reloading a table of n rows therefore makes n extra calls.
                Dim objControl As New Functions.Control
                objControl.CheckCache()
            End Sub

            Public Property ExtradivId As Integer
                Set(value As Integer)
                    _ExtradivId = value
                End Set
                Get
                    Return _ExtradivId
                End Get
            End Property

            Public Property DivContent As String
                Set(value As String)
                    _DivContent = value
                End Set
                Get
                    Return _DivContent
                End Get
            End Property

            ''' <summary>
            ''' Returns the list cached under "DataTypes.Settings.Extradiv" and loads all rows
            ''' ordered by id on a miss. Step_ records the stage reached (1 connect, 2 query, 3
            ''' build rows, 4 cache) and appears in brackets in the error message; for example "[2]"
            ''' means the query or the adapter fill failed.
            ''' </summary>
            Public ReadOnly Property ExtradivList() As List(Of Extradiv)
                Get
                    Dim Step_ As Integer = 0

                    Try
                        Dim CachedList As List(Of Extradiv) = CType(System.Web.HttpContext.Current.Cache("DataTypes.Settings.Extradiv"), List(Of Extradiv))
                        If CachedList Is Nothing Then
                            Step_ = 1
                            tData.SetConnection(QuasaDex.Provider.DataProvider.ConnectionType.Customer)
                            ' Here the connection is opened explicitly. Adapter.Fill then leaves
                            ' it open, because it found it open, and that is why the Close after
                            ' the fill is needed.
                            tData.objConn.Open()

                            Step_ = 2
                            Dim SQLquery As String = "SELECT id, DivContent FROM tbl_Page_Extradiv ORDER BY id"

                            Dim Adapter As New SqlClient.SqlDataAdapter(SQLquery, tData.objConn)
                            Dim tblResult As New DataSet()
                            Adapter.Fill(tblResult, "tblResult")
                            Adapter.Dispose()

                            tData.objConn.Close()

                            Step_ = 3
                            ' The list is filled completely before it is inserted, so the cache
                            ' never holds a partly built list. An empty table caches an empty list
                            ' rather than Nothing, so no further queries run until that entry
                            ' expires.
                            Dim tmpCache As New List(Of Extradiv)
                            For Each tableRow As DataRow In tblResult.Tables(0).Rows
                                Dim objNewData As New Extradiv

                                objNewData.ExtradivId = CInt(tableRow("id"))
                                objNewData.DivContent = CStr(tableRow("DivContent"))

                                tmpCache.Add(objNewData)
                            Next

                            Step_ = 4
                            System.Web.HttpContext.Current.Cache.Insert("DataTypes.Settings.Extradiv", tmpCache, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            CachedList = tmpCache
                        End If

                        ' In VB, assigning to the property's own name inside Get sets the value
                        ' returned when the block ends.
                        ExtradivList = CachedList

                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Settings.Extradiv.ExtradivList) [" & Step_ & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property
        End Class

        <Serializable()>
        Public Class CSS

            Private tData As New Provider.DataProvider

            Private _CssId As Integer = 0
            Private _Filename As String = ""
            Private _TypeId As Integer = 0
            Private _SubId As Integer = 0

            ''' <summary>
            ''' These enum values are the integers stored in the TypeId column. Main is 0, which is
            ''' also what the _TypeId field starts as.
            ''' </summary>
            Public Enum tTypeId As Integer
                Main = 0
                Desktop = 1
                Mobile = 2
                Print = 3
            End Enum

            Sub New()
                Dim objControl As New Functions.Control
                objControl.CheckCache()
            End Sub

            Public Property CssId As Integer
                Set(value As Integer)
                    _CssId = value
                End Set
                Get
                    Return _CssId
                End Get
            End Property

            Public Property Filename As String
                Set(value As String)
                    _Filename = value
                End Set
                Get
                    Return _Filename
                End Get
            End Property

            ''' <summary>
            ''' Builds the path ~/BaseFolderName/CSS/Filename, maps it to disk, and formats the
            ''' file's last write time as yyyyMMddHHmmss: fourteen digits of year, month, day, hour,
            ''' minute and second. The result changes whenever the file is rewritten. It depends on
            ''' Filename being set first, and Protected Friend limits its use to this assembly and
            ''' derived classes.
            ''' </summary>
            Protected Friend ReadOnly Property FileVersion() As String
                Get
                    Dim fi As DateTime = IO.File.GetLastWriteTime(HttpContext.Current.Server.MapPath("~/" & Functions3DG.Files.BaseFolderName & "/" & Functions3DG.Files.CSS & "/" & Filename))
                    Return fi.ToString("yyyyMMddHHmmss")
                End Get
            End Property

            Public Property TypeId As tTypeId
                Set(value As tTypeId)
                    _TypeId = value
                End Set
                Get
                    ' CType does not check the range. A TypeId column value of 7 becomes a tTypeId
                    ' of 7 that matches no named member, so comparisons against Main, Desktop,
                    ' Mobile or Print all fail for it.
                    Return CType(_TypeId, tTypeId)
                End Get
            End Property

            Public Property SubId As Integer
                Set(value As Integer)
                    _SubId = value
                End Set
                Get
                    Return _SubId
                End Get
            End Property

            ''' <summary>
            ''' Follows the same cache, query and build pattern as ExtradivList, with the same Step_
            ''' meanings. The query has no ORDER BY, so the list keeps whatever order the database
            ''' returns.
            ''' </summary>
            Public ReadOnly Property CssList() As List(Of CSS)
                Get
                    Dim Step_ As Integer = 0

                    Try
                        Dim CachedList As List(Of CSS) = CType(System.Web.HttpContext.Current.Cache("DataTypes.Settings.Css"), List(Of CSS))
                        If CachedList Is Nothing Then
                            Step_ = 1
                            tData.SetConnection(QuasaDex.Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            Step_ = 2
                            Dim SQLquery As String = "SELECT id, Filename, TypeId, SubId FROM tbl_CSS"

                            Dim Adapter As New SqlClient.SqlDataAdapter(SQLquery, tData.objConn)
                            Dim tblResult As New DataSet()
                            Adapter.Fill(tblResult, "tblResult")
                            Adapter.Dispose()

                            tData.objConn.Close()

                            Step_ = 3
                            Dim tmpCache As New List(Of CSS)
                            For Each tableRow As DataRow In tblResult.Tables(0).Rows
                                Dim objNewData As New CSS

                                objNewData.CssId = CInt(tableRow("id"))
                                objNewData.Filename = CStr(tableRow("Filename"))
                                ' This converts the boxed column value to the enum. A NULL here
                                ' throws, and the error is reported with step 3.
                                objNewData.TypeId = CType(tableRow("TypeId"), CSS.tTypeId)
                                objNewData.SubId = CInt(tableRow("SubId"))

                                tmpCache.Add(objNewData)
                            Next

                            Step_ = 4
                            System.Web.HttpContext.Current.Cache.Insert("DataTypes.Settings.Css", tmpCache, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            CachedList = tmpCache
                        End If

                        CssList = CachedList

                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Settings.CSS.CssList) [" & Step_ & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

        End Class

        <Serializable()>
        Public Class MobileSettings

            Private tData As New Provider.DataProvider

            Private _Layout As Integer = 1
            Private _LayoutWebshopMenu As Boolean = False
            ''' <summary>
            ''' The default 0 is Normal_MainAndSub_Separated, whereas the outer Settings class
            ''' starts its MenuType at 1.
            ''' </summary>
            Private _MenuType As Integer = 0
            Private _MenuTypeWebshop As Integer = 0
            Private _Contents_Top As String = ""
            Private _Contents_Head As String = ""
            Private _Contents_Body As String = ""
            Private _Contents_Footer As String = ""
            ''' <summary>
            ''' TestMode starts as True. Any instance that gets no loaded row, including an empty
            ''' table, therefore reports test mode on.
            ''' </summary>
            Private _TestMode As Boolean = True

            Public Enum tLayout As Integer
                Mobil = 1
            End Enum

            Public Enum tMenuType As Integer
                Normal_MainAndSub_Separated = 0
                Normal_MainAndSub_Together = 1
            End Enum

            Public Enum tMenuTypeWebshop As Integer
                Normal = 0
            End Enum

            ''' <summary>
            ''' Unlike Settings, this constructor runs CheckCache even when Update is False. Each
            ''' holder built inside Fill therefore triggers it too.
            ''' </summary>
            Sub New(Optional Update As Boolean = True)
                Dim objControl As New Functions.Control
                objControl.CheckCache()

                If Update Then
                    Call Fill()
                End If
            End Sub

            Public Property Layout As tLayout
                Set(value As tLayout)
                    ' The enum is widened into the Integer field, and Get casts it back without a
                    ' range check, as CSS.TypeId does.
                    _Layout = value
                End Set
                Get
                    Return CType(_Layout, tLayout)
                End Get
            End Property

            Public Property LayoutWebshopMenu As Boolean
                Set(value As Boolean)
                    _LayoutWebshopMenu = value
                End Set
                Get
                    Return _LayoutWebshopMenu
                End Get
            End Property

            Public Property MenuType As tMenuType
                Set(value As tMenuType)
                    _MenuType = value
                End Set
                Get
                    Return CType(_MenuType, tMenuType)
                End Get
            End Property

            Public Property MenuTypeWebshop As tMenuTypeWebshop
                Set(value As tMenuTypeWebshop)
                    _MenuTypeWebshop = value
                End Set
                Get
                    Return CType(_MenuTypeWebshop, tMenuTypeWebshop)
                End Get
            End Property

            Public Property Contents_Top As String
                Set(value As String)
                    _Contents_Top = value
                End Set
                Get
                    Return _Contents_Top
                End Get
            End Property

            Public Property Contents_Head As String
                Set(value As String)
                    _Contents_Head = value
                End Set
                Get
                    Return _Contents_Head
                End Get
            End Property

            Public Property Contents_Body As String
                Set(value As String)
                    _Contents_Body = value
                End Set
                Get
                    Return _Contents_Body
                End Get
            End Property

            Public Property Contents_Footer As String
                Set(value As String)
                    _Contents_Footer = value
                End Set
                Get
                    Return _Contents_Footer
                End Get
            End Property

            Public Property TestMode As Boolean
                Set(value As Boolean)
                    _TestMode = value
                End Set
                Get
                    Return _TestMode
                End Get
            End Property

            ''' <summary>
            ''' Uses the same cache-aside flow as Settings.Fill, but opens the connection
            ''' explicitly. Step_ is reported in the error: 1 covers the cache lookup and
            ''' connecting, 2 the query, 3 building and caching the holder, and 4 marks a completed
            ''' reload.
            ''' </summary>
            Private Sub Fill()
                Dim Step_ As Integer = 0
                Dim SQLquery As String

                Try
                    Step_ = 1
                    Dim CachedData As MobileSettings = CType(System.Web.HttpContext.Current.Cache("DataTypes.Settings.MobileSettings"), MobileSettings)
                    If CachedData Is Nothing Then
                        tData.SetConnection(QuasaDex.Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        Step_ = 2
                        SQLquery = "SELECT id, Layout, LayoutWebshopMenu, MenuType, MenuTypeWebshop," &
                                        " Contents_Top, Contents_Head, Contents_Body, Contents_Footer, TestMode" &
                                   " FROM tbl_Page_Settings_Mobile"

                        Dim Adapter As New SqlClient.SqlDataAdapter(SQLquery, tData.objConn)
                        Dim tblResult As New DataSet()
                        Adapter.Fill(tblResult, "tblResult")
                        Adapter.Dispose()

                        tData.objConn.Close()

                        Step_ = 3
                        ' Each row overwrites the cache entry and CachedData, so the last row
                        ' wins. With no rows nothing is cached, and the fields, including TestMode
                        ' True, keep their defaults.
                        For Each tableRow As DataRow In tblResult.Tables(0).Rows
                            ' False stops the holder from running Fill on itself, which would
                            ' otherwise query again for every row.
                            Dim objNewData As New MobileSettings(False)

                            objNewData.Layout = CType(tableRow("Layout"), tLayout)
                            objNewData.LayoutWebshopMenu = CBool(tableRow("LayoutWebshopMenu"))
                            objNewData.MenuType = CType(tableRow("MenuType"), tMenuType)
                            objNewData.MenuTypeWebshop = CType(tableRow("MenuTypeWebshop"), tMenuTypeWebshop)
                            objNewData.Contents_Top = CStr(tableRow("Contents_Top"))
                            objNewData.Contents_Head = CStr(tableRow("Contents_Head"))
                            objNewData.Contents_Body = CStr(tableRow("Contents_Body"))
                            objNewData.Contents_Footer = CStr(tableRow("Contents_Footer"))
                            objNewData.TestMode = CBool(tableRow("TestMode"))

                            System.Web.HttpContext.Current.Cache.Insert("DataTypes.Settings.MobileSettings", objNewData, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            CachedData = objNewData
                        Next

                        Step_ = 4
                    End If

                    If CachedData Is Nothing = False Then

                        _Layout = CachedData.Layout
                        _LayoutWebshopMenu = CachedData.LayoutWebshopMenu
                        _MenuType = CachedData.MenuType
                        _MenuTypeWebshop = CachedData.MenuTypeWebshop
                        _Contents_Top = CachedData.Contents_Top
                        _Contents_Head = CachedData.Contents_Head
                        _Contents_Body = CachedData.Contents_Body
                        _Contents_Footer = CachedData.Contents_Footer
                        _TestMode = CachedData.TestMode
                    End If
                Catch ex As Exception
                    Throw New Exception("Unable to fill with data from database (DataTypes.Settings.MobileSettings.Fill) [" & Step_ & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' Holds, as text, the ids of functions permitted for the current site, read through the
        ''' Admin connection and cached under "DataTypes.Settings.FunctionsAllowed".
        ''' IsFunctionAllowed answers a single id against that text.
        ''' </summary>
        Public Class SiteFunctions

            Private tData As New Provider.DataProvider

            Private _FunctionsAllowed As String = ""

            ''' <summary>
            ''' NoFill has the opposite sense of the Update flag in the other constructors. Passing
            ''' True gives an empty holder, which is how Fill builds the object it caches.
            ''' </summary>
            Sub New(Optional NoFill As Boolean = False)
                Dim objControl As New Functions.Control
                objControl.CheckCache()

                If NoFill = False Then
                    Call Fill()
                End If
            End Sub

            Public Property FunctionsAllowed As String
                Set(value As String)
                    _FunctionsAllowed = value
                End Set
                Get
                    Return _FunctionsAllowed
                End Get
            End Property

            Private Sub Fill()
                Dim Step_ As Integer = 0

                Try
                    Dim CachedData As SiteFunctions = CType(System.Web.HttpContext.Current.Cache("DataTypes.Settings.FunctionsAllowed"), SiteFunctions)
                    If CachedData Is Nothing Then
                        Step_ = 1
                        ' This uses the Admin connection type; every other loader in this file
                        ' uses Customer.
                        tData.SetConnection(QuasaDex.Provider.DataProvider.ConnectionType.Admin)
                        tData.objConn.Open()

                        Step_ = 2
                        ' The row id is the SiteId of a newly constructed Site(True), concatenated
                        ' into the SQL text.
                        Dim SQLquery As String = "SELECT FunctionsAllowed FROM tbl_Company_Page_Settings WHERE (id = " & (New Site(True)).SiteId & ")"

                        Dim Adapter As New SqlClient.SqlDataAdapter(SQLquery, tData.objConn)
                        Dim tblResult As New DataSet()
                        Adapter.Fill(tblResult, "tblResult")
                        Adapter.Dispose()

                        tData.objConn.Close()

                        Step_ = 3
                        ' Only the first row is read. With no rows nothing is cached, so every
                        ' later construction queries again until a row exists.
                        If tblResult.Tables(0).Rows.Count > 0 Then
                            Dim tmpCache As New SiteFunctions(True)
                            tmpCache.FunctionsAllowed = CStr(tblResult.Tables(0).Rows(0)("FunctionsAllowed"))

                            System.Web.HttpContext.Current.Cache.Insert("DataTypes.Settings.FunctionsAllowed", tmpCache, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            CachedData = tmpCache
                        End If

                        Step_ = 4
                    End If

                    If CachedData Is Nothing = False Then
                        _FunctionsAllowed = CachedData.FunctionsAllowed
                    Else
                        ' This explicit reset means that a missing row leaves FunctionsAllowed
                        ' empty, so IsFunctionAllowed returns False for every id.
                        _FunctionsAllowed = ""
                    End If

                Catch ex As Exception
                    Throw New Exception("Unable to get data from database (DataTypes.Settings.SiteFunctions.Fill) [" & Step_ & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Sub

            ''' <summary>
            ''' Compares FunctionId against the ids held as text. Empty text means none are allowed,
            ''' a single number is compared directly, and anything else is split on ";". For
            ''' example, "5" with 5 gives True through the numeric branch, "3;7;12" with 7 gives
            ''' True on the second element, and "3;7;12" with 4 gives False after checking all
            ''' three.
            ''' </summary>
            Public Function IsFunctionAllowed(ByVal FunctionId As Integer) As Boolean
                If _FunctionsAllowed.Length = 0 Then
                    Return False
                ElseIf IsNumeric(_FunctionsAllowed) Then
                    ' IsNumeric accepts a lone id such as "12". Text containing ";" fails
                    ' IsNumeric and falls through to the split branch.
                    If CInt(_FunctionsAllowed) = FunctionId Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    ' Every element must be numeric text. CInt throws InvalidCastException on an
                    ' empty or non-numeric element, such as one left by a trailing or doubled ";",
                    ' and this method does not catch that exception.
                    Dim MyArray As String() = _FunctionsAllowed.Split(CChar(";"))
                    For x As Integer = 0 To (MyArray.Length - 1)
                        If CInt(MyArray(x)) = FunctionId Then
                            Return True
                        End If
                    Next

                    Return False
                End If
            End Function
        End Class

    End Class
End Namespace
