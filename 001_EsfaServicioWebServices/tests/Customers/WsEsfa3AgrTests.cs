/*
 * Tests WsEsfa3Agr in two ways. The first is over SOAP, calling get_initial_route and get_package
 * for a seeded company, route and user. The second is in process, through the nested Behind
 * subclass. Behind sets the fields that get_initial_route fills in after its licence check, so the
 * protected customer and invoice builders past that check can run directly. The SOAP tests show
 * that the route's series are created before the licence check, and that a failed link insert
 * leaves none of them behind.
 */
using System;
using System.Data;
using System.Linq;
using EsfaServicio.WebServices.Esfa3;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3AgrTests
    {
        /// <summary>The endpoint's class, with the fields get_initial_route sets after the licence check.</summary>
        class Behind : WsEsfa3Agr
        {
            /// <summary>
            /// The constructor fills only the fields these builders read; IdEmpresa, IdRuta and
            /// IdUsuarioRuta come from the test's generated ids.
            /// </summary>
            public Behind(string c, string r, string u) { IdEmpresa = c; IdRuta = r; IdUsuarioRuta = u; UsuarioDb = "esfa.dbo"; }
            /// <summary>
            /// Each builder gets a fresh DataSet by ref, so the tables it adds are the only content
            /// returned.
            /// </summary>
            public DataSet Customers() { var ds = new DataSet(); ObtenerPaqueteCliente(ref ds); return ds; }
            /// <summary>
            /// The caller's status row is passed through, so the test can read what get_invoices
            /// writes into it.
            /// </summary>
            public DataSet Invoices(DataRow dr) { var ds = new DataSet(); get_invoices(IdRuta, ref ds, dr); return ds; }
        }

        /// <summary>
        /// xUnit builds a new instance of the class for each test, so every test gets its own set
        /// of ids.
        /// </summary>
        string c = Db.NewId("C"), r = Db.NewId("R"), u = Db.NewId("U"), k1 = Db.NewId("K"), k2 = Db.NewId("K");

        [Fact]
        public void Get_initial_route_creates_the_routes_series_then_stops_at_the_licence_check()
        {
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new string[0]);

            var result = Esfa3Kit.Results(Esfa3Kit.InitialRoute("WsEsfa3Agr", u));

            // The licence check is the last step reached: it leaves a single ERR result that names
            // route r.
            Assert.Equal("ERR verify_route_values Licencia no valida para el dispositivo en la ruta " + r, result.Single());
            // Nine links exist even though the call failed, which shows that series creation runs
            // before the licence check.
            Assert.Equal(9L, Convert.ToInt64(Db.Scalar($"select count(*) from t_serie_x_t_route where route_id = '{r}' and system_company_id = 'MILAVO'")));
        }

        [Fact]
        public void A_series_link_that_fails_on_the_first_load_leaves_none_of_the_routes_series()
        {
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new string[0]);
            // A pre-existing NC{r} link makes one of the first-load link inserts fail.
            Db.Exec($"insert into t_serie_x_t_route(serie_type, serie_id, route_id, system_company_id) values ('NC', 'NC{r}', '{r}', 'MILAVO')");

            Assert.StartsWith("ERR verify_route_values 1677 ws_mobile:insert_route_values", Esfa3Kit.Results(Esfa3Kit.InitialRoute("WsEsfa3Agr", u)).Single());
            Assert.Equal(0L, Convert.ToInt64(Db.Scalar($"select count(*) from t_serie where serie_id like '%{r}'")));
        }

        [Fact]
        public void Behind_the_check_customers_carry_their_nits_and_invoices_are_the_salesmans_open_ones()
        {
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new string[0]);
            // The third nit belongs to a customer not on the route, so only k1 and k2 may come
            // back.
            Db.Exec($"insert into hana_nit(cardcode, cardname, u_nit, u_direccion) values('{k1}', 'Uno', 'N1', 'D1'), ('{k2}', 'Dos', 'N2', 'D2'), ('{Db.NewId("K")}', 'Otro', 'N3', 'D3')");
            int e = Math.Abs(Guid.NewGuid().GetHashCode() / 4);
            // Of these four invoices, only e and e+1 are open, not cancelled and held by salesman
            // V{u}. e+2 has another salesman and e+3 is cancelled.
            Db.Exec($"insert into t_invoice_erp(system_company_id, doc_entry, doc_num, card_code, slp_code, canceled, doc_status) values " +
                    $"('{c}', {e}, 1, '{k1}', 'V{u}', 'N', 'O'), ('{c}', {e + 1}, 2, '{k2}', 'V{u}', 'N', 'O'), ('{c}', {e + 2}, 3, '{k1}', 'OTRO', 'N', 'O'), ('{c}', {e + 3}, 4, '{k2}', 'V{u}', 'Y', 'O')");
            InProcess.Context();
            var behind = new Behind(c, r, u);

            var nits = behind.Customers().Tables["t_address_x_customer"];
            // Rows are compared as "customer_id group_id address" strings in ordinal order, so the
            // nit lands in group_id and the address in address.
            Assert.Equal(Esfa3Kit.Set(k1 + " N1 D1", k2 + " N2 D2"), nits.Rows.Cast<DataRow>().Select(x => x["customer_id"] + " " + x["group_id"] + " " + x["address"]).OrderBy(x => x, StringComparer.Ordinal));

            // The status row offers the three columns get_invoices may fill; result_type must end
            // up as MSG.
            var status = new DataTable();
            status.Columns.Add("result_type"); status.Columns.Add("description"); status.Columns.Add("date", typeof(DateTime));
            var dr = status.NewRow();
            var inv = behind.Invoices(dr);
            Assert.Equal("MSG", dr["result_type"]);
            Assert.Equal(new[] { e.ToString(), (e + 1).ToString() }, Esfa3Kit.Col(inv, "t_invoice", "doc_entry"));
        }

        [Fact]
        public void Get_package_sends_every_ERP_product_with_its_stock()
        {
            string i1 = Db.NewId("I"), i2 = Db.NewId("I");
            Esfa3Kit.Seed(c, r, u, new[] { k1, k2 }, new[] { i1, i2 });

            var ds = Esfa3Kit.GetPackage("WsEsfa3Agr", u, Db.NewId("HH"), r, c, "items");

            Assert.DoesNotContain(Esfa3Kit.Results(ds), x => x.StartsWith("ERR"));
            Assert.Equal(Esfa3Kit.Set(i1, i2), Esfa3Kit.Col(ds, "t_item", "item_id").Where(i => i == i1 || i == i2));
            // Only the two seeded items are checked, and each is expected with on_hand 5.
            Assert.Equal(new[] { "5", "5" }, ds.Tables["t_item_x_warehouse"].Select($"item_id in ('{i1}', '{i2}')").Select(x => Convert.ToInt32(x["on_hand"]).ToString()));
        }
    }
}
