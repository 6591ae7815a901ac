/*
 * Exercises self-registration on WsEsfa3Auto. get_initial_route with an unknown user id and a
 * pipe-separated strHhId creates the user, customer, route and series, then returns a gzipped
 * package. Later calls for the same id are treated as a sign-in checked against the stored
 * password. Further tests register a user, then fetch surveys and sale order history with
 * get_package. The last test sends an empty package with send_package for a route whose id differs
 * from its user's, and checks that the route's version is updated.
 */
using System.Data;
using System.Linq;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3AutoTests
    {
        static string Register(string user) =>
            Soap.Result("WsEsfa3Auto", "get_initial_route", "strUserId", user, "strPassword", "pw", "strHhId", "Ana|Lopez|5550|ana@x.gt");

        [Fact]
        public void Self_registration_creates_user_customer_route_and_series_and_returns_the_package()
        {
            string u = Db.NewId("AU"), i1 = Db.NewId("I"), i2 = Db.NewId("I");
            foreach (var i in new[] { i1, i2 })
            {
                // Products are priced on discount code '1', the code the registered route is
                // expected to get.
                Db.Exec($"insert into esfa_producto(producto_id, producto_dsc, familia_id, marca_id, sabor_id, stock_um) values('{i}', 'D{i}', 'F', 'M', 'S', 'UN')");
                Db.Exec($"insert into esfa_discount_price_date(discount_code, part_id, selling_um, default_unit_price, change_date, status) values('1', '{i}', 'UN', 4, getdate(), 'A')");
            }

            var ds = Zip.ReadGzip(Register(u));

            var user = Db.Table($"select first_name, last_name, password, email_address from t_user where user_id = '{u}'").Rows[0];
            // The user row keeps the name, email and password exactly as sent.
            Assert.Equal(new object[] { "Ana", "Lopez", "pw", "ana@x.gt" }, user.ItemArray);
            Assert.Equal("1", Db.Scalar($"select discount_code from t_route where route_id = '{u}' and sale_employee_id = '{u}'"));
            // A self-registered route gets only three series types, returned in the order PO, RC,
            // SU.
            Assert.Equal(new[] { "PO", "RC", "SU" }, Esfa3Kit.Col(ds, "t_serie_x_t_route", "serie_type"));
            Assert.Equal(new[] { u }, Esfa3Kit.Col(ds, "t_customer", "customer_id"));
            // The customer's phones column holds the third '|' field, 5550.
            Assert.Equal("5550", ds.Tables["t_customer"].Rows[0]["phones"]);
            Assert.Equal(Esfa3Kit.Set(i1, i2), Esfa3Kit.Col(ds, "t_item_temp", "item_id").Where(i => i == i1 || i == i2));
        }

        [Fact]
        public void A_registered_user_cannot_register_again_and_signs_in_only_with_its_password()
        {
            string u = Db.NewId("AU");
            Register(u);

            // Registering an existing id is refused even when the password matches.
            Assert.Contains("Ya existe un usuario asi registrado", Soap.Call("WsEsfa3Auto", "get_initial_route", "strUserId", u, "strPassword", "pw", "strHhId", "A|B|1|c").ToString());
            // An empty strHhId with the wrong password takes the sign-in path and is refused.
            Assert.Contains("Constraseña Invalida", Soap.Call("WsEsfa3Auto", "get_initial_route", "strUserId", u, "strPassword", "bad", "strHhId", "").ToString());
            // The right password with an empty strHhId signs in and returns a package with the
            // user's own customer.
            Assert.Contains(u, Esfa3Kit.Col(Esfa3Kit.InitialRoute("WsEsfa3Auto", u, "", "pw"), "t_customer", "customer_id"));
        }

        [Fact]
        public void Get_package_sends_the_surveys_of_the_routes_channel_only()
        {
            string u = Db.NewId("AU"), s1 = Db.NewId("S"), s2 = Db.NewId("S");
            Register(u);
            // The company is read back from the route, because registration chooses it.
            string c = (string)Db.Scalar($"select system_company_id from t_route where route_id = '{u}'");
            foreach (var s in new[] { s1, s2 })
                Db.Exec($"insert into t_survey(system_company_id, survey_id, name, start_date, end_date) values('{c}', '{s}', 'E', getdate() - 1, getdate() + 1)");
            // Only s1 is linked to channel CH001, and only s1 may be sent, so the registered route
            // is expected to sit on that channel.
            Db.Exec($"insert into t_survey_x_t_channel(system_company_id, survey_id, channel_id) values('{c}', '{s1}', 'CH001')");
            Db.Exec($"insert into t_survey_x_t_channel(system_company_id, survey_id, channel_id) values('{c}', '{s2}', 'OTRO')");

            var ds = Esfa3Kit.GetPackage("WsEsfa3Auto", u, "", u, c, "surveys");

            Assert.Equal(new[] { s1 }, Esfa3Kit.Col(ds, "t_survey", "survey_id").Where(s => s == s1 || s == s2));
            Assert.DoesNotContain(Esfa3Kit.Results(ds), r => r.StartsWith("ERR"));

            // the order history rows carry their company and base line
            string order = Esfa3Kit.Number();
            Db.Exec($"insert into t_sale_order_row_erp(system_company_id, doc_entry, item_code, base_line, quantity, route_id) values('{c}', {order}, 'I1', 3, 2, '{u}')");
            ds = Esfa3Kit.GetPackage("WsEsfa3Auto", u, "", u, c, "sale_orders");
            var row = ds.Tables["t_sale_order_history_row"].Rows[0];
            Assert.Equal(c + "|3", row["system_company_Id"] + "|" + row["base_line"]);
        }

        [Fact]
        public void Send_package_of_a_route_whose_id_is_not_its_users_updates_the_route()
        {
            string c = Db.NewId("C"), r = Db.NewId("R"), u = Db.NewId("U");
            // Route r belongs to user u, yet the two ids differ.
            Db.Exec($"insert into t_route(system_company_id, route_id, sale_employee_id) values('{c}', '{r}', '{u}')");

            // An empty DataSet is sent as both the file and the header, with strVersionActual 9.
            var ds = Zip.ReadGzip(Soap.Result("WsEsfa3Auto", "send_package", "zipppedFile", Zip.Write(new DataSet(), "x.data"), "strDsId", "7", "strUserId", u,
                "strRouteId", r, "strPassword", "pw", "strSystemCompanyId", c, "strHhId", "", "zippedFileHeader", Zip.Write(new DataSet()), "strVersionActual", "9"));

            // Only results that start with "ERR error" fail the test; other ERR results are
            // allowed.
            Assert.DoesNotContain(Esfa3Kit.Results(ds), x => x.StartsWith("ERR error"));
            // The route's version column takes the strVersionActual that was sent.
            Assert.Equal("9", Db.Scalar($"select version from t_route where route_id = '{r}'"));
        }
    }
}
