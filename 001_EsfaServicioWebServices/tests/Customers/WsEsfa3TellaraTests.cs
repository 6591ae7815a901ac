/*
 * Tests one service on a database seeded by Esfa3Kit.Seed. The initial load must return the user's
 * route with its customers and every handheld user. The package call takes the route it is given
 * regardless of the caller, and refuses a route that does not exist.
 */
using System.Linq;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3TellaraTests
    {
        [Fact]
        public void Get_initial_route_returns_the_users_route_package_with_every_handheld_user()
        {
            string c = Db.NewId("C"), r = Db.NewId("R"), u = Db.NewId("U"), u2 = Db.NewId("U"), k1 = Db.NewId("K"), k2 = Db.NewId("K");
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new[] { Db.NewId("I"), Db.NewId("I") });
            // A second user of type H not linked to the route. The initial load must still send
            // it.
            Db.Exec($"insert into t_user(user_id, first_name, last_name, password, user_type) values('{u2}', 'Otro', 'B', 'x', 'H')");

            var ds = Esfa3Kit.InitialRoute("WsEsfa3Tellara", u);

            Assert.Equal(Esfa3Kit.Set(k1, k2), Esfa3Kit.Col(ds, "t_customer", "customer_id"));
            // Both route links must belong to the seeded route.
            Assert.Equal(new[] { r, r }, Esfa3Kit.Col(ds, "t_customers_x_t_route", "route_id"));
            Assert.Contains(u, Esfa3Kit.Col(ds, "t_user", "user_id"));
            Assert.Contains(u2, Esfa3Kit.Col(ds, "t_user", "user_id"));
        }

        [Fact]
        public void Get_package_takes_the_route_it_is_given_and_refuses_an_unknown_one()
        {
            string c = Db.NewId("C"), r = Db.NewId("R"), u = Db.NewId("U"), k1 = Db.NewId("K"), k2 = Db.NewId("K");
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new string[0]);

            // The caller "otro" is not the route's salesman, yet the given route's customers are
            // sent without an ERR result.
            var ds = Esfa3Kit.GetPackage("WsEsfa3Tellara", "otro", "HH", r, c, "customers");
            Assert.Equal(Esfa3Kit.Set(k1, k2), Esfa3Kit.Col(ds, "t_customer", "customer_id"));
            Assert.DoesNotContain(Esfa3Kit.Results(ds), x => x.StartsWith("ERR"));

            // A new, unseeded route id yields exactly one result, and it mentions acceso denegado.
            Assert.Contains("acceso denegado", Esfa3Kit.Results(Esfa3Kit.GetPackage("WsEsfa3Tellara", u, "HH", Db.NewId("R"), c, "customers")).Single());
        }
    }
}
