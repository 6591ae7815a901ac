/*
 * Runs the initial-route package builders directly on a subclass of WsEsfaMobile38, in the test
 * process, then checks the DataSet they fill and the sync log rows they write. Behind copies a
 * SyncRoute's ids into the fields the builders read. InitialRoute then calls every builder on a
 * single DataSet passed by ref.
 */
using System;
using System.Data;
using System.Linq;
using EsfaServicio.WebServices;
using Xunit;

namespace EsfaServicio.Tests
{
    /// <summary>get_initial_route's package builders, from behind its licence check (in this process).</summary>
    public class DeviceSyncBuildersTests
    {
        /// <summary>WsEsfaMobile38 with the route values get_route_values gives ObtenerRutaInicial.</summary>
        class Behind : WsEsfaMobile38
        {
            public Behind(SyncRoute r)
            {
                // UsuarioDb matches the user_db that SyncRoute gives its company, and the route
                // date is the current time.
                IdBodega = r.Warehouse; IdEmpresa = r.Company; IdListaPrecios = r.PriceList; IdRuta = r.RouteId;
                IdUsuarioRuta = r.User; Ubicacion = r.Location; UsuarioDb = "esfa.dbo"; IdSupervisor = r.Supervisor;
                DatFechaRuta = DateTime.Now;
            }

            /// <summary>The builders ObtenerRutaInicial calls after the licence check, in its order, into one DataSet.</summary>
            public DataSet InitialRoute()
            {
                var ds = new DataSet();
                // All fourteen calls share ds by ref, so the returned DataSet holds every table
                // any of them adds.
                ObtenerPaqueteProducto(ref ds); ObtenerPaqueteCliente(ref ds); ObtenerPaquetePromo(ref ds);
                ObtenerPaqueteEncuesta(ref ds); ObtenerPaqueteSerie(ref ds); ObtenerPaqueteFinanza(ref ds);
                ObtenerPaqueteMensaje(ref ds); ObtenerPaqueteObjetivo(ref ds); ObtenerPaqueteGrupoProducto(ref ds);
                ObtenerPaqueteListaPrecio(ref ds); ObtenerPaqueteFiltros(ref ds); ObtenerPaquetePrivilegio(ref ds);
                ObtenerPaqueteRuta(ref ds); ObtenerPaqueteCodigoAutorizacion(ref ds);
                return ds;
            }
        }

        [Fact]
        public void The_initial_route_builders_put_every_set_in_one_package_and_log_each_download()
        {
            var r = new SyncRoute().WithCatalogue().WithCustomers();
            // The seller and the supervisor both get role 'H' in the route's company, so the user
            // set checked below expects both ids and two company rows.
            SyncRoute.Sql("insert into t_user (user_id, first_name) values ('" + r.User + "', 'Vendedor'), ('" + r.Supervisor + "', 'Supervisor')",
                "insert into t_user_x_t_system_company (system_company_id, user_id, role_type) values ('" + r.Company + "', '" + r.User + "', 'H'), ('" +
                    r.Company + "', '" + r.Supervisor + "', 'H')");
            // Called before the builders run, since here they run inside the test process and not
            // behind a SOAP call.
            InProcess.Context();

            var ds = new Behind(r).InitialRoute();

            // Col sorts its values, so each expected list is sorted too. Families are 'F' plus the
            // item id, and prices are 10 and 11, as WithCatalogue inserts them.
            Assert.Equal(r.Items.OrderBy(x => x), SyncRoute.Col(ds.Tables["t_item"], "item_id"));
            Assert.Equal(r.Items.Select(x => "F" + x).OrderBy(x => x), SyncRoute.Col(ds.Tables["t_family"], "family_id"));
            Assert.Equal(new[] { "10", "11" }, SyncRoute.Col(ds.Tables["t_discount_price_date"], "default_unit_price"));
            Assert.Equal(r.Customers.OrderBy(x => x), SyncRoute.Col(ds.Tables["t_customer"], "customer_id"));
            Assert.Equal(new[] { r.Supervisor, r.User }.OrderBy(x => x), SyncRoute.Col(ds.Tables["t_user"], "user_id"));
            Assert.Equal(2, ds.Tables["t_user_x_t_system_company"].Rows.Count);
            Assert.Equal(r.RouteId, ds.Tables["t_route"].Rows.Cast<DataRow>().Single()["route_id"]);
            // The download rows are read back from t_sync_log for this route only. Col sorts them,
            // so the expected names are listed alphabetically and not in call order.
            Assert.Equal(new[] { "AgrupacionProds", "Clientes", "CodigosAutorizacion", "Encuesta", "Filtros", "Finanzas", "ListaPrecios",
                    "Mensajes", "Objetivos", "Privilegios", "Promociones", "Ruta", "SeriesDoc" },
                SyncRoute.Col(Db.Table("select contents from t_sync_log where direction = 'D' and route_id = '" + r.RouteId + "'"), "contents"));
        }
    }
}
