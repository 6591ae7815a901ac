/*
 * Exercises the stock-request web methods over SOAP against rows that each test seeds for itself.
 * xUnit builds a new instance for every test, so the constructor gives each test a fresh company
 * (USER_DB 'erp.dbo'), a route binding device hh to warehouse wh, and a new request number. Read
 * tests first seed an ERP request with SeedErpRequest. Upload tests build a one-table package with
 * Package and send it through SendArgs. Each method is called once with the foreign device id
 * "OTHER", expecting the route-mismatch message, and once with hh, and then the stored rows or the
 * returned DataSet are checked.
 */
using System;
using System.Data;
using System.Linq;
using System.Xml.Linq;
using Xunit;

namespace EsfaServicio.Tests
{
    /// <summary>
    /// The stock-request jobs (WsEsfaMobile38 StockRequests/GetPackage, WsEsfa3Olm, WsEsfa3Ixdenex) by SOAP against the
    /// ERP staging tables, which a company's T_SYSTEM_COMPANY.USER_DB qualifies ('erp.dbo').
    /// </summary>
    public class StockRequestTests
    {
        const string Mobile = "WsEsfaMobile38";
        /// <summary>
        /// This exact text is expected when strHhId is not the route's device. It comes either as
        /// "ERR|" plus this text in a Result or inside a fault's faultstring.
        /// </summary>
        const string Mismatch = "Este Dispositivo no coincide con esta Ruta";
        /// <summary>
        /// Shared by all instances. Next(100000000, 999999999) excludes the upper bound, so reqNo
        /// ranges from 100000000 to 999999998.
        /// </summary>
        static readonly Random Rnd = new Random();

        /// <summary>
        /// Fresh ids per instance keep one test's rows out of another test's queries; hh is the
        /// only device the route accepts.
        /// </summary>
        readonly string company = Db.NewId("C"), route = Db.NewId("R"), hh = Db.NewId("H"), wh = Db.NewId("W");
        readonly string p1 = Db.NewId("P"), p2 = Db.NewId("P");
        /// <summary>
        /// Used as no_doc in all three ERP tables and as strReqNum; reqNo + 1 serves as a number
        /// with no seeded header.
        /// </summary>
        readonly long reqNo = Rnd.Next(100000000, 999999999);

        /// <summary>
        /// The route row ties route, hh and wh together, and every mismatch check in the tests
        /// rests on it.
        /// </summary>
        public StockRequestTests()
        {
            Db.Exec("insert into T_SYSTEM_COMPANY (SYSTEM_COMPANY_ID, DESCRIPTION, USER_DB) values ('" + company + "', 'stock', 'erp.dbo')");
            Db.Exec("insert into T_ROUTE (SYSTEM_COMPANY_ID, ROUTE_ID, HH_ID, WAREHOUSE_ID) values ('" + company + "', '" + route + "', '" + hh + "', '" + wh + "')");
        }

        /// <summary>An ERP request (header, two lines of the two products, two serials) in erp.dbo.</summary>
        void SeedErpRequest(string tipoDoc, string generado, string reqStatus)
        {
            // The descriptions 'Agua 1L' and 'Jugo 1L' come back as item_desc in get_stock_req's
            // detail rows.
            Db.Exec("insert into erp.dbo.esfa_producto (producto_id, producto_dsc, familia_id, familia_dsc, sabor_id, sabor_dsc, marca_id, marca_dsc) values " +
                    "('" + p1 + "', 'Agua 1L', 'F1', 'Bebidas', 'S1', 'Natural', 'M1', 'Marca'), ('" + p2 + "', 'Jugo 1L', 'F2', 'Jugos', 'S2', 'Naranja', 'M1', 'Marca')");
            // The route goes in customer_id and the warehouse in sede. The callers pass
            // ("I","H","1") for get_stock_req, ("TRA","E","1") for get_stock_req_wh, and
            // req_status "2" for the already-used case.
            Db.Exec("insert into erp.dbo.gt_movbode (sede, tipo_doc, no_doc, fecha, status, customer_id, generado, req_date, user_id, user_name, req_status, esfa_doc_num, esfa_series) values " +
                    "('" + wh + "', '" + tipoDoc + "', " + reqNo + ", getdate(), 'P', '" + route + "', '" + generado + "', getdate(), 'U1', 'Vendedor', '" + reqStatus + "', 7, 'SA')");
            Db.Exec("insert into erp.dbo.gt_movbodd (sede, tipo_doc, no_doc, linea, generado, warehouse_d, part_id, selling_um, approved_qty) values " +
                    "('" + wh + "', '" + tipoDoc + "', " + reqNo + ", 1, '" + generado + "', '" + wh + "', '" + p1 + "', 'EA', 12), " +
                    "('" + wh + "', '" + tipoDoc + "', " + reqNo + ", 2, '" + generado + "', '" + wh + "', '" + p2 + "', 'EA', 5)");
            // Serial rows carry only the request number and product, with no warehouse or document
            // type.
            Db.Exec("insert into erp.dbo.gt_movbods (no_doc, part_id, serie) values (" + reqNo + ", '" + p1 + "', 'SN-1'), (" + reqNo + ", '" + p2 + "', 'SN-2')");
        }

        /// <summary>
        /// strDocEntry 55, serie "SA" and location "L1" are echoed back in the header, and 55 also
        /// appears in every detail row's doc_entry. The number defaults to reqNo.
        /// </summary>
        XElement GetStockReq(string method, string hhId, long? number = null) =>
            Soap.Call(Mobile, method, "strUserName", "Vendedor", "strSerieId", "SA", "strLocationId", "L1", "strDocEntry", 55,
                "strRouteId", route, "strReqNum", number ?? reqNo, "strUserId", "U1", "strPassword", "x",
                "strSystemCompanyId", company, "strWarehouseId", wh, "strHhId", hhId);

        /// <summary>
        /// SOAP 1.1 puts faultstring unqualified under the Fault element. When it is absent, the
        /// whole response is returned so a failed Contains still shows what came back.
        /// </summary>
        static string Fault(XElement response) => (string)response.Element("faultstring") ?? response.ToString();

        /// <summary>The zipped DataSet a device sends: rows of one table named table.</summary>
        static string Package(string table, string password, params object[][] rows)
        {
            // The first row of rows is the header, and each name in it becomes a column. For
            // example, Package("t", pw, new object[] { "a", "b" }, new object[] { 1, 2 }) yields
            // table t with columns a and b and one data row.
            var dt = new DataTable(table);
            foreach (string name in rows[0]) dt.Columns.Add(name);
            foreach (var row in rows.Skip(1)) dt.Rows.Add(row);
            var ds = new DataSet("ds");
            ds.Tables.Add(dt);
            // Zip.Write is given the table's DataSet, the entry name and the password; the
            // WsEsfa3Ixdenex test passes null here.
            return Zip.Write(ds, "package.xml", password);
        }

        /// <summary>
        /// The company goes under strSystemCompany here; send_stock_req_wh adds strSystemCompanyId
        /// on top of this.
        /// </summary>
        object[] SendArgs(string zip, string hhId) => new object[] {
            "zippedfile", zip, "strDsId", "1", "strUserId", "U1", "strRouteId", route, "strPassword", "x",
            "strWarehouseId", wh, "strSystemCompany", company, "strUserName", "Vendedor", "strLocationId", "L1", "strHhId", hhId };

        [Fact]
        public void Mark_as_use_stock_req_writes_the_used_status_row_for_the_routes_device_only()
        {
            // The header is seeded as type I. The status rows checked below are nonetheless
            // expected as TRA.
            SeedErpRequest("I", "H", "1");
            Assert.Equal("ERR|" + Mismatch, Soap.Result(Mobile, "mark_as_use_stock_req", "strSystemCompanyId", company,
                "strWarehouseId", wh, "strReqNum", reqNo, "strRouteId", route, "strHhId", "OTHER"));
            Assert.Equal("MSG|Proceso exitoso", Soap.Result(Mobile, "mark_as_use_stock_req", "strSystemCompanyId", company,
                "strWarehouseId", wh, "strReqNum", reqNo, "strRouteId", route, "strHhId", hh));

            Assert.Equal("MSG|Proceso exitoso", Soap.Result(Mobile, "mark_as_use_stock_req_wh", "strSystemCompanyId", company,
                "strWarehouseId", wh, "strReqNum", reqNo, "strRouteId", route, "strHhId", hh, "strReqNumLine", "E"));

            // Sorted by generado descending, 'H' precedes 'E'. The first row is expected from
            // mark_as_use_stock_req and the second from the _wh call, whose strReqNumLine is "E".
            var rows = Db.Table("select tipo_doc, generado, req_status from erp.dbo.gt_movbode_status where sede = '" + wh + "' and no_doc = " + reqNo + " order by generado desc");
            // Exactly two rows means the refused call with the foreign device wrote nothing.
            Assert.Equal(2, rows.Rows.Count);
            Assert.Equal(new object[] { "TRA", "H", "2" }, rows.Rows[0].ItemArray);
            Assert.Equal(new object[] { "TRA", "E", "2" }, rows.Rows[1].ItemArray);
        }

        [Fact]
        public void Mark_as_use_stock_req_wh_of_WsEsfa3Olm_closes_the_named_document_with_its_target_series_and_number()
        {
            string doc = Db.NewId("D"), other = Db.NewId("D");
            // Both documents start open ('A') in the same warehouse, but only doc is named in the
            // call.
            Db.Exec("insert into T_INVENTORY_LIST_STATUS (DOCUMENT, STATUS, WAREHOUSE_ID) values ('" + doc + "', 'A', '" + wh + "'), ('" + other + "', 'A', '" + wh + "')");
            // strReqNumLine "SA|31" carries series and number. They are expected to land in
            // target_series and target_doc_num, the latter read back as decimal 31m.
            object[] Args(string hhId) => new object[] { "strSystemCompanyId", company, "strWarehouseId", wh, "strReqNum", doc,
                "strRouteId", route, "strHhId", hhId, "strReqNumLine", "SA|31" };

            Assert.Equal("ERR|" + Mismatch, Soap.Result("WsEsfa3Olm", "mark_as_use_stock_req_wh", Args("OTHER")));
            Assert.Equal("MSG|Proceso exitoso", Soap.Result("WsEsfa3Olm", "mark_as_use_stock_req_wh", Args(hh)));

            // Sorting on the boolean document = doc descending puts the named document first.
            var rows = Db.Table("select document, status, route_id, target_series, target_doc_num from T_INVENTORY_LIST_STATUS where document in ('" + doc + "', '" + other + "') order by document = '" + doc + "' desc");
            Assert.Equal(new object[] { doc, "C", route, "SA", 31m }, rows.Rows[0].ItemArray);
            // The unnamed document keeps status A, so only the one named by strReqNum is closed.
            Assert.Equal("A", rows.Rows[1]["status"]);
        }

        [Fact]
        public void Get_stock_req_returns_the_approved_requests_header_lines_and_serials()
        {
            SeedErpRequest("I", "H", "1");
            Assert.Contains(Mismatch, Fault(GetStockReq("get_stock_req", "OTHER")));

            // The response element's text is the zipped payload. The five tables must come in
            // exactly this order, and t_lots_x_item stays empty because no lots are seeded.
            var ds = Zip.Read(GetStockReq("get_stock_req", hh).Value);
            Assert.Equal(new[] { "t_inventory_list", "t_inventory_list_detail", "t_series_x_item", "t_gt_mobode", "t_lots_x_item" },
                ds.Tables.Cast<DataTable>().Select(t => t.TableName));
            Assert.Empty(ds.Tables["t_lots_x_item"].Rows);
            var header = ds.Tables["t_inventory_list"].Rows.Cast<DataRow>().Single();
            Assert.Equal(new[] { "55", company, wh, "L1", route, "SA" },
                new[] { "doc_entry", "system_company_id", "warehouse_id", "location_id", "route_id", "serie_id" }.Select(c => header[c].ToString()));
            // Both sides are sorted because row order isn't asserted. Each line shows product,
            // description, approved quantity and the doc entry 55 sent in the call.
            Assert.Equal(new[] { p1 + "|Agua 1L|12|55", p2 + "|Jugo 1L|5|55" }.OrderBy(s => s),
                ds.Tables["t_inventory_list_detail"].Rows.Cast<DataRow>()
                  .Select(r => r["item_id"] + "|" + r["item_desc"] + "|" + r["qty_product"] + "|" + r["doc_entry"]).OrderBy(s => s));
            // Every serial is returned with status "F".
            Assert.Equal(new[] { p1 + "|SN-1|F", p2 + "|SN-2|F" }.OrderBy(s => s),
                ds.Tables["t_series_x_item"].Rows.Cast<DataRow>().Select(r => r["item_id"] + "|" + r["serie_num"] + "|" + r["status"]).OrderBy(s => s));
            // The request number comes back as text in no_doc.
            Assert.Equal(reqNo.ToString(), ds.Tables["t_gt_mobode"].Rows[0]["no_doc"]);
        }

        [Fact]
        public void Get_stock_req_refuses_a_request_already_used_or_without_data_with_their_codes()
        {
            // req_status "2" marks the request as already used, so the fault must carry codes 13
            // and 12. The double space in "la solicitud  :" has to match exactly.
            SeedErpRequest("I", "H", "2");
            var fault = Fault(GetStockReq("get_stock_req", hh));
            Assert.Contains("13ws_mobile:send_stock_req", fault);
            Assert.Contains("12ws_mobile:send_stock_req la solicitud  : # " + reqNo + " ya fue utilizada", fault);
            // reqNo + 1 has no seeded header and is refused with code 11.
            Assert.Contains("11ws_mobile:send_stock_req no existen datos para la solicitud : # " + (reqNo + 1),
                Fault(GetStockReq("get_stock_req", hh, reqNo + 1)));
        }

        [Fact]
        public void Get_stock_req_wh_returns_the_approved_transfers_header_and_lines()
        {
            // The transfer variant reads the TRA/E header and returns only the header and detail
            // tables, with no serials.
            SeedErpRequest("TRA", "E", "1");
            Assert.Contains(Mismatch, Fault(GetStockReq("get_stock_req_wh", "OTHER")));

            var ds = Zip.Read(GetStockReq("get_stock_req_wh", hh).Value);
            Assert.Equal(new[] { "t_inventory_list", "t_inventory_list_detail" }, ds.Tables.Cast<DataTable>().Select(t => t.TableName));
            Assert.Equal(wh, ds.Tables["t_inventory_list"].Rows[0]["warehouse_id"]);
            Assert.Equal(new[] { p1 + "|12", p2 + "|5" }.OrderBy(s => s),
                ds.Tables["t_inventory_list_detail"].Rows.Cast<DataRow>().Select(r => r["item_id"] + "|" + r["qty_product"]).OrderBy(s => s));
        }

        [Fact]
        public void Send_stock_req_stores_the_devices_request_under_the_next_sequence_number()
        {
            // Column values are sent as text; each row is a product with its requested and used
            // quantities.
            var zip = Package("t_movbodd", Zip.Password, new object[] { "part_id", "req_qty", "us_qty" },
                new object[] { p1, "10", "2" }, new object[] { p2, "4", "0" });
            Assert.Equal("ERR|" + Mismatch, Soap.Result(Mobile, "send_stock_req", SendArgs(zip, "OTHER")));

            var result = Soap.Result(Mobile, "send_stock_req", SendArgs(zip, hh));
            Assert.StartsWith("MSG|se envio la requisicion # :", result);
            // The number is whatever follows the last ':' in the reply, and the stored rows are
            // looked up with it.
            var no = result.Split(':').Last();
            // The request lands in t_movbode, unqualified and filtered by company, as type I,
            // status P, generado H and req_status 0, with the route and user of the call.
            Assert.Equal(new object[] { wh, "I", "P", "H", "0", route, "U1" },
                Db.Table("select sede, tipo_doc, status, generado, req_status, route_id, user_id from t_movbode where system_company_id = '" + company + "' and no_doc = " + no).Rows[0].ItemArray);
            // Lines are numbered from 1 in package order. Values pass through InvariantCulture so
            // decimal text doesn't depend on the machine's locale.
            Assert.Equal(new[] { "1|" + p1 + "|10|2", "2|" + p2 + "|4|0" },
                Db.Table("select linea, part_id, req_qty, us_qty from t_movbodd where system_company_id = '" + company + "' and no_doc = " + no + " order by linea")
                  .Rows.Cast<DataRow>().Select(r => string.Join("|", r.ItemArray.Select(v => Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture)))));
        }

        [Fact]
        public void Send_stock_req_wh_stores_the_transfer_in_the_erp_with_quantities_cut_to_whole_fardos()
        {
            // Only p1 has a conversion: 1 EA is 0.5 FARDO. p2 is already sent in FARDO.
            Db.Exec("insert into erp.dbo.part_units_conv (part_id, from_um, to_um, conversion_factor) values ('" + p1 + "', 'EA', 'FARDO', 0.5)");
            var zip = Package("t_inventory_list_detail", Zip.Password, new object[] { "item_id", "stock_um", "max_quantity" },
                new object[] { p1, "EA", "5" }, new object[] { p2, "FARDO", "3" });
            // The company is sent under both parameter names, strSystemCompany and
            // strSystemCompanyId.
            object[] Args(string hhId) => SendArgs(zip, hhId).Concat(new object[] { "strSystemCompanyId", company }).ToArray();
            Assert.Equal("ERR|" + Mismatch, Soap.Result(Mobile, "send_stock_req_wh", Args("OTHER")));

            var result = Soap.Result(Mobile, "send_stock_req_wh", Args(hh));
            Assert.StartsWith("MSG|se envio la requisicion # :", result);
            var no = result.Split(':').Last();
            // Unlike send_stock_req, this request is written into erp.dbo.gt_movbode as a TRA,
            // with the route in customer_id.
            Assert.Equal(new object[] { "TRA", "P", route, "H", "0" },
                Db.Table("select tipo_doc, status, customer_id, generado, req_status from erp.dbo.gt_movbode where tipo_doc = 'TRA' and no_doc = " + no).Rows[0].ItemArray);
            // 5 EA are 2.5 fardos: 2 whole fardos, back to 4 EA; 3 FARDO stay 3.
            Assert.Equal(new[] { "1|" + p1 + "|EA|4", "2|" + p2 + "|FARDO|3" },
                Db.Table("select linea, part_id, selling_um, req_qty from erp.dbo.gt_movbodd where tipo_doc = 'TRA' and no_doc = " + no + " order by linea")
                  .Rows.Cast<DataRow>().Select(r => r[0] + "|" + r[1] + "|" + r[2] + "|" + Convert.ToDecimal(r[3]).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)));
        }

        [Fact]
        public void Send_stock_req_of_WsEsfa3Ixdenex_stores_the_request_dated_tomorrow()
        {
            // WsEsfa3 reads the device's zip without a password.
            var zip = Package("t_movbodd", null, new object[] { "part_id", "req_qty", "us_qty" },
                new object[] { p1, "6", "1" }, new object[] { p2, "8", "2" });
            // The zip built with a null password is still expected to pass the device check path.
            Assert.Equal("ERR|" + Mismatch, Soap.Result("WsEsfa3Ixdenex", "send_stock_req", SendArgs(zip, "OTHER")));

            var result = Soap.Result("WsEsfa3Ixdenex", "send_stock_req", SendArgs(zip, hh));
            Assert.StartsWith("MSG|se envio la requisicion # :", result);
            var no = result.Split(':').Last();
            // datediff counts day boundaries from now to fecha, so 1 means the header is dated the
            // next calendar day.
            Assert.Equal(1, Convert.ToInt32(Db.Scalar("select datediff(day, getdate(), fecha) from t_movbode where system_company_id = '" + company + "' and no_doc = " + no)));
            Assert.Equal(new[] { "1|" + p1 + "|6|1", "2|" + p2 + "|8|2" },
                Db.Table("select linea, part_id, req_qty, us_qty from t_movbodd where system_company_id = '" + company + "' and no_doc = " + no + " order by linea")
                  .Rows.Cast<DataRow>().Select(r => string.Join("|", r.ItemArray.Select(v => Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture)))));

            // an upload that is not a zip is answered with its error and stores nothing
            Assert.StartsWith("ERR|", Soap.Result("WsEsfa3Ixdenex", "send_stock_req", SendArgs(Convert.ToBase64String(new byte[] { 1, 2, 3 }), hh)));
            // Only one header exists for the company, so the upload of three non-zip bytes wrote
            // no second request.
            Assert.Equal(1, Convert.ToInt32(Db.Scalar("select count(*) from t_movbode where system_company_id = '" + company + "'")));
        }
    }
}
