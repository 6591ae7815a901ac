/*
 * Tests the WsEsfa3Zenvono endpoint. Stock rows are tied to the route, and the package is expected
 * to send them along with volume discounts, only the 'R' and 'O' inventory lists of the route's
 * user, and only the invoices of that user's seller code. A second test runs a CL004 route, whose
 * stock is taken by location even when the warehouse differs.
 */
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3ZenvonoTests
    {
        const string Svc = "WsEsfa3Zenvono";

        [Fact]
        public void Initial_route_is_refused_and_the_package_sends_route_stock_volume_discounts_open_lists_and_the_sellers_invoices()
        {
            var r = Esfa3Kit.NewRoute();
            var customers = Esfa3Kit.Customers(r);
            var items = Esfa3Kit.Products(r);
            // Assigns the products' stock rows to this route so they count as route stock.
            Db.Exec("update esfa_producto_x_ubicacion set route_id = '" + r.Id + "' where part_id in ('" + string.Join("','", items) + "')");
            // The number in other is used twice: once for a closed inventory list and once for an
            // invoice from another seller. Both must be left out.
            string list = Esfa3Kit.Number(), invoice = Esfa3Kit.Number(), other = Esfa3Kit.Number();
            foreach (var item in items)
                Db.Exec("insert into t_volume_discount(itemid, listnum, amount, price, cardcode) values ('" + item + "', '" + r.PriceList + "', 10, 9, '" + customers[0] + "')");
            Db.Exec("insert into v_inventory_list_erp(doc_entry, system_company_id, doc_status, warehouse_user) values (" + list + ", '" + r.Company + "', 'R', '" + r.User + "')");
            Db.Exec("insert into v_inventory_list_erp(doc_entry, system_company_id, doc_status, warehouse_user) values (" + other + ", '" + r.Company + "', 'C', '" + r.User + "')");
            Db.Exec("insert into t_invoice_erp(doc_entry, system_company_id, card_code, canceled, doc_status, slp_code) values (" + invoice + ", '" + r.Company + "', '" + customers[0] + "', 'N', 'O', '" + r.User + "')");
            // This invoice belongs to seller 'NOBODY', so only the first invoice is expected.
            Db.Exec("insert into t_invoice_erp(doc_entry, system_company_id, card_code, canceled, doc_status, slp_code) values (" + other + ", '" + r.Company + "', '" + customers[1] + "', 'N', 'O', 'NOBODY')");

            Assert.Contains("Licencia no valida", Esfa3Kit.Error(Esfa3Kit.InitialRoute(Svc, r)));

            var ds = Esfa3Kit.Package(Svc, r, "items", "price_list", "invoices");
            Esfa3Kit.NoErrors(ds);
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_item", "item_id"));
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_item_x_warehouse", "item_id"));
            Assert.Equal(new[] { list }, Esfa3Kit.Column(ds, "t_inventory_list_erp", "doc_entry"));
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_volume_discount", "item_id"));
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_discount_price_date", "part_id"));
            Assert.Equal(new[] { invoice }, Esfa3Kit.Column(ds, "t_invoice", "doc_entry"));

            // the open lists of a user whose id has an apostrophe
            string open = Esfa3Kit.Number();
            // The user id now contains an apostrophe. Every SQL literal below doubles it. The
            // package must still find the user's open list, whose warehouse_user matches the new
            // user's vendedor_id 'V' plus the number.
            r.User = "O'" + r.User;
            Db.Exec("insert into t_user(user_id, first_name, vendedor_id) values ('" + r.User.Replace("'", "''") + "', 'user', 'V" + open + "')");
            Db.Exec("update t_route set sale_employee_id = '" + r.User.Replace("'", "''") + "' where route_id = '" + r.Id + "'");
            Db.Exec("insert into v_inventory_list_erp(doc_entry, system_company_id, doc_status, warehouse_user) values (" + open + ", '" + r.Company + "', 'O', 'V" + open + "')");
            ds = Esfa3Kit.Package(Svc, r, "items");
            Esfa3Kit.NoErrors(ds);
            // Only the 'O' list of the new user is expected. The earlier 'R' list names the
            // previous user.
            Assert.Equal(new[] { open }, Esfa3Kit.Column(ds, "t_inventory_list_erp", "doc_entry"));
        }

        [Fact]
        public void A_CL004_route_takes_stock_by_location_from_any_warehouse()
        {
            var r = Esfa3Kit.NewRoute("CL004");
            var items = Esfa3Kit.Products(r);
            // Moving items[1]'s stock row to warehouse 'ANY' must not drop it. The warehouse ids
            // are compared in order, 'ANY' first and then the route's warehouse.
            Db.Exec("update esfa_producto_x_ubicacion set warehouse_id = 'ANY' where part_id = '" + items[1] + "'");

            var ds = Esfa3Kit.Package(Svc, r, "items");
            Esfa3Kit.NoErrors(ds);
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_item", "item_id"));
            Assert.Equal(new[] { "ANY", r.Warehouse }, Esfa3Kit.Column(ds, "t_item_x_warehouse", "warehouse_id"));
        }
    }
}
