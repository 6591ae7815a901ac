''' <summary>
''' The statement text QueryBuilder builds and the dialects' Transform, for SQL Server and Oracle.
''' Text only: no database is opened.
''' </summary>
Public Class QueryBuilderTests

    ' Test-only managers that give QueryBuilder its dialect.
    Private Class MssqlManager
        Inherits Cytenor.Data.DBManager
        Public Overrides ReadOnly Property SequenceTableName() As String
            Get
                Return "T_SEQUENCE"
            End Get
        End Property
        ''' <summary>
        ''' An empty connection string is enough here, because these tests only compare statement
        ''' text.
        ''' </summary>
        Protected Overrides ReadOnly Property ConnectionString() As String
            Get
                Return ""
            End Get
        End Property
        ''' <summary>
        ''' OracleManager differs from this class only in this property, so any difference between
        ''' the two expected texts comes from the engine returned here.
        ''' </summary>
        Protected Overrides ReadOnly Property DatabaseEngine() As Cytenor.Data.DatabaseEngine
            Get
                Return Cytenor.Data.DatabaseEngine.MSSQL
            End Get
        End Property
    End Class

    Private Class OracleManager
        Inherits MssqlManager
        Protected Overrides ReadOnly Property DatabaseEngine() As Cytenor.Data.DatabaseEngine
            Get
                Return Cytenor.Data.DatabaseEngine.Oracle
            End Get
        End Property
    End Class

    ' The same SELECT on a manager: fields, a null default with an alias, a literal, two tables,
    ' a left join, a field join, quoted, IN and date BETWEEN conditions, descending order.
    Private Function SelectText(ByVal m As Cytenor.Data.DBManager) As String
        ' q starts the chain and also gives AddExp, whose IsNull expression is passed to Select
        ' with the alias nombre.
        Dim q As Cytenor.Data.QueryBuilder = m.Query
        Return q.Distinct().Select("c.customer_id").Select(q.AddExp("c.name").IsNull("s/n"), "nombre").SelectLiteral("IN", "tipo") _
            .From("t_customer", "c").From("t_route", "r").JoinLeft("t_zone", "z", "z.zone_id = r.zone_id").WhereFieldsEqual("c.route_id", "r.route_id") _
            .Where("r.route_id", Cytenor.Data.QueryBuilder.RelOps.Equals, "R'1").WhereIn("c.status", "A", "B") _
            .WhereBetween(New Date(2026, 3, 15), "r.start_date", "r.end_date").OrderBy("c.name", Cytenor.Data.QueryBuilder.SortDirection.Descendig).GetQueryString()
    End Function

    <Fact>
    Public Sub Select_text_in_each_dialect()
        ' SQL Server: ISNULL, aliases in single quotes, and the date as CONVERT(datetime,
        ' 'dd/MM/yyyy HH:mm:ss',103). Each condition sits in parentheses between double spaces,
        ' and a space follows DESC. The match is exact, so spacing is part of the contract.
        Assert.Equal("SELECT DISTINCT c.customer_id, ISNULL(c.name, 's/n') AS 'nombre', 'IN' AS 'tipo' FROM t_customer c, t_route r LEFT JOIN t_zone z ON z.zone_id = r.zone_id WHERE  (c.route_id = r.route_id)  AND  (r.route_id = 'R''1')  AND  (c.status IN ('A', 'B'))  AND  CONVERT(datetime, '15/03/2026 00:00:00',103)  BETWEEN r.start_date AND r.end_date  ORDER BY c.name DESC ", SelectText(New MssqlManager))
        ' Oracle differs only in NVL, aliases in double quotes and TO_DATE with 'DD-MM-YYYY
        ' HH24:MI:SS'. The LEFT JOIN, the doubled quote in 'R''1' and the spacing are the same as
        ' for SQL Server.
        Assert.Equal("SELECT DISTINCT c.customer_id, NVL(c.name, 's/n') AS ""nombre"", 'IN' AS ""tipo"" FROM t_customer c, t_route r LEFT JOIN t_zone z ON z.zone_id = r.zone_id WHERE  (c.route_id = r.route_id)  AND  (r.route_id = 'R''1')  AND  (c.status IN ('A', 'B'))  AND  TO_DATE('15/03/2026 00:00:00','DD-MM-YYYY HH24:MI:SS')  BETWEEN r.start_date AND r.end_date  ORDER BY c.name DESC ", SelectText(New OracleManager))
    End Sub

    ' An INSERT (quoted text, a number, a date, text given as an object), an UPDATE (text, NULL, a date
    ' given as an object) and a DELETE (starts-with OR
    ' is-null), one a line.
    Private Function WriteText(ByVal m As Cytenor.Data.DBManager) As String
        ' The three statements are built one after another on the same q, and the expected text
        ' shows that none of them carries parts of the one before.
        Dim q As Cytenor.Data.QueryBuilder = m.Query
        ' A String value is quoted with its quotes doubled, CObj(5) is written bare, and a Date
        ' gets the dialect's conversion with its time. Text passed as an object is quoted as well:
        ' O'Neil becomes 'O''Neil'.
        Return q.Insert("serie_id", "F'1").Insert("next_number", CObj(5)).Insert("create_date", New Date(2026, 3, 15, 8, 30, 0)).Insert("name", CObj("O'Neil")).From("t_serie").GetQueryString() & vbLf &
            q.Update("name", "Nueva").Update("remark", CObj(DBNull.Value)).Update("due_date", CObj(New Date(2026, 3, 15))).From("t_serie").Where("serie_id", Cytenor.Data.QueryBuilder.RelOps.Equals, "F1").GetQueryString() & vbLf &
            q.Delete().From("t_serie").Where("serie_id", Cytenor.Data.QueryBuilder.RelOps.StartsWith, "F").WhereIsNull("name", Cytenor.Data.QueryBuilder.LogOps.Or).GetQueryString()
    End Function

    <Fact>
    Public Sub Insert_update_and_delete_text_in_each_dialect()
        ' {0} and {1} are each dialect's date prefix and suffix. For SQL Server they give "
        ' CONVERT(datetime, '15/03/2026 08:30:00',103) ". The DELETE has two spaces before WHERE.
        Dim text As String = "INSERT INTO t_serie(serie_id, next_number, create_date, name) VALUES ('F''1', 5, {0} 08:30:00{1}, 'O''Neil')" & vbLf &
            "UPDATE t_serie SET name = 'Nueva', remark = NULL, due_date = {0} 00:00:00{1} WHERE  (serie_id = 'F1') " & vbLf & "DELETE FROM t_serie  WHERE  (serie_id LIKE 'F%')  OR  (name IS NULL ) "
        Assert.Equal(String.Format(text, " CONVERT(datetime, '15/03/2026", "',103) "), WriteText(New MssqlManager))
        Assert.Equal(String.Format(text, " TO_DATE('15/03/2026", "','DD-MM-YYYY HH24:MI:SS') "), WriteText(New OracleManager))
    End Sub

    <Fact>
    Public Sub Transform_replaces_the_tokens_with_each_dialects_sql()
        ' Tokens sit between # marks, and #NVL# and #nvl# map alike. #I#...#D# quote an
        ' identifier, and #TTD_FORMAT# and #FROM_DUAL# add text only for Oracle.
        Dim sql As String = "SELECT #NVL#(a.x,'--') #||# #to_char#(a.n), #nvl#(a.y,0), #TRUNC_TO_DATE#(a.d), #TRUNC_TO_DATE#(a.e#TTD_FORMAT#), #STRING_TO_DATE#('01-02-2026',#STRING_TO_DATE_FORMAT#), #DATE_TO_STRING#(a.d,#DATE_TO_STRING_FORMAT#), #SYSDATE#, #min_date#, #trim#(#I#b c#D#) #FROM_DUAL#"
        ' In SQL Server #||# becomes +, the functions become dbo. calls, the format tokens become
        ' 103, #I#/#D# become brackets and #FROM_DUAL# becomes nothing, which leaves the trailing
        ' space.
        Assert.Equal("SELECT ISNULL(a.x,'--') + dbo.to_char(a.n), ISNULL(a.y,0), dbo.TRUNCATE_DATE(a.d), dbo.TRUNCATE_DATE(a.e), dbo.STRING_TO_DATE('01-02-2026',103), dbo.DATE_TO_STRING(a.d,103), getdate(), convert(datetime, 1, 103), dbo.trim([b c]) ", New Cytenor.Data.Dialects.MSSQL().Transform(sql))
        ' In Oracle the format tokens become 'DD-MM-YYYY', #TTD_FORMAT# adds ,'DD-MM-YYYY' inside
        ' TRUNC, #min_date# becomes TO_DATE('1','YYYY') and #I#/#D# become double quotes.
        Assert.Equal("SELECT NVL(a.x,'--') || TO_CHAR(a.n), NVL(a.y,0), TRUNC(a.d), TRUNC(a.e,'DD-MM-YYYY'), TO_DATE('01-02-2026','DD-MM-YYYY'), TO_CHAR(a.d,'DD-MM-YYYY'), SYSDATE, TO_DATE('1','YYYY'), TRIM(""b c"") FROM DUAL", New Cytenor.Data.Dialects.Oracle().Transform(sql))
    End Sub

End Class
