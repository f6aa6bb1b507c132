' Loads modal popup records and popup image records from the customer database and serves each set
' as a list held in the ASP.NET application cache. Each list property checks its own cache key
' first. On a miss it opens the DataProvider's customer connection, fills a DataSet, turns every
' row into a new instance of the same class, and caches the list with a sliding expiration taken
' from Control.CacheExpire. Constructors call Control.CheckCache, so building each row object runs
' that check too. A Step1 counter records how far a load got, and the rethrown exception message
' reports that stage.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Caching
Imports System.Data
Imports Functions3DG

Namespace DataTypes.SiteFunctions
    <System.Serializable()> _
    Public Class ModalPopup

        ''' <summary>
        ''' Each instance holds its own provider; PopupList points it at the customer connection
        ''' only when the cache entry is missing.
        ''' </summary>
        Private tData As New QuasaDex.Provider.DataProvider
        ''' <summary>
        ''' Filled from the id column of tbl_ModalPopup when PopupList loads rows.
        ''' </summary>
        Dim _ModalPopupId As Integer = 0
        Public Property ModalPopupId() As Integer
            Get
                Return _ModalPopupId
            End Get
            Set(value As Integer)
                _ModalPopupId = value
            End Set
        End Property

        Dim _Name As String = ""
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
            End Set
        End Property

        Dim _Contents As String = ""
        Public Property Contents() As String
            Get
                Return _Contents
            End Get
            Set(value As String)
                _Contents = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True. Cached entries come from a query filtered on Active = 1, so every
        ''' object in PopupList carries True.
        ''' </summary>
        Dim _Active As Boolean = True
        Public Property Active() As Boolean
            Get
                Return _Active
            End Get
            Set(Value As Boolean)
                _Active = Value
            End Set
        End Property


        ''' <summary>
        ''' Also runs once for each row that PopupList builds, because each row becomes a new
        ''' ModalPopup.
        ''' </summary>
        Public Sub New()
            Dim tFunc As New QuasaDex.Functions.Control
            tFunc.CheckCache()

        End Sub

        ''' <summary>
        ''' Hands back the list object stored in the cache, so changes a caller makes to it are seen
        ''' by later readers until the entry is evicted.
        ''' </summary>
        Public ReadOnly Property PopupList() As List(Of QuasaDex.DataTypes.SiteFunctions.ModalPopup)
            Get
                Dim iRet As List(Of QuasaDex.DataTypes.SiteFunctions.ModalPopup)
                ' Stage marker shown in brackets in the error message: 0 is the cache read, 1 is
                ' opening the connection, 2 is the query, 3 is row mapping and 4 is caching. For
                ' example, "[3]" means a column value failed to convert.
                Dim Step1 As Integer = 0

                Try
                    ' This key is shared by all requests. A missing entry, whether never loaded or
                    ' already evicted, triggers the database load below.
                    Dim iCached As Object = HttpContext.Current.Cache("DataTypes.SiteFunctions.ModalPopup")
                    If iCached Is Nothing Then
                        Step1 = 1
                        tData.SetConnection(QuasaDex.Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        Step1 = 2
                        Dim sSQL As String = "SELECT id, Name, Contents, Active " & _
                            "FROM tbl_ModalPopup " & _
                            "WHERE (Active = 1)"

                        Dim mySqlDApater As New SqlDataAdapter(sSQL, tData.objConn)
                        Dim myDataSet As New DataSet
                        mySqlDApater.Fill(myDataSet, "tblResult")
                        mySqlDApater.Dispose()
                        ' Closes the connection as soon as the fill finishes. The Finally block
                        ' closes it again, which also covers failures before this point.
                        tData.objConn.Close()

                        Step1 = 3
                        Dim iTempData As New List(Of QuasaDex.DataTypes.SiteFunctions.ModalPopup)
                        For Each row As DataRow In myDataSet.Tables(0).Rows
                            Dim idx As New QuasaDex.DataTypes.SiteFunctions.ModalPopup
                            ' Each column value is converted implicitly from Object to the
                            ' property type. A value that cannot convert raises the stage-3 error.
                            idx.ModalPopupId = row("id")
                            idx.Name = row("Name")
                            idx.Contents = row("Contents")
                            idx.Active = row("Active")
                            iTempData.Add(idx)
                        Next
                        Step1 = 4
                        ' The entry has no absolute expiry and is dropped only after CacheExpire
                        ' passes without access. Database changes therefore show up only once that
                        ' happens.
                        HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.ModalPopup", iTempData, Nothing, Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                        iCached = iTempData
                    End If

                    ' On a cache hit, the stored Object is assigned to the typed list through
                    ' late-bound conversion.
                    iRet = iCached

                Catch ex As Exception
                    ' Keeps the original exception as InnerException and puts its message after
                    ' the stage number.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.ModalPopup.PopupList) [" & Step1 & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try

                Return iRet
            End Get
        End Property

        ''' <summary>
        ''' Image records for popups, built with the same cache-or-load pattern as PopupList under a
        ''' separate cache key.
        ''' </summary>
        <System.Serializable()> _
        Public Class PopupImages
            Private tData As New QuasaDex.Provider.DataProvider

            Dim _ImageId As Integer = 0
            Public Property ImageId() As Integer
                Get
                    Return _ImageId
                End Get
                Set(value As Integer)
                    _ImageId = value
                End Set
            End Property

            ''' <summary>
            ''' Starts as the construction time. Rows loaded by ImageList overwrite it with the
            ''' stored UploadDate.
            ''' </summary>
            Dim _UploadDate As DateTime = Date.Now
            Public Property UploadDate() As DateTime
                Get
                    Return _UploadDate
                End Get
                Set(value As DateTime)
                    _UploadDate = value
                End Set
            End Property

            Dim _ImageGUID As String = ""
            Public Property ImageGUID() As String
                Get
                    Return _ImageGUID
                End Get
                Set(value As String)
                    _ImageGUID = value
                End Set
            End Property

            Dim _Imagetext As String = ""
            Public Property Imagetext() As String
                Get
                    Return _Imagetext
                End Get
                Set(value As String)
                    _Imagetext = value
                End Set
            End Property

            ''' <summary>
            ''' Builds a site-relative path from the base folder name; for example, a base name of
            ''' "files" gives "/files/gallery/".
            ''' </summary>
            Public ReadOnly Property ImageFolder() As String
                Get
                    Return "/" & Functions3DG.Files.BaseFolderName & "/" & "gallery" & "/"
                End Get
            End Property

            Public Sub New()
                Dim tFunc As New QuasaDex.Functions.Control
                tFunc.CheckCache()
            End Sub

            ''' <summary>
            ''' Returns every row of tbl_ModalPopup_Image with no active filter. The list is shared
            ''' through the cache exactly as PopupList is.
            ''' </summary>
            Public ReadOnly Property ImageList() As List(Of QuasaDex.DataTypes.SiteFunctions.ModalPopup.PopupImages)
                Get
                    Dim iRet As List(Of QuasaDex.DataTypes.SiteFunctions.ModalPopup.PopupImages)
                    Dim Step1 As Integer = 0


                    Try
                        Dim iCached As Object = HttpContext.Current.Cache("DataTypes.SiteFunctions.ModalPopup.Images")
                        If iCached Is Nothing Then
                            Step1 = 1
                            tData.SetConnection(QuasaDex.Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            Step1 = 2
                            ' Sorting by id descending puts the highest id first in the cached
                            ' list.
                            Dim sSQL As String = "SELECT id, UploadDate, ImageGUID, Imagetext " & _
                                "FROM tbl_ModalPopup_Image " & _
                                "ORDER BY id DESC"

                            Dim mySqlDApater As New SqlDataAdapter(sSQL, tData.objConn)
                            Dim myDataSet As New DataSet
                            mySqlDApater.Fill(myDataSet, "tblResult")
                            mySqlDApater.Dispose()
                            tData.objConn.Close()

                            Step1 = 3
                            Dim iTempData As New List(Of QuasaDex.DataTypes.SiteFunctions.ModalPopup.PopupImages)
                            For Each row As DataRow In myDataSet.Tables(0).Rows
                                Dim idx As New QuasaDex.DataTypes.SiteFunctions.ModalPopup.PopupImages
                                idx.ImageId = row("id")
                                idx.UploadDate = row("UploadDate")
                                idx.ImageGUID = row("ImageGUID")
                                idx.Imagetext = row("Imagetext")
                                iTempData.Add(idx)
                            Next
                            Step1 = 4
                            ' Uses the same sliding expiry as the popup list. The two entries
                            ' expire independently, so one list can be fresher than the other.
                            HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.ModalPopup.Images", iTempData, Nothing, Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                            iCached = iTempData

                        End If

                        iRet = iCached

                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.ModalPopup.PopupImages.ImageList) [" & Step1 & "] " & ex.Message, ex)
                    Finally
                        ' Runs on both the hit and the miss path, after the inner Close has
                        ' already run on a successful load.
                        tData.objConn.Close()
                    End Try

                    Return iRet
                End Get
            End Property

        End Class

    End Class

End Namespace
