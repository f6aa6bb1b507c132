' Represents one language row and also serves as the entry point to the full language list.
' Languages loads rows from tbl_Language, optionally limited to the ids listed in the settings'
' Language value. It stores the result in the ASP.NET cache under "DataTypes.Language" and returns
' the cached list on later calls. The default indexer searches that list by id and returns a
' detached copy. Every constructor call runs Control.CheckCache before any data access.
Imports System.ComponentModel

Namespace DataTypes
Public Class Language

    ''' <summary>
    ''' Each instance gets its own provider, including every Language built while filling the list,
    ''' although only the instance whose Languages getter runs opens a connection.
    ''' </summary>
    Private tData As New QuasaDex.Provider.DataProvider

    ''' <summary>
    ''' Runs CheckCache on every construction, so building N rows in Languages triggers it N more
    ''' times.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Dim Control As New QuasaDex.Functions.Control
        Control.CheckCache()
    End Sub

    Private _LanguageId As Integer
    Private _Name As String
    Private _NameDomestic As String
    Private _GlobalTag As String
    Private _Flag As String

    Public Property LanguageId() As Integer
        Get
            Return _LanguageId
        End Get
        Set(value As Integer)
            _LanguageId = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property
    Public Property NameDomestic() As String
        Get
            Return _NameDomestic
        End Get
        Set(value As String)
            _NameDomestic = value
        End Set
    End Property
    Public Property GlobalTag() As String
        Get
            Return _GlobalTag
        End Get
        Set(value As String)
            _GlobalTag = value
        End Set
    End Property
    Public Property Flag() As String
        Get
            Return _Flag
        End Get
        Set(value As String)
            _Flag = value
        End Set
    End Property

    Public ReadOnly Property Languages() As List(Of Language)
        Get
            ' Progress marker for the error message: 0 means reading the cache, 1 means loading
            ' settings, 2 means querying, 3 means building objects and 4 means caching.
            Dim I As Integer = 0
            Try
                Dim tCached As Object = System.Web.HttpContext.Current.Cache("DataTypes.Language")
                If tCached Is Nothing Then
                    I = 1
                    Dim MySettings As New QuasaDex.DataTypes.Settings(True)
                    I = 2
                    tData.SetConnection(Provider.DataProvider.ConnectionType.Admin)
                    tData.objConn.Open()

                    Dim SQL As String = "SELECT id, Name, NameDomestic, GlobalTag, Flag FROM tbl_Language "
                    Dim tParams As New List(Of SqlClient.SqlParameter)
                    ' An empty setting means no WHERE clause, so all rows are returned. For "1;3"
                    ' the loop builds "WHERE (id = @id0) OR (id = @id1) OR " with parameters
                    ' @id0="1" and @id1="3".
                    If MySettings.Language.Length > 0 Then
                        Dim SubStr As String = "WHERE "
                        For Each tLanguageId As String In MySettings.Language.Split(";")
                            ' Count is read before the Add on the next line, so the text and the
                            ' parameter get the same index.
                            SubStr &= "(id = @id" & tParams.Count & ") OR "
                            tParams.Add(New SqlClient.SqlParameter("@id" & tParams.Count, tLanguageId))
                        Next
                        ' Drops the last four characters, the trailing " OR ".
                        SQL &= SubStr.Substring(0, SubStr.Length - 4)
                    End If

                    Dim da As New SqlClient.SqlDataAdapter(SQL, tData.objConn)
                    da.SelectCommand.Parameters.AddRange(tParams.ToArray())
                    Dim ds As New DataSet()
                    da.Fill(ds, "tblResult")
                    da.Dispose()
                    tData.objConn.Close()
                    I = 3
                    Dim tList As New List(Of Language)
                    For Each dr As DataRow In ds.Tables(0).Rows
                        Dim oLanguage As New Language
                        oLanguage.LanguageId = dr("id")
                        oLanguage.Name = dr("Name")
                        oLanguage.NameDomestic = dr("NameDomestic")
                        oLanguage.GlobalTag = dr("GlobalTag")
                        oLanguage.Flag = dr("Flag")

                        tList.Add(oLanguage)
                    Next
                    I = 4
                    ' Sliding expiration with no absolute limit, so the list stays cached while it
                    ' keeps being read within the CacheExpire window. All callers share this one
                    ' list instance.
                    System.Web.HttpContext.Current.Cache.Insert("DataTypes.Language", tList, Nothing, Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                    tCached = tList
                End If

                Return tCached
            Catch ex As Exception
                ' Wraps any failure with the stage number and keeps the original as the inner
                ' exception.
                Throw New Exception("Unable to fill list with data from database (DataTypes.Language.Languages) [" & I & "] " & ex.Message, ex)
            Finally
                ' Also runs after success. Closing an already closed SqlConnection does nothing,
                ' so the earlier Close does not conflict with this one.
                tData.objConn.Close()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Default property, so obj(3) looks up id 3. The search is linear over the cached list. Fields
    ''' are copied into a new object so callers cannot change the cached entry. An unknown id
    ''' returns a blank Language with LanguageId 0.
    ''' </summary>
    Default Public ReadOnly Property FindLanguage(ByVal id As Integer) As Language
        Get
            Dim result As New Language
            For Each itm In Languages
                If itm.LanguageId = id Then
                    result.LanguageId = itm.LanguageId
                    result.Name = itm.Name
                    result.NameDomestic = itm.NameDomestic
                    result.GlobalTag = itm.GlobalTag
                    result.Flag = itm.Flag
                    Exit For
                End If
            Next

            Return result
        End Get
    End Property

End Class
End Namespace
