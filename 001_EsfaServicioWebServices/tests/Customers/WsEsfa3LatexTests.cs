/*
 * Tests for WsEsfa3Latex. Seed puts two priced products' stock in warehouses other than the
 * route's. It writes discounts for two route customers and one other, and open invoices of the
 * route's salesman and of an unknown one. get_initial_route is expected to be refused for the
 * licence. get_package is checked for stock from every warehouse, the route customers' discounts
 * and only the known salesman's invoices. All ids come from Db.NewId, fresh for each test
 * instance.
 */
using System;
using System.Data;
using System.Linq;
using Xunit;
using static EsfaServicio.Tests.Customers.Esfa3Kit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3LatexTests
    {
        /// <summary>
        /// pl is the route's price list code and l its location. v is the salesman code of user u.
        /// </summary>
        string c = Db.NewId("C"), r = Db.NewId("R"), u = Db.NewId("U"), l = Db.NewId("L"), pl = Db.NewId("L"), v = Db.NewId("V"),
            p1 = Db.NewId("P"), p2 = Db.NewId("P"), k1 = Db.NewId("K"), k2 = Db.NewId("K"), k3 = Db.NewId("K");

        /// <summary>Stock of two priced products in two other warehouses; discounts for two route customers and one other;
        /// open invoices of a known salesman and of an unknown one.</summary>
        void Seed()
        {
            Db.Exec($"insert into t_system_company(system_company_id, description, user_db) values ('{c}', 'Latex', 'esfa.dbo')");
            Db.Exec($"insert into t_route(system_company_id, route_id, sale_employee_id, warehouse_id, location, discount_code, supervisor) values ('{c}', '{r}', '{u}', 'W', '{l}', '{pl}', 'S')");
            Db.Exec($"insert into t_user(user_id, first_name, vendedor_id, user_type) values ('{u}', 'Ana', '{v}', 'H')");
            Db.Exec($"insert into esfa_producto(producto_id, producto_dsc, stock_um) values ('{p1}', 'Uno', 'UN'), ('{p2}', 'Dos', 'UN')");
            // Stock lies in W1 and W2, not in the route's warehouse 'W', and the test expects both
            // rows to be sent.
            Db.Exec($"insert into esfa_producto_x_ubicacion(part_id, warehouse_id, location_id, qty, is_commited) values ('{p1}', 'W1', 'X1', 5, 1), ('{p2}', 'W2', 'X2', 6, 0)");
            Db.Exec($"insert into esfa_discount_price_date(discount_code, part_id, default_unit_price) values ('{pl}', '{p1}', 1), ('{pl}', '{p2}', 2)");
            Db.Exec($"insert into t_customers_x_t_route(system_company_id, route_id, customer_id, day_, week_) values ('{c}', '{r}', '{k1}', '1', '1'), ('{c}', '{r}', '{k2}', '2', '1')");
            // k3 is not on the route, so its discount must be left out.
            Db.Exec($"insert into t_customer_discount(item_code, card_code, price, discount) values ('{p1}', '{k1}', 10, 1), ('{p2}', '{k2}', 20, 2), ('{p1}', '{k3}', 30, 3)");
            // Invoice 23 has a fresh salesman code and must be left out.
            Db.Exec($"insert into t_invoice_erp(system_company_id, doc_entry, doc_num, card_code, slp_code, canceled, doc_status) values " +
                    $"('{c}', 1, 21, '{k1}', '{v}', 'N', 'O'), ('{c}', 2, 22, '{k2}', '{v}', 'N', 'O'), ('{c}', 3, 23, '{k1}', '{Db.NewId("V")}', 'N', 'O')");
        }



        [Fact]
        public void Get_initial_route_stops_at_the_licence_check()
        {
            Seed();
            RefusedForLicence(InitialRoute("WsEsfa3Latex", u), r);
        }

        [Fact]
        public void Get_package_sends_all_warehouses_stock_the_route_customers_discounts_and_invoices_of_known_salesmen()
        {
            Seed();
            var ds = GetPackage("WsEsfa3Latex", u, Db.NewId("HH"), r, c, "items", "price_list", "invoices");
            Assert.DoesNotContain("ERR", Col(ds.Tables["t_result"], "result_type"));
            // Sorted ordinally by item id so the order of the checks below is fixed.
            var stock = ds.Tables["t_item_x_warehouse"].Rows.Cast<DataRow>().OrderBy(x => (string)x["item_id"], StringComparer.Ordinal).ToList();
            Assert.Equal(Set(p1, p2), stock.Select(x => (string)x["item_id"]));
            Assert.Equal(new[] { "W1", "W2" }, Set(stock.Select(x => (string)x["warehouse_id"]).ToArray()));
            // Every stock row reports the route's location l, though the seeded rows are in X1 and
            // X2.
            Assert.All(stock, x => Assert.Equal(l, x["location_id"]));
            // the column is named as the SQL's alias spells it (stock.Is_Commited AS 'is_commited')
            Assert.Contains("is_commited", ds.Tables["t_item_x_warehouse"].Columns.Cast<DataColumn>().Select(x => x.ColumnName));
            // Only discounts of the seeded items are checked, and of these just k1 and k2 must
            // appear.
            var disc = ds.Tables["T_CUSTOMER_DISCOUNT"].Rows.Cast<DataRow>().Where(x => x["ITEM_CODE"].ToString() == p1 || x["ITEM_CODE"].ToString() == p2);
            Assert.Equal(Set(k1, k2), Set(disc.Select(x => x["CARD_CODE"].ToString()).ToArray()));
            var inv = ds.Tables["t_invoice"].Rows.Cast<DataRow>().Where(x => x["system_company_Id"].ToString() == c).ToList();
            Assert.Equal(new[] { "21", "22" }, inv.Select(x => x["doc_num"].ToString()).OrderBy(x => x));
            // ref2 is "ERP" for both invoices, as in the Galdetro test.
            Assert.All(inv, x => Assert.Equal("ERP", x["ref2"]));
        }
    }
}
