/*
 * Tests for WsEsfa3Jaltatia. Seed writes a salesman v with invoice and credit-note series, two
 * route customers on two price lists, and a third customer reached only through one of his
 * requests. It also writes stock, range discounts, returns, orders and invoices. get_initial_route
 * is expected to create the route's series links and print entry before the licence refusal. It
 * must refuse a user without salesman code before any series. get_package and the in-process
 * Behind steps are checked for which customers, prices and open documents are sent. The doc field
 * gives order and request entries that differ per test instance.
 */
using System;
using System.Data;
using System.Linq;
using EsfaServicio.WebServices.Esfa3;
using Xunit;
using static EsfaServicio.Tests.Customers.Esfa3Kit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3JaltatiaTests
    {
        /// <summary>The class the endpoint serves, with the steps of its initial route (behind the licence check) open.</summary>
        class Behind : WsEsfa3Jaltatia
        {
            /// <summary>
            /// Runs fifteen package builders on one DataSet after assigning the route fields
            /// directly. The price list is fixed to "1" and the location to "L".
            /// </summary>
            public DataSet InitialSteps(string company, string route, string user, string warehouse)
            {
                IdEmpresa = company; IdRuta = route; IdUsuarioRuta = user; IdBodega = warehouse; Ubicacion = "L";
                IdListaPrecios = "1"; IdSupervisor = "S"; UsuarioDb = DBManager.GetUserDB(company); DatFechaRuta = DateTime.Now;
                var ds = new DataSet();
                ObtenerPaqueteProducto(ref ds); ObtenerPaqueteCliente(ref ds); ObtenerPaquetePromo(ref ds); ObtenerPaqueteEncuesta(ref ds);
                ObtenerPaqueteSerie(ref ds); ObtenerPaqueteFinanza(ref ds); ObtenerPaqueteMensaje(ref ds); ObtenerPaqueteObjetivo(ref ds);
                ObtenerPaqueteGrupoProducto(ref ds); ObtenerPaqueteListaPrecio(ref ds); ObtenerPaqueteFacturas(ref ds);
                ObtenerPaqueteFiltros(ref ds); ObtenerPaquetePrivilegio(ref ds); ObtenerPaqueteRuta(ref ds); ObtenerPaqueteCodigoAutorizacion(ref ds);
                return ds;
            }
        }

        /// <summary>
        /// sin and snc are the salesman's invoice and credit-note series, la and lb two price
        /// lists.
        /// </summary>
        string c = Db.NewId("C"), r = Db.NewId("R"), u = Db.NewId("U"), v = Db.NewId("V"), w = Db.NewId("W"), sin = Db.NewId("IN"), snc = Db.NewId("NC"),
            la = Db.NewId("L"), lb = Db.NewId("L"), p1 = Db.NewId("P"), p2 = Db.NewId("P"), k1 = Db.NewId("K"), k2 = Db.NewId("K"), k3 = Db.NewId("K");
        /// <summary>
        /// The remainder lies between -999999 and 999999, so Math.Abs cannot throw and doc + 1
        /// cannot overflow. A hash of -1234567 gives 234567.
        /// </summary>
        int doc = Math.Abs(Guid.NewGuid().GetHashCode() % 1000000);

        /// <summary>A salesman with invoice and credit-note resolutions; two route customers on two price lists and one
        /// customer of his requests; stock, prices, returns, orders and invoices.</summary>
        void Seed()
        {
            Db.Exec($"insert into t_system_company(system_company_id, description, user_db) values ('{c}', 'Jaltatia', 'esfa.dbo')");
            Db.Exec($"insert into t_route(system_company_id, route_id, sale_employee_id, warehouse_id, location, discount_code, supervisor) values ('{c}', '{r}', '{u}', '{w}', 'L', '1', 'S')");
            Db.Exec($"insert into t_user(user_id, first_name, vendedor_id, user_type) values ('{u}', 'Ana', '{v}', 'H')");
            Db.Exec($"insert into v_serie(serie_id, serie_type, vendor_id) values ('{sin}', 'IN', '{v}'), ('{snc}', 'NC', '{v}')");
            Db.Exec($"insert into esfa_producto(producto_id, producto_dsc, stock_um) values ('{p1}', 'Uno', 'UN'), ('{p2}', 'Dos', 'UN')");
            // p2's quantity is null; the initial steps test expects on_hand "0" for it.
            Db.Exec($"insert into esfa_producto_x_ubicacion(part_id, warehouse_id, location_id, qty) values ('{p1}', '{w}', 'L', 5), ('{p2}', '{w}', 'L', null)");
            // la-p1 and lb-p2 match the customers' lists, and list '0' for p2 is expected too. p1
            // on an unrelated list is expected to be left out.
            Db.Exec($"insert into esfa_discount_price_date(discount_code, part_id, default_unit_price, selling_um, status) values ('{la}', '{p1}', 1, 'UN', 'A'), ('{lb}', '{p2}', 2, 'UN', 'A'), ('{Db.NewId("L")}', '{p1}', 3, 'UN', 'A'), ('0', '{p2}', 4, 'UN', 'A')");
            Db.Exec($"insert into t_range_discount(item_id, range_min, range_max, discount, slp_code) values ('{p1}', 1, 9, 5, '{v}'), ('{p2}', 10, 99, 7, '{v}')");
            Db.Exec($"insert into t_customer(system_company_id, customer_id, name, price_list, c_status) values ('{c}', '{k1}', 'Uno', '{la}', '0'), ('{c}', '{k2}', 'Dos', '{lb}', '0'), ('{c}', '{k3}', 'Tres', '{la}', '0')");
            Db.Exec($"insert into t_customers_x_t_route(system_company_id, route_id, customer_id, day_, week_) values ('{c}', '{r}', '{k1}', '1', '1'), ('{c}', '{r}', '{k2}', '2', '1')");
            // A request header for salesman v with a detail line for k3 is what brings k3, who is
            // not on the route, into the customers sent.
            Db.Exec($"insert into d_solicitud_e(docentry, u_cod_empleado) values ({doc}, '{v}'); insert into d_solicitud_d(docentry, u_cardcode) values ({doc}, '{k3}')");
            // Return 33 is closed and must be left out.
            Db.Exec($"insert into t_return(system_company_id, doc_entry, doc_num, card_code, doc_status) values ('{c}', 1, 31, '{k1}', 'O'), ('{c}', 2, 32, '{k2}', 'O'), ('{c}', 3, 33, '{k1}', 'C')");
            // The first order's slp_code has spaces around v, yet order 41 is still expected back.
            Db.Exec($"insert into t_sale_order_erp(system_company_id, doc_entry, doc_num, card_code, slp_code) values ('{c}', {doc}, 41, '{k1}', ' {v} '), ('{c}', {doc + 1}, 42, '{k2}', '{v}')");
            Db.Exec($"insert into t_sale_order_row_erp(system_company_id, doc_entry, item_code, quantity, slp_code) values ('{c}', {doc}, '{p1}', 1, '{v}'), ('{c}', {doc + 1}, '{p2}', 2, '{v}')");
            // Invoice 53 is closed; only 51 and 52 are expected from the initial steps.
            Db.Exec($"insert into t_invoice(system_company_id, doc_entry, doc_num, card_code, sync, canceled, doc_status, esfa_status) values " +
                    $"('{c}', 1, 51, '{k1}', 'N', 'N', 'O', 'S'), ('{c}', 2, 52, '{k2}', 'N', 'N', 'O', 'S'), ('{c}', 3, 53, '{k1}', 'N', 'N', 'C', 'S')");
        }


        [Fact]
        public void Get_initial_route_creates_a_new_routes_series_and_print_entry_then_stops_at_the_licence_check()
        {
            Seed();
            var t = InitialRoute("WsEsfa3Jaltatia", u).Tables["t_result"];
            Assert.Contains("Licencia no valida para el dispositivo en la ruta " + r, (string)t.Rows[0]["description"]);
            // The links are read under the company id 'JALTATIA', not c.
            var links = Db.Table($"select serie_type, serie_id from t_serie_x_t_route where route_id = '{r}' and system_company_id = 'JALTATIA'").Rows.Cast<DataRow>()
                .ToDictionary(x => (string)x["serie_type"], x => (string)x["serie_id"]);
            // Nine series types: the two found for the salesman and seven made for the route.
            Assert.Equal(Set("IN", "NC", "CS", "PO", "RC", "RT", "DE", "RL", "SU"), Set(links.Keys.ToArray()));
            Assert.Equal(sin, links["IN"]);
            Assert.Equal(snc, links["NC"]);
            // Series made for the route are named by their type followed by the route id.
            Assert.Equal("PO" + r, links["PO"]);
            // Two salesman series plus the seven whose ids end in r make nine rows in t_serie.
            Assert.Equal(9L, Convert.ToInt64(Db.Scalar($"select count(*) from t_serie where serie_id in ('{sin}', '{snc}') or serie_id like '%{r}'")));
            // A print entry "NA" is recorded for the route.
            Assert.Equal("NA", Db.Scalar($"select print_id from t_print_x_route where route_id = '{r}'"));

            // a new route of the same salesman gets its own series and links, beside his invoice series
            string r2 = Db.NewId("R"), u2 = Db.NewId("U");
            Db.Exec($"insert into t_route(system_company_id, route_id, sale_employee_id, warehouse_id, location, discount_code, supervisor) values ('{c}', '{r2}', '{u2}', '{w}', 'L', '1', 'S')");
            Db.Exec($"insert into t_user(user_id, first_name, vendedor_id, user_type) values ('{u2}', 'Eva', '{v}', 'H')");
            InitialRoute("WsEsfa3Jaltatia", u2);
            // The second route links to the same sin and snc, and to its own seven series named
            // after r2.
            Assert.Equal(Set(sin, snc, "CS" + r2, "PO" + r2, "RC" + r2, "RT" + r2, "DE" + r2, "RL" + r2, "SU" + r2),
                Col(Db.Table($"select serie_id from t_serie_x_t_route where route_id = '{r2}' and system_company_id = 'JALTATIA'"), "serie_id"));
        }

        [Fact]
        public void Get_initial_route_of_a_user_without_salesman_code_is_refused_before_any_series()
        {
            Seed();
            // Deleting the user leaves no salesman code to look up.
            Db.Exec($"delete from t_user where user_id = '{u}'");
            var t = InitialRoute("WsEsfa3Jaltatia", u).Tables["t_result"];
            // The error names the user, and the next check expects no series link written for the
            // route.
            Assert.Contains("WS_OLW_ERR: No hay datos de SLP_CODE [" + u + "]", (string)t.Rows[0]["description"]);
            Assert.Equal(0L, Convert.ToInt64(Db.Scalar($"select count(*) from t_serie_x_t_route where route_id = '{r}'")));
        }

        [Fact]
        public void Get_package_sends_route_and_request_customers_their_price_lists_and_open_returns_and_orders()
        {
            Seed();
            var ds = GetPackage("WsEsfa3Jaltatia", u, Db.NewId("HH"), r, c, "customers", "price_list", "sale_orders");
            Assert.DoesNotContain("ERR", Col(ds.Tables["t_result"], "result_type"));
            // k3 is in t_customer through the request but not in t_customers_x_t_route.
            Assert.Equal(Set(k1, k2, k3), Col(ds.Tables["t_customer"], "customer_id"));
            Assert.Equal(Set(k1, k2), Col(ds.Tables["t_customers_x_t_route"], "customer_id"));
            var prices = ds.Tables["t_discount_price_date"].Rows.Cast<DataRow>().Where(x => x["part_id"].ToString() == p1 || x["part_id"].ToString() == p2);
            Assert.Equal(Set(la + p1, lb + p2, "0" + p2), Set(prices.Select(x => x["discount_code"].ToString() + x["part_id"]).ToArray()));
            // Both range discounts of salesman v are sent. The table is read by its upper-case
            // name.
            Assert.Equal(2, ds.Tables["T_RANGE_DISCOUNT"].Rows.Cast<DataRow>().Count(x => x["SLP_CODE"].ToString() == v));
            var returns = ds.Tables["t_return"].Rows.Cast<DataRow>().Where(x => x["system_company_Id"].ToString() == c);
            Assert.Equal(new[] { "31", "32" }, returns.Select(x => x["doc_num"].ToString()).OrderBy(x => x));
            // Orders are compared whole, while returns are filtered by company because that table
            // is shared.
            Assert.Equal(new[] { "41", "42" }, Col(ds.Tables["t_sale_order"], "doc_num"));
            Assert.Equal(2, ds.Tables["t_sale_order_row"].Rows.Count);
        }

        [Fact]
        public void Initial_route_steps_include_the_open_invoices_of_the_routes_customers()
        {
            Seed();
            InProcess.Context();
            var ds = new Behind().InitialSteps(c, r, u, w);
            var inv = ds.Tables["t_invoice"].Rows.Cast<DataRow>().Where(x => x["system_company_Id"].ToString() == c);
            Assert.Equal(new[] { "51", "52" }, inv.Select(x => x["doc_num"].ToString()).OrderBy(x => x));
            Assert.Equal(Set(p1, p2), Col(ds.Tables["t_item_x_warehouse"], "item_id"));
            // The null quantity of p2 is sent as on_hand 0.
            Assert.Equal("0", ds.Tables["t_item_x_warehouse"].Rows.Cast<DataRow>().Single(x => (string)x["item_id"] == p2)["on_hand"].ToString());
        }
    }
}
