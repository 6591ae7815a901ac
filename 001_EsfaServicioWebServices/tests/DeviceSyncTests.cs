/*
 * Calls the device sync web methods over SOAP against the shared database, then checks both their
 * replies and the rows they leave behind. SyncRoute inserts a fresh company and route with new ids
 * for each test, can add a catalogue and customers, and wraps get_package. Its static helpers
 * build request DataSets and read columns as sorted strings. Requests and replies travel zipped
 * through Zip.Write and Zip.Read, while Soap.Result and Soap.Call make the calls. Other tests'
 * rows share the same tables, so checks filter by this test's ids wherever a set is not limited to
 * the route.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

namespace EsfaServicio.Tests
{
    /// <summary>A route of its own for one test: company, route, seller, device, catalogue and customers.</summary>
    class SyncRoute
    {
        /// <summary>
        /// Each id is a prefix plus eight random hex digits from Db.NewId, so rows left by other
        /// tests do not match this route's filters.
        /// </summary>
        public readonly string Company = Db.NewId("C"), RouteId = Db.NewId("R"), User = Db.NewId("U"),
            Supervisor = Db.NewId("S"), Device = Db.NewId("HH"), PriceList = Db.NewId("L"),
            Warehouse = Db.NewId("W"), Location = Db.NewId("LOC"), Kind = Db.NewId("K"), Condo = Db.NewId("CD");
        /// <summary>
        /// Two items and two customers, so each check can tell a whole set from a single row.
        /// </summary>
        public readonly string[] Items = { Db.NewId("P"), Db.NewId("P") }, Customers = { Db.NewId("CU"), Db.NewId("CU") };

        /// <summary>
        /// With bound false the route's hh_id is null and no device is bound yet. The licence test
        /// and the counter test start from that state.
        /// </summary>
        public SyncRoute(bool bound = true)
        {
            Sql("insert into t_system_company (system_company_id, description, level_id, group_id, user_db) values ('" +
                Company + "', 'Empresa', '1', 'G1', 'esfa.dbo')",
                "insert into t_route (system_company_id, route_id, sale_employee_id, supervisor, discount_code, warehouse_id, location," +
                " kind_id, condominium_id, hh_id, name, year, month) values ('" + Company + "', '" + RouteId + "', '" + User + "', '" +
                Supervisor + "', '" + PriceList + "', '" + Warehouse + "', '" + Location + "', '" + Kind + "', '" + Condo + "', " +
                (bound ? "'" + Device + "'" : "null") + ", 'Ruta', 2026, 12)");
        }

        /// <summary>Two items stocked at the route's warehouse/location (qty 5 and 7) and priced in its list.</summary>
        public SyncRoute WithCatalogue()
        {
            // Item i gets qty 5 + 2*i (5, then 7) at the route's warehouse and location, and price
            // 10 + i (10, then 11) in the route's list, dated yesterday. Its family is 'F' plus
            // the item id, and its bar code is 'BAR' plus i.
            for (int i = 0; i < 2; i++)
                Sql("insert into esfa_producto (producto_id, producto_dsc, familia_id, familia_dsc, marca_id, marca_dsc, sabor_id, sabor_dsc, stock_um, bar_code)" +
                    " values ('" + Items[i] + "', 'Item " + i + "', 'F" + Items[i] + "', 'Familia " + i + "', 'M" + i + "', 'Marca', 'S" + i + "', 'Sabor', 'UN', 'BAR" + i + "')",
                    "insert into esfa_producto_x_ubicacion (part_id, warehouse_id, location_id, qty) values ('" + Items[i] + "', '" + Warehouse + "', '" +
                    Location + "', " + (5 + 2 * i) + ")",
                    "insert into esfa_discount_price_date (discount_code, part_id, selling_um, default_unit_price, change_date, status) values ('" +
                    PriceList + "', '" + Items[i] + "', 'UN', " + (10 + i) + ", '" + Day(-1) + "', 'A')");
            return this;
        }

        /// <summary>Two active customers on the route.</summary>
        public SyncRoute WithCustomers()
        {
            // Each customer is inserted with c_status '0' and linked to the route with sync 'N'.
            foreach (var c in Customers)
                Sql("insert into t_customer (system_company_id, customer_id, name, c_status) values ('" + Company + "', '" + c + "', 'Cliente', '0')",
                    "insert into t_customers_x_t_route (system_company_id, route_id, customer_id, sync) values ('" + Company + "', '" + RouteId + "', '" + c + "', 'N')");
            return this;
        }

        /// <summary>
        /// Each statement runs through Db.Exec on its own connection, in the order given. If one
        /// throws, the statements before it stay applied.
        /// </summary>
        public static void Sql(params string[] statements) { foreach (var s in statements) Db.Exec(s); }
        /// <summary>
        /// Today plus the given days as yyyy-MM-dd, so Day(-1) is yesterday and Day(1) is tomorrow.
        /// </summary>
        public static string Day(int days) => DateTime.Today.AddDays(days).ToString("yyyy-MM-dd");
        /// <summary>
        /// Masking with 0x3fffffff keeps the low 30 bits, so the number is never negative and at
        /// most 1073741823. The tests use it for document numbers and price list codes.
        /// </summary>
        public static long Num() => Guid.NewGuid().GetHashCode() & 0x3fffffff;

        /// <summary>Calls get_package on an endpoint for this route with the device's request DataSet; the reply unzipped.</summary>
        public DataSet GetPackage(string endpoint, DataSet request, string device = null) =>
            Zip.Read(Soap.Result(endpoint, "get_package", "zipppedFile", Zip.Write(request), "strDsId", "1", "strUserId", User,
                "strPassword", "x", "strHhId", device ?? Device, "strRouteId", RouteId, "strSystemCompanyId", Company,
                "dtFechaRuta", DateTime.Today.ToString("yyyy-MM-dd'T'00:00:00")));

        /// <summary>A device's request: t_presets with the sets it asks for.</summary>
        public static DataSet Presets(params string[] sets)
        {
            // The request is a single table, t_presets, with one set_name row per set asked for.
            var ds = new DataSet("ds_presets");
            var t = ds.Tables.Add("t_presets");
            t.Columns.Add("set_name");
            foreach (var s in sets) t.Rows.Add(s);
            return ds;
        }

        /// <summary>
        /// Adds an untyped table with the given columns. Callers may leave it empty, and an empty
        /// table is still sent, as the 4_1Cr test does with t_serie.
        /// </summary>
        public static DataTable Table(DataSet ds, string name, params string[] columns)
        {
            var t = ds.Tables.Add(name);
            foreach (var c in columns) t.Columns.Add(c);
            return t;
        }

        /// <summary>
        /// Values become strings, with DBNull turned into the empty string, and are then sorted, so
        /// comparisons ignore the row order of the reply.
        /// </summary>
        public static string[] Col(DataTable t, string column) =>
            t.Rows.Cast<DataRow>().Select(r => Convert.ToString(r[column])).OrderBy(x => x).ToArray();
    }

    public class DeviceSyncTests
    {
        /// <summary>
        /// Default endpoint; the 3_8A and 4_1Cr tests pass their own.
        /// </summary>
        const string Ws = "WsEsfaMobile38";
        static string Day(int d) => SyncRoute.Day(d);

        /// <summary>
        /// Finds the single t_result row for the set and returns its type and description joined by
        /// a space, such as "ERR" followed by the message. Single throws if the set has no row or
        /// more than one.
        /// </summary>
        static string Result(DataSet ds, string set) =>
            ds.Tables["t_result"].Rows.Cast<DataRow>().Where(r => (string)r["set_name"] == set)
              .Select(r => r["result_type"] + " " + r["description"]).Single();

        [Fact]
        public void check_new_version_is_true_only_when_a_newer_version_requires_the_devices()
        {
            // v lies 1000 above any existing static_id, so rows left by other runs are all older
            // than the two inserted here.
            long v = Convert.ToInt64(Db.Scalar("select coalesce(max(static_id), 0) + 1000 from t_version"));
            SyncRoute.Sql("insert into t_version (static_id, min_version) values (" + (v + 5) + ", " + (v + 1) + ")",
                          "insert into t_version (static_id, min_version) values (" + (v + 6) + ", " + (v + 2) + ")");
            // Trace for id v+2: the newer row (v+6, min v+2) has a minimum not below the id, so
            // the answer is true. For v+3 both minimums, v+1 and v+2, are below the id, so it is
            // false.
            Assert.Equal("true", Soap.Result(Ws, "check_new_version", "strStaticId", (v + 2).ToString()));
            Assert.Equal("false", Soap.Result(Ws, "check_new_version", "strStaticId", (v + 3).ToString()));
            // An id that is not a whole number also gives "false" rather than a fault.
            Assert.Equal("false", Soap.Result(Ws, "check_new_version", "strStaticId", "1.5"));
        }

        [Fact]
        public void get_inbox_path_get_schema_info_and_get_system_date_answer_from_the_site()
        {
            // The inbox path is joined straight to "incoming", so the returned path has to end
            // with a separator for the directory to be found.
            Assert.True(Directory.Exists(Soap.Result(Ws, "get_inbox_path") + "incoming"));
            // Only the data source and the user id come back, in exactly this form.
            Assert.Equal("Data Source=127.0.0.1," + (Environment.GetEnvironmentVariable("TDS_PORT") ?? "14330") + " User ID=esfa", Soap.Result(Ws, "get_schema_info"));
            // The date comes back as yyyy-MM-dd HH:mm:ss for the given culture and must lie within
            // five minutes of the test's clock.
            var date = DateTime.ParseExact(Soap.Result(Ws, "get_system_date", "strNameCultureInfo", "es-GT"), "yyyy-MM-dd HH:mm:ss", null);
            Assert.True(Math.Abs((date - DateTime.Now).TotalMinutes) < 5);
        }

        [Fact]
        public void get_package_builds_each_requested_set_from_the_routes_data()
        {
            var r = new SyncRoute().WithCatalogue().WithCustomers();
            string c = r.Company, rt = r.RouteId, id = Db.NewId("X");
            // Two document numbers. Document i serves as both an invoice and a sale order for
            // customer i.
            long[] docs = { SyncRoute.Num(), SyncRoute.Num() };
            // Each pass adds one row to every set, with suffix 0 or 1, so each set below expects
            // two rows.
            for (int i = 0; i < 2; i++)
                SyncRoute.Sql(
                    "insert into t_authorization_codes (route_id, status_2, system_company_id) values ('" + rt + "', " + i + ", '" + c + "')",
                    "insert into t_promo (system_company_id, promo_id, name, start_date, end_date) values ('" + c + "', 'PR" + i + "', 'Promo', '" + Day(-1) + "', '" + Day(1) + "')",
                    "insert into t_promo_x_t_route (system_company_id, promo_id, route_id) values ('" + c + "', 'PR" + i + "', '" + rt + "')",
                    "insert into t_survey (system_company_id, survey_id, name, start_date, end_date) values ('" + c + "', 'SV" + i + "', 'Encuesta', '" + Day(-1) + "', '" + Day(1) + "')",
                    "insert into t_survey_x_t_route (system_company_id, survey_id, route_id) values ('" + c + "', 'SV" + i + "', '" + rt + "')",
                    "insert into t_serie (system_company_id, serie_id, serie_type, name, next_number) values ('" + c + "', 'SE" + i + "', 'F', 'Serie', 10)",
                    "insert into t_serie_x_t_route (system_company_id, serie_id, serie_type, route_id) values ('" + c + "', 'SE" + i + "', 'F', '" + rt + "')",
                    "insert into t_bank (system_company_id, bank_id, name, locked) values ('" + c + "', 'B" + i + "', 'Banco', '0')",
                    "insert into t_message (message_id, route_id, system_company_id, text, start_date, end_date) values ('" + id + i + "', '" + rt + "', '" + c + "', 'Hola', '" + Day(-1) + "', '" + Day(1) + "')",
                    "insert into t_sale_goal_x_route (sale_goal_id, route_id, system_company_id, start_date, end_date) values ('G" + i + "', '" + rt + "', '" + c + "', '" + Day(-1) + "', '" + Day(1) + "')",
                    "insert into t_invoice (system_company_id, doc_entry, doc_num, series, card_code, sync, canceled, doc_status, esfa_status) values ('" +
                        c + "', " + docs[i] + ", " + docs[i] + ", 'FA', '" + r.Customers[i] + "', 'N', 'N', 'O', '1')",
                    "insert into t_sale_order (system_company_id, doc_entry, doc_num, series, card_code, sync, canceled, doc_status, esfa_status) values ('" +
                        c + "', " + docs[i] + ", " + docs[i] + ", 'PE', '" + r.Customers[i] + "', 'N', 'N', 'O', '5')",
                    "insert into t_dispatch_x_route (system_company_id, route_id, series, doc_num, date) values ('" + c + "', '" + rt + "', 'PE', " + docs[i] + ", '" + Day(0) + "')",
                    "insert into t_non_sale_reason (system_company_id, reason_id, description, locked) values ('" + c + "', 'NS" + i + "', 'Cerrado', '0')",
                    "insert into t_privilege (privilege_id, class, name) values ('" + id + i + "', 'H', 'Privilegio')");

            // The sixteen set names asked for in one request. Any t_result row that is not MSG
            // fails the loop below.
            var req = SyncRoute.Presets("CodigosDeAutorizacion", "items", "customers", "promos", "surveys", "finantials", "messages",
                "sale_goals", "invoices", "sale_orders", "item_group", "price_list", "filters", "privileges", "route", "verificarEstadoFactura");
            // The device reports next number 15 for SE0, above the stored 10. The reply's t_serie
            // then shows 15 for SE0 and 10 for SE1.
            SyncRoute.Table(req, "t_serie", "serie_id", "serie_type", "system_company_Id", "next_number").Rows.Add("SE0", "F", c, "15");
            // The device's last_inventory_task, two days back, is written into t_route, as checked
            // further down.
            SyncRoute.Table(req, "t_route", "route_id", "system_company_Id", "last_inventory_task").Rows.Add(rt, c, Day(-2));
            // An empty t_vehicle table is sent along with the other header tables.
            SyncRoute.Table(req, "t_vehicle", "vehicle_id", "system_company_Id", "current_kilometrage");
            // The device asks for the status of both invoices, with CANCELED left empty.
            var status = SyncRoute.Table(req, "t_invoices_status", "doc_num", "SERIES", "system_company_Id", "CANCELED");
            status.Rows.Add(docs[0].ToString(), "FA", c, ""); status.Rows.Add(docs[1].ToString(), "FA", c, "");
            // The second invoice is canceled after the request is built. The reply therefore gives
            // N for the first invoice and Y for the second, and leaves the second out of the
            // invoice set.
            SyncRoute.Sql("update t_invoice set canceled = 'Y' where system_company_id = '" + c + "' and doc_entry = " + docs[1]);

            var ds = r.GetPackage(Ws, req);

            // The assertion message names the failing set and its description.
            foreach (DataRow row in ds.Tables["t_result"].Rows)
                Assert.True((string)row["result_type"] == "MSG", row["set_name"] + ": " + row["description"]);
            // The codes come back in a table named T_AUTHORIZATION_CODES, holding both rows
            // (status_2 0 and 1).
            Assert.Equal(2, ds.Tables["T_AUTHORIZATION_CODES"].Rows.Count);
            Assert.Equal(r.Items.OrderBy(x => x), SyncRoute.Col(ds.Tables["t_item"], "item_id"));
            // on_hand carries the quantities 5 and 7 from WithCatalogue.
            Assert.Equal(new[] { "5", "7" }, SyncRoute.Col(ds.Tables["t_item_x_warehouse"], "on_hand"));
            Assert.Equal(r.Customers.OrderBy(x => x), SyncRoute.Col(ds.Tables["t_customer"], "customer_id"));
            Assert.Equal(new[] { "PR0", "PR1" }, SyncRoute.Col(ds.Tables["t_promo"], "promo_id"));
            Assert.Equal(new[] { "SV0", "SV1" }, SyncRoute.Col(ds.Tables["t_survey"], "survey_id"));
            Assert.Equal(new[] { "10", "15" }, SyncRoute.Col(ds.Tables["t_serie"], "next_number"));
            Assert.Equal(new[] { "B0", "B1" }, SyncRoute.Col(ds.Tables["t_bank"], "bank_id"));
            Assert.Equal(2, ds.Tables["t_message"].Rows.Count);
            Assert.Equal(new[] { "G0", "G1" }, SyncRoute.Col(ds.Tables["t_sale_goal_x_route"], "sale_goal_id"));
            // Only the first invoice comes back, because the second is canceled; both sale orders
            // stay.
            Assert.Equal(new[] { r.Customers[0] }, SyncRoute.Col(ds.Tables["t_invoice"], "card_code"));
            Assert.Equal(r.Customers.OrderBy(x => x), SyncRoute.Col(ds.Tables["t_sale_order"], "card_code"));
            Assert.Equal(r.Items.Select(x => "F" + x).OrderBy(x => x), SyncRoute.Col(ds.Tables["t_family"], "family_id"));
            Assert.Equal(new[] { "10", "11" }, SyncRoute.Col(ds.Tables["t_discount_price_date"], "default_unit_price"));
            // Counted only for this company, because the table is shared with other tests.
            Assert.Equal(2, ds.Tables["t_non_sale_reason"].Select("system_company_Id = '" + c + "'").Length);
            // t_privilege rows have no company, so this test's rows are picked by their id prefix.
            Assert.Equal(2, ds.Tables["t_privilege"].Select("privilege_id like '" + id + "%'").Length);
            Assert.Equal(rt, ds.Tables["t_route"].Rows[0]["route_id"]);
            // The route row now holds the date the device sent.
            Assert.Equal(DateTime.Today.AddDays(-2), Db.Scalar("select last_inventory_task from t_route where route_id = '" + rt + "'"));
            Assert.Equal(new[] { "N", "Y" }, SyncRoute.Col(ds.Tables["t_invoices_status"], "CANCELED"));

            // A finantials request without any t_serie table fails that set with ERR.
            var noSeries = r.GetPackage(Ws, SyncRoute.Presets("finantials")).Tables["t_result"].Select("set_name = 'finantials'").Single();
            Assert.Equal("ERR", noSeries["result_type"]);
        }

        [Fact]
        public void get_package_of_WsEsfaMobile3_8A_adds_the_price_list_headers_bar_codes_and_the_routes_kind_of_non_sale_reasons()
        {
            var r = new SyncRoute().WithCatalogue().WithCustomers();
            // list2 is a numeric price list code given to every customer of the company.
            string c = r.Company, list2 = SyncRoute.Num().ToString();
            // Three price list headers: the route's, the customers' and an unrelated one. Only the
            // first two should come back.
            SyncRoute.Sql("update t_customer set price_list = " + list2 + " where system_company_id = '" + c + "'",
                "insert into esfa_discount_price (discount_code, name) values ('" + r.PriceList + "', 'Ruta'), ('" + list2 + "', 'Clientes'), ('" + Db.NewId("L") + "', 'Otra')",
                "insert into t_non_sale_reason (system_company_id, reason_id, kind_id, locked) values ('" + c + "', 'NS0', '" + r.Kind + "', '0'), ('" + c +
                    "', 'NS1', '" + r.Kind + "', '0'), ('" + c + "', 'NS2', 'OTRO', '0'), ('" + c + "', 'NS3', '" + r.Kind + "', '1')",
                "insert into t_series_x_item (item_id, serie_num, status, system_company_id, warehouse_id) values ('" + r.Items[0] + "', 1, 'F', '" + c + "', '" +
                    r.Warehouse + "'), ('" + r.Items[0] + "', 2, 'F', '" + c + "', '" + r.Warehouse + "'), ('" + r.Items[0] + "', 3, 'V', '" + c + "', '" + r.Warehouse + "')");

            // NS2 has another kind and NS3 is locked, so only NS0 and NS1 are expected. Of item
            // 0's series, number 3 has status V, so only 1 and 2, both F, are expected.
            var ds = r.GetPackage("WsEsfaMobile3_8A", SyncRoute.Presets("items", "price_list", "filters"));

            foreach (DataRow row in ds.Tables["t_result"].Rows)
                Assert.True((string)row["result_type"] == "MSG", row["set_name"] + ": " + row["description"]);
            Assert.Equal(new[] { "BAR0", "BAR1" }, SyncRoute.Col(ds.Tables["t_item"], "bar_code"));
            Assert.Equal(new[] { "1", "2" }, SyncRoute.Col(ds.Tables["T_SERIES_X_ITEM"], "serie_num"));
            // The route's own list and the customers' list, but not the third.
            Assert.Equal(new[] { list2, r.PriceList }.OrderBy(x => x), SyncRoute.Col(ds.Tables["t_discount_price"], "discount_code"));
            Assert.Equal(new[] { "NS0", "NS1" }, SyncRoute.Col(ds.Tables["t_non_sale_reason"], "reason_id"));
        }

        [Fact]
        public void get_package_of_WsEsfaMobile4_1Cr_adds_taxes_per_item_tax_ranges_and_every_companys_non_sale_reasons()
        {
            var r = new SyncRoute().WithCatalogue();
            // tax is the prefix for this test's three tax rows, and other is a second company.
            string c = r.Company, other = Db.NewId("C"), tax = Db.NewId("T");
            // Tax 0 starts yesterday (0 to 100, default Y), tax 1 starts today (100 to 999,
            // default N) and tax 2 starts tomorrow, so only the first two come back. Non-sale
            // reasons: NS0 belongs to this company, NS1 to the other company, and NS2 is locked.
            SyncRoute.Sql("insert into t_tax_x_t_item (tax_id, item_id, system_company_id) values ('IVA', '" + r.Items[0] + "', '" + c + "'), ('IVA', '" + r.Items[1] + "', '" + c + "')",
                "insert into t_tax (system_company_id, tax_id, rate, effective_date, locked, desde, hasta, defaultmonto) values ('" + c + "', '" + tax + "0', 12, '" + Day(-1) +
                    "', '0', '0', '100', 'Y'), ('" + c + "', '" + tax + "1', 5, '" + Day(0) + "', '0', '100', '999', 'N'), ('" + c + "', '" + tax + "2', 7, '" + Day(1) + "', '0', '0', '0', 'N')",
                "insert into t_non_sale_reason (system_company_id, reason_id, locked) values ('" + c + "', 'NS0', '0'), ('" + other + "', 'NS1', '0'), ('" + c + "', 'NS2', '1')");
            var req = SyncRoute.Presets("items", "finantials", "filters");
            // An empty t_serie table, which finantials needs, as the ERR case of the main
            // get_package test shows.
            SyncRoute.Table(req, "t_serie", "serie_id", "serie_type", "system_company_Id", "next_number");

            var ds = r.GetPackage("WsEsfaMobile4_1Cr", req);

            foreach (DataRow row in ds.Tables["t_result"].Rows)
                Assert.True((string)row["result_type"] == "MSG", row["set_name"] + ": " + row["description"]);
            Assert.Equal(r.Items.OrderBy(x => x), SyncRoute.Col(ds.Tables["t_tax_x_t_item"], "item_id"));
            // Only this test's taxes, picked by prefix and sorted by tax_id.
            var taxes = new DataView(ds.Tables["t_tax"], "tax_id like '" + tax + "%'", "tax_id", DataViewRowState.CurrentRows).ToTable();
            Assert.Equal(new[] { "100", "999" }, SyncRoute.Col(taxes, "hasta"));
            // DataTable resolves a column name without regard to case when there is no exact
            // match, so "defaultMonto" finds the column either way.
            Assert.Equal(new[] { "N", "Y" }, SyncRoute.Col(taxes, "defaultMonto"));
            // NS0 and NS1 come from both companies, and the locked NS2 is left out.
            Assert.Equal(2, ds.Tables["t_non_sale_reason"].Select("system_company_id in ('" + c + "', '" + other + "')").Length);
            // This endpoint adds no t_todo_list table to the package.
            Assert.False(ds.Tables.Contains("t_todo_list"));
        }

        /// <summary>A DataSet or DataTable a web method returns (inline schema and diffgram).</summary>
        static DataTable Returned(XElement response)
        {
            // The response element holds one result element. Its inline XSD describes the tables,
            // and its optional diffgram carries the rows.
            var result = response.Elements().Single();
            var ds = new DataSet();
            // The schema is read first so the table gets its columns, and a reply with no diffgram
            // still yields a table with no rows.
            ds.ReadXmlSchema(result.Elements().First(e => e.Name.LocalName == "schema").CreateReader());
            var diffgram = result.Elements().FirstOrDefault(e => e.Name.LocalName == "diffgram");
            if (diffgram != null) ds.ReadXml(diffgram.CreateReader(), XmlReadMode.DiffGram);
            // Only the first table is returned.
            return ds.Tables[0];
        }

        [Fact]
        public void get_initial_route_stops_at_the_licence_check_for_an_unlicensed_device()
        {
            // The route is left unbound (hh_id null), so this device holds no licence for it.
            var r = new SyncRoute(bound: false).WithCatalogue().WithCustomers();
            // The reply is searched as text for the licence message.
            var fault = Soap.Call(Ws, "get_initial_route", "strUserId", r.User, "strPassword", "x", "strHhId", r.Device).ToString();
            Assert.Contains("Licencia no valida para el dispositivo en la ruta " + r.RouteId, fault);
            // The refusal leaves the route unbound.
            Assert.Equal(DBNull.Value, Db.Scalar("select hh_id from t_route where route_id = '" + r.RouteId + "'"));
        }

        [Fact]
        public void get_initial_route_counter_runs_the_ERP_calculation_and_sends_the_condominium_binding_the_device()
        {
            // The route starts unbound again; this call binds the device, which is checked at the
            // end.
            var r = new SyncRoute(bound: false).WithCatalogue().WithCustomers();
            string c = r.Company, cd = r.Condo;
            // A condominium with the route's condominium_id, and one item rule in the company.
            SyncRoute.Sql("insert into t_condominium (condo_id, name, system_company_id) values ('" + cd + "', 'Condominio', '" + c + "')",
                          "insert into t_item_rule (type_id, name, system_company_id) values ('T1', 'Regla', '" + c + "')");
            // Each pass adds a meter with initial reading 0 or 100, a property linked to the route
            // with its own meter, a reading for property P0 on meter PM0 in month 10 or 11, and a
            // text line.
            for (int i = 0; i < 2; i++)
                SyncRoute.Sql(
                    "insert into t_condo_meter (condo_id, meter_id, initial_measurement) values ('" + cd + "', 'M" + i + "', " + (100 * i) + ")",
                    "insert into t_property (property_id, condo_id, identifier) values ('" + cd + "P" + i + "', '" + cd + "', 'Casa " + i + "')",
                    "insert into t_property_x_t_route (property_id, route_id, system_company_id, condo_id) values ('" + cd + "P" + i + "', '" + r.RouteId + "', '" + c + "', '" + cd + "')",
                    "insert into t_property_meter (property_id, meter_id) values ('" + cd + "P" + i + "', 'PM" + i + "')",
                    "insert into t_historical_measurement (property_id, year, month, meter_id, consumption) values ('" + cd + "P0', 2026, " + (10 + i) + ", 'PM0', " + i + ")",
                    "insert into t_condo_text (condo_id, line_id, text, system_company_id) values ('" + cd + "', 'L" + i + "', 'Nota', '" + c + "')");

            // Only the user, the password and the device are passed, with no route or company.
            var ds = Zip.Read(Soap.Result(Ws, "get_initial_route_counter", "strUserId", r.User, "strPassword", "x", "strHhId", r.Device));

            Assert.Equal(cd, ds.Tables["T_CONDOMINIUM"].Rows.Cast<DataRow>().Single()["condo_id"]);
            Assert.Equal(new[] { "M0", "M1" }, SyncRoute.Col(ds.Tables["T_CONDO_METER"], "meter_id"));
            Assert.Equal(new[] { cd + "P0", cd + "P1" }, SyncRoute.Col(ds.Tables["T_PROPERTY"], "property_id"));
            Assert.Equal(new[] { "PM0", "PM1" }, SyncRoute.Col(ds.Tables["T_PROPERTY_METER"], "meter_id"));
            // Both readings belong to property P0, one in month 10 and one in month 11.
            Assert.Equal(new[] { "10", "11" }, SyncRoute.Col(ds.Tables["T_HISTORICAL_MEASUREMENT"], "month"));
            // The two condominium text lines come back in t_observation.
            Assert.Equal(2, ds.Tables["t_observation"].Rows.Count);
            Assert.Equal(r.Items.OrderBy(x => x), SyncRoute.Col(ds.Tables["t_item"], "item_id"));
            // The device is now bound to the route.
            Assert.Equal(r.Device, Db.Scalar("select hh_id from t_route where route_id = '" + r.RouteId + "'"));

            // Month 13 is out of range, so the calculation's stored procedure fails and the fault
            // carries its name.
            SyncRoute.Sql("update t_route set month = 13 where route_id = '" + r.RouteId + "'");
            Assert.Contains("Error Al ejecutar Procedimiento Almacenado _SBO_SP_CalculosAsignacionesRubros",
                Soap.Call(Ws, "get_initial_route_counter", "strUserId", r.User, "strPassword", "x", "strHhId", r.Device).ToString());
        }

        [Fact]
        public void send_package_stores_the_upload_in_incoming_logs_it_and_applies_the_header()
        {
            var r = new SyncRoute();
            string c = r.Company;
            long doc = SyncRoute.Num();
            // One invoice is stored. The second validation row below names doc + 1, which has no
            // invoice.
            SyncRoute.Sql("insert into t_invoice (system_company_id, doc_entry, doc_num, series, serie_type) values ('" + c + "', " + doc + ", " + doc + ", 'FA', 'F')");
            var data = new DataSet("ds_data");
            // The uploaded data: an invoice table with two rows.
            var inv = SyncRoute.Table(data, "t_invoice", "doc_entry");
            inv.Rows.Add("1"); inv.Rows.Add("2");
            var header = new DataSet("ds_header");
            var serie = SyncRoute.Table(header, "t_serie", "serie_id", "serie_type", "system_company_Id", "next_number");
            // Both series start at 20 in the database. The device then reports 25 for SE0 and 18
            // for SE1.
            for (int i = 0; i < 2; i++)
                SyncRoute.Sql("insert into t_serie (system_company_id, serie_id, serie_type, next_number) values ('" + c + "', 'SE" + i + "', 'F', 20)");
            serie.Rows.Add("SE0", "F", c, "25"); serie.Rows.Add("SE1", "F", c, "18");
            // Route header: the last inventory was three days back, and the day ended today.
            SyncRoute.Table(header, "t_route", "route_id", "system_company_Id", "last_inventory_task", "day_ended").Rows.Add(r.RouteId, c, Day(-3), Day(0));
            SyncRoute.Table(header, "t_vehicle", "vehicle_id", "system_company_Id", "current_kilometrage");
            // Validation rows for doc and doc + 1; the reply marks one of them Y and the other N.
            var val = SyncRoute.Table(header, "t_validation_document", "id_uk", "table_id", "doc_num", "series", "serie_type", "system_company_id", "status", "local");
            val.Rows.Add("1", "t_invoice", doc.ToString(), "FA", "F", c, "", "Y"); val.Rows.Add("2", "t_invoice", (doc + 1).ToString(), "FA", "F", c, "", "Y");

            // Sends the same data with whatever header it is given, so the licence case below
            // changes only the header. The data zip entry is named x.data.
            Func<DataSet, DataSet> send = h => Zip.Read(Soap.Result(Ws, "send_package", "zipppedFile", Zip.Write(data, "x.data"), "strDsId", "7",
                "strUserId", r.User, "strRouteId", r.RouteId, "strPassword", "x", "strSystemCompanyId", c, "strHhId", r.Device,
                "zippedFileHeader", Zip.Write(h), "strVersionActual", "3.8.1"));
            var ds = send(header);

            // Result rows are keyed by set name: series, route, filename and the rest.
            var results = ds.Tables["t_result"].Rows.Cast<DataRow>().ToDictionary(x => (string)x["set_name"]);
            Assert.Equal("MSG", results["series"]["result_type"]);
            Assert.Equal("MSG", results["route"]["result_type"]);
            // The stored upload's file name comes back as the description of the filename row.
            string file = (string)results["filename"]["description"];
            Assert.True(File.Exists(Soap.Result(Ws, "get_inbox_path") + "incoming/" + file));
            Assert.Equal(new[] { "N", "Y" }, SyncRoute.Col(ds.Tables["t_validation_document"], "status"));
            // SE0 rose to 25, but SE1 stays at 20, so a lower number from the device does not
            // lower the stored one.
            Assert.Equal(new[] { "20", "25" }, SyncRoute.Col(Db.Table("select next_number from t_serie where system_company_id = '" + c + "'"), "next_number"));
            var route = Db.Table("select version, complete_day, last_inventory_task from t_route where route_id = '" + r.RouteId + "'").Rows[0];
            // strVersionActual becomes the route's version, day_ended becomes complete_day, and
            // the inventory date is copied over.
            Assert.Equal("3.8.1", route["version"]);
            Assert.Equal(DateTime.Today, route["complete_day"]);
            Assert.Equal(DateTime.Today.AddDays(-3), route["last_inventory_task"]);
            // Exactly one upload log row named Facturas is written for this route.
            Assert.Equal(1, Convert.ToInt32(Db.Scalar("select count(*) from t_sync_log where route_id = '" + r.RouteId + "' and package_id = 'send_package' and contents = 'Facturas' and direction = 'U'")));

            // A header carrying a t_esfa_licenses table is refused with a licence error.
            var licensed = new DataSet("ds_header");
            SyncRoute.Table(licensed, "t_esfa_licenses", "license_key").Rows.Add("KEY");
            Assert.StartsWith("ERR Licencia no valida", Result(send(licensed), "error"));
        }

        [Fact]
        public void accept_file_moves_an_upload_from_incoming_to_pending_and_refuses_other_names()
        {
            // A file name used by no other test, written into incoming.
            string inbox = Soap.Result(Ws, "get_inbox_path"), name = Db.NewId("f") + ".zip";
            File.WriteAllText(inbox + "incoming/" + name, "zip");
            Assert.Equal("MSG|" + name, Soap.Result(Ws, "accept_file", "strFileName", name));
            Assert.True(File.Exists(inbox + "pending/" + name) && !File.Exists(inbox + "incoming/" + name));
            // The second call finds nothing left in incoming, so it answers ERR, the name and a
            // reason.
            Assert.StartsWith("ERR|" + name + "|", Soap.Result(Ws, "accept_file", "strFileName", name));
            // A name that reaches outside incoming with ".." is refused.
            Assert.StartsWith("ERR|", Soap.Result(Ws, "accept_file", "strFileName", "../pending/" + name));
        }

        [Fact]
        public void get_qty_product_sums_the_stock_of_each_item_at_the_warehouse_location()
        {
            var r = new SyncRoute().WithCatalogue();
            // A second stock row of 4 for item 0, so its total is 5 + 4 = 9, while item 1 stays at
            // 7.
            SyncRoute.Sql("insert into esfa_producto_x_ubicacion (part_id, warehouse_id, location_id, qty) values ('" + r.Items[0] + "', '" + r.Warehouse + "', '" + r.Location + "', 4)");
            var ds = Zip.Read(Soap.Result(Ws, "get_qty_product", "strJj", "", "warehouse", r.Warehouse, "strRouteId", r.RouteId, "strUserId", r.User,
                "strPassword", "x", "strLocationId", r.Location, "systemCompanyId", r.Company, "strHhId", r.Device));
            var t = ds.Tables["t_item_x_warehouse"];
            // Checked per item in the order of Items, not sorted.
            Assert.Equal(new[] { "9", "7" }, r.Items.Select(i => Convert.ToString(t.Select("part_id = '" + i + "'").Single()["cantidad"])));
        }

        [Fact]
        public void get_inventory_pre_sale_lists_the_items_in_stock_matching_the_filters()
        {
            var r = new SyncRoute().WithCatalogue();
            // Name and value pairs. Index 7 is the value of strFamilyId, empty at first.
            object[] call = { "systemCompanyId", r.Company, "warehouse", r.Warehouse, "strProductId", "", "strFamilyId", "", "strBrandId", "$",
                "strFlavorId", "", "strProductDsc", "", "strRouteId", r.RouteId, "strUserId", r.User, "strPassword", "x", "strHhId", r.Device, "strSystemCompanyId", r.Company };
            var all = Zip.Read(Soap.Result(Ws, "get_inventory_pre_sale", call)).Tables["t_item_x_warehouse"];
            Assert.Equal(r.Items.OrderBy(x => x), SyncRoute.Col(all, "producto_id"));
            Assert.Equal(new[] { "5", "7" }, SyncRoute.Col(all, "cantidad"));
            // Filtering by item 1's family leaves only item 1.
            call[7] = "F" + r.Items[1];
            var one = Zip.Read(Soap.Result(Ws, "get_inventory_pre_sale", call)).Tables["t_item_x_warehouse"];
            Assert.Equal(new[] { r.Items[1] }, SyncRoute.Col(one, "producto_id"));
        }

        [Fact]
        public void get_item_x_warehou_returns_the_item_x_warehouse_rows()
        {
            var r = new SyncRoute();
            string[] ids = { Db.NewId("IW"), Db.NewId("IW") };
            foreach (var i in ids) SyncRoute.Sql("insert into item_x_warehouse (id) values ('" + i + "')");
            var t = Returned(Soap.Call(Ws, "get_item_x_warehou", "strHhId", r.Device, "strRouteId", r.RouteId, "strSystemCompanyId", r.Company));
            // The table holds every test's rows, so only these two ids are counted.
            Assert.Equal(2, t.Select("id in ('" + ids[0] + "', '" + ids[1] + "')").Length);
        }

        [Fact]
        public void mark_as_send_sale_orders_and_invoices_flag_the_listed_documents_as_synced()
        {
            var r = new SyncRoute();
            long[] d = { SyncRoute.Num(), SyncRoute.Num(), SyncRoute.Num() };
            foreach (var t in new[] { "t_sale_order", "t_invoice" })
                foreach (var x in d)
                    SyncRoute.Sql("insert into " + t + " (system_company_id, doc_entry, sync, esfa_status) values ('" + r.Company + "', " + x + ", 'N', '5')");
            // Only the first two documents are listed; the third must stay untouched.
            string list = d[0] + "," + d[1];
            Assert.Equal("MSG|Proceso exitoso!", Soap.Result(Ws, "mark_as_send_sale_orders", "strArrSaleOrders", list, "strUserId", r.User,
                "strPassword", "x", "strRouteId", r.RouteId, "strHhId", r.Device, "strSystemCompanyId", r.Company));
            Assert.Equal("MSG|Proceso exitoso!", Soap.Result(Ws, "mark_as_send_invoices", "strArrSaleOrders", list, "strUserId", r.User,
                "strPassword", "x", "strRouteId", r.RouteId, "strSystemCompanyId", r.Company, "strHhId", r.Device));
            // Ordering by "doc_entry = d[2]" first puts the third document last, since false sorts
            // before true. The rest follow by doc_entry.
            string where = " where system_company_id = '" + r.Company + "' order by doc_entry = " + d[2] + ", doc_entry";
            // Marked sale orders get sync Y and esfa_status 6, while marked invoices are checked
            // only for sync Y.
            Assert.Equal(new[] { "Y 6", "Y 6", "N 5" }, Db.Table("select sync || ' ' || esfa_status s from t_sale_order" + where).Rows.Cast<DataRow>().Select(x => (string)x[0]));
            Assert.Equal(new[] { "Y", "Y", "N" }, Db.Table("select sync from t_invoice" + where).Rows.Cast<DataRow>().Select(x => (string)x[0]));
            // This list is not plain comma-separated numbers, and it is refused with ERR and this
            // text.
            Assert.Equal("ERR|Lista de documentos no valida", Soap.Result(Ws, "mark_as_send_invoices", "strArrSaleOrders", "1) or (1=1", "strUserId", r.User,
                "strPassword", "x", "strRouteId", r.RouteId, "strSystemCompanyId", r.Company, "strHhId", r.Device));
        }

        [Fact]
        public void DarInfoEPinXCliente_returns_the_ePIN_data_of_the_routes_customers()
        {
            var r = new SyncRoute().WithCustomers();
            // The two route customers plus one customer that is not on the route.
            foreach (var cu in r.Customers.Concat(new[] { Db.NewId("CU") }))
                SyncRoute.Sql("insert into t_epin_info_x_customer (customer_id, system_company_id, epin_id, epin_telephone, new, sync) values ('" +
                              cu + "', '" + r.Company + "', 'E" + cu + "', '5555', 'N', 'Y')");
            var t = Returned(Soap.Call(Ws, "DarInfoEPinXCliente", "strIdRuta", r.RouteId, "strIdEmpresa", r.Company));
            // Only the route's customers come back.
            Assert.Equal(r.Customers.Select(x => "E" + x).OrderBy(x => x), SyncRoute.Col(t, "epin_id"));
        }

        [Fact]
        public void TestDos_returns_the_last_ten_readings_of_each_meter_of_route_HH3()
        {
            string cd = Db.NewId("CD");
            // TestDos reads the fixed route HH3 of company PRIRAREN. Any earlier row is therefore
            // deleted, and a new one points at this test's condominium.
            SyncRoute.Sql("delete from t_route where system_company_id = 'PRIRAREN' and route_id = 'HH3'",
                          "insert into t_route (system_company_id, route_id, condominium_id) values ('PRIRAREN', 'HH3', '" + cd + "')",
                          "insert into t_condominium (condo_id, system_company_id) values ('" + cd + "', 'PRIRAREN')");
            // Meter A gets twelve months and meter B gets two. The last ten of A (months 3 to 12)
            // plus both of B make 12 rows.
            for (int m = 1; m <= 12; m++)
                SyncRoute.Sql("insert into t_condo_historical_measurement (condo_id, year, month, meter_id, consumption) values ('" + cd + "', 2026, " + m + ", 'A', " + m + ")");
            for (int m = 1; m <= 2; m++)
                SyncRoute.Sql("insert into t_condo_historical_measurement (condo_id, year, month, meter_id, consumption) values ('" + cd + "', 2026, " + m + ", 'B', " + m + ")");
            var t = Returned(Soap.Call(Ws, "TestDos"));
            Assert.Equal(12, t.Rows.Count);
            // Both sides are sorted as strings, by Col and by OrderBy, so "10" sorts before "3" on
            // each side.
            Assert.Equal(Enumerable.Range(3, 10).Select(m => m.ToString()).OrderBy(x => x), SyncRoute.Col(new DataView(t, "meter_id = 'A'", "", DataViewRowState.CurrentRows).ToTable(), "month"));
        }

        [Fact]
        public void Test_and_get_sale_orderstest_answer_with_an_empty_reply()
        {
            var r = new SyncRoute();
            // Test answers with an element that has no children.
            Assert.Empty(Soap.Call(Ws, "Test").Elements());
            // get_sale_orderstest answers with only its response element.
            Assert.Equal("get_sale_orderstestResponse", Soap.Call(Ws, "get_sale_orderstest", "strRouteId", r.RouteId).Name.LocalName);
        }

        [Fact]
        public void Jobs_refuse_a_device_that_is_not_the_routes()
        {
            var r = new SyncRoute().WithCatalogue();
            // other is a device id that is not bound to the route.
            string other = Db.NewId("HH"), err = "Este Dispositivo no coincide con esta Ruta";
            // Each job reports the mismatch in its own form: an ERR row in t_result, text in the
            // reply, or an ERR| string.
            Assert.Equal("ERR " + err, Result(r.GetPackage(Ws, SyncRoute.Presets("items"), other), "error"));
            var sent = Zip.Read(Soap.Result(Ws, "send_package", "zipppedFile", Zip.Write(new DataSet()), "strDsId", "7", "strUserId", r.User,
                "strRouteId", r.RouteId, "strPassword", "x", "strSystemCompanyId", r.Company, "strHhId", other, "zippedFileHeader", Zip.Write(new DataSet()), "strVersionActual", "1"));
            Assert.StartsWith("ERR " + err, Result(sent, "error"));
            Assert.Contains(err, Soap.Call(Ws, "get_qty_product", "strJj", "", "warehouse", r.Warehouse, "strRouteId", r.RouteId, "strUserId", r.User,
                "strPassword", "x", "strLocationId", r.Location, "systemCompanyId", r.Company, "strHhId", other).ToString());
            Assert.Contains(err, Soap.Call(Ws, "get_item_x_warehou", "strHhId", other, "strRouteId", r.RouteId, "strSystemCompanyId", r.Company).ToString());
            Assert.Equal("ERR|" + err, Soap.Result(Ws, "mark_as_send_sale_orders", "strArrSaleOrders", "1", "strUserId", r.User,
                "strPassword", "x", "strRouteId", r.RouteId, "strHhId", other, "strSystemCompanyId", r.Company));
            Assert.Contains(err, Soap.Call(Ws, "get_initial_route_counter", "strUserId", r.User, "strPassword", "x", "strHhId", other).ToString());
        }
    }
}
