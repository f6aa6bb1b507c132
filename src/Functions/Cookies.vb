' Reads and writes named values inside the single site cookie named by AppInfo.CookieMain through
' a default indexed property, and extends that cookie's expiry.
Imports QuasaDex.DataTypes.Logging
Imports QuasaDex.Provider
Imports QuasaDex.Handlers
Imports System.Data.SqlClient
Imports System.Web

Namespace Functions
    Public Class Cookies

#Region " Local Props"
        ' #############################################################
        Protected Friend Default Property CookieMain(ByVal Key As String) As String
            Get
                ' Returns an empty string when the browser sent no such cookie or the cookie holds
                ' no value for Key, so callers get "" rather than Nothing.
                If HttpContext.Current.Request.Cookies(AppInfo.CookieMain) IsNot Nothing Then
                    Dim objCookie As HttpCookie = HttpContext.Current.Request.Cookies(AppInfo.CookieMain)
                    If objCookie(Key) IsNot Nothing Then
                        Return objCookie(Key)
                    End If
                End If
                Return ""
            End Get
            Set(ByVal Value As String)
                ' Starts from the request cookie when one is present, so its other keys are
                ' written back with the response; otherwise the new cookie holds only this key.
                Dim objCookie As New HttpCookie(AppInfo.CookieMain)
                If HttpContext.Current.Request.Cookies(AppInfo.CookieMain) IsNot Nothing Then
                    objCookie = HttpContext.Current.Request.Cookies(AppInfo.CookieMain)
                End If
                objCookie(Key) = Value
                HttpContext.Current.Response.Cookies.Add(objCookie)
            End Set
        End Property
        ' #############################################################
#End Region

#Region " Local Methods "
        ' #############################################################
        Protected Friend Sub CookieMainExpires()
            If HttpContext.Current.Request.Cookies(AppInfo.CookieMain) IsNot Nothing Then
                Dim objCookie As HttpCookie = HttpContext.Current.Request.Cookies(AppInfo.CookieMain)
                ' Sets the expiry to now plus AppInfo.CookieExpire months and sends the cookie
                ' back; nothing is done when the browser sent no cookie.
                objCookie.Expires = Date.Now.AddMonths(AppInfo.CookieExpire)
                HttpContext.Current.Response.Cookies.Add(objCookie)
            End If
        End Sub
        ' #############################################################
#End Region

    End Class
End Namespace
