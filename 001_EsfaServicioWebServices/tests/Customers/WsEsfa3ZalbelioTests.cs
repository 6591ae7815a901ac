/*
 * Tests the WsEsfa3Zalbelio endpoint. Each test seeds a fresh route's rows and then reads the
 * package DataSet through Esfa3Kit.Column. One test checks what the data sets send: consignment
 * stock, lots limited to the route's warehouse, customer addresses, and series from both the own
 * tables and the v_ views. The other test covers the MovimientoDeInventario set. An approved stock
 * request comes back as an inventory list with its approved lines and lots, while a pending
 * request yields one ERR result row.
 */
using System.Data;
using System.Linq;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3ZalbelioTests
    {
        const string Svc = "WsEsfa3Zalbelio";

        [Fact]
        public void Initial_route_is_refused_and_the_package_sends_consignment_stock_lots_addresses_and_own_and_ERP_series()
        {
            var r = Esfa3Kit.NewRoute();
            var customers = Esfa3Kit.Customers(r);
            var items = Esfa3Kit.Products(r);
            // Db.NewId builds a new id from the given prefix. The lot number is shared by two
            // items so that only the warehouse decides which lot row is sent.
            string lot = Db.NewId("LOT"), own = Db.NewId("S"), erp = Db.NewId("S");
            foreach (var c in customers)
            {
                Db.Exec("insert into t_address_x_customer(customer_id, system_company_id, address) values ('" + c + "', '" + r.Company + "', 'a')");
                // Each customer gets consignment stock of items[0] in warehouse 'BCON'.
                Db.Exec("insert into v_consignment_stock(customer_id, system_company_id, item_id, warehouse_id, on_hand) values ('" + c + "', '" + r.Company + "', '" + items[0] + "', 'BCON', 2)");
            }
            // The same lot exists in the route's warehouse for items[0] and in 'OTHER' for
            // items[1]. Only items[0] is expected in t_lots_x_item.
            Db.Exec("insert into v_lots_x_item(item_id, lot_number, quantity, whscode) values ('" + items[0] + "', '" + lot + "', 4, '" + r.Warehouse + "')");
            Db.Exec("insert into v_lots_x_item(item_id, lot_number, quantity, whscode) values ('" + items[1] + "', '" + lot + "', 4, 'OTHER')");
            // The own series goes into t_serie and t_serie_x_t_route, and the ERP series into the
            // v_ views. Both ids are expected in the merged t_serie and t_serie_x_t_route tables.
            Db.Exec("insert into t_serie(serie_id, serie_type, system_company_id, name) values ('" + own + "', 'IN', '" + r.Company + "', 'own')");
            Db.Exec("insert into t_serie_x_t_route(serie_id, serie_type, system_company_id, route_id) values ('" + own + "', 'IN', '" + r.Company + "', '" + r.Id + "')");
            Db.Exec("insert into v_serie(serie_id, serie_type, system_company_id, name) values ('" + erp + "', 'NC', '" + r.Company + "', 'erp')");
            Db.Exec("insert into v_serie_x_t_route(serie_id, serie_type, system_company_id, route_id) values ('" + erp + "', 'NC', '" + r.Company + "', '" + r.Id + "')");

            Assert.Contains("Licencia no valida", Esfa3Kit.Error(Esfa3Kit.InitialRoute(Svc, r)));

            // An empty t_serie table with columns serie_id, serie_type, system_company_Id and
            // next_number is passed to Package along with the set names.
            var series = new DataTable("t_serie");
            foreach (var c in new[] { "serie_id", "serie_type", "system_company_Id", "next_number" }) series.Columns.Add(c);
            var ds = Esfa3Kit.Package(Svc, r, series, "items", "customers", "finantials");
            Esfa3Kit.NoErrors(ds);
            Assert.Contains(items[1], Esfa3Kit.Column(ds, "t_item", "item_id"));
            // Where(items.Contains) keeps only this test's items, because the table can hold rows
            // of other routes. It also keeps the order in which the rows came back.
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_item_x_warehouse", "item_id").Where(items.Contains));
            Assert.Equal(customers, Esfa3Kit.Column(ds, "t_consignment_stock", "customer_id").Where(customers.Contains));
            Assert.Equal(new[] { items[0] }, Esfa3Kit.Column(ds, "t_lots_x_item", "item_id").Where(items.Contains));
            Assert.Equal(customers, Esfa3Kit.Column(ds, "t_address_x_customer", "customer_id"));
            // The expected ids are sorted before comparing, so the returned serie_id column must
            // come back in ascending id order.
            Assert.Equal(new[] { own, erp }.OrderBy(x => x), Esfa3Kit.Column(ds, "t_serie", "serie_id"));
            Assert.Equal(new[] { own, erp }.OrderBy(x => x), Esfa3Kit.Column(ds, "t_serie_x_t_route", "serie_id"));
        }

        [Fact]
        public void A_stock_request_is_sent_with_its_approved_lines_and_lots_only_once_approved()
        {
            var r = Esfa3Kit.NewRoute();
            var items = Esfa3Kit.Products(r);
            string approved = Esfa3Kit.Number(), pending = Esfa3Kit.Number();
            // One request header is approved (status "1") and one is pending (status "0").
            Request(r, approved, "1");
            Request(r, pending, "0");
            Db.Exec("insert into gt_movbodd(sede, tipo_doc, no_doc, generado, part_id, approved_qty, selling_um) values ('" + r.Warehouse + "', 'TRA', " + approved + ", 'H', '" + items[0] + "', 6, 'UN')");
            // This second line has an approved quantity of 0. Only items[0] is expected in the
            // detail, so lines with nothing approved are dropped.
            Db.Exec("insert into gt_movbodd(sede, tipo_doc, no_doc, generado, part_id, approved_qty, selling_um) values ('" + r.Warehouse + "', 'TRA', " + approved + ", 'H', '" + items[1] + "', 0, 'UN')");
            Db.Exec("insert into gt_movbods(no_doc, part_id, serie, cantidad) values (" + approved + ", '" + items[0] + "', 'L1', 6)");

            // The set name carries pipe-separated fields after the colon. For example,
            // "SER|77|<request>|88|Ana" must give serie_id SER, doc_entry 77 and doc_num 88, with
            // the middle field selecting the gt_movbode request. The last field is not checked.
            var ds = Esfa3Kit.Package(Svc, r, "MovimientoDeInventario:SER|77|" + approved + "|88|Ana");
            Esfa3Kit.NoErrors(ds);
            var list = ds.Tables["t_inventory_list"].Rows[0];
            // Warehouse, location and route id in the list header come from the route, not from
            // the request.
            Assert.Equal(new object[] { "77", "88", "SER", r.Warehouse, r.Location, r.Id }, new[] { list["doc_entry"], list["doc_num"], list["serie_id"], list["warehouse_id"], list["location_id"], list["route_id"] });
            Assert.Equal(new[] { items[0] }, Esfa3Kit.Column(ds, "t_inventory_list_detail", "item_id"));
            Assert.Equal(new[] { "6" }, Esfa3Kit.Column(ds, "t_inventory_list_detail", "qty_product"));
            Assert.Equal(new[] { "L1" }, Esfa3Kit.Column(ds, "t_lots_x_inventory_list", "lot_num"));

            // The pending request must produce exactly one t_result row, of type ERR, whose
            // description says it has not been approved.
            var refused = Esfa3Kit.Package(Svc, r, "MovimientoDeInventario:SER|78|" + pending + "|89|Ana");
            var error = refused.Tables["t_result"].Rows.Cast<DataRow>().Single();
            Assert.Equal("ERR", error["result_type"]);
            Assert.Contains("no ha sido aprobada", (string)error["description"]);
        }

        /// <summary>
        /// Inserts a gt_movbode header for a 'TRA' request in the route's warehouse, using the
        /// given document number and req_status.
        /// </summary>
        static void Request(Esfa3Kit.Route r, string number, string status)
        {
            Db.Exec("insert into gt_movbode(sede, tipo_doc, no_doc, generado, req_status) values ('" + r.Warehouse + "', 'TRA', " + number + ", 'H', '" + status + "')");
        }
    }
}
