using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsAutoAgrTests
    {
        /// <summary>Packages of the WsEsfa3 family (gzip of the DataSet's XML) and the seed of a route, for this group's tests.</summary>
        internal static class Pkg
        {
            public static DataSet Gunzip(string base64)
            {
                var ds = new DataSet();
                using (var gz = new GZipStream(new MemoryStream(Convert.FromBase64String(base64)), CompressionMode.Decompress)) ds.ReadXml(gz);
                return ds;
            }

            /// <summary>A device's get_package request: a plain zip of a DataSet whose t_presets names the sets.</summary>
            public static string Request(params string[] sets)
            {
                var ds = new DataSet("ds");
                var t = ds.Tables.Add("t_presets");
                t.Columns.Add("set_name");
                foreach (var s in sets) t.Rows.Add(s);
                return Zip.Write(ds, "package.xml", null);
            }

            public static DataSet GetPackage(string endpoint, string user, string hh, string route, string company, params string[] sets) =>
                Gunzip(Soap.Result(endpoint, "get_package", "zipppedFile", Request(sets), "strDsId", "7", "strUserId", user,
                    "strPassword", "x", "strHhId", hh, "strRouteId", route, "strSystemCompanyId", company,
                    "dtFechaRuta", DateTime.Now.ToString("s")));

            /// <summary>The result_type of each row of the package's result table (the unnamed one).</summary>
            public static string[] Results(DataSet ds) =>
                ds.Tables.Cast<DataTable>().First(t => t.Columns.Contains("result_type")).Rows.Cast<DataRow>()
                    .Select(r => string.Join(" ", new[] { "result_type", "set_name", "description" }.Where(r.Table.Columns.Contains).Select(c => r[c]))).ToArray();

            /// <summary>The column's values, sorted.</summary>
            public static string[] Col(DataSet ds, string table, string col) =>
                ds.Tables[table].Rows.Cast<DataRow>().Select(r => r[col].ToString()).OrderBy(x => x, StringComparer.Ordinal).ToArray();

            public static string[] Sorted(params string[] values) => values.OrderBy(x => x, StringComparer.Ordinal).ToArray();

            /// <summary>Company c (its ERP tables in this database), route r of user u on warehouse W/L and price list P,
            /// two customers on the route with price list P, two products with stock and prices.</summary>
            public static void Route(string c, string r, string u, string[] cust, string[] items)
            {
                Db.Exec($"insert into t_system_company(system_company_id, description, user_db) values('{c}', 'E', 'esfa.dbo')");
                Db.Exec($"insert into t_route(system_company_id, route_id, sale_employee_id, warehouse_id, location, discount_code, channel_id, kind_id) values('{c}', '{r}', '{u}', 'W{r}', 'L', 'P{r}', 'CH', 'K')");
                Db.Exec($"insert into t_user(user_id, first_name, last_name, password, user_type, vendedor_id) values('{u}', 'Ana', 'B', 'x', 'H', 'V{u}')");
                foreach (var k in cust)
                {
                    Db.Exec($"insert into t_customer(system_company_id, customer_id, name, price_list, channel_id, c_status) values('{c}', '{k}', 'N{k}', 'P{r}', 'CH', '0')");
                    Db.Exec($"insert into t_customers_x_t_route(system_company_id, route_id, customer_id, sync) values('{c}', '{r}', '{k}', 'Y')");
                }
                foreach (var i in items)
                {
                    Db.Exec($"insert into esfa_producto(producto_id, producto_dsc, familia_id, marca_id, sabor_id, stock_um) values('{i}', 'D{i}', 'F', 'M', 'S', 'UN')");
                    Db.Exec($"insert into esfa_producto_x_ubicacion(part_id, warehouse_id, location_id, qty) values('{i}', 'W{r}', 'L', 5)");
                    Db.Exec($"insert into esfa_discount_price_date(discount_code, part_id, selling_um, default_unit_price, change_date, status) values('P{r}', '{i}', 'UN', 2.5, getdate() - 1, 'A')");
                }
            }
        }

        [Fact]
        public void First_load_of_a_customer_id_creates_its_route_series_and_printer_and_returns_the_package()
        {
            Db.Exec("IF NOT EXISTS (select 1 from t_system_company where system_company_id = 'MILAVO') insert into t_system_company(system_company_id, description, user_db) values('MILAVO', 'Milavo', 'esfa.dbo')");
            string k = Db.NewId("AA"), hh = Db.NewId("HH"), i1 = Db.NewId("I"), i2 = Db.NewId("I");
            Db.Exec($"insert into t_customer(system_company_id, customer_id, name, price_list) values('MILAVO', '{k}', 'Cliente', 'L{k}')");
            foreach (var r in new[] { "RA", "RB" })
                Db.Exec($"insert into t_customers_x_t_route(system_company_id, route_id, customer_id) values('MILAVO', '{r}{k}', '{k}')");
            foreach (var i in new[] { i1, i2 })
                Db.Exec($"insert into esfa_discount_price_date(discount_code, part_id, selling_um, default_unit_price, change_date, status) values('L{k}', '{i}', 'UN', 3, getdate(), 'A')");

            var ds = Pkg.Gunzip(Soap.Result("WsAutoAgr", "get_initial_route", "strUserId", k, "strPassword", "x", "strHhId", hh));

            Assert.Equal(hh, Db.Scalar($"select hh_id from t_route where route_id = '{k}' and system_company_id = 'MILAVO'"));
            Assert.Equal(9L, Convert.ToInt64(Db.Scalar($"select count(*) from t_serie_x_t_route s join t_serie t on t.serie_id = s.serie_id and t.system_company_id = s.system_company_id where s.route_id = '{k}'")));
            Assert.Equal("NA", Db.Scalar($"select print_id from t_print_x_route where route_id = '{k}'"));
            var cxr = ds.Tables["t_customers_x_t_route"];
            Assert.Equal(new[] { "RA" + k, "RB" + k }, Pkg.Col(ds, "t_customers_x_t_route", "route_id"));
            Assert.All(cxr.Rows.Cast<DataRow>(), r => Assert.Equal(DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), r["date_created"]));
            Assert.Equal(Pkg.Sorted(i1, i2), Pkg.Col(ds, "t_discount_price_date", "part_id").Where(p => p == i1 || p == i2));
            Assert.Contains(k, Pkg.Col(ds, "t_customer", "customer_id"));
        }

        [Fact]
        public void An_id_that_is_neither_route_nor_customer_is_refused()
        {
            var fault = Soap.Call("WsAutoAgr", "get_initial_route", "strUserId", Db.NewId("NO"), "strPassword", "x", "strHhId", "H");
            Assert.Contains("acceso denegado", fault.ToString());
        }

        [Fact]
        public void Get_package_returns_the_requested_sets_of_the_customer_route()
        {
            string k = Db.NewId("AP"), hh = Db.NewId("HH");
            Db.Exec("IF NOT EXISTS (select 1 from t_system_company where system_company_id = 'MILAVO') insert into t_system_company(system_company_id, description, user_db) values('MILAVO', 'Milavo', 'esfa.dbo')");
            Db.Exec($"insert into t_customer(system_company_id, customer_id, name, price_list) values('MILAVO', '{k}', 'Cliente', 'L{k}')");
            Soap.Result("WsAutoAgr", "get_initial_route", "strUserId", k, "strPassword", "x", "strHhId", hh);
            foreach (var c in new[] { "R1", "R2" })
            {
                Db.Exec($"insert into t_return(system_company_id, doc_entry, card_code, doc_status, doc_num) values('MILAVO', {Math.Abs(Guid.NewGuid().GetHashCode())}, '{c}{k}', 'O', 1)");
                Db.Exec($"insert into t_customers_x_t_route(system_company_id, route_id, customer_id) values('MILAVO', '{k}', '{c}{k}')");
            }

            var ds = Pkg.GetPackage("WsAutoAgr", k, hh, k, "MILAVO", "sale_orders");

            Assert.Equal(new[] { "R1" + k, "R2" + k }, Pkg.Col(ds, "t_return", "card_code").Where(c => c.EndsWith(k)));
            Assert.Equal(new[] { "DELETEINSERT t_return Se envio t_return Para Eliminar y Actualizar" }, Pkg.Results(ds));
        }
    }
}
