' Loads every row of tbl_RSS into a list of RSS items and keeps it in the ASP.NET application
' cache, so later reads skip the database until the entry expires. RssList checks the cache, fills
' it on a miss, then returns the cached instance, which all callers share. Each constructor call
' runs Control.CheckCache first, including the one made for every loaded row.
Imports System.Data.SqlClient
Imports QuasaDex.Functions
Imports QuasaDex.Provider

Namespace DataTypes.SiteFunctions
    <Serializable()> Public Class RSS
        Dim tData As New DataProvider

#Region "Public Properties"
        Property RssId() As Integer = 0
        Property NewsBlogId() As Integer = 0
        Property ReadUrl() As String = ""
#End Region

#Region " Public Class New "
        Public Sub New()
            Call New Control().CheckCache()
        End Sub
#End Region


        ' Get full list
        ReadOnly Property RssList() As List(Of RSS)
            Get
                ' CheckStep marks how far the load got: 1 connect, 2 query, 3 build list, 4 cache
                ' insert. Its value goes into the rethrown message so the failing stage can be
                ' located.
                Dim CheckStep As Integer = 0
                Try
                    If IsNothing(HttpContext.Current.Cache("DataTypes.SiteFunctions.RSS")) Then

                        CheckStep = 1
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        CheckStep = 2
                        Dim strSQL As String = "SELECT id, NewsBlogId, ReadUrl FROM tbl_RSS"

                        Dim dadContent As New SqlDataAdapter(strSQL, tData.objConn)
                        Dim dstContent As New DataSet
                        dadContent.Fill(dstContent, "tblResult")
                        dadContent.Dispose()

                        tData.objConn.Close()

                        CheckStep = 3
                        Dim MyList As New List(Of RSS)

                        For Each objRow As DataRow In dstContent.Tables(0).Rows
                            Dim item As New RSS
                            ' Values are assigned straight from the row by implicit conversion, so
                            ' a NULL in any of these columns throws and is reported with step 3.
                            item.RssId = objRow("id")
                            item.NewsBlogId = objRow("NewsBlogId")
                            item.ReadUrl = objRow("ReadUrl")
                            MyList.Add(item)
                        Next

                        CheckStep = 4
                        ' Sliding expiration with no absolute limit, so changes to tbl_RSS appear
                        ' only after the entry goes unused for Control.CacheExpire.
                        HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.RSS", MyList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
                    End If

                    Return CType(HttpContext.Current.Cache("DataTypes.SiteFunctions.RSS"), List(Of RSS))

                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.RSS.RssList)" & " [" & CheckStep & "] " & ex.Message, ex)

                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property


    End Class
End Namespace
