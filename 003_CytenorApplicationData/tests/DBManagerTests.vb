Imports Cytenor.Data

''' <summary>
''' Part 002's DBManager and part 003's calls, through the eSFA DBManager the program creates,
''' against the SQL Server stand-in. Each test works on its own company id.
''' </summary>
Public Class DBManagerTests

    Private ReadOnly db As New Cytenor.Application.eSFA.Data.DBManager
    ''' <summary>
    ''' Each test gets its own instance, so each gets an id of 11 characters: "T" plus the first 10
    ''' hex digits of a new GUID. Rows written under it stay out of other tests' queries.
    ''' </summary>
    Private ReadOnly company As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 10)

    Private Sub AddSerie(ByVal serieId As String, ByVal nextNumber As Integer, ByVal lastNumber As Integer)
        ' The values are spliced into the text unquoted except for the ids, which is why callers
        ' pass plain letters and numbers.
        db.ExecuteNonQuery("INSERT INTO t_serie (serie_id, serie_type, system_company_id, name, initial_number, next_number, last_number) VALUES ('" &
                           serieId & "', 'IN', '" & company & "', 'Serie " & serieId & "', 1, " & nextNumber & ", " & lastNumber & ")")
    End Sub

    <Fact>
    Public Sub QueryBuilder_select_reads_the_rows_in_order()
        AddSerie("B", 5, 9)
        AddSerie("A", 3, 8)
        ' The chain only builds Query. The cast on the next line calls the base GetDatatable with
        ' no arguments, and that call runs it.
        db.Query.Select("serie_id").Select("next_number").From("t_serie").Where("system_company_id", QueryBuilder.RelOps.Equals, company).OrderBy("serie_id")
        Dim dt As DataTable = CType(db, Cytenor.Data.DBManager).GetDatatable()
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("A", dt.Rows(0)("serie_id"))
        ' The rows come back ordered by serie_id: A(3,8) comes first, so row 1 is B, whose
        ' next_number is 5.
        Assert.Equal(5, Convert.ToInt32(dt.Rows(1)("next_number")))
        Assert.Equal("8", db.GetString("SELECT last_number FROM t_serie WHERE system_company_id = '" & company & "' AND serie_id = 'A'"))
    End Sub

    <Fact>
    Public Sub Transaction_commit_keeps_and_rollback_drops_the_changes()
        AddSerie("A", 1, 10)
        ' Begin returns an integer id that each call then takes as its last argument.
        Dim tx As Integer = db.Transaction.Begin()
        db.ExecuteUpdate("UPDATE t_serie SET next_number = 4 WHERE system_company_id = '" & company & "'", tx)
        ' Inside the transaction its own uncommitted 4 is visible. After Rollback, a read without
        ' the id finds 1 again.
        Assert.Equal("4", db.GetString("SELECT next_number FROM t_serie WHERE system_company_id = '" & company & "'", tx))
        db.Transaction.Rollback(tx)
        Assert.Equal("1", db.GetString("SELECT next_number FROM t_serie WHERE system_company_id = '" & company & "'"))

        tx = db.Transaction.Begin()
        db.ExecuteUpdate("UPDATE t_serie SET next_number = 6 WHERE system_company_id = '" & company & "'", tx)
        db.Transaction.Commit(tx)
        Assert.Equal("6", db.GetString("SELECT next_number FROM t_serie WHERE system_company_id = '" & company & "'"))
    End Sub

    ' The eSFA database at a port where no server listens.
    Private Class UnreachableDBManager
        Inherits Cytenor.Application.eSFA.Data.DBManager
        Protected Overrides ReadOnly Property ConnectionString() As String
            Get
                ' Port 1 and Connect Timeout 2 make the connection attempt fail within seconds.
                Return "Data Source=127.0.0.1,1;Initial Catalog=esfa;User ID=esfa;Password=esfa;Pooling=false;Connect Timeout=2"
            End Get
        End Property
    End Class

    <Fact>
    Public Sub Transaction_begin_raises_when_the_database_cannot_be_reached()
        Dim unreachable As New UnreachableDBManager
        Assert.ThrowsAny(Of Exception)(Function() unreachable.Transaction.Begin())
    End Sub

    <Fact>
    Public Sub GetSequenceValue_hands_out_the_next_value_and_stores_it()
        db.ExecuteNonQuery("INSERT INTO T_SEQUENCE (name, value) VALUES ('" & company & "', 41)")
        ' The stored 41 is handed out as 42 and stored, then 43, and the row is left holding 43.
        Assert.Equal("42", db.GetSequenceValue(company))
        Assert.Equal("43", db.GetSequenceValue(company))
        Assert.Equal("43", db.GetString("SELECT value FROM T_SEQUENCE WHERE name = '" & company & "'"))
    End Sub

    <Fact>
    Public Sub Update_writes_changed_added_and_deleted_rows()
        AddSerie("A", 1, 10)
        AddSerie("B", 1, 10)
        Dim sql As String = "SELECT * FROM t_serie WHERE system_company_id = '" & company & "'"
        ' True builds the update commands that db.Update needs to write the table back.
        Dim dt As DataTable = db.GetDatatable(sql, True, "t_serie")
        dt.Select("serie_id = 'A'")(0)("next_number") = 7
        dt.Select("serie_id = 'B'")(0).Delete()
        Dim added As DataRow = dt.NewRow()
        added("serie_id") = "C" : added("serie_type") = "IN" : added("system_company_id") = company
        added("next_number") = 2 : added("last_number") = 20
        dt.Rows.Add(added)
        ' One change, one delete and one add give 3 rows written, leaving A:7 and C:2.
        Assert.Equal(3, db.Update(sql, dt))
        Assert.Equal("A:7,C:2", db.GetResultsJoined("SELECT serie_id + ':' + CONVERT(varchar, next_number) FROM t_serie WHERE system_company_id = '" & company & "' ORDER BY serie_id", ","))
    End Sub

    <Fact>
    Public Sub GetResultsJoined_puts_the_separator_between_values_only()
        AddSerie("A", 1, 10)
        AddSerie("B", 1, 10)
        Assert.Equal("A|B", db.GetResultsJoined("SELECT serie_id FROM t_serie WHERE system_company_id = '" & company & "' ORDER BY serie_id", "|"))
        ' No rows gives an empty string, not a lone separator.
        Assert.Equal("", db.GetResultsJoined("SELECT serie_id FROM t_serie WHERE system_company_id = 'none'", "|"))
    End Sub

    <Fact>
    Public Sub obtieneValorSerie_returns_the_next_number_and_advances_it_until_exhausted()
        AddSerie("A", 7, 8)
        ' With next 7 and last 8: the call returns 7 and stores 8, then returns 8, and the third
        ' call throws because the serie is used up.
        Assert.Equal("7", db.obtieneValorSerie("A", "IN", company))
        Assert.Equal("8", db.GetString("SELECT next_number FROM t_serie WHERE system_company_id = '" & company & "'"))
        Assert.Equal("8", db.obtieneValorSerie("A", "IN", company))
        Assert.Equal("No existe la serie para este deposito", Assert.ThrowsAny(Of Exception)(Function() db.obtieneValorSerie("A", "IN", company)).Message)

        ' Another user takes 10 and holds the row until it commits: the number read meanwhile is not handed out again.
        AddSerie("B", 10, 20)
        Dim other As Integer = db.Transaction.Begin()
        ' other changes B to 11 without committing, holding the row so that mine's call on its own
        ' manager must wait for it.
        db.ExecuteUpdate("UPDATE t_serie SET next_number = 11 WHERE system_company_id = '" & company & "' AND serie_id = 'B'", other)
        Dim mine = System.Threading.Tasks.Task.Run(Function() New Cytenor.Application.eSFA.Data.DBManager().obtieneValorSerie("B", "IN", company))
        Dim waited As Integer = 0
        ' Polls every 100 ms, up to 100 times (about 10 seconds), until pg_stat_activity shows a
        ' lock-waiting query with the company id, so the commit comes while mine is blocked.
        While db.GetString("SELECT count(*) FROM pg_stat_activity WHERE wait_event_type = 'Lock' AND query LIKE '%" & company & "%'") = "0" AndAlso waited < 100
            System.Threading.Thread.Sleep(100) : waited += 1
        End While
        db.Transaction.Commit(other)
        ' mine fails instead of handing out the 10 it may have read, and next_number stays at the
        ' committed 11.
        Assert.ThrowsAny(Of Exception)(Function() mine.Result)
        Assert.Equal("11", db.GetString("SELECT next_number FROM t_serie WHERE system_company_id = '" & company & "' AND serie_id = 'B'"))
    End Sub

    <Fact>
    Public Sub A_bad_statement_raises_and_the_manager_goes_on()
        Assert.ThrowsAny(Of Exception)(Function() db.GetString("SELECT no_such_column FROM t_serie"))
        ' After a failed statement, the same manager still answers the next query.
        Assert.Equal("1", db.GetString("SELECT 1"))
    End Sub

End Class
