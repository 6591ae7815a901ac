/*
 * Tests WsEsfa3Braretia over SOAP and, in process, through a Behind subclass that sets the fields
 * filled in after the licence check. get_initial_route is expected to stop at that check with one
 * ERR result. The customer and invoice builders, reached directly, must return the route's
 * customers and its open invoices with their lines. get_package for the customers set must return
 * the seeded customers without errors.
 */
using System;
using System.Data;
using System.Linq;
using EsfaServicio.WebServices.Esfa3;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3BraretiaTests
    {
        /// <summary>The endpoint's class, with the fields get_initial_route sets after the licence check.</summary>
        class Behind : WsEsfa3Braretia
        {
            /// <summary>
            /// Unlike the Agr subclass, this one also sets the warehouse, location, price list and
            /// route date, which these builders read.
            /// </summary>
            public Behind(string c, string r, string u) { IdEmpresa = c; IdRuta = r; IdUsuarioRuta = u; UsuarioDb = "esfa.dbo"; IdBodega = "W" + r; Ubicacion = "L"; IdListaPrecios = "P" + r; DatFechaRuta = DateTime.Now; }
            public DataSet Customers() { var ds = new DataSet(); ObtenerPaqueteCliente(ref ds); return ds; }
            /// <summary>
            /// No status row is passed to get_invoices here.
            /// </summary>
            public DataSet Invoices() { var ds = new DataSet(); get_invoices(IdRuta, ref ds, null); return ds; }
        }

        string c = Db.NewId("C"), r = Db.NewId("R"), u = Db.NewId("U"), k1 = Db.NewId("K"), k2 = Db.NewId("K");

        [Fact]
        public void Get_initial_route_stops_at_the_licence_check()
        {
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new string[0]);
            var result = Esfa3Kit.Results(Esfa3Kit.InitialRoute("WsEsfa3Braretia", u)).Single();
            Assert.StartsWith("ERR ", result);
            // Only the start and the end of the message are fixed; any text between them is
            // allowed.
            Assert.EndsWith("Licencia no valida para el dispositivo en la ruta " + r, result);
        }

        [Fact]
        public void Behind_the_check_customers_start_unattended_and_invoices_are_the_routes_open_ones_with_their_lines()
        {
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new string[0]);
            int e = Math.Abs(Guid.NewGuid().GetHashCode() / 4);
            // Only e and e+1 are open and not cancelled; e+2 is cancelled and e+3 is closed. Their
            // salesman codes differ, yet both are expected, so no salesman filter applies.
            Db.Exec($"insert into t_invoice_erp(system_company_id, doc_entry, doc_num, card_code, slp_code, canceled, doc_status) values " +
                    $"('{c}', {e}, 1, '{k1}', 'A', 'N', 'O'), ('{c}', {e + 1}, 2, '{k2}', 'B', 'N', 'O'), ('{c}', {e + 2}, 3, '{k1}', 'A', 'Y', 'O'), ('{c}', {e + 3}, 4, '{k2}', 'A', 'N', 'C')");
            // Each invoice gets one line I{n}, so only I0 and I1, the lines of the two invoices
            // sent, may come back.
            for (int i = 0; i < 4; i++) Db.Exec($"insert into t_invoice_erp_row(system_company_id, doc_entry, line_num, item_code) values('{c}', {e + i}, 0, 'I{i}')");
            InProcess.Context();
            var behind = new Behind(c, r, u);

            var ds = behind.Customers();
            Assert.Equal(Esfa3Kit.Set(k1, k2), Esfa3Kit.Col(ds, "t_customers_x_t_route", "customer_id"));
            // Every customer on the route starts with attended set to 'N'.
            Assert.Equal(new[] { "N", "N" }, Esfa3Kit.Col(ds, "t_customers_x_t_route", "attended"));
            Assert.Equal(Esfa3Kit.Set(k1, k2), Esfa3Kit.Col(ds, "t_customer", "customer_id"));

            var inv = behind.Invoices();
            Assert.Equal(Esfa3Kit.Set(e.ToString(), (e + 1).ToString()), Esfa3Kit.Col(inv, "t_invoice", "doc_entry"));
            Assert.Equal(new[] { "I0", "I1" }, Esfa3Kit.Col(inv, "t_invoice_row", "item_code"));
        }

        [Fact]
        public void Get_package_sends_the_routes_customers()
        {
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new string[0]);
            // The handheld id is a fresh value, and the customers set still returns the route's
            // two customers without error.
            var ds = Esfa3Kit.GetPackage("WsEsfa3Braretia", u, Db.NewId("HH"), r, c, "customers");
            Assert.DoesNotContain(Esfa3Kit.Results(ds), x => x.StartsWith("ERR"));
            Assert.Equal(Esfa3Kit.Set(k1, k2), Esfa3Kit.Col(ds, "t_customer", "customer_id"));
        }
    }
}
