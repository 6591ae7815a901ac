/*
 * Tests for WsEsfa3Ixdenex. Seed writes company settings, one overridden for the route, an invoice
 * series with a remark, and two password changes of the route's user. get_initial_route is
 * expected to be refused for the licence. get_package is checked for the settings sent with the
 * filters. Behind builds the route package in process to check the password data.
 */
using System;
using System.Data;
using System.Linq;
using EsfaServicio.WebServices.Esfa3;
using Xunit;
using static EsfaServicio.Tests.Customers.Esfa3Kit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3IxdenexTests
    {
        /// <summary>The class the endpoint serves, with its route builder (behind the licence check) open.</summary>
        class Behind : WsEsfa3Ixdenex
        {
            public DataSet Route(string company, string route, string user)
            {
                IdEmpresa = company; IdRuta = route; IdUsuarioRuta = user; IdSupervisor = "S"; DatFechaRuta = DateTime.Now;
                var ds = new DataSet();
                ObtenerPaqueteRuta(ref ds);
                return ds;
            }
        }

        /// <summary>
        /// ia and ib are config item ids; ib also gets a route override.
        /// </summary>
        string c = Db.NewId("C"), r = Db.NewId("R"), u = Db.NewId("U"), s = Db.NewId("S"), ia = Db.NewId("I"), ib = Db.NewId("I");

        /// <summary>Company settings, one overridden for the route, the route's invoice series with a remark, two password changes.</summary>
        void Seed()
        {
            // expiration_day 30 and password_length 8 are what the route package must copy.
            Db.Exec($"insert into t_system_company(system_company_id, description, user_db, expiration_day, password_length) values ('{c}', 'Ixdenex', 'esfa.dbo', 30, 8)");
            Db.Exec($"insert into t_route(system_company_id, route_id, sale_employee_id, warehouse_id, location, discount_code, supervisor) values ('{c}', '{r}', '{u}', 'W', 'L', '1', 'S')");
            Db.Exec($"insert into t_user(user_id, first_name, user_type) values ('{u}', 'Ana', 'H')");
            // GF_Establecimiento is seeded as '1', yet the package test expects '7', the remark of
            // the route's invoice series.
            Db.Exec($"insert into t_config(system_company_id, item_id, value) values ('{c}', 'GF_Establecimiento', '1'), ('{c}', '{ia}', 'a'), ('{c}', '{ib}', 'b')");
            Db.Exec($"insert into t_config_x_route(system_company_id, route_id, item_id, value) values ('{c}', '{r}', '{ib}', 'rb')");
            Db.Exec($"insert into t_serie(serie_id, serie_type, system_company_id, name, remark) values ('{s}', 'IN', '{c}', 'Facturas', '7')");
            Db.Exec($"insert into t_serie_x_t_route(system_company_id, route_id, serie_id, serie_type) values ('{c}', '{r}', '{s}', 'IN')");
            // Two changes by the same user. The second, with doc_entry 2, is the later one and the
            // only one expected.
            Db.Exec($"insert into t_password_log(doc_entry, system_company_id, login_user_id, owner_user_id, date_time, old_password, new_password) values " +
                    $"(1, '{c}', '{u}', '{u}', '2026-01-01', 'a', 'b'), (2, '{c}', '{u}', '{u}', '2026-02-01', 'b', 'c')");
        }


        [Fact]
        public void Get_initial_route_stops_at_the_licence_check()
        {
            Seed();
            RefusedForLicence(InitialRoute("WsEsfa3Ixdenex", u), r);
        }

        [Fact]
        public void Get_package_filters_send_the_company_settings_with_the_routes_own_and_the_invoice_series_remark()
        {
            Seed();
            var ds = GetPackage("WsEsfa3Ixdenex", u, Db.NewId("HH"), r, c, "filters", "promos");
            Assert.DoesNotContain("ERR", Col(ds.Tables["t_result"], "result_type"));
            // ToDictionary throws on a repeated item_id. A route override sent beside the company
            // value would therefore fail here.
            var cfg = ds.Tables["t_config"].Rows.Cast<DataRow>().Where(x => x["system_company_id"].ToString() == c)
                .ToDictionary(x => x["item_id"].ToString(), x => x["value"].ToString());
            // Three keys: the route's 'rb' replaces the company's 'b' for ib rather than adding a
            // row.
            Assert.Equal(3, cfg.Count);
            Assert.Equal("7", cfg["GF_Establecimiento"]);
            Assert.Equal("a", cfg[ia]);
            Assert.Equal("rb", cfg[ib]);
        }

        [Fact]
        public void Route_package_adds_the_users_last_password_change_and_the_company_password_rules()
        {
            Seed();
            InProcess.Context();
            var ds = new Behind().Route(c, r, u);
            var log = ds.Tables["t_password_log"];
            // Only one log row, the latest, with new password "c".
            Assert.Equal(1, log.Rows.Count);
            Assert.Equal("2", log.Rows[0]["doc_entry"].ToString());
            Assert.Equal("c", log.Rows[0]["new_password"]);
            var co = ds.Tables["t_system_company"].Rows[0];
            Assert.Equal("30", co["expiration_day"].ToString());
            Assert.Equal("8", co["password_length"].ToString());
        }
    }
}
