Imports System.Data
Imports System.Data.SqlClient
Imports Xunit

' Needs stubs/SqlServer/start.sh to have started PostgreSQL and the SQL Server stand-in.
Public Class SqlServerTests
    ''' <summary>
    ''' The QUASADEX_TEST_SQL environment variable overrides the built-in local connection string.
    ''' </summary>
    Shared ReadOnly ConnStr As String = If(Environment.GetEnvironmentVariable("QUASADEX_TEST_SQL"),
        "Data Source=127.0.0.1,1433;Initial Catalog=quasadex_test;User ID=sa;Password=quasadex")
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test works on its own table. The name is
    ''' "tbl_t" plus 8 hex digits of a new GUID.
    ''' </summary>
    ReadOnly tbl As String = "tbl_t" & Guid.NewGuid().ToString("N").Substring(0, 8)

    Sub New()
        ' Runs PostgreSQL DDL (serial, citext) through SqlClient. The fresh table holds ids 1
        ' alpha (active), 2 beta (inactive) and 3 gamma (active).
        Exec($"CREATE TABLE {tbl} (id serial PRIMARY KEY, Name citext NOT NULL, Active boolean NOT NULL);
               INSERT INTO {tbl} (Name, Active) VALUES ('alpha', true), ('beta', false), ('gamma', true)")
    End Sub

    ''' <summary>
    ''' Opens a new connection for each call, and both statements in a batch run on it.
    ''' </summary>
    Shared Sub Exec(sql As String)
        Using c As New SqlConnection(ConnStr), cmd As New SqlCommand(sql, c)
            c.Open() : cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The command arrives without a connection. SqlDataAdapter.Fill opens and closes the closed
    ''' connection itself, and the first table of the DataSet is returned.
    ''' </summary>
    Shared Function Fill(cmd As SqlCommand) As DataTable
        Dim ds As New DataSet
        Using c As New SqlConnection(ConnStr)
            cmd.Connection = c
            Call New SqlDataAdapter(cmd).Fill(ds, "tblResult")
        End Using
        Return ds.Tables(0)
    End Function

    <Fact>
    Public Sub Fill_TopAndBitComparison()
        ' Of the active rows 1 and 3, descending id with TOP (1) leaves gamma, id 3.
        Dim t = Fill(New SqlCommand($"SELECT TOP (1) id, Name, Active FROM {tbl} WHERE (Active = 1) ORDER BY id DESC"))
        Assert.Equal(1, t.Rows.Count)
        Assert.Equal(3, DirectCast(t.Rows(0)("id"), Integer))
        Assert.Equal("gamma", t.Rows(0)("Name"))
        Assert.True(DirectCast(t.Rows(0)("Active"), Boolean))
    End Sub

    <Fact>
    Public Sub ParameterizedQuery_ComparesCaseInsensitively()
        ' "BETA" equals "beta" only because Name is citext. @id0 is sent as the string "2".
        Dim cmd As New SqlCommand($"SELECT id FROM {tbl} WHERE (Name = @Name) AND (id = @id0)")
        cmd.Parameters.AddWithValue("@Name", "BETA")
        cmd.Parameters.Add(New SqlParameter("@id0", "2"))
        Dim t = Fill(cmd)
        Assert.Equal(1, t.Rows.Count)
        Assert.Equal(2, t.Rows(0)("id"))
    End Sub

    <Fact>
    Public Sub StoredProcedure_ReturnsOutputAndReturnValue()
        Dim proc = "sp" & tbl & "_Save"
        ' INOUT iid takes @iId, and OUT return_value is set to the new id times 10.
        Exec($"CREATE FUNCTION {proc}(INOUT iid integer, name citext, active boolean, OUT return_value integer) LANGUAGE plpgsql AS $$
               BEGIN INSERT INTO {tbl} (Name, Active) VALUES (name, active) RETURNING id INTO iid; return_value := iid * 10; END $$")
        Using c As New SqlConnection(ConnStr), cmd As New SqlCommand(proc, c) With {.CommandType = CommandType.StoredProcedure}
            cmd.Parameters.Add("@iId", SqlDbType.Int).Direction = ParameterDirection.InputOutput
            cmd.Parameters("@iId").Value = 0
            cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = "delta"
            cmd.Parameters.Add("@Active", SqlDbType.Bit).Value = True
            cmd.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
            c.Open() : cmd.ExecuteNonQuery()
            ' The insert gets id 4 after the three seeded rows, so the return value is 40.
            Assert.Equal(4, cmd.Parameters("@iId").Value)
            Assert.Equal(40, cmd.Parameters("return_value").Value)
        End Using
        ' Active rows are now alpha, gamma and the new delta, for 3.
        Assert.Equal(3, Fill(New SqlCommand($"SELECT id FROM {tbl} WHERE (Active = 1)")).Rows.Count)
    End Sub

    <Fact>
    Public Sub Error_SurfacesAsSqlException()
        ' The missing table's error must reach the caller as a SqlException.
        Dim ex = Assert.Throws(Of SqlException)(Sub() Fill(New SqlCommand($"SELECT id FROM {tbl}_missing")))
        Assert.Contains("does not exist", ex.Message)
    End Sub
End Class
