/*
 * Tests for WsEsfa3GP. The SOAP get_initial_route must end in a single ERR result at the licence
 * check. get_package and the in-process Behind subclass show what is sent behind that check.
 * Esfa3Kit.Seed lays down the company, route, user, customers and items for the ids in the fields,
 * which are fresh for each test instance.
 */
using System;
using System.Data;
using System.Linq;
using EsfaServicio.WebServices.Esfa3;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3GPTests
    {
        /// <summary>The endpoint's class, with the fields get_initial_route sets after the licence check.</summary>
        class Behind : WsEsfa3GP
        {
            /// <summary>
            /// Assigns the fields directly, deriving warehouse and price list from the route id.
            /// For a route id R1 the warehouse is "WR1" and the list "PR1".
            /// </summary>
            public Behind(string c, string r, string u) { IdEmpresa = c; IdRuta = r; IdUsuarioRuta = u; UsuarioDb = "esfa.dbo"; IdBodega = "W" + r; Ubicacion = "L"; IdListaPrecios = "P" + r; IdSupervisor = ""; DatFechaRuta = DateTime.Now; }
            public DataSet Products() { var ds = new DataSet(); ObtenerPaqueteProducto(ref ds); return ds; }
        }

        string c = Db.NewId("C"), r = Db.NewId("R"), u = Db.NewId("U"), k1 = Db.NewId("K"), k2 = Db.NewId("K");

        [Fact]
        public void Get_initial_route_stops_at_the_licence_check()
        {
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new string[0]);
            // Single fails unless exactly one result line comes back, and that line must equal the
            // whole licence message.
            var result = Esfa3Kit.Results(Esfa3Kit.InitialRoute("WsEsfa3GP", u)).Single();
            Assert.Equal("ERR get_route_values Licencia no valida para el dispositivo en la ruta " + r, result);
        }

        [Fact]
        public void Behind_the_check_products_come_with_stock_and_the_equipment_of_the_route_customers()
        {
            string i1 = Db.NewId("I"), i2 = Db.NewId("I");
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new[] { i1, i2 });
            // The third card belongs to a customer off the route and must not reach the package.
            Db.Exec($"insert into v_equipment_card(customer) values('{k1}'), ('{k2}'), ('{Db.NewId("K")}')");
            InProcess.Context();

            var ds = new Behind(c, r, u).Products();

            // Stock and item tables may carry other products, so only the seeded ones are
            // compared. Equipment cards are compared whole.
            Assert.Equal(Esfa3Kit.Set(i1, i2), Esfa3Kit.Col(ds, "t_item_x_warehouse", "item_id").Where(i => i == i1 || i == i2));
            Assert.Equal(Esfa3Kit.Set(k1, k2), Esfa3Kit.Col(ds, "t_equipment_card", "customer"));
            Assert.Equal(Esfa3Kit.Set(i1, i2), Esfa3Kit.Col(ds, "t_item", "item_id").Where(i => i == i1 || i == i2));
        }

        [Fact]
        public void Get_package_sends_the_route_customers_with_their_open_activities()
        {
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new string[0]);
            // k2 has one open and one closed activity. The expected card codes are just k1 and k2.
            Db.Exec($"insert into v_activity(card_code, closed) values('{k1}', 'N'), ('{k2}', 'N'), ('{k2}', 'Y')");

            var ds = Esfa3Kit.GetPackage("WsEsfa3GP", u, Db.NewId("HH"), r, c, "customers");

            Assert.DoesNotContain(Esfa3Kit.Results(ds), x => x.StartsWith("ERR"));
            Assert.Equal(Esfa3Kit.Set(k1, k2), Esfa3Kit.Col(ds, "t_customer", "customer_id"));
            Assert.Equal(Esfa3Kit.Set(k1, k2), Esfa3Kit.Col(ds, "t_activity", "card_code"));
        }
    }
}
