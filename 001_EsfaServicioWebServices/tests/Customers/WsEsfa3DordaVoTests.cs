/*
 * Tests WsEsfa3DordaVo. Over SOAP, get_initial_route builds the route's series before failing the
 * licence check with a fault. A clashing link on the first load is shown to leave no series at
 * all. get_package must put every customer on the route and send the user's company roles and the
 * customer discounts. In process, a Behind subclass reaches the filters builder. It checks that
 * the route warehouse's ERP address and phone replace the company settings, and that a route
 * setting overrides the company's own value.
 */
using System;
using System.Data;
using System.Linq;
using EsfaServicio.WebServices.Esfa3;
using Xunit;
using static EsfaServicio.Tests.Customers.Esfa3Kit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3DordaVoTests
    {
        /// <summary>The class the endpoint serves, with its filters builder (behind the licence check) open.</summary>
        class Behind : WsEsfa3DordaVo
        {
            /// <summary>
            /// Filters sets only the fields the builder reads, then builds into a fresh DataSet.
            /// </summary>
            public DataSet Filters(string company, string route, string warehouse)
            {
                IdEmpresa = company; IdRuta = route; IdBodega = warehouse; IdUsuarioRuta = "U"; DatFechaRuta = DateTime.Now;
                var ds = new DataSet();
                ObtenerPaqueteFiltros(ref ds);
                return ds;
            }
        }

        string c = Db.NewId("C"), r = Db.NewId("R"), u = Db.NewId("U"), w = Db.NewId("W"), k1 = Db.NewId("K"), k2 = Db.NewId("K"),
            fa = Db.NewId("F"), loc = Db.NewId("O"), cty = Db.NewId("Y");

        /// <summary>A route, two customers with discounts, the user's company role; the ERP's warehouse, location and country
        /// of the route's warehouse and company settings, one of them set for the route.</summary>
        void Seed()
        {
            Db.Exec($"insert into t_system_company(system_company_id, description, user_db) values ('{c}', 'DordaVo', 'esfa.dbo')");
            // Company c stands beside rows the endpoint writes under the id 'DORDAVO', which the
            // series and route checks query.
            Db.Exec($"insert into t_route(system_company_id, route_id, sale_employee_id, warehouse_id, location, discount_code, supervisor) values ('{c}', '{r}', '{u}', '{w}', 'L', '1', 'S')");
            Db.Exec($"insert into t_customer(system_company_id, customer_id, name, c_status) values ('{c}', '{k1}', 'Uno', '0'), ('{c}', '{k2}', 'Dos', '0')");
            Db.Exec($"insert into t_customer_discount(card_code, discount) values ('{k1}', 5), ('{k2}', 7)");
            Db.Exec($"insert into v_user(user_id, first_name, user_type, locked) values ('{u}', 'Ana', 'H', '0')");
            Db.Exec($"insert into v_user_x_system_company(user_id, system_company_id, role_type) values ('{u}', '{c}', 'H')");
            // The ERP warehouse supplies street, city and, in building, a phone number, plus the
            // location and country codes resolved through olct and ocry.
            Db.Exec($"insert into owhs(whscode, street, city, taxoffice, building, location, country) values ('{w}', 'Calle 1', 'Zona 4', '3', '2222-0000', '{loc}', '{cty}')");
            Db.Exec($"insert into olct(code, location) values ('{loc}', 'Centro')");
            Db.Exec($"insert into ocry(code, name) values ('{cty}', 'Guatemala')");
            Db.Exec($"insert into t_config(system_company_id, item_id, value) values ('{c}', 'FEL_Direccion', 'x'), ('{c}', 'FEL_Telefonos', 'x'), ('{c}', '{fa}', 'a')");
            Db.Exec($"insert into t_config_x_route(system_company_id, route_id, item_id, value) values ('{c}', '{r}', '{fa}', 'ra')");
        }


        [Fact]
        public void Get_initial_route_creates_a_new_routes_series_then_stops_at_the_licence_check_with_a_fault()
        {
            Seed();
            var fault = Soap.Call("WsEsfa3DordaVo", "get_initial_route", "strUserId", u, "strPassword", "x", "strHhId", Db.NewId("HH"));
            // Here the licence failure comes back as a SOAP fault, not a result row.
            Assert.Contains("Licencia no valida para el dispositivo en la ruta " + r, fault.Element("faultstring").Value);
            var links = Db.Table($"select serie_type, serie_id from t_serie_x_t_route where route_id = '{r}' and system_company_id = 'DORDAVO'").Rows.Cast<DataRow>()
                .ToDictionary(x => (string)x["serie_type"], x => (string)x["serie_id"]);
            // All nine series types are linked to the new route.
            Assert.Equal(Set("IN", "NC", "PO", "RC", "RT", "DE", "RL", "SU", "CU"), Set(links.Keys.ToArray()));
            // Most series ids are the route id plus the type, e.g. r+"IN", while CU uses r itself.
            // The IN series is expected to get the prefix "IN-".
            Assert.Equal(r + "IN", links["IN"]);
            Assert.Equal(r, links["CU"]);
            Assert.Equal("IN-", Db.Scalar($"select prefix_string from t_serie where serie_id = '{r}IN' and system_company_id = 'DORDAVO'"));
        }

        [Fact]
        public void A_series_link_that_fails_on_the_first_load_leaves_none_of_the_routes_series()
        {
            Seed();
            // A CU link with id r already exists, so the first-load insert of the CU link
            // collides.
            Db.Exec($"insert into t_serie_x_t_route(serie_type, serie_id, route_id, system_company_id) values ('CU', '{r}', '{r}', 'DORDAVO')");

            Assert.Contains("insert_route_values", Soap.Call("WsEsfa3DordaVo", "get_initial_route", "strUserId", u, "strPassword", "x", "strHhId", Db.NewId("HH")).Value);
            // No t_serie row whose id starts with r may remain after the failure.
            Assert.Equal(0L, Convert.ToInt64(Db.Scalar($"select count(*) from t_serie where serie_id like '{r}%'")));
        }

        [Fact]
        public void Get_package_puts_every_customer_on_the_route_and_sends_the_users_company_roles_and_discounts()
        {
            Seed();
            // Three sets are requested in a single call.
            var ds = GetPackage("WsEsfa3DordaVo", u, Db.NewId("HH"), r, c, "customers", "privileges", "price_list");
            Assert.DoesNotContain("ERR", Col(ds.Tables["t_result"], "result_type"));
            var onRoute = ds.Tables["t_customers_x_t_route"].Rows.Cast<DataRow>().Where(x => x["customer_id"].ToString() == k1 || x["customer_id"].ToString() == k2).ToList();
            Assert.Equal(2, onRoute.Count);
            // Each of the seeded customers sits on route r under company 'DORDAVO', not c.
            Assert.All(onRoute, x => { Assert.Equal(r, x["route_id"]); Assert.Equal("DORDAVO", x["system_company_Id"]); });
            Assert.Contains(k1, Col(ds.Tables["t_customer"], "customer_id"));
            var role = ds.Tables["t_user_x_t_system_company"].Rows.Cast<DataRow>().Single(x => x["user_id"].ToString() == u && x["system_company_Id"].ToString() == c);
            // role_id is sent as an empty string even though the role_type seeded for the user is
            // 'H'.
            Assert.Equal("", role["role_id"]);
            var disc = ds.Tables["t_customer_discount"].Rows.Cast<DataRow>().Where(x => x["CARD_CODE"].ToString() == k1 || x["CARD_CODE"].ToString() == k2);
            // Discounts are compared as sorted whole numbers, so their row order does not matter.
            Assert.Equal(new[] { "5", "7" }, disc.Select(x => Convert.ToInt32(x["DISCOUNT"]).ToString()).OrderBy(x => x));
        }

        [Fact]
        public void Filters_send_the_route_warehouses_ERP_address_over_the_company_settings_and_the_routes_own()
        {
            Seed();
            InProcess.Context();
            // Settings are limited to company c and keyed by item id, with values trimmed before
            // comparison.
            var cfg = new Behind().Filters(c, r, w).Tables["T_CONFIG"].Rows.Cast<DataRow>().Where(x => x["SYSTEM_COMPANY_ID"].ToString() == c)
                .ToDictionary(x => x["ITEM_ID"].ToString(), x => x["VALUE"].ToString().Trim());
            // The address joins the warehouse street, the country name and the city. Example:
            // street "Calle 1", ocry name "Guatemala" and city "Zona 4" give "Calle 1, Guatemala,
            // Zona 4".
            Assert.Equal("Calle 1, Guatemala, Zona 4", cfg["FEL_Direccion"]);
            // The phone setting takes the warehouse's building column, 2222-0000.
            Assert.Equal("2222-0000", cfg["FEL_Telefonos"]);
            // The route's own value for fa, 'ra', replaces the company value 'a'.
            Assert.Equal("ra", cfg[fa]);
        }
    }
}
