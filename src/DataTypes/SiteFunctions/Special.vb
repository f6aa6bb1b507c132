' Loads the special-solution records, each a name plus admin and customer file values, from the
' customer database into a list of Special objects. The list lives on the instance that read it
' rather than in the HttpContext cache, so each new Special queries again on first use.
Imports Functions3DG

Namespace DataTypes.SiteFunctions
    <Serializable()> _
    Public Class Special
#Region " Class Variables "
        Private tData As New Provider.DataProvider
#End Region

#Region " Private Properties "
        Private _SpecialId As Integer = 0
        Private _SolutionName As String = ""
        Private _AdminFile As String = ""
        Private _CustomerFile As String = ""

        ''' <summary>
        ''' Starts as an empty list, not Nothing, so the empty check in SpecialList is what triggers
        ''' loading.
        ''' </summary>
        Private _SpecialList As New Generic.List(Of Special)
#End Region

#Region " Public Properties "
        Public Property SpecialId() As Integer
            Get
                Return _SpecialId
            End Get
            Set(ByVal value As Integer)
                _SpecialId = value
            End Set
        End Property
        Public Property SolutionName() As String
            Get
                Return _SolutionName
            End Get
            Set(ByVal value As String)
                _SolutionName = value
            End Set
        End Property

        Public Property AdminFile() As String
            Get
                Return _AdminFile
            End Get
            Set(ByVal value As String)
                _AdminFile = value
            End Set
        End Property
        Public Property CustomerFile() As String
            Get
                Return _CustomerFile
            End Get
            Set(ByVal value As String)
                _CustomerFile = value
            End Set
        End Property

        ''' <summary>
        ''' When the list is empty, queries all rows of tbl_Special with no ordering, appends one
        ''' Special per row and returns the instance list. If the table has no rows the list stays
        ''' empty and every later read queries again; a null column fails its CStr or CInt
        ''' conversion and is reported with step [3].
        ''' </summary>
        Public ReadOnly Property SpecialList() As Generic.List(Of Special)
            Get
                Dim iStep As Integer = 0
                Try
                    If _SpecialList Is Nothing OrElse _SpecialList.Count = 0 Then
                        iStep = 1

                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()
                        iStep = 2

                        Dim sql As String = "SELECT id, SolutionName, AdminFile, CustomerFile FROM tbl_Special"
                        Dim ad As New SqlClient.SqlDataAdapter(sql, tData.objConn)
                        Dim ds As New DataSet
                        ad.Fill(ds, "tblResult")
                        ad.Dispose()
                        tData.objConn.Close()
                        iStep = 3

                        For Each r As DataRow In ds.Tables(0).Rows
                            ' Each row object is a fresh Special with its own empty _SpecialList;
                            ' only the outer instance's list is filled.
                            Dim s As New Special
                            s.SpecialId = CInt(r("id"))
                            s.SolutionName = CStr(r("SolutionName"))
                            s.AdminFile = CStr(r("AdminFile"))
                            s.CustomerFile = CStr(r("CustomerFile"))
                            _SpecialList.Add(s)
                        Next

                        iStep = 4
                    End If
                    Return _SpecialList
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Special.SpecialList) [" & iStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property
#End Region
    End Class
End Namespace
