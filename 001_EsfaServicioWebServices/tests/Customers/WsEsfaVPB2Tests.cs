/*
 * Tests the WsEsfaVPB2 endpoint in two ways. Some tests call get_initial_route over SOAP and check
 * the route and series it creates on first load, including that the creation is undone when a
 * series link fails. Others seed a company and route with Seed and run the protected builders
 * through the Behind subclass, or request a package through Esfa3Kit. Rows then picks this test's
 * rows out of each result table.
 */
using System;
using System.Data;
using System.Linq;
using EsfaServicio.WebServices.Esfa3;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    /// <summary>WsEsfaVPB2: route role from the interface tables (i_Users, i_RutasGeneradas,
    /// t_RoutesToGenerate), first-load route creation, and its own package builders.</summary>
    public class WsEsfaVPB2Tests
    {
        const string Ws = "WsEsfaVPB2";
        /// <summary>
        /// Random is not safe for use across threads, so Num locks on it. Num gives nine-digit
        /// codes from 100000000 to 999999998.
        /// </summary>
        static readonly Random Rnd = new Random();
        // VPB2's interface compares customer codes with 0 (ivs.CustomerCode <> 0): they are numbers
        static string Num() { lock (Rnd) return Rnd.Next(100000000, 999999999).ToString(); }

        /// <summary>The builders the initial route runs, from behind the licence check.</summary>
        class Behind : WsEsfaVPB2
        {
            /// <summary>
            /// The route id also serves as the route user's id. UsuarioDb is taken from DBManager
            /// for the company, as in the service.
            /// </summary>
            public Behind(string route, string company, string role)
            {
                IdRuta = IdUsuarioRuta = route; IdEmpresa = company; IdRol = role;
                IdBodega = "W" + route; Ubicacion = "L" + route; IdListaPrecios = "PL"; IdSupervisor = "SUP";
                UsuarioDb = DBManager.GetUserDB(company, -1); DatFechaRuta = DateTime.Now;
            }
            /// <summary>
            /// Runs thirteen builders in a fixed order into one DataSet, in place of an initial
            /// route that has passed the licence check.
            /// </summary>
            public DataSet InitialRoute()
            {
                var ds = new DataSet();
                ObtenerPaqueteProducto(ref ds); ObtenerPaqueteCliente(ref ds); ObtenerPaqueteEncuesta(ref ds);
                ObtenerPaqueteSerie(ref ds); ObtenerPaqueteFinanza(ref ds); ObtenerPaqueteMensaje(ref ds);
                ObtenerPaqueteObjetivo(ref ds); ObtenerPaqueteGrupoProducto(ref ds); ObtenerPaqueteListaPrecio(ref ds);
                ObtenerPaqueteFiltros(ref ds); ObtenerPaquetePrivilegio(ref ds); ObtenerPaqueteRuta(ref ds);
                ObtenerPaqueteCodigoAutorizacion(ref ds);
                return ds;
            }
            /// <summary>
            /// Runs only the product-group builder, which on a dispatch route also returns the
            /// dispatch operations.
            /// </summary>
            public DataSet Grouping() { var ds = new DataSet(); ObtenerPaqueteGrupoProducto(ref ds); return ds; }
        }

        /// <summary>A company, a route of that company, two products (the first with stock 5 in the
        /// route's warehouse) and two customers on the route's visit sequence.</summary>
        static (string c, string r, string p1, string p2, string k1, string k2) Seed(string kind, string hhId = null)
        {
            // Customer codes come from Num because the interface compares them with a number.
            string c = Db.NewId("CV"), r = Db.NewId("RV"), p1 = Db.NewId("P"), p2 = Db.NewId("P"), k1 = Num(), k2 = Num();
            Db.Exec($"insert into t_system_company(system_company_id, description, user_db) values ('{c}', 'VPB2', 'esfa.dbo')");
            // The route's sale employee is the route id itself, and hh_id is written as SQL null
            // when no handheld id is given.
            Db.Exec($"insert into t_route(system_company_id, route_id, kind_id, sale_employee_id, warehouse_id, location, supervisor, discount_code, hh_id) " +
                    $"values ('{c}', '{r}', '{kind}', '{r}', 'W{r}', 'L{r}', 'SUP', 'PL', {(hhId == null ? "null" : "'" + hhId + "'")})");
            Db.Exec($"insert into esfa_producto(producto_id, producto_dsc, stock_um) values ('{p1}', 'Uno', 'UN'), ('{p2}', 'Dos', 'UN')");
            Db.Exec($"insert into esfa_producto_x_ubicacion(part_id, warehouse_id, location_id, qty) values ('{p1}', 'W{r}', 'L{r}', 5)");
            Db.Exec($"insert into t_customer(system_company_id, customer_id, name) values ('{c}', '{k1}', 'Ana'), ('{c}', '{k2}', 'Beto')");
            Db.Exec($"insert into t_customers_x_t_route(system_company_id, route_id, customer_id) values ('{c}', '{r}', '{k1}'), ('{c}', '{r}', '{k2}')");
            Db.Exec($"insert into i_visitsequence(customercode, routecode) values ('{k1}', '{r}'), ('{k2}', '{r}')");
            Db.Exec($"insert into i_users(routecode) values ('{r}')");
            return (c, r, p1, p2, k1, k2);
        }

        /// <summary>
        /// Keeps the rows whose column, read as a string, is one of the values, and orders them by
        /// the position of that value. For example, values (p1, p2) give p1's row first even if the
        /// table lists p2 first. Rows left by other tests are ignored.
        /// </summary>
        static DataRow[] Rows(DataSet ds, string table, string column, params string[] values) =>
            ds.Tables[table].Select().Where(x => values.Contains(Convert.ToString(x[column]))).OrderBy(x => Array.IndexOf(values, Convert.ToString(x[column]))).ToArray();

        [Fact]
        public void Initial_route_creates_the_route_and_its_series_then_is_refused_without_licence()
        {
            // The route exists only in the interface tables. The call must create it under company
            // CERV with kind VENANDROID, together with seven series types, before refusing the
            // licence.
            string r = Db.NewId("RV");
            Db.Exec($"insert into i_users(routecode) values ('{r}')");
            Db.Exec($"insert into i_rutasgeneradas(routecode, modalidadruta) values ('{r}', 'eSFA')");

            var response = Soap.Call(Ws, "get_initial_route", "strUserId", r, "strPassword", "x", "strHhId", "HH1");

            Assert.Contains("Licencia no valida para el dispositivo en la ruta " + r, response.Value);
            var route = Db.Table($"select system_company_id, kind_id from t_route where route_id = '{r}'");
            Assert.Equal("CERV|VENANDROID", route.Rows[0][0] + "|" + route.Rows[0][1]);
            var series = Db.Table($"select serie_type from t_serie_x_t_route where route_id = '{r}' order by serie_type").Select().Select(x => (string)x[0]);
            // The series types are read back sorted by the SQL order by.
            Assert.Equal(new[] { "DE", "IN", "PO", "RC", "RL", "RT", "SU" }, series);
        }

        [Fact]
        public void A_series_link_that_fails_on_the_first_load_leaves_no_route()
        {
            string r = Db.NewId("RV");
            Db.Exec($"insert into i_users(routecode) values ('{r}')");
            Db.Exec($"insert into i_rutasgeneradas(routecode, modalidadruta) values ('{r}', 'eSFA')");
            // A CERV link for SU already exists, so creating the route's series fails. The call
            // must report insert_route_values and leave no t_route row.
            Db.Exec($"insert into t_serie_x_t_route(serie_type, serie_id, route_id, system_company_id) values ('SU', 'SU{r}', '{r}', 'CERV')");

            Assert.Contains("insert_route_values", Soap.Call(Ws, "get_initial_route", "strUserId", r, "strPassword", "x", "strHhId", "HH1").Value);
            Assert.Equal(0L, Convert.ToInt64(Db.Scalar($"select count(*) from t_route where route_id = '{r}'")));
        }

        [Fact]
        public void Initial_route_builders_give_stock_customers_series_discounts_configuration_and_users()
        {
            InProcess.Context();
            var (c, r, p1, p2, k1, k2) = Seed("VENANDROID");
            // The price list code is numeric because it is stored in i_prc_adjustmentrange.value
            // and i_prc_pricelistdetail.pricelistcode.
            string list = Num(), a1 = Db.NewId("A"), a2 = Db.NewId("A");
            Db.Exec($"insert into t_serie(serie_id, serie_type, system_company_id, name) values ('IN{r}', 'IN', '{c}', 'Facturas')");
            Db.Exec($"insert into t_serie_x_t_route(serie_type, serie_id, route_id, system_company_id) values ('IN', 'IN{r}', '{r}', '{c}')");
            // The FF series exists only in the v_ views, yet it is expected in t_serie next to the
            // own IN series.
            Db.Exec($"insert into v_serie(serie_id, serie_type, system_company_id, name) values ('FF{r}', 'FF', '{c}', 'FEL')");
            Db.Exec($"insert into v_serie_x_t_route(serie_type, serie_id, route_id, system_company_id) values ('FF', 'FF{r}', '{r}', '{c}')");
            // a scale (value > 0: a price list) for k1, a manual discount (value < 0) for k2
            Db.Exec($"insert into i_prc_adjustmentrange(adjustmentcode, customercode, value, finaldate, sublistcode, initialquantity, finalquantity) " +
                    $"values ('{a1}', '{k1}', {list}, getdate() + 30, 'S', 1, 10), ('{a2}', '{k2}', -5, getdate() + 30, 'S', 1, 99)");
            // a1 is a non-manual entry based on calcbase 1, and a2 is a manual entry based on
            // calcbase 2.
            Db.Exec($"insert into i_prc_adjustmentheadline(code, calcbase, manual, indicator) values ('{a1}', '1', 'N', 'I'), ('{a2}', '2', 'Y', 'I')");
            Db.Exec($"insert into i_prc_adjustmentdetail(adjustmentcode, sublistcode, salegroupcode) values ('{a1}', 'S', 'G1'), ('{a2}', 'S', 'G2')");
            // The list's prices 10 and 20 are expected as PRICE in T_ADJUSTMENT_ITEM for p1 and
            // p2.
            Db.Exec($"insert into i_prc_pricelistdetail(pricelistcode, productcode, price) values ({list}, '{p1}', 10), ({list}, '{p2}', 20)");
            Db.Exec($"insert into t_config_print(system_company_id, route_id, item_id, value) values ('{c}', '{r}', 'PRN_A', 'a'), ('{c}', '{r}', 'PRN_B', 'b')");
            // a survey for the route's channel and one for another channel
            string s1 = Db.NewId("S"), s2 = Db.NewId("S");
            Db.Exec($"update t_route set channel_id = 'CH{r}' where route_id = '{r}'");
            Db.Exec($"insert into t_survey(survey_id, system_company_id, start_date, end_date) values ('{s1}', '{c}', getdate() - 1, getdate() + 1), ('{s2}', '{c}', getdate() - 1, getdate() + 1)");
            Db.Exec($"insert into t_survey_x_t_channel(survey_id, system_company_id, channel_id) values ('{s1}', '{c}', 'CH{r}'), ('{s2}', '{c}', 'OTHER')");
            string hidden = Db.NewId("H"), user = Db.NewId("U");
            // The user's vendedor_id is the route id. The value stored under the 'Clave' hidden
            // key is also expected to appear as a user_id in t_user.
            Db.Exec($"insert into t_user(user_id, first_name, user_type, password, locked, mmt_code, vendedor_id) values ('{user}', 'Vendedor', 'H', 'p', '0', '1', '{r}')");
            Db.Exec($"insert into i_hiddenkeys(code, value) values ('Clave', '{hidden}')");

            var ds = new Behind(r, c, "VENANDROID").InitialRoute();

            // p2 has no stock row and is still sent with on_hand 0, as a decimal.
            Assert.Equal(new object[] { 5m, 0m }, Rows(ds, "t_item_x_warehouse", "item_id", p1, p2).Select(x => x["on_hand"]));
            Assert.Equal(2, Rows(ds, "t_customer", "customer_id", k1, k2).Length);
            Assert.Equal(2, Rows(ds, "t_serie", "serie_id", "IN" + r, "FF" + r).Length);
            Assert.Equal(s1, Rows(ds, "t_survey", "survey_id", s1, s2).Single()["survey_id"]);
            // Only k1's range, whose value is positive, becomes a T_ADJUSTMENT_RANGE row, with the
            // list number as its DISCOUNT_CODE.
            Assert.Equal(list, Rows(ds, "T_ADJUSTMENT_RANGE", "CUSTOMER_ID", k1, k2).Single()["DISCOUNT_CODE"].ToString());
            // k2's negative value goes to T_DISCOUNT_SCALE_X_CUSTOMER unchanged, as -5.
            Assert.Equal(-5m, Rows(ds, "T_DISCOUNT_SCALE_X_CUSTOMER", "CUSTOMER_ID", k1, k2).Single()["VALUE"]);
            Assert.Equal(new object[] { 10m, 20m }, Rows(ds, "T_ADJUSTMENT_ITEM", "ITEM_ID", p1, p2).Select(x => x["PRICE"]));
            Assert.Equal(2, Rows(ds, "T_CONFIG", "ITEM_ID", "PRN_A", "PRN_B").Length);
            Assert.Equal(2, Rows(ds, "t_user", "user_id", user, hidden).Length);
            // An initial route of kind VENANDROID includes T_RECEIPT. The presale test below
            // expects no T_RECEIPT.
            Assert.True(ds.Tables.Contains("T_RECEIPT"));
        }

        [Fact]
        public void Dispatch_route_gets_its_customers_operations_and_minimum_payments()
        {
            InProcess.Context();
            var (c, r, _, _, k1, k2) = Seed("DEPANDROID");
            Db.Exec($"insert into t_dispatch_operation_x_customer(customer_id, operation_id, route_id, total) values ('{k1}', 'OP1', '{r}', 100), ('{k2}', 'OP2', '{r}', 50)");
            // The minimum payment is expected in the same operations table, marked MIN_PYM 'Y'.
            // The two operations are marked 'N'.
            Db.Exec($"insert into t_dispatch_min_payment(customer_id, operation_id, route_id, total) values ('{k2}', 'MP1', '{r}', 7)");

            var ds = new Behind(r, c, "DEPANDROID").Grouping();

            var ops = Rows(ds, "T_DISPATCH_OPERATION_X_CUSTOMER", "OPERATION_ID", "OP1", "OP2", "MP1");
            Assert.Equal(new[] { "N", "N", "Y" }, ops.Select(x => (string)x["MIN_PYM"]));
            Assert.Equal(new[] { k1, k2, k2 }, ops.Select(x => (string)x["CUSTOMER_ID"]));
        }

        [Fact]
        public void Package_of_a_presale_route_sends_items_without_stock_and_no_receipts()
        {
            // The route is PREANDROID with handheld HHV, and it is listed in t_routestogenerate.
            var (c, r, p1, p2, _, _) = Seed("PREANDROID", "HHV");
            Db.Exec($"insert into t_routestogenerate(routecode) values ('{r}')");
            var ds = Esfa3Kit.Package(Ws, Esfa3Kit.Presets("items", "filters"), r, "HHV", r, c, "2026-01-05T00:00:00", "D1");
            var sets = ds.Tables["t_result"].Select().Select(x => (string)x["set_name"]).ToList();
            Assert.DoesNotContain("error", sets);
            Assert.Contains("T_CONFIG", sets);
            Assert.DoesNotContain("T_RECEIPT", sets);
            // Both items come back with on_hand "0", even though p1 has stock 5 in the route's
            // warehouse.
            Assert.Equal(new[] { "0", "0" }, Rows(ds, "t_item_x_warehouse", "item_id", p1, p2).Select(x => (string)x["on_hand"]));

            // a user id with an apostrophe is sent back as it came
            ds = Esfa3Kit.Package(Ws, Esfa3Kit.Presets("items"), "O'" + r, "HHV", r, c, "2026-01-05T00:00:00", "D2");
            Esfa3Kit.NoErrors(ds);
            // The user_id column carries the apostrophe exactly as sent, not doubled.
            Assert.Equal(new[] { "O'" + r, "O'" + r }, Rows(ds, "t_item_x_warehouse", "item_id", p1, p2).Select(x => (string)x["user_id"]));
        }
    }
}
