/*
 * Verifies one service's refusal of the initial load. Its package for invoices, price list and
 * item groups must send only the open, uncancelled ERP invoice, with ref2 ERP. It must also send
 * every customer's price, every route product's dated price, and the seeded item group with its
 * detail.
 */
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3TalleDexTests
    {
        const string Svc = "WsEsfa3TalleDex";

        [Fact]
        public void Initial_route_is_refused_and_the_package_sends_ERP_invoices_customer_prices_and_item_groups()
        {
            var r = Esfa3Kit.NewRoute();
            var customers = Esfa3Kit.Customers(r);
            var items = Esfa3Kit.Products(r);
            string group = Db.NewId("G"), open = Esfa3Kit.Number(), canceled = Esfa3Kit.Number();
            foreach (var c in customers)
                Db.Exec("insert into t_customer_discount(cardcode, itemcode, price) values ('" + c + "', '" + items[0] + "', 3)");
            Db.Exec("insert into t_invoice_erp(doc_entry, system_company_id, card_code, canceled, doc_status) values (" + open + ", '" + r.Company + "', '" + customers[0] + "', 'N', 'O')");
            // This invoice is cancelled, so only the open one may be sent.
            Db.Exec("insert into t_invoice_erp(doc_entry, system_company_id, card_code, canceled, doc_status) values (" + canceled + ", '" + r.Company + "', '" + customers[1] + "', 'Y', 'O')");
            Db.Exec("insert into t_item_group(id) values ('" + group + "')");
            Db.Exec("insert into t_item_group_detail(item_id) values ('" + items[0] + "')");

            Assert.Contains("Licencia no valida", Esfa3Kit.Error(Esfa3Kit.InitialRoute(Svc, r)));

            var ds = Esfa3Kit.Package(Svc, r, "invoices", "price_list", "item_group");
            Esfa3Kit.NoErrors(ds);
            Assert.Equal(new[] { open }, Esfa3Kit.Column(ds, "t_invoice", "doc_entry"));
            Assert.Equal(new[] { "ERP" }, Esfa3Kit.Column(ds, "t_invoice", "ref2"));
            // The cardcode values come back under card_code, one row per customer.
            Assert.Equal(customers, Esfa3Kit.Column(ds, "t_customer_discount", "card_code"));
            // Both route products appear, although only items[0] has customer prices.
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_discount_price_date", "part_id"));
            Assert.Contains(group, Esfa3Kit.Column(ds, "t_item_group", "id"));
            Assert.Contains(items[0], Esfa3Kit.Column(ds, "t_item_group_detail", "item_id"));
        }
    }
}
