/*
 * Tests WsEsfa3Cr, covering the licence checks over SOAP and, in process, the product and filter
 * builders behind them. Seed writes one company with two routes. Route r draws its series and
 * stock from its warehouse, and route rs has its own series and per-route stock. The product tests
 * check which rows each route gets. Tax rows are limited to the company, series to free ones in
 * the warehouse, and the serial flag is set per item. The filter test checks the company's print
 * formats and the end-of-day checklist.
 */
using System;
using System.Data;
using System.Linq;
using EsfaServicio.WebServices.Esfa3;
using Xunit;
using static EsfaServicio.Tests.Customers.Esfa3Kit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3CrTests
    {
        /// <summary>The class the endpoint serves, with its product and filter builders (behind the licence checks) open.</summary>
        class Behind : WsEsfa3Cr
        {
            public Behind(string company, string route, string warehouse, string location, string list)
            {
                IdEmpresa = company; IdRuta = route; IdBodega = warehouse; Ubicacion = location; IdListaPrecios = list;
                // UsuarioDb is looked up for the company, not fixed to one value.
                IdUsuarioRuta = "U"; IdSupervisor = "S"; UsuarioDb = DBManager.GetUserDB(company); DatFechaRuta = DateTime.Now;
            }
            public DataSet Products() { var ds = new DataSet(); ObtenerPaqueteProducto(ref ds); return ds; }
            public DataSet Filters() { var ds = new DataSet(); ObtenerPaqueteFiltros(ref ds); return ds; }
        }

        string c = Db.NewId("C"), r = Db.NewId("R"), rs = Db.NewId("R"), u = Db.NewId("U"), w = Db.NewId("W"), l = Db.NewId("L"), pl = Db.NewId("L"),
            p1 = Db.NewId("P"), p2 = Db.NewId("P");

        /// <summary>Two priced, stocked products with taxes and series in and out of the warehouse; a second route that has
        /// its own series and stock per route.</summary>
        void Seed()
        {
            Db.Exec($"insert into t_system_company(system_company_id, description, user_db) values ('{c}', 'Cr', 'esfa.dbo')");
            Db.Exec($"insert into t_route(system_company_id, route_id, sale_employee_id, warehouse_id, location, discount_code, supervisor) values ('{c}', '{r}', '{u}', '{w}', '{l}', '{pl}', 'S')");
            Db.Exec($"insert into esfa_producto(producto_id, producto_dsc, stock_um) values ('{p1}', 'Uno', 'UN'), ('{p2}', 'Dos', 'UN')");
            Db.Exec($"insert into esfa_producto_x_ubicacion(part_id, warehouse_id, location_id, qty) values ('{p1}', '{w}', '{l}', 5), ('{p2}', '{w}', '{l}', 6)");
            Db.Exec($"insert into esfa_discount_price_date(discount_code, part_id, default_unit_price) values ('{pl}', '{p1}', 1), ('{pl}', '{p2}', 2)");
            // The third IVA row belongs to another company, so p1 and p2 are each expected once.
            Db.Exec($"insert into t_tax_x_t_item(tax_id, item_id, system_company_id) values ('IVA', '{p1}', '{c}'), ('IVA', '{p2}', '{c}'), ('IVA', '{p1}', '{Db.NewId("C")}')");
            // Only p1's series 1 is status F in warehouse w; series 2 has status V, and p2's
            // series sits in another warehouse.
            Db.Exec($"insert into t_series_x_item(item_id, serie_num, status, system_company_id, warehouse_id) values ('{p1}', 1, 'F', '{c}', '{w}'), ('{p1}', 2, 'V', '{c}', '{w}'), ('{p2}', 3, 'F', '{c}', '{Db.NewId("W")}')");
            // Route rs has series 5 and 6 of its own, which replace the warehouse series when the
            // products are built for rs.
            Db.Exec($"insert into t_series_x_route(item_id, route_id, serie_num, system_company_id) values ('{p1}', '{rs}', 5, '{c}'), ('{p2}', '{rs}', 6, '{c}')");
            // Per-route stock of 3 and 4 at location '0' is what route rs reports as on_hand.
            Db.Exec($"insert into esfa_producto_x_ubicacion_x_ruta(item_id, location, qty, route_id, warehouse_id) values ('{p1}', '0', 3, '{rs}', '{w}'), ('{p2}', '0', 4, '{rs}', '{w}')");
            Db.Exec($"insert into t_print_format(format_id, system_company_id, content) values ('F1', '{c}', 'a'), ('F2', '{c}', 'b')");
        }


        [Fact]
        public void Get_initial_route_and_get_package_stop_at_the_licence_checks()
        {
            Seed();
            string hh = Db.NewId("HH");
            // The initial route call is expected to be refused for route r on licence grounds.
            RefusedForLicence(Zip.ReadGzip(Soap.Result("WsEsfa3Cr", "get_initial_route", "strUserId", u, "strPassword", "x", "strHhId", hh), extraByte: true), r);

            // The presets table names the single set requested, items.
            var presets = new DataSet();
            presets.Tables.Add("t_presets").Columns.Add("set_name");
            presets.Tables[0].Rows.Add("items");
            var t = Zip.ReadGzip(Soap.Result("WsEsfa3Cr", "get_package", "zipppedFile", Zip.Write(presets), "strDsId", "7", "strUserId", u, "strPassword", "x",
                "strHhId", hh, "strRouteId", r, "strSystemCompanyId", c, "dtFechaRuta", DateTime.Now), extraByte: true).Tables["t_result"];
            // get_package returns exactly one result row, set_name "error", whose description
            // mentions the licence.
            Assert.Equal(1, t.Rows.Count);
            Assert.Equal("error", t.Rows[0]["set_name"]);
            Assert.Contains("Licencia", (string)t.Rows[0]["description"]);
        }

        [Fact]
        public void Products_of_a_route_send_its_company_taxes_the_free_series_of_its_warehouse_and_which_items_are_serial()
        {
            Seed();
            InProcess.Context();
            var ds = new Behind(c, r, w, l, pl).Products();
            Assert.Equal(Set(p1, p2), Col(ds.Tables["t_tax_x_t_item"], "item_id"));
            var series = ds.Tables["T_SERIES_X_ITEM"];
            Assert.Equal(1, series.Rows.Count);
            // Item id and series number are joined, so the one row must be p1 with series 1.
            Assert.Equal(p1 + "1", series.Rows[0]["item_id"].ToString() + series.Rows[0]["serie_num"]);
            var serial = ds.Tables["t_item"].Rows.Cast<DataRow>().ToDictionary(x => x["item_id"].ToString(), x => x["serial"].ToString());
            // p2 is not serial even though it has a series row, because that row is in another
            // warehouse.
            Assert.Equal("Y", serial[p1]);
            Assert.Equal("N", serial[p2]);
            Assert.Equal(Set(p1, p2), Col(ds.Tables["t_item_x_warehouse"], "item_id"));
        }

        [Fact]
        public void Products_of_a_route_with_its_own_series_send_those_series_and_the_routes_stock()
        {
            Seed();
            InProcess.Context();
            var ds = new Behind(c, rs, w, l, pl).Products();
            // Both route series come back with status F, although their t_series_x_route rows were
            // inserted with no status.
            Assert.Equal(Set(p1 + "5F", p2 + "6F"), Set(ds.Tables["T_SERIES_X_ITEM"].Rows.Cast<DataRow>().Select(x => x["item_id"].ToString() + x["serie_num"] + x["status"]).ToArray()));
            var stock = ds.Tables["t_item_x_warehouse"].Rows.Cast<DataRow>().ToDictionary(x => x["item_id"].ToString());
            Assert.Equal("3", stock[p1]["on_hand"].ToString());
            Assert.Equal("4", stock[p2]["on_hand"].ToString());
            // Every stock row takes location '0' from the route's stock, not the route's location
            // l.
            Assert.All(stock.Values, x => Assert.Equal("0", x["location_id"].ToString()));
        }

        [Fact]
        public void Filters_add_the_company_print_formats_and_the_end_of_day_checklist()
        {
            Seed();
            InProcess.Context();
            var ds = new Behind(c, r, w, l, pl).Filters();
            Assert.Equal(new[] { "F1", "F2" }, Col(ds.Tables["t_print_format"], "FORMAT_ID"));
            // Only the checklist table's presence is checked; its rows are not.
            Assert.True(ds.Tables.Contains("t_end_day_checklist"));
        }
    }
}
