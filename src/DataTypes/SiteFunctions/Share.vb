' Loads the active share configurations, one per row, and caches them as a list of Share objects
' ordered by ShareType. Each row's Buttons column is a semicolon-separated list of numbers, which
' is turned into tButtonsType values; the other columns are copied as they are. Unlike the other
' classes here, Share has no constructor that calls Control.CheckCache.
Imports System.Data.SqlClient
Imports QuasaDex.Functions
Imports QuasaDex.Provider

Namespace DataTypes.SiteFunctions
    <Serializable()> Public Class Share
        Dim tData As New DataProvider

#Region "Public enums"
        Enum tShareType
            Standard = 0 'defult (vanligaste)
            TAG = 1
            Product = 2
            News = 3
            Blog = 4
            Activity = 5
            Forum = 6
        End Enum
        Enum tButtonsType
            Facebook = 0
            Twitter = 1
            GooglePlus = 2
            LinkedIn = 3
            Pinterest = 4
            Mail = 5
        End Enum
#End Region

#Region "Public Properties"
        Property ShareType() As tShareType = tShareType.Standard
        ''' <summary>
        ''' Holds Nothing, not an empty list, when the row's Buttons column is empty or NULL.
        ''' </summary>
        Property Buttons() As List(Of tButtonsType) = Nothing
        Property ShareTitle() As String = ""
        Property LinkURL As String = ""
        Property ImageURL As String = ""
        Property CssClass As String = ""
        Property Custom As Boolean = False
        Property CustomFileSufix As String = ""
        Property Active As Boolean = True

#End Region

        ''' <summary>
        ''' Runs the query and the cache insert only when the key is missing. It then returns the
        ''' cached instance, which all callers share.
        ''' </summary>
        Public ReadOnly Property ShareList() As List(Of Share)
            Get
                Dim CheckStep As Integer = 0
                Try

                    If IsNothing(HttpContext.Current.Cache("DataTypes.SiteFunctions.Share")) Then

                        CheckStep = 10
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        CheckStep = 20
                        ' Only active rows are loaded, so Active is True on every cached item.
                        Dim strSQL As String = "SELECT id, ShareType, Buttons, Title, LinkURL, ImageURL, CssClass, Custom, CustomFileSufix, Active " &
                                               "FROM tbl_Share_Settings " &
                                               "WHERE Active = 1 " &
                                               "ORDER BY ShareType"

                        Dim dadContent As New SqlDataAdapter(strSQL, tData.objConn)
                        Dim dstContent As New DataSet
                        dadContent.Fill(dstContent, "tblResult")
                        dadContent.Dispose()

                        tData.objConn.Close()

                        CheckStep = 30
                        Dim MyList As New List(Of Share)

                        For Each objRow As DataRow In dstContent.Tables(0).Rows

                            CheckStep = 100
                            Dim ButtonsType As List(Of tButtonsType) = Nothing
                            ' ToString turns a NULL column into an empty string, so a NULL or an
                            ' empty column both leave ButtonsType as Nothing.
                            If objRow("Buttons").ToString.Length > 0 Then
                                ButtonsType = New List(Of tButtonsType)
                                For Each MyItem In objRow("Buttons").ToString.Split(";").ToList
                                    ' A string is converted to the enum through its number, so
                                    ' "0;3" gives the members numbered 0 and 3. A member name,
                                    ' non-numeric text, or an empty piece from a trailing ";"
                                    ' throws and is reported with step 100.
                                    ButtonsType.Add(CType(MyItem, tButtonsType))
                                Next
                            End If

                            CheckStep = 110
                            ' Values are cast without checking, so an unknown ShareType number is
                            ' kept as an unnamed enum value. A NULL in any copied column throws
                            ' with step 110.
                            MyList.Add(New Share With {
                                .ShareType = CType(objRow("ShareType"), tShareType),
                                .Buttons = ButtonsType,
                                .ShareTitle = objRow("Title"),
                                .LinkURL = objRow("LinkURL"),
                                .ImageURL = objRow("ImageURL"),
                                .CssClass = objRow("CssClass"),
                                .Custom = objRow("Custom"),
                                .CustomFileSufix = objRow("CustomFileSufix"),
                                .Active = objRow("Active")
                            })
                        Next


                        CheckStep = 200
                        ' Sliding expiration only, so changes in tbl_Share_Settings appear after
                        ' the entry goes unused for Control.CacheExpire.
                        HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Share", MyList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
                    End If

                    Return CType(HttpContext.Current.Cache("DataTypes.SiteFunctions.Share"), List(Of Share))

                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Share.ShareList)" & " [" & CheckStep & "] " & ex.Message, ex)

                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

    End Class

End Namespace
