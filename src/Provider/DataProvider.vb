Imports System.Configuration
Imports System.Data.SqlClient

Namespace Provider
    ''' <summary>
    ''' The connection a data class works with. SetConnection points objConn at the system (Admin)
    ''' database or at the current site's own (Customer) database before each objConn.Open().
    ''' </summary>
    <Serializable()>
    Public Class DataProvider

        Public Enum ConnectionType
            Customer
            Admin
        End Enum

        ' A SqlConnection does not serialize; after deserialization objConn starts a new one.
        <NonSerialized()> Private _objConn As New SqlConnection

        ''' <summary>
        ''' Always there, so callers can Close() it in Finally blocks even when it was never opened.
        ''' </summary>
        Public ReadOnly Property objConn As SqlConnection
            Get
                If _objConn Is Nothing Then _objConn = New SqlConnection
                Return _objConn
            End Get
        End Property

        ''' <summary>
        ''' Admin: connection string "Admin" of web.config. Customer: the database, user and password
        ''' that tbl_Company_Page holds for this site's folder, on the Admin database's server.
        ''' </summary>
        Public Sub SetConnection(ByVal Type As ConnectionType)
            Dim AdminConn As String = ConfigurationManager.ConnectionStrings("Admin").ConnectionString
            If Type = ConnectionType.Admin Then
                objConn.ConnectionString = AdminConn
            Else
                ' No cache check here: CheckCache itself opens a Customer connection.
                Dim mySite As New DataTypes.Site(False)
                Dim csb As New SqlConnectionStringBuilder(AdminConn)
                csb.InitialCatalog = mySite.DB_Name
                csb.UserID = mySite.DB_User
                csb.Password = mySite.DB_Pass
                objConn.ConnectionString = csb.ConnectionString
            End If
        End Sub

    End Class
End Namespace
