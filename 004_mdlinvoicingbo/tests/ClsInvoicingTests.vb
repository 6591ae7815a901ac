''' <summary>
''' Part 004's invoice-series maintenance against the SQL Server stand-in. Each test works on its
''' own company id.
''' </summary>
Public Class ClsInvoicingTests

    Private ReadOnly db As New Cytenor.Application.eSFA.Data.DBManager
    ''' <summary>
    ''' Each test instance takes its own id, "T" plus 10 GUID hex digits, which keeps the rows of
    ''' one test apart from another's.
    ''' </summary>
    Private ReadOnly company As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 10)

    <Fact>
    Public Sub validate_curr_hh_accepts_only_the_routes_own_device()
        db.ExecuteNonQuery("INSERT INTO t_route (route_id, system_company_id, hh_id) VALUES ('R1', '" & company & "', 'HH-1')")
        db.ExecuteNonQuery("INSERT INTO t_route (route_id, system_company_id, hh_id) VALUES ('R2', '" & company & "', 'HH-2')")
        Dim inv As New mdl_invoicing_bo.cls_invoicing("")
        Assert.True(inv.validate_curr_hh("HH-1", company, "R1"))
        ' HH-1 is accepted only for R1. R2's device is HH-2.
        Assert.False(inv.validate_curr_hh("HH-1", company, "R2"))
    End Sub

    ''' <summary>
    ''' This goes five folders up from the test binaries to the web services project's eschema.xml,
    ''' which the cls_invoicing instances below are given.
    ''' </summary>
    Private ReadOnly schemaPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../001_EsfaServicioWebServices/src/Include/Schema/eschema.xml"))

    Private Sub AddSerie(ByVal serieId As String, ByVal serie As String, ByVal lastNumber As Integer, Optional ByVal resolution As Integer = 0)
        ' Each serie starts at initial and next number 1 and ends at lastNumber, with its create
        ' date set to now.
        db.ExecuteNonQuery("INSERT INTO t_serie (serie_id, serie_type, system_company_id, name, initial_number, next_number, last_number, serie, resolution_number, create_date) VALUES ('" &
                           serieId & "', 'IN', '" & company & "', 'Serie " & serieId & "', 1, 1, " & lastNumber & ", '" & serie & "', " & resolution & ", getdate())")
    End Sub

    Private Function Read(ByVal sql As String) As String
        Return db.GetResultsJoined(sql.Replace("@co", "'" & company & "'"), ",")
    End Function

    ' add_new with the numbers and resolution given; the other columns plain.
    Private Function AddNew(ByVal inv As mdl_invoicing_bo.cls_invoicing, ByVal serieId As String, ByVal ini As String, ByVal last As String, ByVal resolution As String, ByVal resolutionDate As Date, ByVal serie As String) As String
        ' ini is passed as both the initial and the next number, and the resolution date is
        ' written as dd/MM/yyyy HH:mm.
        Return inv.add_new(serieId, "IN", company, "Serie " & serieId, ini, ini, last, "", "", "", "N", "N", "Empresa", "", "Zona 1", "", "123-4", resolution,
                           resolutionDate.ToString("dd/MM/yyyy HH:mm"), "", serie, "", "", "", "", "")
    End Function

    <Fact>
    Public Sub add_new_stores_a_range_that_follows_the_series_ranges()
        AddSerie("A", "FAC", 100, 1)
        AddSerie("B", "FAC", 200, 2)
        Dim inv As New mdl_invoicing_bo.cls_invoicing(schemaPath)
        ' A ends at 100 and B at 200, so C starting at 201 is accepted. Its resolution date, a
        ' minute past midnight today, is stored as today at 00:00:00.
        Assert.Equal("MSG|Proceso Exitoso", AddNew(inv, "C", "201", "300", "3", Today.AddMinutes(1), "FAC"))
        Assert.Equal("C:201:201:300:3:FAC:" & Today.ToString("yyyy-MM-dd") & " 00:00:00", Read("SELECT serie_id + ':' + dbo.to_char(initial_number) + ':' + dbo.to_char(next_number) + ':' + dbo.to_char(last_number) + ':' + dbo.to_char(resolution_number) + ':' + serie + ':' + CONVERT(varchar(19), resolution_date, 120) FROM t_serie WHERE system_company_id = @co AND serie_id = 'C'"))
    End Sub

    <Fact>
    Public Sub add_new_refuses_each_rule_it_checks()
        AddSerie("A", "FAC", 100, 7)
        AddSerie("B", "FAC", 200, 8)
        Dim inv As New mdl_invoicing_bo.cls_invoicing(schemaPath)
        ' 301 above 300 is not a range. " 8" with a leading space still matches B's resolution 8.
        ' 101 falls inside the 1–200 already held, the date of eleven days ago is more than ten
        ' days old, and the empty serie is refused.
        Assert.Equal("ERR|Los valores deben ser positivos y Definir un Rango", AddNew(inv, "C", "301", "300", "9", Today, "FAC"))
        Assert.Equal("ERR|Este Numero de resolucion ya fue utilizado!", AddNew(inv, "C", "201", "300", " 8", Today, "FAC"))
        Assert.Equal("ERR|El Valor inicial y/o siguiente de esta serie ya no es válido", AddNew(inv, "C", "101", "300", "9", Today, "FAC"))
        Assert.Equal("ERR|Fecha de resolucion mayor a 10 días", AddNew(inv, "C", "201", "300", "9", Today.AddDays(-11), "FAC"))
        ' Initial 1 would also clash with A's range, yet the message is about the serie, so the
        ' empty-serie check comes before the range check.
        Assert.Equal("ERR|Ingrese la serie de la resolución", AddNew(inv, "C", "1", "300", "9", Today, ""))
        ' None of the refused calls stored a row.
        Assert.Equal("", Read("SELECT serie_id FROM t_serie WHERE system_company_id = @co AND serie_id = 'C'"))
    End Sub

    Private Function SerieIds(ByVal inv As mdl_invoicing_bo.cls_invoicing, ByVal serieId As String, Optional ByVal dueDate As String = "") As String
        ' The serie id is the first filter, the company the third and the due date the last. Empty
        ' filters restrict nothing.
        Dim ds As DataSet = inv.select_data(serieId, "", company, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", dueDate)
        ' The description comes from the t_system_company row the test inserts, and the rows are
        ' sorted by SERIE_ID.
        Return ds.DataSetName & ":" & String.Join(",", ds.Tables("t_serie").Select("", "SERIE_ID").Select(Function(r) CStr(r("SERIE_ID")) & "/" & CStr(r("SYSTEM_COMPANY_DESCRIPTION"))))
    End Function

    <Fact>
    Public Sub select_data_lists_the_companys_series_stored_by_add_new_matching_the_filters()
        db.ExecuteNonQuery("INSERT INTO t_system_company (system_company_id, description) VALUES ('" & company & "', 'Empresa " & company & "')")
        Dim inv As New mdl_invoicing_bo.cls_invoicing(schemaPath)
        Assert.Equal("MSG|Proceso Exitoso", AddNew(inv, "F01", "1", "100", "31", Today, "FAC"))
        Assert.Equal("MSG|Proceso Exitoso", AddNew(inv, "F02", "101", "200", "32", Today, "FAC"))
        Assert.Equal("ds_serie:F01/Empresa " & company & ",F02/Empresa " & company, SerieIds(inv, ""))
        Assert.Equal("ds_serie:F02/Empresa " & company, SerieIds(inv, "F02"))
        db.ExecuteNonQuery("UPDATE t_serie SET due_date = '2026-06-30' WHERE system_company_id = '" & company & "' AND serie_id = 'F01'")
        ' Only F01 is given the due date 30/06/2026, so it alone matches that filter.
        Assert.Equal("ds_serie:F01/Empresa " & company, SerieIds(inv, "", "30/06/2026"))
    End Sub

    <Fact>
    Public Sub get_range_starts_after_the_last_number_of_the_serie()
        AddSerie("A", "FAC", 100)
        AddSerie("B", "FAC", 250)
        AddSerie("C", "NC", 900)
        Dim inv As New mdl_invoicing_bo.cls_invoicing(schemaPath)
        ' Among the FAC series the highest last number is 250, so the range starts at 251. The NC
        ' serie's 900 is not counted.
        Assert.Equal("MSG|251|251", inv.get_range("FAC", company))
        ' A serie type with no series starts at 1.
        Assert.Equal("MSG|1|1", inv.get_range("OTRA", company))
    End Sub

    <Fact>
    Public Sub update_data_of_a_serie_in_use_changes_only_its_sap_links()
        AddSerie("A", "FAC", 100)
        AddSerie("B", "FAC", 200)
        db.ExecuteNonQuery("INSERT INTO t_invoice (system_company_id, doc_entry, series, doc_num) VALUES ('" & company & "', 1, 'A', 1)")
        db.ExecuteNonQuery("INSERT INTO t_serie_x_t_route (system_company_id, route_id, serie_id, serie_type) VALUES ('" & company & "', 'R1', 'B', 'IN')")
        Dim inv As New mdl_invoicing_bo.cls_invoicing(schemaPath)
        For Each serieId As String In {"A", "B"}
            Assert.Equal("MSG|Proceso Exitoso!", inv.update_data(serieId, "IN", company, "Otro", "1", "1", "50", "", "", "", "N", "N", "", "", "", "", "", "", "", "", "SAP-" & serieId, "W1", "GL1", "CC1", ""))
        Next
        Assert.Equal("A:Serie A:100:SAP-A:W1:GL1:CC1,B:Serie B:200:SAP-B:W1:GL1:CC1", Read("SELECT serie_id + ':' + name + ':' + dbo.to_char(last_number) + ':' + serie_sap_id + ':' + warehouse_sap_id + ':' + glaccount_payment + ':' + cost_center FROM t_serie WHERE system_company_id = @co ORDER BY serie_id"))
    End Sub

    <Fact>
    Public Sub update_data_of_a_serie_not_in_use_rewrites_its_row()
        AddSerie("A", "FAC", 100)
        AddSerie("B", "FAC", 200)
        Dim inv As New mdl_invoicing_bo.cls_invoicing(schemaPath)
        Assert.Equal("MSG|Proceso Exitoso", inv.update_data("A", "IN", company, "Nueva", "1", "10", "80", "P-", "", "", "N", "N", "Empresa", "", "", "", "", "77", "03/02/2026", "", "SAP-A", "W1", "GL1", "CC1", "30/06/2026"))
        ' A serie in use by nothing is rewritten: the name, numbers 10 and 80, prefix, resolution
        ' 77, and the dates read day first, so 03/02/2026 is stored as 2026-02-03. B is untouched.
        Assert.Equal("A:Nueva:10:80:P-:77:2026-02-03:FAC:SAP-A:CC1:2026-06-30,B:Serie B:1:200:-:0:-:FAC:-:-:-", Read("SELECT serie_id + ':' + name + ':' + dbo.to_char(next_number) + ':' + dbo.to_char(last_number) + ':' + ISNULL(prefix_string, '-') + ':' + dbo.to_char(resolution_number) + ':' + ISNULL(CONVERT(varchar(10), resolution_date, 120), '-') + ':' + serie + ':' + ISNULL(serie_sap_id, '-') + ':' + ISNULL(cost_center, '-') + ':' + ISNULL(CONVERT(varchar(10), due_date, 120), '-') FROM t_serie WHERE system_company_id = @co ORDER BY serie_id"))
    End Sub

    <Fact>
    Public Sub delete_rows_deletes_the_keyed_series()
        AddSerie("A", "FAC", 100)
        AddSerie("B", "FAC", 200)
        AddSerie("C", "FAC", 300)
        Dim inv As New mdl_invoicing_bo.cls_invoicing(schemaPath)
        ' Each key is quoted as serie$type$company, and the list ends in a comma. A and C are
        ' deleted.
        Assert.Equal("MSG|Proceso Exitoso!", inv.delete_rows("'A$IN$" & company & "','C$IN$" & company & "',"))
        Assert.Equal("B", Read("SELECT serie_id FROM t_serie WHERE system_company_id = @co"))
    End Sub

    ' Documents of a serie named as the company (credit notes are keyed by serie and number): route
    ' R1 in and out of the dates, route R2, and another company's.
    Private Sub AddDocs(ByVal table As String)
        AddSerie(company, "FAC", 100)
        Dim other As String = "U" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' The fields are company, number, route, date and canceled flag. Only documents 1 and 2
        ' are on R1 within 1–10 March. 3 falls outside the dates, 4 is on R2, and 5 belongs to
        ' another company.
        For Each row As String In {company & "|1|R1|2026-03-02|N", company & "|2|R1|2026-03-04|Y", company & "|3|R1|2026-03-20|N", company & "|4|R2|2026-03-03|N", other & "|5|R1|2026-03-03|N"}
            Dim v() As String = row.Split("|"c)
            ' Only t_invoice takes a doc_entry, here equal to the number. doc_total is the number
            ' followed by 0.5, so 1 gives 10.5.
            Dim key As String = If(table = "t_invoice", v(1) & ", ", "")
            db.ExecuteNonQuery("INSERT INTO " & table & " (system_company_id, " & If(key = "", "", "doc_entry, ") & "series, doc_num, card_name, doc_date, doc_total, canceled, route_id) VALUES ('" &
                               v(0) & "', " & key & "'" & company & "', " & v(1) & ", 'Cliente " & v(1) & "', '" & v(3) & "', " & v(1) & "0.5, '" & v(4) & "', '" & v(2) & "')")
        Next
    End Sub

    Private Function Log(ByVal ds As DataSet) As String
        Return String.Join(",", ds.Tables(0).Select("", "NUMERO").Select(Function(r) r("NUMERO").ToString() & ":" & CStr(r("NOMBRE")) & ":" & CStr(r("ESTADO"))))
    End Function

    <Fact>
    Public Sub get_inv_log_lists_the_routes_invoices_of_the_company_in_the_dates()
        AddDocs("t_invoice")
        Dim inv As New mdl_invoicing_bo.cls_invoicing(schemaPath)
        ' Canceled N shows as EMITIDO and Y as ANULADO.
        Assert.Equal("1:Cliente 1:EMITIDO,2:Cliente 2:ANULADO", Log(inv.get_inv_log(company, company, "R1", "01/03/2026", "10/03/2026")))
    End Sub

    <Fact>
    Public Sub get_nc_log_lists_the_routes_credit_notes_of_the_company_in_the_dates()
        AddDocs("t_credit_note")
        Dim inv As New mdl_invoicing_bo.cls_invoicing(schemaPath)
        Assert.Equal("1:Cliente 1:EMITIDO,2:Cliente 2:ANULADO", Log(inv.get_nc_log(company, company, "R1", "01/03/2026", "10/03/2026")))
    End Sub


End Class
