/*
 * Tests the WsEsfaCYRAREL endpoint. Over SOAP, get_initial_route must stop at the licence check. A
 * Behind subclass then sets the fields the licence check would have set and calls the price-list
 * and goal builders directly. A get_package call is expected to send only the products linked to
 * the route's group.
 */
using System;
using System.Data;
using System.Linq;
using EsfaServicio.WebServices.Esfa3;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfaCYRARELTests
    {
        /// <summary>The endpoint's class, with the fields get_initial_route sets after the licence check.</summary>
        class Behind : WsEsfaCYRAREL
        {
            /// <summary>
            /// These fields are the state the builders read. The warehouse is 'W' plus the route id
            /// and the price list is 'P' plus the route id, so rows seeded with those prefixes
            /// match.
            /// </summary>
            public Behind(string c, string r, string u) { IdEmpresa = c; IdRuta = r; IdUsuarioRuta = u; UsuarioDb = "esfa.dbo"; IdBodega = "W" + r; Ubicacion = "L"; IdListaPrecios = "P" + r; DatFechaRuta = DateTime.Now; }
            /// <summary>
            /// The builder adds its tables to the DataSet passed by ref, and the helper returns
            /// that same DataSet.
            /// </summary>
            public DataSet PriceLists() { var ds = new DataSet(); ObtenerPaqueteListaPrecio(ref ds); return ds; }
            public DataSet Goals() { var ds = new DataSet(); ObtenerPaqueteObjetivo(ref ds); return ds; }
        }

        /// <summary>
        /// xUnit creates a new instance of the class for each test, so every test gets its own set
        /// of ids.
        /// </summary>
        string c = Db.NewId("C"), r = Db.NewId("R"), u = Db.NewId("U"), k1 = Db.NewId("K"), k2 = Db.NewId("K"), i1 = Db.NewId("I"), i2 = Db.NewId("I");

        [Fact]
        public void Get_initial_route_stops_at_the_licence_check()
        {
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new string[0]);
            var result = Esfa3Kit.Results(Esfa3Kit.InitialRoute("WsEsfaCYRAREL", u)).Single();
            Assert.StartsWith("ERR ", result);
            // The refusal text ends with the route id.
            Assert.EndsWith("Licencia no valida para el dispositivo en la ruta " + r, result);
        }

        [Fact]
        public void Behind_the_check_price_lists_carry_customer_date_and_volume_discounts_and_goals_are_the_current_ones()
        {
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new[] { i1, i2 });
            // The third row is for an unrelated customer, so only k1 and k2 are expected back.
            Db.Exec($"insert into t_customer_discount(item_code, card_code, price, discount) values('{i1}', '{k1}', 10, 1), ('{i2}', '{k2}', 20, 2), ('{i1}', '{Db.NewId("K")}', 30, 3)");
            // Two volume rows belong to the route's list 'P' plus the route id, and one belongs to
            // 'X' plus the route id. Both 'P' rows are expected, so duplicates are kept.
            Db.Exec($"insert into t_volume_x_list(list_num) values('P{r}'), ('P{r}'), ('X{r}')");
            // k1's date discount is current, k2's ended five days ago, and the third row is for
            // another customer. Only k1 is expected.
            Db.Exec($"insert into t_dates_discount(item_code, card_code, price, discount, from_date, to_date, line_num) values " +
                    $"('{i1}', '{k1}', 10, 1, getdate() - 1, getdate() + 1, 1), ('{i2}', '{k2}', 20, 2, getdate() - 9, getdate() - 5, 2), ('{i1}', '{Db.NewId("K")}', 30, 3, getdate() - 1, getdate() + 1, 3)");
            // G1 and G2 are active today, while G3 ended, so only G1 and G2 are expected.
            Db.Exec($"insert into t_sale_goal_x_customer(system_company_id, sale_goal_id, customer_id, start_date, end_date) values " +
                    $"('{c}', 'G1', '{k1}', getdate() - 1, getdate() + 1), ('{c}', 'G2', '{k2}', getdate() - 1, getdate() + 1), ('{c}', 'G3', '{k2}', getdate() - 9, getdate() - 5)");
            InProcess.Context();
            var behind = new Behind(c, r, u);

            var ds = behind.PriceLists();
            // Set makes the comparison ignore order.
            Assert.Equal(Esfa3Kit.Set(k1, k2), Esfa3Kit.Col(ds, "T_CUSTOMER_DISCOUNT", "CARD_CODE"));
            Assert.Equal(new[] { "P" + r, "P" + r }, Esfa3Kit.Col(ds, "T_VOLUME_DISCOUNT", "list_num"));
            Assert.Equal(new[] { k1 }, Esfa3Kit.Col(ds, "T_DATES_DISCOUNT", "CARD_CODE"));

            Assert.Equal(new[] { "G1", "G2" }, Esfa3Kit.Col(behind.Goals(), "t_sale_goal_x_customer", "sale_goal_id"));
        }

        [Fact]
        public void Get_package_sends_only_the_products_of_the_routes_group()
        {
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new[] { i1, i2, Db.NewId("I") });
            // Only i1 and i2 are linked to the route's group. The third seeded item must not
            // appear in t_item or t_item_x_warehouse.
            Db.Exec($"insert into t_item_x_route_group(route_id, item_id) values('{r}', '{i1}'), ('{r}', '{i2}')");

            var ds = Esfa3Kit.GetPackage("WsEsfaCYRAREL", u, Db.NewId("HH"), r, c, "items");

            Assert.DoesNotContain(Esfa3Kit.Results(ds), x => x.StartsWith("ERR"));
            Assert.Equal(Esfa3Kit.Set(i1, i2), Esfa3Kit.Col(ds, "t_item", "item_id"));
            Assert.Equal(Esfa3Kit.Set(i1, i2), Esfa3Kit.Col(ds, "t_item_x_warehouse", "item_id"));
        }
    }
}
