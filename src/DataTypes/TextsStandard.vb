' Provides standard UI texts in several languages, held as one DataTable in the application-wide
' HttpContext cache. LoadText builds that table from the admin database and fills blank language
' cells with the English text. It then applies per-customer overrides from the customer database
' before caching the table. The constructor loads the table when the cache is empty, and Text
' reloads it if the entry has expired by the time it is read.
Imports Functions3DG

Namespace DataTypes
    <Serializable()> _
    Public Class TextsStandard
#Region " Class Variables "
        Private tData As New Provider.DataProvider
#End Region

#Region " New() and Private Methods "
        Public Sub New()
            Dim oControl As New Functions.Control
            oControl.CheckCache()

            If System.Web.HttpContext.Current.Cache.Item("DataTypes.TextsStandard") Is Nothing Then
                LoadText()
            End If
        End Sub
        ''' <summary>
        ''' Column positions come from the admin SELECT: 0 id, 1 Swedish, 2 Norwegian, 3 Danish, 4
        ''' Finnish, 5 Icelandic, 6 English, 7 German, 8 French, 9 Spanish, 10 Italian, 11
        ''' Portuguese; Text looks up cells by these positions.
        ''' </summary>
        Private Sub LoadText()
            Dim iStep As Integer = 0
            Try
                Dim oData As New DataTable("tbl_Texts_Standard")
                iStep = 10

                tData.SetConnection(Provider.DataProvider.ConnectionType.Admin)
                tData.objConn.Open()
                iStep = 20

                Dim sSQLAdmin As String = "SELECT id, Swedish, Norwegian, Danish, Finnish, Icelandic, English, German, French, Spanish, Italian, Portuguese FROM tbl_Texts_Standard ORDER BY id"
                Dim adAdmin As New SqlClient.SqlDataAdapter(sSQLAdmin, tData.objConn)
                Dim dsAdmin As New DataSet
                adAdmin.Fill(dsAdmin, "tbl_Texts_Standard")
                adAdmin.Dispose()
                tData.objConn.Close()
                iStep = 30

                For Each [oR] As DataRow In dsAdmin.Tables(0).Rows
                    ' An empty cell, for example Finnish on a row with only English filled, takes
                    ' the English value, so later lookups rarely need the English fallback.
                    For i As Integer = 0 To [oR].ItemArray.Length - 1
                        If [oR](i).ToString.Length = 0 Then
                            [oR](i) = [oR]("English")
                        End If
                    Next
                Next
                iStep = 40

                oData = dsAdmin.Tables(0)
                iStep = 50

                tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                tData.objConn.Open()
                iStep = 60

                Dim sSQL As String = "SELECT id, TextId, Language, Text FROM tbl_Texts_Standard"
                Dim ad As New SqlClient.SqlDataAdapter(sSQL, tData.objConn)
                Dim ds As New DataSet
                ad.Fill(ds, "tblResult")
                ad.Dispose()
                tData.objConn.Close()
                iStep = 70

                For Each [oR] As DataRow In ds.Tables(0).Rows
                    ' Each customer row overwrites one cell of the admin row whose id equals its
                    ' TextId, in the column named or indexed by its Language value. A TextId with
                    ' no admin row makes Select return an empty array, and the (0) access then
                    ' fails with step [70].
                    oData.Select("id = " & [oR]("TextId"))(0).Item([oR]("Language")) = [oR]("Text")
                Next
                iStep = 80

                System.Web.HttpContext.Current.Cache.Insert("DataTypes.TextsStandard", oData, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
            Catch ex As Exception
                Throw New Exception("Unable to fill list with data from database (DataTypes.TextsStandard.LoadText) [" & iStep & "] " & ex.Message, ex)
            Finally
                tData.objConn.Close()
            End Try
        End Sub
#End Region

        Private _LanguageId As Integer
        Public Property LanguageId() As Integer
            Get
                Return _LanguageId
            End Get
            Set(ByVal value As Integer)
                _LanguageId = value
            End Set
        End Property

        ''' <summary>
        ''' Kan man skicka antingen en Standard eller Webshop beroende på vad som används
        ''' </summary>
        Public Function Text(Optional ByVal tStandard As TextsStandardEnum.Standard = Nothing, Optional ByVal tWebshop As TextsStandardEnum.Webshop = Nothing) As String
            ' Optional enum parameters default to 0, so Standard takes precedence whenever it is 1
            ' or more, and otherwise the Webshop value is used as the id; both enums therefore
            ' address ids in the same table.
            Dim nStandard As Integer = tStandard
            If nStandard < 1 Then nStandard = tWebshop

            Dim oData As DataTable = System.Web.HttpContext.Current.Cache.Item("DataTypes.TextsStandard")
            If oData Is Nothing Then
                LoadText()
                oData = System.Web.HttpContext.Current.Cache.Item("DataTypes.TextsStandard")
            End If
            ' LanguageId is used as a column position, so it must be 1 to 11 to pick a language;
            ' if that cell is empty, the English column at position 6 is used instead. An id with
            ' no row makes Select return an empty array, and the (0) access throws.
            Dim sReturn As String = oData.Select("id = " & nStandard)(0).Item(LanguageId)
            If sReturn.Length < 1 Then sReturn = oData.Select("id = " & nStandard)(0).Item(6)

            Return sReturn
        End Function
    End Class
End Namespace
