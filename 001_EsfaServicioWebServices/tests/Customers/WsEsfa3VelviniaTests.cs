/*
 * Tests the WsEsfa3Velvinia endpoint through the Esfa3Kit helpers. Each test creates a fresh
 * route, seeds database rows with Db.Exec and only then calls the service, because the service
 * reads those rows. The tests expect get_initial_route to end in a licence refusal, but package
 * requests still return data. The sale-orders set is requested in a separate package from the
 * other sets, and its results are checked on their own.
 */
using System;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3VelviniaTests
    {
        /// <summary>
        /// Every Esfa3Kit call in this class passes this endpoint name, so each call reaches this
        /// service.
        /// </summary>
        const string Svc = "WsEsfa3Velvinia";

        [Fact]
        public void Initial_route_is_refused_and_its_own_package_sends_stock_customer_prices_and_the_sellers_ERP_documents()
        {
            var r = Esfa3Kit.NewRoute();
            var customers = Esfa3Kit.Customers(r);
            var items = Esfa3Kit.Products(r);
            // Each call to Number gives one document number. The later assertions match these
            // numbers against doc_entry columns, so each one names exactly one seeded document.
            string invoice = Esfa3Kit.Number(), note = Esfa3Kit.Number(), payment = Esfa3Kit.Number(), order = Esfa3Kit.Number();
            // Every customer gets a discount row for items[1]. The package's t_customer_discount
            // card_code column is therefore expected to equal the customer list.
            foreach (var c in customers)
                Db.Exec("insert into t_customer_discount(cardcode, itemcode, price, discount) values ('" + c + "', '" + items[1] + "', 3, 1)");
            Db.Exec("insert into t_invoice_erp(doc_entry, system_company_id, card_code, slp_code) values (" + invoice + ", '" + r.Company + "', '" + customers[0] + "', '" + r.User + "')");
            Db.Exec("insert into t_credit_note_erp(doc_entry, card_code, doc_status) values (" + note + ", '" + customers[1] + "', 'O')");
            Db.Exec("insert into t_payment_erp(doc_entry, card_code, doc_status) values (" + payment + ", '" + customers[0] + "', 'O')");
            // This payment of customers[0] has status 'C'. Only the open payment is expected in
            // t_payment, so this closed row must be left out.
            Db.Exec("insert into t_payment_erp(doc_entry, card_code, doc_status) values (" + Esfa3Kit.Number() + ", '" + customers[0] + "', 'C')");
            // slp_code is padded with spaces around the user id. The order is still expected in
            // the history, so the seller match has to tolerate those spaces.
            Db.Exec("insert into t_sale_order_erp(doc_entry, system_company_id, card_code, slp_code, doc_total) values (" + order + ", '" + r.Company + "', '" + customers[0] + "', ' " + r.User + " ', 15)");
            Db.Exec("insert into t_sale_order_row_erp(doc_entry, item_code, quantity, slp_code) values (" + order + ", '" + items[0] + "', 2, '" + r.User + "')");

            // The licence check fails, yet the package calls below still return data, so the check
            // does not block them.
            Assert.Contains("Licencia no valida", Esfa3Kit.InitialRouteFault(Svc, r));

            var ds = Esfa3Kit.Package(Svc, r, "items", "customers", "price_list", "invoices");
            Esfa3Kit.NoErrors(ds);
            // Assert.Equal compares sequences element by element, so the rows must come back in
            // the same order Products returned the items.
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_item_x_warehouse", "item_id"));
            Assert.Contains(items[1], Esfa3Kit.Column(ds, "t_item", "item_id"));
            Assert.Equal(customers, Esfa3Kit.Column(ds, "t_customers_x_t_route", "customer_id"));
            Assert.Equal(customers, Esfa3Kit.Column(ds, "t_customer", "customer_id"));
            Assert.Equal(customers, Esfa3Kit.Column(ds, "t_customer_discount", "card_code"));
            Assert.Equal(new[] { invoice }, Esfa3Kit.Column(ds, "t_invoice", "doc_entry"));
            // The credit-note and payment tables name their column in upper case as DOC_ENTRY, and
            // Column is given that exact name.
            Assert.Equal(new[] { note }, Esfa3Kit.Column(ds, "t_credit_note", "DOC_ENTRY"));
            Assert.Equal(new[] { payment }, Esfa3Kit.Column(ds, "t_payment", "DOC_ENTRY"));

            var orders = Esfa3Kit.Package(Svc, r, "sale_orders");
            Esfa3Kit.NoErrors(orders);
            Assert.Equal(new[] { order }, Esfa3Kit.Column(orders, "t_sale_order_history", "doc_entry"));
            Assert.Equal(new[] { items[0] }, Esfa3Kit.Column(orders, "t_inventory_list_detail", "item_id"));
            // The single inventory-list row is expected to read "15" in serie_type, which is the
            // doc_total of the seeded order.
            Assert.Equal(new[] { "15" }, Esfa3Kit.Column(orders, "t_inventory_list", "serie_type"));
        }

        /// <summary>
        /// Two initial-route calls in a row must both be refused. Afterwards there must still be
        /// exactly eight series and eight route links, so the creation on first load happens only
        /// once.
        /// </summary>
        [Fact]
        public void First_load_creates_the_route_series_and_printer_once_before_the_licence_check()
        {
            var r = Esfa3Kit.NewRoute();
            for (int i = 0; i < 2; i++)
                Assert.Contains("Licencia no valida", Esfa3Kit.InitialRouteFault(Svc, r));

            // A serie_id is a two-character prefix followed by the route id. The like pattern '__'
            // plus the id counts only this route's series under 'localhost'.
            Assert.Equal(8, Convert.ToInt32(Db.Scalar("select count(*) from t_serie where system_company_id = 'localhost' and serie_id like '__" + r.Id + "'")));
            Assert.Equal(8, Convert.ToInt32(Db.Scalar("select count(*) from t_serie_x_t_route where route_id = '" + r.Id + "'")));
            Assert.Equal("NA", Db.Scalar("select print_id from t_print_x_route where system_company_id = 'localhost' and route_id = '" + r.Id + "'"));
        }

        /// <summary>
        /// A pre-existing SU link collides with the one that first load inserts. The call must then
        /// report insert_route_values and leave no t_serie row for the route, so the series
        /// creation is undone as a whole.
        /// </summary>
        [Fact]
        public void A_series_link_that_fails_on_the_first_load_leaves_none_of_the_routes_series()
        {
            var r = Esfa3Kit.NewRoute();
            Db.Exec("insert into t_serie_x_t_route(serie_type, serie_id, route_id, system_company_id) values ('SU', 'SU" + r.Id + "', '" + r.Id + "', 'localhost')");

            Assert.Contains("insert_route_values", Esfa3Kit.InitialRouteFault(Svc, r));
            Assert.Equal(0, Convert.ToInt32(Db.Scalar("select count(*) from t_serie where serie_id like '__" + r.Id + "'")));
        }

        [Fact]
        public void A_DEPANDROID_route_gets_no_route_customers_and_no_ERP_documents()
        {
            var r = Esfa3Kit.NewRoute();
            var customers = Esfa3Kit.Customers(r);
            // Giving the user the DEPANDROID role for the company is what changes the package.
            // Customers are still sent, but the route-customer links stay empty and no t_invoice
            // table appears at all.
            Db.Exec("insert into t_user_x_t_system_company(system_company_id, user_id, role_id, role_type) values ('" + r.Company + "', '" + r.User + "', 'DEPANDROID', 'H')");
            Db.Exec("insert into t_invoice_erp(doc_entry, system_company_id, card_code, slp_code) values (" + Esfa3Kit.Number() + ", '" + r.Company + "', '" + customers[0] + "', '" + r.User + "')");

            var ds = Esfa3Kit.Package(Svc, r, "customers", "invoices");
            Esfa3Kit.NoErrors(ds);
            Assert.Empty(Esfa3Kit.Column(ds, "t_customers_x_t_route", "customer_id"));
            Assert.Equal(customers, Esfa3Kit.Column(ds, "t_customer", "customer_id"));
            Assert.False(ds.Tables.Contains("t_invoice"));
        }
    }
}
