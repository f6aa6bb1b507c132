' Loads tbl_Page_Settings_Short into a list of id and value pairs, with each id typed as a
' SettingsType, and caches the list so later reads skip the database until the entry expires.
' SettingsList follows the same order as the other loaders: check the cache, load and insert on a
' miss, then return the single cached list that all callers share.
Imports System.Data.SqlClient
Imports QuasaDex.Functions
Imports QuasaDex.Provider

Namespace DataTypes.SiteFunctions
    <Serializable()> Public Class SettingsShort
        Dim tData As New DataProvider

#Region "Public enums"
        ''' <summary>
        ''' The numbers match ids in tbl_Page_Settings_Short. A row with any other id is still
        ''' loaded, as an enum value with no name.
        ''' </summary>
        Enum SettingsType
            GoogleAnalyticsV1 = 1
            GoogleAnalyticsV2 = 2
        End Enum
#End Region

#Region "Public Properties"
        ''' <summary>
        ''' Stored as Integer and converted both ways through SettingsId, which relies on implicit
        ''' conversion between the enum and its underlying type.
        ''' </summary>
        Private _SettingId As Integer = 0
        Property SettingId() As SettingsType
            Get
                Return _SettingId
            End Get
            Set(value As SettingsType)
                _SettingId = value
            End Set
        End Property
        Property Setting() As String = ""
#End Region

#Region " Public Class New "
        Public Sub New()
            Call New Control().CheckCache()
        End Sub
#End Region


        ' Get full list
        ReadOnly Property SettingsList() As List(Of SettingsShort)
            Get
                Dim CheckStep As Integer = 0
                Try
                    If IsNothing(HttpContext.Current.Cache("DataTypes.SiteFunctions.SettingsShort")) Then

                        ' CheckStep values 1 to 4 mark connect, query, list building and cache
                        ' insert. The current value is placed in the rethrown message.
                        CheckStep = 1
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        CheckStep = 2
                        Dim strSQL As String = "SELECT id, Setting FROM tbl_Page_Settings_Short"

                        Dim dadContent As New SqlDataAdapter(strSQL, tData.objConn)
                        Dim dstContent As New DataSet
                        dadContent.Fill(dstContent, "tblResult")
                        dadContent.Dispose()

                        tData.objConn.Close()

                        CheckStep = 3
                        Dim MyList As New List(Of SettingsShort)

                        For Each objRow As DataRow In dstContent.Tables(0).Rows
                            Dim item As New SettingsShort
                            item.SettingId = CType(objRow("id"), SettingsType)
                            ' A NULL Setting makes this assignment throw, which is reported with
                            ' step 3.
                            item.Setting = objRow("Setting")
                            MyList.Add(item)
                        Next

                        CheckStep = 4
                        ' Sliding expiration with no absolute limit, so edited settings show only
                        ' after the entry expires or is removed.
                        HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.SettingsShort", MyList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
                    End If

                    Return CType(HttpContext.Current.Cache("DataTypes.SiteFunctions.SettingsShort"), List(Of SettingsShort))

                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.SettingsShort.SettingsList)" & " [" & CheckStep & "] " & ex.Message, ex)

                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property


    End Class
End Namespace
