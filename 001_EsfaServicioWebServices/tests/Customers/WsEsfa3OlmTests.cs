/*
 * Tests one service's first-load series, package builders and BPP customer packages. Some tests
 * call the SOAP method get_initial_route and read its gzipped t_result row. Other tests subclass
 * the service and call its protected package builders directly, after setting the route fields the
 * licence check would set. Seed creates a fresh company, a route "R"+n and a salesman. Rows picks
 * table rows in a caller-given order so that assertions do not depend on the order the service
 * returns them in.
 */
using System;
using System.Data;
using System.Linq;
using EsfaServicio.WebServices.Esfa3;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    /// <summary>WsEsfa3Olm (endpoint WsEsfa3Olm.asmx): first-load series from the warehouse view's
    /// contingency range, stock net of pending invoices, FEL settings, and BPP routes that serve the
    /// customers of every route of their vehicle.</summary>
    public class WsEsfa3OlmTests
    {
        const string Ws = "WsEsfa3Olm";
        /// <summary>
        /// Shared by all tests. Num locks on it because xUnit may run tests in parallel and Random
        /// is not thread-safe.
        /// </summary>
        static readonly Random Rnd = new Random();
        // routes are "R" + the salesman number of t_vw_bodega
        static string Num() { lock (Rnd) return Rnd.Next(100000000, 999999999).ToString(); }

        /// <summary>
        /// Subclass that fills the route fields directly, so the builders can run in process
        /// without the licence check. Warehouse and location follow Seed's W and L prefixes.
        /// </summary>
        class Behind : WsEsfa3Olm
        {
            public Behind(string route, string user, string company)
            {
                IdRuta = route; IdUsuarioRuta = user; IdEmpresa = company;
                IdBodega = "W" + route; Ubicacion = "L" + route; IdListaPrecios = "PL"; IdSupervisor = "SUP";
                UsuarioDb = DBManager.GetUserDB(company, -1); DatFechaRuta = DateTime.Now;
            }
            /// <summary>
            /// Runs the builders one after another into one DataSet; each adds its tables through
            /// the ref argument.
            /// </summary>
            public DataSet InitialRoute()
            {
                var ds = new DataSet();
                ObtenerPaqueteProducto(ref ds); ObtenerPaqueteCliente(ref ds); ObtenerPaquetePromo(ref ds);
                ObtenerPaqueteEncuesta(ref ds); ObtenerPaqueteSerie(ref ds); ObtenerPaqueteFinanza(ref ds);
                ObtenerPaqueteMensaje(ref ds); ObtenerPaqueteObjetivo(ref ds); ObtenerPaqueteGrupoProducto(ref ds);
                ObtenerPaqueteListaPrecio(ref ds); ObtenerPaqueteFiltros(ref ds); ObtenerPaquetePrivilegio(ref ds);
                ObtenerPaqueteRuta(ref ds); ObtenerPaqueteCodigoAutorizacion(ref ds);
                return ds;
            }
        }

        /// <summary>A company and its route R+n of salesman u (group_id as given).</summary>
        static (string c, string r, string n, string u) Seed(string group, string hhId = null)
        {
            // Each call makes a new company, salesman number and user, so tests sharing the
            // database do not collide.
            string c = Db.NewId("CO"), n = Num(), r = "R" + n, u = Db.NewId("UO");
            Db.Exec($"insert into t_system_company(system_company_id, description, user_db) values ('{c}', 'Olm', 'esfa.dbo')");
            // hh_id is written as SQL null when no handheld is given, otherwise as a quoted id;
            // only the BPP test passes one.
            Db.Exec($"insert into t_route(system_company_id, route_id, sale_employee_id, warehouse_id, location, supervisor, discount_code, group_id, hh_id) " +
                    $"values ('{c}', '{r}', '{u}', 'W{r}', 'L{r}', 'SUP', 'PL', '{group}', {(hhId == null ? "null" : "'" + hhId + "'")})");
            return (c, r, n, u);
        }

        /// <summary>
        /// Keeps rows whose trimmed column value is among values and orders them as values are
        /// listed. For example, values k2, k1 give k2's row first. A value with no row is simply
        /// missing from the result.
        /// </summary>
        static DataRow[] Rows(DataSet ds, string table, string column, params string[] values) =>
            ds.Tables[table].Select().Where(x => values.Contains(Convert.ToString(x[column]).Trim())).OrderBy(x => Array.IndexOf(values, Convert.ToString(x[column]).Trim())).ToArray();

        [Fact]
        public void Initial_route_creates_the_series_with_the_contingency_range_then_is_refused_without_licence()
        {
            var (_, r, n, u) = Seed("V");
            // The salesman's contingency range runs from 100 to 200.
            Db.Exec($"insert into t_vw_bodega(vendedor, contingencia_del, contingencia_al) values ('{n}', 100, 200)");

            // Calls the SOAP method as the salesman, then unzips the gzipped DataSet and reads its
            // first t_result row.
            var result = Zip.ReadGzip(Soap.Result(Ws, "get_initial_route", "strUserId", u, "strPassword", "x", "strHhId", "HH1")).Tables["t_result"].Rows[0];

            Assert.Equal("ERR", result["result_type"]);
            Assert.Contains("Licencia no valida para el dispositivo en la ruta " + r, (string)result["description"]);
            // Series are read back through their route link under a fixed company id, not the
            // seeded one. The service links first-load series there.
            var series = Db.Table($"select a.serie_type, a.initial_number, a.next_number, a.last_number from t_serie a join t_serie_x_t_route b on a.serie_id = b.serie_id " +
                                  $"and a.serie_type = b.serie_type where b.route_id = '{r}' and b.system_company_id = 'GARDEVO' order by a.serie_type").Select();
            // All eight series types must exist, ordered by type.
            Assert.Equal(new[] { "DE", "FF", "IN", "PO", "RC", "RL", "RT", "SU" }, series.Select(x => (string)x[0]));
            // series[1] is FF, second in type order. Its initial, next and last numbers must be
            // 100, 100 and 200: the range start serves as both first and next number, and the
            // range end as last.
            Assert.Equal("100|100|200", string.Join("|", series[1].ItemArray.Skip(1).Select(Convert.ToInt32)));
        }

        [Fact]
        public void A_series_link_that_fails_on_the_first_load_leaves_none_of_the_routes_series()
        {
            var (_, r, n, u) = Seed("V");
            Db.Exec($"insert into t_vw_bodega(vendedor, contingencia_del, contingencia_al) values ('{n}', 100, 200)");
            // A pre-existing SU link for this route and company makes the service's own insert of
            // that link fail.
            Db.Exec($"insert into t_serie_x_t_route(serie_type, serie_id, route_id, system_company_id) values ('SU', 'SU{r}', '{r}', 'GARDEVO')");

            var result = Zip.ReadGzip(Soap.Result(Ws, "get_initial_route", "strUserId", u, "strPassword", "x", "strHhId", "HH1")).Tables["t_result"].Rows[0];

            // The error names insert_route_values, and no series of the route survives. The series
            // inserts are therefore undone together when one link fails.
            Assert.Contains("insert_route_values", (string)result["description"]);
            Assert.Equal(0L, Convert.ToInt64(Db.Scalar($"select count(*) from t_serie where serie_id like '%{r}'")));
        }

        [Fact]
        public void Initial_route_without_contingency_correlatives_creates_no_series()
        {
            var (_, r, n, u) = Seed("V");
            // The salesman's view row has no contingency bounds.
            Db.Exec($"insert into t_vw_bodega(vendedor) values ('{n}')");

            var result = Zip.ReadGzip(Soap.Result(Ws, "get_initial_route", "strUserId", u, "strPassword", "x", "strHhId", "HH1")).Tables["t_result"].Rows[0];

            Assert.Equal("ERR", result["result_type"]);
            Assert.Contains("No hay correlativos de contingencia", (string)result["description"]);
            // With no range, no series is linked to the route.
            Assert.Equal(0, Convert.ToInt32(Db.Scalar($"select count(*) from t_serie_x_t_route where route_id = '{r}'")));
        }

        [Fact]
        public void Initial_route_builders_give_stock_net_of_pending_invoices_visits_goals_and_fel_settings()
        {
            InProcess.Context();
            var (c, r, _, u) = Seed("V");
            string p1 = Db.NewId("P"), p2 = Db.NewId("P"), k1 = Db.NewId("K"), k2 = Db.NewId("K"), inv = Db.NewId("F");
            Db.Exec($"insert into esfa_producto(producto_id, producto_dsc) values ('{p1}', 'Uno'), ('{p2}', 'Dos')");
            Db.Exec($"insert into esfa_producto_x_ubicacion(part_id, warehouse_id, location_id, qty) values ('{p1}', 'W{r}', 'A', 5), ('{p2}', 'W{r}', 'B', 4)");
            // an invoice of yesterday not yet processed (EV01 '0') holds 2 of p1
            Db.Exec($"insert into tbl_esfa_fac_enc(vr02, ev01, eddt) values ('{inv}', '0', getdate() - 1)");
            // p1 has 5 units at location A and 2 held by the pending invoice; p2 has 4 units at
            // location B and no invoice.
            Db.Exec($"insert into tbl_esfa_fac_det(vr02, litm, uorg) values ('{inv}', '{p1}', 2)");
            Db.Exec($"insert into t_customer(system_company_id, customer_id, name) values ('{c}', '{k1}', 'Ana'), ('{c}', '{k2}', 'Beto')");
            Db.Exec($"insert into t_customers_x_t_route(system_company_id, route_id, customer_id) values ('{c}', '{r}', '{k1}'), ('{c}', '{r}', '{k2}')");
            // Only k1 has a sales KPI row dated today.
            Db.Exec($"insert into t_kpi_sales(card_code, doc_date) values ('{k1}', getdate())");
            Db.Exec($"insert into t_sale_goal_x_route_detail(route_id, sale_goal_id, item_id, qty) values ('{r}', 'G', '{p1}', 10), ('{r}', 'G', '{p2}', 20)");
            Db.Exec($"insert into t_inventory_list_status(document, status, warehouse_id) values ('{Db.NewId("D")}', 'P', 'W{r}'), ('{Db.NewId("D")}', 'C', 'W{r}')");
            Db.Exec($"insert into t_config_print(fel_idvendedor, fel_empresa, fel_nit) values ('{u}', 'Olm SA', '123-4')");

            var ds = new Behind(r, u, c).InitialRoute();

            // For p1, 5 minus 2 gives on_hand 3, with on_order 2 and initial_on_hand 5. p2 has no
            // pending invoice, so on_order is empty and on_hand stays at 4.
            Assert.Equal(new[] { "3|2|5", "4||4" }, Rows(ds, "t_item_x_warehouse", "item_id", p1, p2).Select(x => $"{x["on_hand"]:0}|{x["on_order"]:0}|{x["initial_on_hand"]:0}"));
            // The KPI row gives k1 Y; k2, without one, gets N.
            Assert.Equal(new[] { "Y", "N" }, Rows(ds, "t_customer", "customer_id", k1, k2).Select(x => (string)x["show_sale_history"]));
            Assert.Equal(new object[] { 10m, 20m }, Rows(ds, "t_sale_goal_x_route_detail", "item_id", p1, p2).Select(x => x["qty"]));
            // Both the pending (P) and closed (C) status rows of the warehouse are sent, each
            // tagged with the route id.
            Assert.Equal(2, Rows(ds, "T_INVENTORY_LIST_STATUS", "ROUTE_ID", r).Length);
            // The salesman's print settings reach T_CONFIG as the items FEL_Empresa and FEL_Nit.
            Assert.Equal(new[] { "Olm SA", "123-4" }, Rows(ds, "T_CONFIG", "ITEM_ID", "FEL_Empresa", "FEL_Nit").Select(x => x["VALUE"].ToString().Trim()));
        }

        [Fact]
        public void Package_of_a_BPP_route_sends_the_customers_of_every_route_of_its_vehicle()
        {
            var (c, r, _, u) = Seed("BPP", "HHO");
            string ra = Db.NewId("RA"), rb = Db.NewId("RB"), k1 = Db.NewId("K"), k2 = Db.NewId("K");
            // Two further routes use the salesman id as their vehicle_id. The BPP route's package
            // is expected to gather their customers.
            Db.Exec($"insert into t_route(system_company_id, route_id, vehicle_id) values ('{c}', '{ra}', '{u}'), ('{c}', '{rb}', '{u}')");
            Db.Exec($"insert into t_customer(system_company_id, customer_id, name) values ('{c}', '{k1}', 'Ana'), ('{c}', '{k2}', 'Beto')");
            Db.Exec($"insert into t_customers_x_t_route(system_company_id, route_id, customer_id, day_) values ('{c}', '{ra}', '{k1}', '1'), ('{c}', '{rb}', '{k2}', '2')");
            // Requests only the customers preset for the BPP route on handheld HHO.
            var ds = Esfa3Kit.Package(Ws, Esfa3Kit.Presets("customers"), u, "HHO", r, c, "2026-01-05T00:00:00", "D1");

            Assert.DoesNotContain(ds.Tables["t_result"].Select(), x => (string)x["result_type"] == "ERR");
            // No KPI rows exist here, so neither customer shows sale history.
            Assert.Equal(new[] { "N", "N" }, Rows(ds, "t_customer", "customer_id", k1, k2).Select(x => (string)x["show_sale_history"]));
            // Each customer keeps the route it belongs to, but day_ comes back as 7 for both,
            // whatever day was stored.
            Assert.Equal(new[] { ra + "|7", rb + "|7" }, Rows(ds, "t_customers_x_t_route", "customer_id", k1, k2).Select(x => x["route_id"] + "|" + x["day_"]));
        }
    }
}
