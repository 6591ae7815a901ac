/*
 * Tests one service whose routes log in with a directory account. A right password gets as far as
 * the licence refusal from get_route_values, while a wrong one is denied at once. The package for
 * filters, finances and privileges sends the route's prints, configs and user, but no file or bank
 * tables. A Behind subclass runs the initial-route builders in process to check that route,
 * company and user each appear once.
 */
using System.Data;
using System.Linq;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3VelvarioTests
    {
        const string Svc = "WsEsfa3Velvario";
        // The Active Directory account of the route (Web.config ADUsers of the stand-in).
        const string AdUser = "velvario9", AdPassword = "Velvario.2026";

        [Fact]
        public void Initial_route_of_a_directory_user_is_refused_by_licence_and_the_package_sends_its_own_filters_and_finances()
        {
            // Detaches the account from every other route, so the route updated next is the only
            // one whose salesman it is.
            Db.Exec("update t_route set sale_employee_id = null where sale_employee_id = '" + AdUser + "'");
            var r = Esfa3Kit.NewRoute();
            Db.Exec("update t_route set sale_employee_id = '" + AdUser + "' where route_id = '" + r.Id + "'");
            // Creates the account's user only if it does not already exist, so repeated runs do
            // not insert duplicates.
            Db.Exec("insert into t_user(user_id, first_name) select '" + AdUser + "', 'ad' where not exists (select 1 from t_user where user_id = '" + AdUser + "')");
            // Later calls and assertions then use the directory account as the route user.
            r.User = AdUser;
            string print1 = Db.NewId("PR"), print2 = Db.NewId("PR");
            foreach (var print in new[] { print1, print2 })
            {
                // Two prints for the route, both stored with default_ N.
                Db.Exec("insert into t_print(system_company_id, print_id, default_) values ('" + r.Company + "', '" + print + "', 'N')");
                Db.Exec("insert into t_print_x_route(system_company_id, route_id, print_id) values ('" + r.Company + "', '" + r.Id + "', '" + print + "')");
            }
            Db.Exec("insert into t_config(system_company_id, item_id, value) values ('" + r.Company + "', 'A', '1')");
            Db.Exec("insert into t_config(system_company_id, item_id, value) values ('" + r.Company + "', 'B', '2')");

            // The directory login passes, and the refusal comes from get_route_values.
            Assert.StartsWith("get_route_values Licencia no valida", Esfa3Kit.Error(Esfa3Kit.InitialRoute(Svc, r, AdPassword)).Trim());

            var series = new DataTable("t_serie");
            // An empty t_serie table with these four columns is handed to the package call along
            // with the set names.
            foreach (var c in new[] { "serie_id", "serie_type", "system_company_Id", "next_number" }) series.Columns.Add(c);
            var ds = Esfa3Kit.Package(Svc, r, series, "filters", "finantials", "privileges");
            Esfa3Kit.NoErrors(ds);
            Assert.Equal(new[] { print1, print2 }.OrderBy(x => x), Esfa3Kit.Column(ds, "t_print", "print_id"));
            // Both prints are stored as N, yet they come back as N then Y.
            Assert.Equal(new[] { "N", "Y" }, Esfa3Kit.Column(ds, "t_print", "default_"));
            // The company configs A and B are sent with their values 1 and 2.
            Assert.Equal(new[] { "1", "2" }, Esfa3Kit.Column(ds, "t_config", "VALUE"));
            // The finance set must send neither t_file nor t_bank.
            Assert.False(ds.Tables.Contains("t_file"));
            Assert.False(ds.Tables.Contains("t_bank"));
            Assert.Contains(AdUser, Esfa3Kit.Column(ds, "t_user", "user_id"));
        }

        [Fact]
        public void Behind_the_licence_check_the_initial_route_steps_send_the_route_its_company_and_users_once()
        {
            var r = Esfa3Kit.NewRoute();
            // Called before the builders run directly rather than through a web request.
            InProcess.Context();
            var ds = new Behind(r).InitialRouteSteps();
            // Route, company and user must each appear exactly once across all five builders.
            Assert.Equal(new[] { r.Id }, Esfa3Kit.Column(ds, "t_route", "route_id"));
            Assert.Equal(new[] { r.Company }, Esfa3Kit.Column(ds, "t_system_company", "system_company_Id"));
            Assert.Equal(new[] { r.User }, Esfa3Kit.Column(ds, "t_user", "user_id"));
            Assert.True(ds.Tables.Contains("t_serie") && ds.Tables.Contains("t_print"));
        }

        /// <summary>The endpoint's class with the route values get_initial_route sets after the licence check.</summary>
        class Behind : EsfaServicio.WebServices.Esfa3.WsEsfa3Velvario
        {
            public Behind(Esfa3Kit.Route r)
            {
                IdEmpresa = r.Company; IdRuta = r.Id; IdUsuarioRuta = r.User; IdListaPrecios = r.PriceList;
                // The database user is fixed and the supervisor left empty.
                IdBodega = r.Warehouse; Ubicacion = r.Location; UsuarioDb = "esfa.dbo"; IdSupervisor = "";
            }

            /// <summary>The packages ObtenerRuta builds, in its order.</summary>
            public DataSet InitialRouteSteps()
            {
                var ds = new DataSet();
                ObtenerPaqueteSerie(ref ds);
                ObtenerPaquetePrivilegio(ref ds);
                ObtenerPaqueteRuta(ref ds);
                ObtenerPaqueteConfiguraciones(ref ds);
                ObtenerPaqueteFiltros(ref ds);
                return ds;
            }
        }

        [Fact]
        public void Initial_route_with_a_wrong_directory_password_is_denied()
        {
            var r = Esfa3Kit.NewRoute();
            r.User = AdUser;
            // A wrong directory password is refused with this exact message.
            Assert.Equal("WsEsfa: Acceso denegado", Esfa3Kit.Error(Esfa3Kit.InitialRoute(Svc, r, "wrong")).Trim());
        }
    }
}
