Imports System.Web
Imports QuasaDex.DataTypes
Imports QuasaDex.DataTypes.SiteFunctions
Imports Xunit

''' <summary>
''' Rules the jobs rest on, called in this process through the library's own classes as the site calls
''' them: an HttpContext of a request from 127.0.0.1, and this test folder registered as a site on the
''' site's own database (DataTypes.Site finds a site by the folder name of the application).
''' </summary>
Public MustInherit Class InSite
    Shared ReadOnly Registered As Boolean = Register()

    Shared Function Register() As Boolean
        ' System.Web's own sections (the cache's) are read as a web application's at this folder.
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Dim parts = AppDomain.CurrentDomain.BaseDirectory.Split("\"c, "/"c)
        Dim folder = parts(parts.Length - 2)
        Sql(AdminDb, "INSERT INTO tbl_Company_Page (Company, Pagename, db_Name, db_User, db_Pass, Active, Page_HomeDir) " &
            "SELECT Company, Pagename, db_Name, db_User, db_Pass, true, @p0 FROM tbl_Company_Page WHERE Page_HomeDir = 'site' " &
            "AND NOT EXISTS (SELECT 1 FROM tbl_Company_Page WHERE Page_HomeDir = @p0)", folder)
        Return True
    End Function

    ''' <summary>Mono's System.Web swaps in a web application's settings for ConfigurationManager; the library reads the test's App.config.</summary>
    Shared ReadOnly Settings As Reflection.FieldInfo = GetType(Global.System.Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
    Shared ReadOnly AppConfig As Object = Settings.GetValue(Nothing)

    Sub New()
        If Registered Then HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("", "", New IO.StringWriter))
        Dim cache = HttpRuntime.Cache ' System.Web takes over the settings on first use; they are handed back below.
        Settings.SetValue(Nothing, AppConfig)
    End Sub

    ''' <summary>Saves an active user through the class the login and member jobs use.</summary>
    Friend Shared Function AddUser(Password As String, Optional FromFunction As PasswordProtection.tFromFunction = 0) As PasswordProtection
        Dim user As New PasswordProtection With {.UserName = Unique("user"), .Password = Password, .FromFunction = FromFunction, .Active = True}
        user.Save()
        Return user
    End Function
End Class

''' <summary>What the helper library computes for the project.</summary>
Public Class HelperRuleTests
    Inherits InSite

    <Fact>
    Public Sub UserPassword_IsStoredEncryptedAndReadBack()
        Dim user = AddUser("secret-1")
        Assert.NotEqual("secret-1", CStr(Sql(SiteDb, "SELECT Password FROM tbl_Login_Users WHERE LoginGUID = @p0", user.LoginGUID)))
        Assert.Equal("secret-1", New PasswordProtection().Users.Find(Function(n) n.LoginGUID = user.LoginGUID).Password)
    End Sub

    <Fact>
    Public Sub Sitemap_BuildsAddressesFromTheRequestHost()
        Dim url = PageTests.AddPage(Unique("map"), "<p>x</p>")
        Dim host = "localhost:" & New Uri(BaseUrl).Port
        Assert.Contains("<loc>http://" & host & url & "</loc>", Request("/sitemap.xml", Host:=host).Body)
    End Sub
End Class

''' <summary>The members and types the project's own code was joined to.</summary>
Public Class JoinedRuleTests
    Inherits InSite

    ''' <summary>Reaches the member the order and booking code set to check a given user.</summary>
    Class MemberCheck
        Inherits Handlers.LoginHandler
        Sub New(LoginGUID As String)
            UserGuidOverride = LoginGUID
        End Sub
    End Class

    <Fact>
    Public Sub LoginHandlerDefault_PassesOnlyTheUsersOwnFunction()
        Dim user = AddUser("pw", PasswordProtection.tFromFunction.WebshopMember)
        Dim check As New MemberCheck(user.LoginGUID)
        Assert.True(check(PasswordProtection.tFromFunction.WebshopMember, 0))
        Assert.False(check(PasswordProtection.tFromFunction.Forum, 0))
    End Sub

    <Fact>
    Public Sub PackageTracking_FillsTheCarriersAddressAndNothingForUnknown()
        Assert.Equal("http://127.0.0.1/fedex/track?id=AB%2012", ekonomi.controls.webshop.PackageTracking.TrackingURL("AB 12", ekonomi.controls.webshop.PackageTracking.tTrackingType.FedEx))
        Assert.Equal("", ekonomi.controls.webshop.PackageTracking.TrackingURL("AB 12", ekonomi.controls.webshop.PackageTracking.tTrackingType.Unknown))
    End Sub

    ''' <summary>Url_Redirection_Service (site function 3) switched on: a rule redirects and counts the hit.</summary>
    <Fact>
    Public Sub RedirectionService_RedirectsAndCountsWhenItsFunctionIsOn()
        Sql(AdminDb, "UPDATE tbl_Company_Page_Settings SET FunctionsAllowed = CASE WHEN FunctionsAllowed = '' THEN '3' " &
            "WHEN ';' || FunctionsAllowed || ';' LIKE '%;3;%' THEN FunctionsAllowed ELSE FunctionsAllowed || ';3' END WHERE id = 1")
        Dim from = "/" & Unique("old") & ".htm"
        Dim id = Sql(SiteDb, "INSERT INTO tbl_RedirectionService (Type, ExactMatch, UrlFrom, UrlTo, Active) VALUES (0, true, @p0, '/en/home.htm', true) RETURNING id", from)
        Changed("DataTypes.Settings.FunctionsAllowed", "DataTypes.SiteFunctions.RedirectionService")
        Dim r = Request(from)
        Assert.InRange(r.Status, 301, 302)
        Assert.EndsWith("/en/home.htm", r.Location)
        Assert.Equal(1, CInt(Sql(SiteDb, "SELECT Counter FROM tbl_RedirectionService WHERE id = @p0", id)))
    End Sub
End Class

''' <summary>The stored procedures, through the DataTypes classes that call them.</summary>
Public Class ProcedureRuleTests
    Inherits InSite

    ''' <summary>Reaches the checkout's own steps: a temp order saved with a number asked for, then created.</summary>
    Class CheckoutOrder
        Inherits Webshop.Order
        Function Place() As Webshop.Order
            OrderNo = 100
            TempSave()
            Return CreateOrder()
        End Function
    End Class

    <Fact>
    Public Sub Login_AcceptsNameInAnyCaseWithItsPasswordAndRefusesAWrongOne()
        Dim user = AddUser("right-pw")
        Dim accepted As New PasswordProtection With {.UserName = user.UserName.ToUpper, .Password = "right-pw"}
        Assert.True(accepted.LogIn())
        Assert.Equal(user.LoginGUID, accepted.LoginGUID)
        Assert.False(New PasswordProtection With {.UserName = user.UserName, .Password = "wrong-pw"}.LogIn())
    End Sub

    <Fact>
    Public Sub NewsletterAddress_SameMailInOtherCaseUpdatesThenUpdateByIdAndDelete()
        Dim mail = Unique("Anna") & "@Example.com"
        Dim category = 900000 + New Random().Next(99999)
        Dim saved As New Newsletter.Address With {.CategoryId = category, .Name = "First", .Mail = mail}
        saved.Save()
        Call New Newsletter.Address With {.CategoryId = category, .Name = "Second", .Mail = mail.ToLower}.Save()
        Dim rows = New Newsletter.Address().AddressList.FindAll(Function(n) n.CategoryId = category)
        Assert.Equal("Second", Assert.Single(rows).Name)

        rows(0).Mail = "new-" & mail
        rows(0).Save()
        Assert.Equal("new-" & mail, Assert.Single(New Newsletter.Address().AddressList.FindAll(Function(n) n.CategoryId = category)).Mail)

        rows(0).Delete()
        Assert.Empty(New Newsletter.Address().AddressList.FindAll(Function(n) n.CategoryId = category))
    End Sub

    <Fact>
    Public Sub CreateOrder_TurnsTheTempOrderIntoAnOrderWithANewNumber()
        Dim highest = CLng(Sql(SiteDb, "SELECT greatest(999, (SELECT max(OrderNo) FROM tbl_Webshop_Order))"))
        Dim order = New CheckoutOrder With {.OrderGuid = Guid.NewGuid.ToString, .FirstName = Unique("buyer")}.Place()
        Assert.True(order.OrderNo > highest)
        Assert.True(order.OrderId > 0)
        Assert.StartsWith("buyer", order.FirstName)
        Assert.Equal(0L, CLng(Sql(SiteDb, "SELECT count(*) FROM tbl_Webshop_Order_Temp WHERE OrderGuid = @p0", order.OrderGuid)))
    End Sub
End Class
