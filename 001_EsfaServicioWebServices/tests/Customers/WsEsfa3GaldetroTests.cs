/*
 * Tests for WsEsfa3Galdetro. The SOAP get_initial_route must be refused with an ERR line about the
 * device licence. The price-list builder behind that check is run in process through the Behind
 * subclass. get_package is checked for the open invoices it sends. Rows are seeded through
 * Esfa3Kit.Seed with ids that are fresh for each test instance.
 */
using System;
using System.Data;
using System.Linq;
using EsfaServicio.WebServices.Esfa3;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3GaldetroTests
    {
        /// <summary>The endpoint's class, with the fields get_initial_route sets after the licence check.</summary>
        class Behind : WsEsfa3Galdetro
        {
            /// <summary>
            /// Unlike the GP test's helper, this leaves IdSupervisor unset. Warehouse and price
            /// list are again derived from the route id.
            /// </summary>
            public Behind(string c, string r, string u) { IdEmpresa = c; IdRuta = r; IdUsuarioRuta = u; UsuarioDb = "esfa.dbo"; IdBodega = "W" + r; Ubicacion = "L"; IdListaPrecios = "P" + r; DatFechaRuta = DateTime.Now; }
            public DataSet PriceLists() { var ds = new DataSet(); ObtenerPaqueteListaPrecio(ref ds); return ds; }
        }

        string c = Db.NewId("C"), r = Db.NewId("R"), u = Db.NewId("U"), k1 = Db.NewId("K"), k2 = Db.NewId("K");

        [Fact]
        public void Get_initial_route_stops_at_the_licence_check()
        {
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new string[0]);
            var result = Esfa3Kit.Results(Esfa3Kit.InitialRoute("WsEsfa3Galdetro", u)).Single();
            // Only the ERR prefix and the message tail are fixed, leaving the text between them
            // free.
            Assert.StartsWith("ERR ", result);
            Assert.EndsWith("Licencia no valida para el dispositivo en la ruta " + r, result);
        }

        [Fact]
        public void Behind_the_check_the_price_lists_carry_the_route_customers_discounts()
        {
            string i1 = Db.NewId("I"), i2 = Db.NewId("I");
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new[] { i1, i2 });
            // The third discount is for a customer off the route and is expected to be left out.
            Db.Exec($"insert into t_customer_discount(item_code, card_code, price, discount) values('{i1}', '{k1}', 10, 1), ('{i2}', '{k2}', 20, 2), ('{i1}', '{Db.NewId("K")}', 30, 3)");
            InProcess.Context();

            var ds = new Behind(c, r, u).PriceLists();

            // Card code and item code are joined per row and sorted ordinally, so k1+i1 and k2+i2
            // must be the only pairs.
            Assert.Equal(Esfa3Kit.Set(k1 + i1, k2 + i2), ds.Tables["t_customer_discount"].Rows.Cast<DataRow>().Select(x => x["CARD_CODE"] + "" + x["ITEM_CODE"]).OrderBy(x => x, StringComparer.Ordinal));
            Assert.Equal(Esfa3Kit.Set(i1, i2), Esfa3Kit.Col(ds, "t_discount_price_date", "part_id"));
        }

        [Fact]
        public void Get_package_sends_the_open_invoices_of_known_salesmen()
        {
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new string[0]);
            // Dividing by 4 before Math.Abs keeps the hash away from int.MinValue, where Math.Abs
            // throws, and leaves room for e + 2. A hash of -2000000000 gives 500000000.
            int e = Math.Abs(Guid.NewGuid().GetHashCode() / 4);
            // The first two invoices carry "V" plus the user id as salesman code, the third a
            // fresh code. Only the first two doc entries are expected back.
            Db.Exec($"insert into t_invoice_erp(system_company_id, doc_entry, doc_num, card_code, slp_code, canceled, doc_status) values " +
                    $"('{c}', {e}, 1, '{k1}', 'V{u}', 'N', 'O'), ('{c}', {e + 1}, 2, '{k2}', 'V{u}', 'N', 'O'), ('{c}', {e + 2}, 3, '{k1}', '{Db.NewId("V")}', 'N', 'O')");

            var ds = Esfa3Kit.GetPackage("WsEsfa3Galdetro", u, Db.NewId("HH"), r, c, "invoices");

            Assert.DoesNotContain(Esfa3Kit.Results(ds), x => x.StartsWith("ERR"));
            Assert.Equal(Esfa3Kit.Set(e.ToString(), (e + 1).ToString()), Esfa3Kit.Col(ds, "t_invoice", "doc_entry"));
            // Both invoices come marked "ERP" in ref2.
            Assert.Equal(new[] { "ERP", "ERP" }, Esfa3Kit.Col(ds, "t_invoice", "ref2"));
        }
    }
}
