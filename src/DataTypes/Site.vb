' Finds the site record for the running application by matching the name of its base folder
' against active rows of tbl_Company_Page. It keeps that row's six fields in the ASP.NET cache
' under "DataTypes.Site.*" keys with a sliding expiration. Each property reads its own key and
' calls GetSiteBase to refill all six when the entry is missing or empty. The nested Domains class
' uses the resolved SiteId to load that site's domain rows and caches the resulting list under one
' key. Everything goes through HttpContext.Current, so the code relies on a current request
' context.
Imports System.Web
Namespace DataTypes
Public Class Site
    ''' <summary>
    ''' Connection holder used only by GetSiteBase. Its objConn is opened and closed within each
    ''' load, so no connection stays open between calls.
    ''' </summary>
    Private tData As New Provider.DataProvider
	''' <summary>
	''' Passing False skips the Functions.Control.CheckCache call. Only the SiteId key is checked
	''' here, because the other properties refill themselves when read.
	''' </summary>
	Sub New(Optional ByVal CheckCache As Boolean = True)
        If CheckCache Then
            Dim DG As New Functions.Control
            DG.CheckCache()
        End If

        If HttpContext.Current.Cache("DataTypes.Site.SiteId") Is Nothing Then
            GetSiteBase()
        End If
    End Sub
    ReadOnly Property SiteId() As Integer
        Get
            ' Nothing and an empty string both count as missing. DirectCast needs the cached
            ' object to be a boxed Integer, so the id column must come back as an int.
            If HttpContext.Current.Cache("DataTypes.Site.SiteId") Is Nothing OrElse HttpContext.Current.Cache("DataTypes.Site.SiteId").ToString.Length = 0 Then
                GetSiteBase()
            End If
            Return DirectCast(HttpContext.Current.Cache("DataTypes.Site.SiteId"), Integer)
        End Get
    End Property
    ReadOnly Property CompanyId() As Integer
        Get
            If HttpContext.Current.Cache("DataTypes.Site.CompanyId") Is Nothing OrElse HttpContext.Current.Cache("DataTypes.Site.CompanyId").ToString.Length = 0 Then
                GetSiteBase()
            End If
            Return DirectCast(HttpContext.Current.Cache("DataTypes.Site.CompanyId"), Integer)
        End Get
    End Property
    ReadOnly Property PageName() As String
        Get
            If HttpContext.Current.Cache("DataTypes.Site.PageName") Is Nothing OrElse HttpContext.Current.Cache("DataTypes.Site.PageName").ToString.Length = 0 Then
                GetSiteBase()
            End If
            Return DirectCast(HttpContext.Current.Cache("DataTypes.Site.PageName"), String)
        End Get
    End Property
    Protected Friend ReadOnly Property DB_Name() As String
        Get
            If HttpContext.Current.Cache("DataTypes.Site.DB_Name") Is Nothing OrElse HttpContext.Current.Cache("DataTypes.Site.DB_Name").ToString.Length = 0 Then
                GetSiteBase()
            End If
            Return DirectCast(HttpContext.Current.Cache("DataTypes.Site.DB_Name"), String)
        End Get
    End Property
    Protected Friend ReadOnly Property DB_User() As String
        Get
            If HttpContext.Current.Cache("DataTypes.Site.DB_User") Is Nothing OrElse HttpContext.Current.Cache("DataTypes.Site.DB_User").ToString.Length = 0 Then
                GetSiteBase()
            End If
            Return DirectCast(HttpContext.Current.Cache("DataTypes.Site.DB_User"), String)
        End Get
    End Property
    Protected Friend ReadOnly Property DB_Pass() As String
        Get
            If HttpContext.Current.Cache("DataTypes.Site.DB_Pass") Is Nothing OrElse HttpContext.Current.Cache("DataTypes.Site.DB_Pass").ToString.Length = 0 Then
                GetSiteBase()
            End If
            Return DirectCast(HttpContext.Current.Cache("DataTypes.Site.DB_Pass"), String)
        End Get
    End Property
    ReadOnly Property SiteDir() As String
        Get
            ' BaseDirectory ends with a (back)slash, so the last split element is empty and Length -
            ' 2 picks the folder name. For example, "C:\inetpub\shop1\" splits into 4 parts and
            ' index 2 is "shop1"; under Mono "/srv/shop1/" gives "shop1" the same way.
            Return System.AppDomain.CurrentDomain.BaseDirectory.Split("\"c, "/"c)(System.AppDomain.CurrentDomain.BaseDirectory.Split("\"c, "/"c).Length - 2)
        End Get
    End Property
    ''' <summary>
    ''' Reloads all six site values in one query, because each cache key can expire on its own and
    ''' any one of them can trigger this reload.
    ''' </summary>
    Private Sub GetSiteBase()
        ' Records the last stage reached so the wrapped exception shows it: 10 is connecting, 20
        ' is querying, 30 is after the fill, and 50 is writing to the cache.
        Dim stepCode As Integer = 0
        ' An empty folder name has nothing to match Page_HomeDir against, so the method fails
        ' before touching the database.
        If SiteDir.Length = 0 Then Throw New Exception("Fatal Error. Can not get sitedata. Directorydata missing. (DataTypes.Site.GetSiteBase)")
        Try
            stepCode = 10
            tData.SetConnection(Provider.DataProvider.ConnectionType.Admin)
            tData.objConn.Open()

            stepCode = 20
            Dim SQLExec = "SELECT id, Company, Pagename, db_Name, db_User, db_Pass FROM tbl_Company_Page WHERE (Active = 1) AND (Page_HomeDir = @HomeDir)"
            Dim da As New SqlClient.SqlDataAdapter(SQLExec, tData.objConn)
            da.SelectCommand.Parameters.AddWithValue("@HomeDir", SiteDir)
            Dim tds As New DataSet
            da.Fill(tds, "tblResult")
            da.Dispose()
            ' Closes the connection as soon as the data is filled. The Finally block closes it
            ' again, and Close can be called on a connection that is already closed.
            tData.objConn.Close()

            stepCode = 30

            ' Only the first row is used. With no matching row nothing is cached, and the property
            ' that called this method still reads an empty entry. With duplicate rows there is no
            ' ORDER BY, so which row wins is not fixed.
            For Each row As DataRow In tds.Tables(0).Rows

                stepCode = 50
                ' Inserts each entry with no absolute expiry and a sliding window of
                ' Functions.Control.CacheExpire, so every read that hits the entry keeps it alive.
                HttpContext.Current.Cache.Insert("DataTypes.Site.SiteId", row("id"), Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                HttpContext.Current.Cache.Insert("DataTypes.Site.CompanyId", row("Company"), Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                HttpContext.Current.Cache.Insert("DataTypes.Site.PageName", row("Pagename"), Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                HttpContext.Current.Cache.Insert("DataTypes.Site.DB_Name", row("db_Name"), Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                HttpContext.Current.Cache.Insert("DataTypes.Site.DB_User", row("db_User"), Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                HttpContext.Current.Cache.Insert("DataTypes.Site.DB_Pass", row("db_Pass"), Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)

                Exit For
            Next
        Catch ex As Exception
            ' Wraps any failure with the step code and keeps the original exception as
            ' InnerException.
            Throw New Exception("Error getting site base (DataTypes.Site.GetSiteBase) [" & stepCode & "] " & ex.Message, ex)
        Finally
            tData.objConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Each instance serves both as a list item and as the loader through dnl.
    ''' </summary>
    <Serializable()> _
    Public Class Domains
        Private tData As New QuasaDex.Provider.DataProvider

        ''' <summary>
        ''' Every new instance runs CheckCache, including each item that dnl creates in its loop.
        ''' </summary>
        Sub New()
            Dim DG As New Functions.Control
            DG.CheckCache()
        End Sub

        Public Property DomainId As Integer

        Public Property Domain As String

        Public Property Main As Boolean

        Public Property Mobile As Boolean

        ''' <summary>
        ''' Defaults to "http". The loader overwrites it with the normalized value from the
        ''' database.
        ''' </summary>
        Public Property protocol As String = "http"

        ''' <summary>
        ''' Returns the list stored in the cache, so every caller shares the same list object until
        ''' the entry expires.
        ''' </summary>
        Public ReadOnly Property dnl() As List(Of Domains)
            Get
                Dim sQL As String = ""
                Try
                    Dim tCached As List(Of Domains) = DirectCast(HttpContext.Current.Cache("DataTypes.Domains"), List(Of Domains))
                    If tCached Is Nothing Then
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Admin)
                        tData.objConn.Open()

                        sQL = "SELECT id, Page_id, Page_Domain, Main, Mobile, protocol FROM tbl_Company_Page_Domain WHERE (Page_id = @PageId)"
                        Dim da As New SqlClient.SqlDataAdapter(sQL, tData.objConn)
                        ' Creating a Site here runs its constructor and CheckCache. Its SiteId,
                        ' the id from tbl_Company_Page, is matched against Page_id.
                        da.SelectCommand.Parameters.AddWithValue("@PageId", New DataTypes.Site().SiteId)
                        Dim tds As New DataSet
                        da.Fill(tds, "tblResult")
                        da.Dispose()
                        tData.objConn.Close()

                        Dim lst As New List(Of Domains)
                        For Each row As DataRow In tds.Tables("tblResult").Rows
                            Dim [tO] As New Domains
                            [tO].DomainId = row("id")
                            [tO].Domain = row("Page_Domain")
                            [tO].Main = row("Main")
                            [tO].Mobile = row("Mobile")
                            ' Normalizes the protocol, so " HTTPS " becomes "https". A DBNull
                            ' value becomes an empty string.
                            [tO].protocol = row("protocol").ToString.ToLower.Trim
                            lst.Add([tO])
                        Next

                        ' Caches the list under one key with the same sliding expiry as the site
                        ' values.
                        HttpContext.Current.Cache.Insert("DataTypes.Domains", lst, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        tCached = lst
                    End If

                    Return tCached
                Catch ex As Exception
                    ' Wraps query and conversion failures, keeping the original as InnerException.
                    ' Finally closes the connection even if the load fails partway.
                    Throw New Exception("Unable to get data from database (DataTypes.Site.Domains.Domains) " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

    End Class

End Class
End Namespace
