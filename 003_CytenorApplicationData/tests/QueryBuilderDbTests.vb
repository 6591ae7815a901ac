''' <summary>
''' Statements QueryBuilder builds in the SQL Server dialect, run through the eSFA DBManager against
''' the SQL Server stand-in. Each test works on its own company id.
''' </summary>
Public Class QueryBuilderDbTests

    Private ReadOnly db As New Cytenor.Application.eSFA.Data.DBManager
    Private ReadOnly company As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 10)

    Private Function Read(ByVal sql As String) As String
        ' @co becomes the quoted company id, and the rows are joined with commas.
        Return db.GetResultsJoined(sql.Replace("@co", "'" & company & "'"), ",")
    End Function

    <Fact>
    Public Sub Select_with_a_join_null_default_literal_in_and_date_between_reads_the_matching_rows()
        ' A has a NULL name, and D's type XX falls outside the IN list. Every row was created on
        ' 2026-03-01, and B's due date, 10 March, ends before the 15 March in the query.
        For Each row As String In {"A|NULL|IN|2026-03-31", "B|'Beta'|IN|2026-03-10", "C|'Gama'|NC|2026-03-31", "D|'Delta'|XX|2026-03-31"}
            Dim v() As String = row.Split("|"c)
            db.ExecuteNonQuery("INSERT INTO t_serie (serie_id, serie_type, system_company_id, name, create_date, due_date) VALUES ('" & v(0) & "', '" & v(2) & "', '" & company & "', " & v(1) & ", '2026-03-01', '" & v(3) & "')")
        Next
        ' Linking each serie to both R1 and R2 doubles every joined row, and DISTINCT has to fold
        ' the pairs back into one.
        For Each route As String In {"R1", "R2"}
            For Each serie As String In {"A|IN", "B|IN", "C|NC", "D|XX"}
                db.ExecuteNonQuery("INSERT INTO t_serie_x_t_route (system_company_id, route_id, serie_id, serie_type) VALUES ('" & company & "', '" & route & "', '" & serie.Replace("|", "', '") & "')")
            Next
        Next
        Dim q As Cytenor.Data.QueryBuilder = db.Query
        q.Distinct().Select("s.serie_id").Select(q.AddExp("s.name").IsNull("s/n"), "nombre").SelectLiteral("IN", "tipo") _
            .From("t_serie", "s").From("t_serie_x_t_route", "x").WhereFieldsEqual("s.serie_id", "x.serie_id").WhereFieldsEqual("s.system_company_id", "x.system_company_id") _
            .Where("x.system_company_id", Cytenor.Data.QueryBuilder.RelOps.Equals, company).WhereIn("s.serie_type", "IN", "NC") _
            .WhereBetween(New Date(2026, 3, 15), "s.create_date", "s.due_date").OrderBy("s.serie_id", Cytenor.Data.QueryBuilder.SortDirection.Descendig)
        Dim dt As DataTable = CType(db, Cytenor.Data.DBManager).GetDatatable()
        ' After the filters, C and A remain and come in descending order. A's NULL name reads s/n,
        ' and tipo is the literal IN for both, even for C of type NC.
        Assert.Equal("C:Gama:IN,A:s/n:IN", String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) r("serie_id").ToString() & ":" & r("nombre").ToString() & ":" & r("tipo").ToString())))
    End Sub

    <Fact>
    Public Sub Insert_update_and_delete_statements_write_the_rows()
        For Each serie As String In {"A", "B", "C"}
            db.Query.Insert("serie_id", serie).Insert("serie_type", "IN").Insert("system_company_id", company).Insert("next_number", CObj(5)).Insert("create_date", New Date(2026, 3, 15, 8, 30, 0)).From("t_serie")
            ' ExecuteNonQuery with no arguments runs the statement built on Query and returns the
            ' rows affected, here 1.
            Assert.Equal(1L, db.ExecuteNonQuery())
        Next
        db.Query.Update("name", "Nueva").Update("next_number", CObj(6)).From("t_serie").Where("system_company_id", Cytenor.Data.QueryBuilder.RelOps.Equals, company).Where("serie_id", Cytenor.Data.QueryBuilder.RelOps.NotEquals, "A")
        ' The NotEquals condition leaves out A, so the update touches B and C.
        Assert.Equal(2L, db.ExecuteNonQuery())
        db.Query.Delete().From("t_serie").Where("system_company_id", Cytenor.Data.QueryBuilder.RelOps.Equals, company).Where("serie_id", Cytenor.Data.QueryBuilder.RelOps.StartsWith, "C")
        ' Only C starts with C, so 1 row is deleted. That leaves A with its NULL name (shown as
        ' "-") and B renamed with next_number 6.
        Assert.Equal(1L, db.ExecuteNonQuery())
        Assert.Equal("A:-:5:2026-03-15 08:30,B:Nueva:6:2026-03-15 08:30", Read("SELECT serie_id + ':' + ISNULL(name, '-') + ':' + dbo.to_char(next_number) + ':' + CONVERT(varchar(16), create_date, 120) FROM t_serie WHERE system_company_id = @co ORDER BY serie_id"))
    End Sub

End Class
