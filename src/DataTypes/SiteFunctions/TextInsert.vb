' Reads the active text inserts from the customer database into a list shared through the
' application-wide HttpContext cache. The first read after the cache entry is missing or expired
' queries tbl_TextInsert and stores the list with a sliding expiry of
' Functions.Control.CacheExpire. Later reads in any request reuse it. Failures are rethrown with
' the step reached.
Imports Functions3DG

Namespace DataTypes.SiteFunctions
    <Serializable()> _
    Public Class TextInsert
#Region " Class Variables "
        Private tData As New Provider.DataProvider
#End Region

        ''' <summary>
        ''' Runs CheckCache on a new Functions.Control for every instance, including each one built
        ''' per row in TextInsertList.
        ''' </summary>
        Public Sub New()
            Dim oControl As New Functions.Control
            oControl.CheckCache()
        End Sub
#Region " Private Properties "
        Private _TextInsertId As Integer = 0
        Private _Name As String = ""
        Private _Text As String = ""
        ''' <summary>
        ''' Defaults to True; rows loaded by TextInsertList are also always True, because the query
        ''' keeps only Active = 1.
        ''' </summary>
        Private _Active As Boolean = True
#End Region

#Region " Public Properties "
        Public Property TextInsertId() As Integer
            Get
                Return _TextInsertId
            End Get
            Set(ByVal value As Integer)
                _TextInsertId = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        Public Property Text() As String
            Get
                Return _Text
            End Get
            Set(ByVal value As String)
                _Text = value
            End Set
        End Property

        Public Property Active() As Boolean
            Get
                Return _Active
            End Get
            Set(ByVal value As Boolean)
                _Active = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Only active rows are loaded, in whatever order the database returns them, since the
        ''' query has no ORDER BY. Setting Active to False on a loaded item does not remove it from
        ''' the shared list, and database changes appear only after the cache entry expires.
        ''' </summary>
        Public ReadOnly Property TextInsertList() As Generic.List(Of TextInsert)
            Get
                Dim iStep As Integer = 0
                Try
                    Dim oCached As Generic.List(Of TextInsert) = DirectCast(System.Web.HttpContext.Current.Cache.Item("DataTypes.SiteFunctions.TextInsert"), Generic.List(Of TextInsert))
                    If oCached Is Nothing Then
                        iStep = 10
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()
                        iStep = 20

                        Dim sSQL As String = "SELECT id, Name, Text, Active FROM tbl_TextInsert WHERE (Active = 1)"
                        Dim ad As New SqlClient.SqlDataAdapter(sSQL, tData.objConn)
                        Dim ds As New DataSet
                        ad.Fill(ds, "tblResult")
                        ad.Dispose()
                        tData.objConn.Close()
                        iStep = 30

                        Dim oList As New Generic.List(Of TextInsert)

                        For Each [oR] As DataRow In ds.Tables(0).Rows
                            Dim oTextInsert As New TextInsert
                            oTextInsert.TextInsertId = CInt([oR]("id"))
                            oTextInsert.Name = CStr([oR]("Name"))
                            oTextInsert.Text = CStr([oR]("Text"))
                            oTextInsert.Active = CBool([oR]("Active"))
                            oList.Add(oTextInsert)
                        Next

                        iStep = 40
                        ' iStep is 40 here, so an error while inserting into the cache reports
                        ' [40], while an error during row conversion reports [30].
                        System.Web.HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.TextInsert", oList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        oCached = oList
                    End If

                    ' Returns the list read from or just put in the cache, so every caller
                    ' gets the same list instance.
                    Return oCached
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.TextInsert.TextInsertList) [" & iStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

    End Class
End Namespace
