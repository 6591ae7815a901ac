/*
 * Verifies one service's refusal of the initial load, and what its package sends when asked for
 * items, customers, price list and invoices. Stock at location '0' must appear as on_hand, and
 * each customer discount row must come through. An open ERP invoice still yields no t_invoice
 * table.
 */
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3NortaviaTests
    {
        const string Svc = "WsEsfa3Nortavia";

        [Fact]
        public void Initial_route_is_refused_and_the_package_sends_stock_active_customers_and_discounts_but_no_invoices()
        {
            var r = Esfa3Kit.NewRoute();
            var customers = Esfa3Kit.Customers(r);
            // This adds a second customer set. The assertions expect its customers among the route
            // links (three in all) but not in t_customer, which must hold only the first set.
            Esfa3Kit.Customers(r, 1, "1");
            var items = Esfa3Kit.Products(r);
            foreach (var item in items)
            {
                // Each item gets 7 units at location '0' and a discount for the first customer.
                // The on_hand check below expects exactly these 7 per item.
                Db.Exec("insert into esfa_producto_x_ubicacion(part_id, warehouse_id, location_id, qty) values ('" + item + "', '" + r.Warehouse + "', '0', 7)");
                Db.Exec("insert into t_customer_discount(item_code, card_code, price, discount) values ('" + item + "', '" + customers[0] + "', 9, 1)");
            }
            // This invoice is open and not cancelled, so it would qualify. Even so, the package
            // must send no t_invoice table although "invoices" is requested.
            Db.Exec("insert into t_invoice_erp(doc_entry, system_company_id, card_code, canceled, doc_status) values (1, '" + r.Company + "', '" + customers[0] + "', 'N', 'O')");

            Assert.Contains("Licencia no valida", Esfa3Kit.Error(Esfa3Kit.InitialRoute(Svc, r)));

            var ds = Esfa3Kit.Package(Svc, r, "items", "customers", "price_list", "invoices");
            Esfa3Kit.NoErrors(ds);
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_item", "item_id"));
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_item_x_warehouse", "item_id"));
            Assert.Equal(new[] { "7", "7" }, Esfa3Kit.Column(ds, "t_item_x_warehouse", "on_hand"));
            Assert.Equal(customers, Esfa3Kit.Column(ds, "t_customer", "customer_id"));
            Assert.Equal(3, Esfa3Kit.Column(ds, "t_customers_x_t_route", "customer_id").Length);
            // The discount table and its column are looked up in upper case, as the service names
            // them.
            Assert.Contains(items[1], Esfa3Kit.Column(ds, "T_CUSTOMER_DISCOUNT", "ITEM_CODE"));
            Assert.False(ds.Tables.Contains("t_invoice"));
        }
    }
}
