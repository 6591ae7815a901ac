/*
 * Tests for WsEsfa3Galneren. Seed writes one company with a route, its salesman user, three priced
 * and stocked products, an item group holding two of them, two route customers and their invoices.
 * The SOAP get_initial_route is expected to be refused for the licence, and get_package is checked
 * for items and invoices. Behind runs the package builders itself, so the tables behind that check
 * can be inspected. All ids come from Db.NewId and are fresh for each test instance.
 */
using System;
using System.Data;
using System.Linq;
using EsfaServicio.WebServices.Esfa3;
using Xunit;
using static EsfaServicio.Tests.Customers.Esfa3Kit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3GalnerenTests
    {
        /// <summary>The class the endpoint serves, with ObtenerRuta's steps (behind the licence check) open.</summary>
        class Behind : WsEsfa3Galneren
        {
            /// <summary>
            /// After assigning the route fields directly, calls eleven package builders one after
            /// another on the same DataSet, so all their tables end up in one package.
            /// </summary>
            public DataSet InitialSteps(string company, string route, string user, string warehouse, string location, string list)
            {
                IdEmpresa = company; IdRuta = route; IdUsuarioRuta = user; IdBodega = warehouse; Ubicacion = location;
                // The database user is looked up for the company through DBManager rather than
                // written in.
                IdListaPrecios = list; IdSupervisor = "S"; UsuarioDb = DBManager.GetUserDB(company); DatFechaRuta = DateTime.Now;
                var ds = new DataSet();
                ObtenerPaqueteProducto(ref ds); ObtenerPaqueteCliente(ref ds); ObtenerPaquetePromo(ref ds);
                ObtenerPaqueteSerie(ref ds); ObtenerPaqueteFinanza(ref ds); ObtenerPaqueteGrupoProducto(ref ds);
                ObtenerPaqueteListaPrecio(ref ds); ObtenerPaqueteFiltros(ref ds); ObtenerPaquetePrivilegio(ref ds);
                ObtenerPaqueteRuta(ref ds); ObtenerPaqueteConfiguraciones(ref ds);
                return ds;
            }
        }

        /// <summary>
        /// pl is the route's price list code and g its item group. v is the salesman code of user
        /// u.
        /// </summary>
        string c = Db.NewId("C"), r = Db.NewId("R"), u = Db.NewId("U"), w = Db.NewId("W"), l = Db.NewId("L"), pl = Db.NewId("L"),
            v = Db.NewId("V"), g = Db.NewId("G"), p1 = Db.NewId("P"), p2 = Db.NewId("P"), p3 = Db.NewId("P"), k1 = Db.NewId("K"), k2 = Db.NewId("K");

        /// <summary>A route with an item group of two of its three priced, stocked products; two customers with open and closed invoices.</summary>
        void Seed()
        {
            Db.Exec($"insert into t_system_company(system_company_id, description, user_db) values ('{c}', 'Galneren', 'esfa.dbo')");
            Db.Exec($"insert into t_route(system_company_id, route_id, sale_employee_id, warehouse_id, location, discount_code, supervisor, item_group_id) values ('{c}', '{r}', '{u}', '{w}', '{l}', '{pl}', 'S', '{g}')");
            Db.Exec($"insert into t_user(user_id, first_name, vendedor_id, user_type) values ('{u}', 'Ana', '{v}', 'H')");
            Db.Exec($"insert into esfa_producto(producto_id, producto_dsc, stock_um) values ('{p1}', 'Uno', 'UN'), ('{p2}', 'Dos', 'UN'), ('{p3}', 'Tres', 'UN')");
            Db.Exec($"insert into esfa_producto_x_ubicacion(part_id, warehouse_id, location_id, qty) values ('{p1}', '{w}', '{l}', 5), ('{p2}', '{w}', '{l}', 6), ('{p3}', '{w}', '{l}', 7)");
            Db.Exec($"insert into esfa_discount_price_date(discount_code, part_id, default_unit_price) values ('{pl}', '{p1}', 1), ('{pl}', '{p2}', 2), ('{pl}', '{p3}', 3)");
            // Only p1 and p2 are in the route's group. So p3, though priced and stocked, is
            // expected to be left out.
            Db.Exec($"insert into t_item_group_detail(group_id, item_id) values ('{g}', '{p1}'), ('{g}', '{p2}')");
            Db.Exec($"insert into t_customer(system_company_id, customer_id, name, c_status) values ('{c}', '{k1}', 'Uno', '0'), ('{c}', '{k2}', 'Dos', '0')");
            Db.Exec($"insert into t_customers_x_t_route(system_company_id, route_id, customer_id, day_, week_) values ('{c}', '{r}', '{k1}', '1', '1'), ('{c}', '{r}', '{k2}', '2', '1')");
            // Invoice 13 is closed ('C') and must not be sent; 11 and 12 are open.
            Db.Exec($"insert into t_invoice_erp(system_company_id, doc_entry, doc_num, card_code, slp_code, canceled, doc_status) values " +
                    $"('{c}', 1, 11, '{k1}', '{v}', 'N', 'O'), ('{c}', 2, 12, '{k2}', '{v}', 'N', 'O'), ('{c}', 3, 13, '{k1}', '{v}', 'N', 'C')");
        }



        [Fact]
        public void Get_initial_route_stops_at_the_licence_check()
        {
            Seed();
            // The refusal is checked by the shared RefusedForLicence helper, given the route id.
            RefusedForLicence(InitialRoute("WsEsfa3Galneren", u), r);
        }

        [Fact]
        public void Get_package_sends_the_route_groups_items_and_the_open_invoices_of_its_salesman()
        {
            Seed();
            var ds = GetPackage("WsEsfa3Galneren", u, Db.NewId("HH"), r, c, "items", "invoices");
            Assert.DoesNotContain("ERR", Col(ds.Tables["t_result"], "result_type"));
            Assert.Equal(Set(p1, p2), Col(ds.Tables["t_item"], "item_id"));
            // Filtered to this company because the invoice table is shared. The column is looked
            // up as "system_company_Id".
            var inv = ds.Tables["t_invoice"].Rows.Cast<DataRow>().Where(x => (string)x["system_company_Id"] == c).ToList();
            Assert.Equal(new[] { "11", "12" }, inv.Select(x => x["doc_num"].ToString()).OrderBy(x => x));
            // Here ref2 is "EMM", not the "ERP" the Galdetro and Latex tests expect.
            Assert.All(inv, x => Assert.Equal("EMM", x["ref2"]));
        }

        [Fact]
        public void Initial_route_steps_build_one_package_with_the_routes_customers()
        {
            Seed();
            InProcess.Context();
            // InProcess.Context is called first, then the service object is built and the steps
            // run in process.
            var ds = new Behind().InitialSteps(c, r, u, w, l, pl);
            // The route links and the customer rows hold just the two seeded customers, and the
            // group again limits items to p1 and p2.
            Assert.Equal(Set(k1, k2), Col(ds.Tables["t_customers_x_t_route"], "customer_id"));
            Assert.Equal(Set(k1, k2), Col(ds.Tables["t_customer"], "customer_id"));
            Assert.Equal(Set(p1, p2), Col(ds.Tables["t_item"], "item_id"));
            Assert.Equal(u, ds.Tables["t_user"].Rows[0]["user_id"]);
            Assert.Equal(r, ds.Tables["t_route"].Rows[0]["route_id"]);
        }
    }
}
