' Produces the Google Analytics tracking script as a string, or an empty string. SiteScript first
' checks that the site function is allowed. It then looks for a classic ga.js account setting and,
' failing that, an analytics.js setting; each counts only when its value is longer than four
' characters. GlobalData must be assigned before calling it when the analytics.js setting is used.
Namespace Handlers.SiteFunctions.Controls
Public Class GoogleAnalytics

#Region "Members"
    ''' <summary>
    ''' Read only in the analytics.js case, for AnalyticsDebug and AnalyticsAddon.
    ''' </summary>
    Dim _GlobalData As DataTypes.GlobalData = Nothing
#End Region

#Region "Properties"
    Public WriteOnly Property GlobalData As DataTypes.GlobalData
        Set(value As DataTypes.GlobalData)
            _GlobalData = value
        End Set
    End Property
#End Region

#Region "Functions"

    ''' <summary>
    ''' Gets script for google analytics
    ''' </summary>
    Protected Friend Function SiteScript() As String
        Dim intLocation As Integer = 0

        Dim cSettingsSiteFunctions As New DataTypes.Settings.SiteFunctions(False)

        Dim clSettingsShort As New DataTypes.SiteFunctions.SettingsShort

        Try

            If cSettingsSiteFunctions.IsFunctionAllowed(SiteFunctionType.GoogleAnalytics) Then

                ' The V1 setting wins when both qualify; a value of four characters or fewer
                ' counts as unset.
                If clSettingsShort.SettingsList.Exists(Function(n) n.SettingId = DataTypes.SiteFunctions.SettingsShort.SettingsType.GoogleAnalyticsV1 And n.Setting.Length > 4) Then
                    ' Builds the asynchronous ga.js snippet with the stored value as account. The
                    ' script loads from the ssl host on https pages and from the www host
                    ' otherwise.
                    Return vbNewLine & "<!-- Analytics -->" & vbNewLine _
                    & "<script type=""text/javascript"">" & vbNewLine _
                    & "var _gaq = _gaq || [];" & vbNewLine _
                    & "_gaq.push(['_setAccount', '" & clSettingsShort.SettingsList.Find(Function(n) n.SettingId = DataTypes.SiteFunctions.SettingsShort.SettingsType.GoogleAnalyticsV1).Setting & "']);" & vbNewLine _
                    & "_gaq.push(['_trackPageview']);" & vbNewLine _
                    & vbNewLine _
                    & "(function() {" & vbNewLine _
                    & "var ga = document.createElement('script'); ga.type = 'text/javascript'; ga.async = true;" & vbNewLine _
                    & "ga.src = ('https:' == document.location.protocol ? 'https://ssl' : 'http://www') + '.google-analytics.com/ga.js';" & vbNewLine _
                    & "var s = document.getElementsByTagName('script')[0]; s.parentNode.insertBefore(ga, s);" & vbNewLine _
                    & "})();" & vbNewLine _
                    & "</script>"

                ElseIf clSettingsShort.SettingsList.Exists(Function(n) n.SettingId = DataTypes.SiteFunctions.SettingsShort.SettingsType.GoogleAnalyticsV2 And n.Setting.Length > 4) Then
                    ' The V2 value must hold two parts separated by |: the first is the tracking
                    ' id and the second becomes the cookie-domain argument of ga('create').
                    ' Without a |, the Split index throws and the Catch wraps it. AnalyticsDebug
                    ' switches to analytics_debug.js, and AnalyticsAddon is appended after the
                    ' closing script tag.
                    Return vbNewLine & "<!-- Analytics -->" & vbNewLine _
                    & "<script type=""text/javascript"">" & vbNewLine _
                    & "  (function(i,s,o,g,r,a,m){i['GoogleAnalyticsObject']=r;i[r]=i[r]||function(){" & vbNewLine _
                    & "  (i[r].q=i[r].q||[]).push(arguments)},i[r].l=1*new Date();a=s.createElement(o)," & vbNewLine _
                    & "  m=s.getElementsByTagName(o)[0];a.async=1;a.src=g;m.parentNode.insertBefore(a,m)" & vbNewLine _
                    & "  })(window,document,'script','//www.google-analytics.com/analytics" & If(_GlobalData.AnalyticsDebug, "_debug", "") & ".js','ga');" & vbNewLine _
                    & "  ga('create', '" & clSettingsShort.SettingsList.Find(Function(n) n.SettingId = DataTypes.SiteFunctions.SettingsShort.SettingsType.GoogleAnalyticsV2).Setting.Split("|")(0) & "', '" & clSettingsShort.SettingsList.Find(Function(n) n.SettingId = DataTypes.SiteFunctions.SettingsShort.SettingsType.GoogleAnalyticsV2).Setting.Split("|")(1) & "');" & vbNewLine _
                    & "  ga('send', 'pageview');" & vbNewLine _
                    & "</script>" & _GlobalData.AnalyticsAddon

                End If

            End If
            ' Reached when the function isn't allowed or neither setting qualifies.
            Return ""

        Catch ex As Exception
            Throw New Exception("Unable to get script for Google Analytics (Handlers.SiteFunctions.Controls.GoogleAnalytics.SiteScript) [" & intLocation & "] " & ex.Message, ex)

        Finally
            cSettingsSiteFunctions = Nothing
            clSettingsShort = Nothing

        End Try
    End Function

#End Region

End Class
End Namespace
