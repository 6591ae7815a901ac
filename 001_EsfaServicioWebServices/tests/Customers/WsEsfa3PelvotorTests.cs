/*
 * Verifies that one service refuses the initial load. Its package must then send only open,
 * uncancelled ERP invoices of the route's customers, each with ref2 IND, along with the customers
 * and one address row each. The Invoice helper seeds ERP invoices with a fresh number.
 */
using System.Linq;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3PelvotorTests
    {
        const string Svc = "WsEsfa3Pelvotor";

        [Fact]
        public void Initial_route_is_refused_and_the_package_sends_open_ERP_invoices_of_the_route_customers_and_their_addresses()
        {
            var r = Esfa3Kit.NewRoute();
            var customers = Esfa3Kit.Customers(r);
            foreach (var c in customers)
                Db.Exec("insert into t_address_x_customer(customer_id, system_company_id, address, name) values ('" + c + "', '" + r.Company + "', 'a', 'n')");
            // Only these two invoices are open and not cancelled. They are sorted to match the
            // order in which the assertion expects the returned doc_entry values.
            var open = new[] { Invoice(r, customers[0], "N", "O"), Invoice(r, customers[1], "N", "O") }.OrderBy(x => x).ToArray();
            // A cancelled but open invoice, and a closed one that is not cancelled; both must be
            // left out.
            Invoice(r, customers[0], "Y", "O");
            Invoice(r, customers[1], "N", "C");

            Assert.Contains("Licencia no valida", Esfa3Kit.Error(Esfa3Kit.InitialRoute(Svc, r)));

            var ds = Esfa3Kit.Package(Svc, r, "invoices", "customers");
            Esfa3Kit.NoErrors(ds);
            Assert.Equal(open, Esfa3Kit.Column(ds, "t_invoice", "doc_entry"));
            // Every invoice sent carries ref2 IND.
            Assert.Equal(new[] { "IND", "IND" }, Esfa3Kit.Column(ds, "t_invoice", "ref2"));
            Assert.Equal(customers, Esfa3Kit.Column(ds, "t_customer", "customer_id"));
            Assert.Equal(customers, Esfa3Kit.Column(ds, "t_address_x_customer", "customer_id"));
        }

        /// <summary>
        /// Inserts an ERP invoice for the customer, using one fresh number as both doc_entry and
        /// doc_num. It returns that number so the test can expect it.
        /// </summary>
        static string Invoice(Esfa3Kit.Route r, string customer, string canceled, string status)
        {
            var id = Esfa3Kit.Number();
            Db.Exec("insert into t_invoice_erp(doc_entry, system_company_id, doc_num, card_code, canceled, doc_status, series) values (" + id + ", '" + r.Company + "', " + id + ", '" + customer + "', '" + canceled + "', '" + status + "', 1)");
            return id;
        }
    }
}
