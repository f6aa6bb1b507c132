' Stands in for Microsoft SQL Server: runs the T-SQL and stored procedure calls the project sends on PostgreSQL
' (rewriting what PostgreSQL does not take; compat.sql supplies the rest). Written from the project's callers.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

Partial Class Session
    Dim pg As NpgsqlConnection
    Shared ReadOnly Prepared As New HashSet(Of String)

    Class Result
        Public Names As List(Of String), Types As List(Of Type), Rows As New List(Of Object()), Count As Long
    End Class

    ' The login's database is the PostgreSQL database of the same (lower-cased) name; compat.sql once per database, then the types it adds (citext) are loaded anew.
    Sub OpenDb(db As String)
        pg = New NpgsqlConnection(PgBase & ";Database=" & db)
        pg.Open()
        SyncLock Prepared
            If Not Prepared.Contains(db) Then
                Using c As New NpgsqlCommand(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "compat.sql")), pg)
                    c.ExecuteNonQuery()
                End Using
                pg.ReloadTypes()
                Prepared.Add(db)
            End If
        End SyncLock
    End Sub

    ' Values go to PostgreSQL as untyped text, so it infers their types from the statement (citext, integer, ...).
    Function Query(sql As String, vals As IEnumerable(Of Object)) As List(Of Result)
        Dim res As New List(Of Result)
        Using c As New NpgsqlCommand(sql, pg)
            For Each v In vals
                c.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Unknown, .Value = If(v Is Nothing, DBNull.Value, CObj(AsText(v)))})
            Next
            Using rd = c.ExecuteReader()
                Do
                    If rd.FieldCount > 0 Then
                        Dim r As New Result With {.Names = New List(Of String), .Types = New List(Of Type)}
                        For i = 0 To rd.FieldCount - 1 : r.Names.Add(rd.GetName(i)) : r.Types.Add(rd.GetFieldType(i)) : Next
                        While rd.Read()
                            Dim a(rd.FieldCount - 1) As Object
                            rd.GetValues(a) : r.Rows.Add(a)
                        End While
                        r.Count = r.Rows.Count : res.Add(r)
                    End If
                Loop While rd.NextResult()
                If res.Count = 0 Then res.Add(New Result With {.Count = Math.Max(0, rd.RecordsAffected)})
            End Using
        End Using
        Return res
    End Function

    Shared Function AsText(v As Object) As String
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture)
        If TypeOf v Is Boolean Then Return If(CBool(v), "true", "false")
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    ' Writes each result set with its DONE (doneToken); returns the last row count.
    Function RunSql(sql As String, vals As List(Of Object), doneToken As Byte) As Long
        Dim res = Query(sql, vals)
        For i = 0 To res.Count - 1
            If res(i).Names IsNot Nothing Then ResultSet(res(i).Names, res(i).Types, res(i).Rows)
            Done(doneToken, &H10 Or If(i < res.Count - 1 OrElse doneToken = &HFF, 1, 0), res(i).Count)
        Next
        Return res.Last().Count
    End Function

    Function FindProc(name As String) As Object()
        Return Query("SELECT p.proname::text, p.proretset, p.prorettype = 'void'::regtype, coalesce(array_to_string(p.proargmodes, ''), '') " &
                     "FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace " &
                     "WHERE lower(p.proname) = lower($1) AND n.nspname NOT IN ('pg_catalog', 'information_schema') LIMIT 1", {name})(0).Rows.FirstOrDefault()
    End Function

    ' A stored procedure is the PostgreSQL function of the same name: rows (RETURNS TABLE/SETOF) become a result set,
    ' OUT/INOUT columns the output parameters (return_value the return status), a scalar result the return status.
    Sub CallProc(name As String, ps As List(Of Param), argSql As String)
        Dim f = FindProc(name)
        If f Is Nothing Then Throw New Exception($"Could not find stored procedure '{name}'.")
        Dim retset = CBool(f(1)), isVoid = CBool(f(2)), hasOut = CStr(f(3)).IndexOfAny({"o"c, "b"c}) >= 0
        If argSql Is Nothing Then argSql = String.Join(", ", ps.Select(Function(p, i) $"{p.Name.TrimStart("@"c).ToLowerInvariant()} => ${i + 1}"))
        Dim fn = """" & CStr(f(0)) & """"
        Dim res = Query(If(retset OrElse hasOut, $"SELECT * FROM {fn}({argSql})", $"SELECT {fn}({argSql})"), ps.Select(Function(p) p.Value))(0)
        Dim status = 0, outs As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), v As Object = Nothing
        If retset Then
            ResultSet(res.Names, res.Types, res.Rows) : Done(&HFF, &H11, res.Rows.Count)
        ElseIf res.Rows.Count > 0 AndAlso hasOut Then
            For i = 0 To res.Names.Count - 1 : outs(res.Names(i)) = res.Rows(0)(i) : Next
        ElseIf res.Rows.Count > 0 AndAlso Not isVoid AndAlso res.Rows(0)(0) IsNot DBNull.Value Then
            status = CInt(res.Rows(0)(0))
        End If
        If outs.TryGetValue("return_value", v) AndAlso v IsNot DBNull.Value Then status = CInt(v)
        w.Write(CByte(&H79)) : w.Write(status)
        For i = 0 To ps.Count - 1
            If ps(i).Output Then ReturnValue(i, ps(i), If(outs.TryGetValue(ps(i).Name.TrimStart("@"c), v), v, ps(i).Value))
        Next
        Done(&HFE, 0, 0)
    End Sub

    Shared Function IsKeyword(word As String) As Boolean
        Return {"select", "insert", "update", "delete", "with", "create", "drop", "alter", "set", "begin", "commit", "rollback",
                "declare", "truncate", "grant", "revoke", "values", "table", "do", "copy", "lock", "show", "explain"}.Contains(word.ToLowerInvariant())
    End Function

    ' T-SQL that PostgreSQL does not take: N'..', [names], DATEADD(part, ..), @names of sp_executesql, SELECT TOP (n).
    Shared Function Rewrite(sql As String, names As List(Of String)) As String
        Dim parts = Regex.Split(sql, "('(?:[^']|'')*')")
        For i = 0 To parts.Length - 1 Step 2
            Dim s = parts(i)
            If i + 1 < parts.Length Then s = Regex.Replace(s, "(?<![\w@$])N$", "", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\[([A-Za-z_][^\]]*)\]", "$1")
            s = Regex.Replace(s, "\bDATEADD\s*\(\s*(\w+)\s*,", "dateadd('$1',", RegexOptions.IgnoreCase)
            If names IsNot Nothing Then s = Regex.Replace(s, "@(\w+)", Function(m) "$" & (names.FindIndex(Function(n) String.Equals(n.TrimStart("@"c), m.Groups(1).Value, StringComparison.OrdinalIgnoreCase)) + 1))
            parts(i) = s
        Next
        sql = String.Concat(parts)
        Dim top = Regex.Match(sql, "^\s*SELECT\s+TOP\s*(?:\(\s*(\d+)\s*\)|(\d+))", RegexOptions.IgnoreCase)
        If top.Success Then sql = "SELECT" & sql.Substring(top.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & top.Groups(1).Value & top.Groups(2).Value
        Return sql
    End Function
End Class
