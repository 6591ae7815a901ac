''' <summary>
''' Part 004's invoice-series maintenance against the SQL Server stand-in. Each test works on its
''' own company id.
''' </summary>
Public Class ClsInvoicingTests

    Private ReadOnly db As New Cytenor.Application.eSFA.Data.DBManager
    Private ReadOnly company As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 10)

    <Fact>
    Public Sub validate_curr_hh_accepts_only_the_routes_own_device()
        db.ExecuteNonQuery("INSERT INTO t_route (route_id, system_company_id, hh_id) VALUES ('R1', '" & company & "', 'HH-1')")
        db.ExecuteNonQuery("INSERT INTO t_route (route_id, system_company_id, hh_id) VALUES ('R2', '" & company & "', 'HH-2')")
        Dim inv As New mdl_invoicing_bo.cls_invoicing("")
        Assert.True(inv.validate_curr_hh("HH-1", company, "R1"))
        Assert.False(inv.validate_curr_hh("HH-1", company, "R2"))
    End Sub

End Class
