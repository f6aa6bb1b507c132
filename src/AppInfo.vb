Imports System.Web.Configuration

''' <summary>
''' The values a site chooses for the engine, read from web.config appSettings ("AppInfo.*").
''' </summary>
Public NotInheritable Class AppInfo

    Private Shared Function Setting(ByVal Key As String) As String
        Return WebConfigurationManager.AppSettings("AppInfo." & Key)
    End Function

    ''' <summary>URL of the folder with the external scripts and styles, ending in "/".</summary>
    Public Shared ReadOnly Property External As String
        Get
            Return Setting("External")
        End Get
    End Property

    ''' <summary>Comma-separated page extensions (without dot) the URL rewriting accepts; "*" accepts all.</summary>
    Public Shared ReadOnly Property TopLevelExtensions As String
        Get
            Return Setting("TopLevelExtensions")
        End Get
    End Property

    ''' <summary>The first of TopLevelExtensions: the extension of the links the engine writes.</summary>
    Public Shared ReadOnly Property TopLevelExtensionPrimary As String
        Get
            Return TopLevelExtensions.Split(","c)(0).Trim
        End Get
    End Property

    ''' <summary>Name of the site's cookie.</summary>
    Public Shared ReadOnly Property CookieMain As String
        Get
            Return Setting("CookieMain")
        End Get
    End Property

    ''' <summary>Lifetime of the site's cookie in months.</summary>
    Public Shared ReadOnly Property CookieExpire As Integer
        Get
            Return CInt(Setting("CookieExpire"))
        End Get
    End Property

    ''' <summary>The generator named in the RSS feeds.</summary>
    Public Shared ReadOnly Property GeneratorString As String
        Get
            Return Setting("GeneratorString")
        End Get
    End Property

End Class
