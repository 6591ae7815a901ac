/*
 * Runs the WsAutoAgr endpoint against seeded rows, with a customer id doubling as the route id.
 * Each test inserts customers, route links and prices with SQL, then calls get_initial_route or
 * get_package over SOAP. It then checks both the rows the call wrote and the DataSet it returned.
 * Two tests cover first-load setup of the route, its series and printer, including a failed setup
 * that leaves nothing behind and can be retried. One test covers refusing an unknown id, and one
 * fetches a named set once the route exists.
 */
using System;
using System.Data;
using System.Globalization;
using System.Linq;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsAutoAgrTests
    {
        [Fact]
        public void First_load_of_a_customer_id_creates_its_route_series_and_printer_and_returns_the_package()
        {
            // The MILAVO company row is inserted only when it is absent, so every test can run
            // first and they all share one row.
            Db.Exec("IF NOT EXISTS (select 1 from t_system_company where system_company_id = 'MILAVO') insert into t_system_company(system_company_id, description, user_db) values('MILAVO', 'Milavo', 'esfa.dbo')");
            string k = Db.NewId("AA"), hh = Db.NewId("HH"), i1 = Db.NewId("I"), i2 = Db.NewId("I");
            // Both customers share price list L{k}, but only k may come back in t_customer, so
            // O{k} shows that the package is limited to the caller's own customer.
            Db.Exec($"insert into t_customer(system_company_id, customer_id, name, price_list) values('MILAVO', '{k}', 'Cliente', 'L{k}'), ('MILAVO', 'O{k}', 'Otro', 'L{k}')");
            // Routes RA{k} and RB{k} each list customer k, and the returned t_customers_x_t_route
            // must hold exactly those two route ids, in that order.
            foreach (var r in new[] { "RA", "RB" })
                Db.Exec($"insert into t_customers_x_t_route(system_company_id, route_id, customer_id) values('MILAVO', '{r}{k}', '{k}')");
            foreach (var i in new[] { i1, i2 })
                Db.Exec($"insert into esfa_discount_price_date(discount_code, part_id, selling_um, default_unit_price, change_date, status) values('L{k}', '{i}', 'UN', 3, getdate(), 'A')");

            var ds = Esfa3Kit.InitialRoute("WsAutoAgr", k, hh);

            // The new route row takes the customer id as route_id and stores the handheld id that
            // was passed in.
            Assert.Equal(hh, Db.Scalar($"select hh_id from t_route where route_id = '{k}' and system_company_id = 'MILAVO'"));
            // Series links are counted only where a matching t_serie row exists for the same
            // company, so nine complete series are required.
            Assert.Equal(9L, Convert.ToInt64(Db.Scalar($"select count(*) from t_serie_x_t_route s join t_serie t on t.serie_id = s.serie_id and t.system_company_id = s.system_company_id where s.route_id = '{k}'")));
            Assert.Equal("NA", Db.Scalar($"select print_id from t_print_x_route where route_id = '{k}'"));
            var cxr = ds.Tables["t_customers_x_t_route"];
            Assert.Equal(new[] { "RA" + k, "RB" + k }, Esfa3Kit.Col(ds, "t_customers_x_t_route", "route_id"));
            // date_created must equal today's local date as a yyyy-MM-dd string, not a DateTime
            // value.
            Assert.All(cxr.Rows.Cast<DataRow>(), r => Assert.Equal(DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), r["date_created"]));
            Assert.Equal(Esfa3Kit.Set(i1, i2), Esfa3Kit.Col(ds, "t_discount_price_date", "part_id").Where(p => p == i1 || p == i2));
            Assert.Equal(new[] { k }, Esfa3Kit.Col(ds, "t_customer", "customer_id"));
        }

        [Fact]
        public void A_setup_insert_that_fails_on_the_first_load_leaves_no_route_and_the_next_load_creates_it_whole()
        {
            Db.Exec("IF NOT EXISTS (select 1 from t_system_company where system_company_id = 'MILAVO') insert into t_system_company(system_company_id, description, user_db) values('MILAVO', 'Milavo', 'esfa.dbo')");
            string k = Db.NewId("AF");
            Db.Exec($"insert into t_customer(system_company_id, customer_id, name, price_list) values('MILAVO', '{k}', 'Cliente', 'L{k}')");
            // An existing NC link for route k makes one of the first-load link inserts collide.
            Db.Exec($"insert into t_serie_x_t_route(serie_type, serie_id, route_id, system_company_id) values ('NC', 'NC{k}', '{k}', 'MILAVO')");

            // The fault text names insert_route_values, the setup step that failed.
            Assert.Contains("insert_route_values", Soap.Call("WsAutoAgr", "get_initial_route", "strUserId", k, "strPassword", "x", "strHhId", "H").ToString());
            // Routes and series for k are summed, so a single leftover row of either kind fails
            // the test.
            Assert.Equal(0L, Convert.ToInt64(Db.Scalar($"select count(*) from t_route where route_id = '{k}'")) + Convert.ToInt64(Db.Scalar($"select count(*) from t_serie where serie_id like '%{k}'")));

            // Removing the blocking link is all the retry needs; the second load then creates all
            // nine series.
            Db.Exec($"delete from t_serie_x_t_route where route_id = '{k}'");
            Soap.Result("WsAutoAgr", "get_initial_route", "strUserId", k, "strPassword", "x", "strHhId", "H");
            Assert.Equal(9L, Convert.ToInt64(Db.Scalar($"select count(*) from t_serie where serie_id like '%{k}'")));
        }

        [Fact]
        public void An_id_that_is_neither_route_nor_customer_is_refused()
        {
            // This id has no route and no customer row, so the call returns a fault whose text
            // contains "acceso denegado".
            var fault = Soap.Call("WsAutoAgr", "get_initial_route", "strUserId", Db.NewId("NO"), "strPassword", "x", "strHhId", "H");
            Assert.Contains("acceso denegado", fault.ToString());
        }

        [Fact]
        public void Get_package_returns_the_requested_sets_of_the_customer_route()
        {
            string k = Db.NewId("AP"), hh = Db.NewId("HH");
            Db.Exec("IF NOT EXISTS (select 1 from t_system_company where system_company_id = 'MILAVO') insert into t_system_company(system_company_id, description, user_db) values('MILAVO', 'Milavo', 'esfa.dbo')");
            Db.Exec($"insert into t_customer(system_company_id, customer_id, name, price_list) values('MILAVO', '{k}', 'Cliente', 'L{k}')");
            // The initial load runs first so that route k exists before get_package asks for its
            // sets.
            Soap.Result("WsAutoAgr", "get_initial_route", "strUserId", k, "strPassword", "x", "strHhId", hh);
            foreach (var c in new[] { "R1", "R2" })
            {
                // doc_entry is the absolute hash of a fresh GUID, to keep it apart from rows other
                // tests insert.
                Db.Exec($"insert into t_return(system_company_id, doc_entry, card_code, doc_status, doc_num) values('MILAVO', {Math.Abs(Guid.NewGuid().GetHashCode())}, '{c}{k}', 'O', 1)");
                Db.Exec($"insert into t_customers_x_t_route(system_company_id, route_id, customer_id) values('MILAVO', '{k}', '{c}{k}')");
            }

            // Only the sale_orders set is requested; the returned t_return rows come from the
            // returns of customers linked to route k.
            var ds = Esfa3Kit.GetPackage("WsAutoAgr", k, hh, k, "MILAVO", "sale_orders");

            Assert.Equal(new[] { "R1" + k, "R2" + k }, Esfa3Kit.Col(ds, "t_return", "card_code").Where(c => c.EndsWith(k)));
            // The result table holds exactly one row, which reports that t_return was sent for
            // delete and insert.
            Assert.Equal(new[] { "DELETEINSERT t_return Se envio t_return Para Eliminar y Actualizar" }, Esfa3Kit.Results(ds));
        }
    }
}
