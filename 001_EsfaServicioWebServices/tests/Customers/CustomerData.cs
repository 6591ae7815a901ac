using System;
using System.Data;
using System.Linq;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    /// <summary>Routes, their data and the SOAP calls of the WsEsfa3 customer services (replies are gzip'd DataSets),
    /// shared by the customer tests.</summary>
    static class Esfa3Kit
    {
        public sealed class Route { public string Company, Id, User, Hh, PriceList, Warehouse, Location; }

        /// <summary>A company whose ERP tables resolve to this database, and a route of a fresh user on it.</summary>
        public static Route NewRoute(string kind = null, string warehouse = null)
        {
            var r = new Route { Company = Db.NewId("C"), Id = Db.NewId("R"), User = Db.NewId("U"), Hh = Db.NewId("H"),
                PriceList = Db.NewId("L"), Warehouse = warehouse ?? Db.NewId("W"), Location = Db.NewId("LOC") };
            Db.Exec("insert into t_system_company(system_company_id, description, user_db) values ('" + r.Company + "', 'c', 'esfa.dbo')");
            Db.Exec("insert into t_route(system_company_id, route_id, sale_employee_id, discount_code, warehouse_id, location, kind_id) values ('" +
                r.Company + "', '" + r.Id + "', '" + r.User + "', '" + r.PriceList + "', '" + r.Warehouse + "', '" + r.Location + "', " + (kind == null ? "null" : "'" + kind + "'") + ")");
            Db.Exec("insert into t_user(user_id, first_name, vendedor_id) values ('" + r.User + "', 'user', '" + r.User + "')");
            return r;
        }

        /// <summary>Customers on the route (t_customer and t_customers_x_t_route), with the route's price list.</summary>
        public static string[] Customers(Route r, int count = 2, string status = "0")
        {
            var ids = Enumerable.Range(0, count).Select(i => Db.NewId("K")).OrderBy(x => x).ToArray();
            foreach (var id in ids)
            {
                Db.Exec("insert into t_customer(system_company_id, customer_id, name, c_status, price_list, barcode) values ('" + r.Company + "', '" + id + "', 'n', '" + status + "', '" + r.PriceList + "', '" + id + "')");
                Db.Exec("insert into t_customers_x_t_route(system_company_id, route_id, customer_id, sync) values ('" + r.Company + "', '" + r.Id + "', '" + id + "', 'N')");
            }
            return ids;
        }

        /// <summary>Products priced in the route's list with stock (qty 5) at the route's warehouse and location.</summary>
        public static string[] Products(Route r, int count = 2)
        {
            var ids = Enumerable.Range(0, count).Select(i => Db.NewId("P")).OrderBy(x => x).ToArray();
            foreach (var id in ids)
            {
                Db.Exec("insert into esfa_producto(producto_id, producto_dsc, stock_um) values ('" + id + "', 'd', 'UN')");
                Db.Exec("insert into esfa_discount_price_date(discount_code, part_id, selling_um, default_unit_price, change_date, status, rate) values ('" + r.PriceList + "', '" + id + "', 'UN', 10, '2025-01-01', 'A', 1)");
                Db.Exec("insert into esfa_producto_x_ubicacion(part_id, warehouse_id, location_id, qty) values ('" + id + "', '" + r.Warehouse + "', '" + r.Location + "', 5)");
            }
            return ids;
        }

        /// <summary>A fresh 9-digit number, for numeric document keys.</summary>
        public static string Number()
        {
            return (Math.Abs(Guid.NewGuid().GetHashCode()) % 900000000 + 100000000).ToString();
        }

        /// <summary>get_initial_route by SOAP, for a service whose override answers with a zipped t_result.</summary>
        public static DataSet InitialRoute(string svc, Route r, string password = "x")
        {
            return InitialRoute(svc, r.User, r.Hh, password);
        }

        /// <summary>get_initial_route by SOAP as user u (from a fresh device unless hh is given): the package.</summary>
        public static DataSet InitialRoute(string svc, string user, string hh = null, string password = "x")
        {
            return Zip.ReadGzip(Soap.Result(svc, "get_initial_route", "strUserId", user, "strPassword", password, "strHhId", hh ?? Db.NewId("HH")));
        }

        /// <summary>get_initial_route by SOAP, for a service whose override lets the exception out: the fault text.</summary>
        public static string InitialRouteFault(string svc, Route r)
        {
            var reply = Soap.Call(svc, "get_initial_route", "strUserId", r.User, "strPassword", "x", "strHhId", r.Hh);
            Assert.Equal("Fault", reply.Name.LocalName);
            return reply.Value;
        }

        /// <summary>The description of the only t_result row (an ERR of a refused initial route).</summary>
        public static string Error(DataSet ds)
        {
            var row = ds.Tables["t_result"].Rows.Cast<DataRow>().Single();
            Assert.Equal("ERR", row["result_type"]);
            return (string)row["description"];
        }

        /// <summary>get_package by SOAP as the route's device asks for the given sets (no licence table sent).</summary>
        public static DataSet Package(string svc, Route r, params string[] sets)
        {
            return Package(svc, r, null, sets);
        }

        public static DataSet Package(string svc, Route r, DataTable extra, params string[] sets)
        {
            var request = new DataSet();
            var presets = request.Tables.Add("t_presets");
            presets.Columns.Add("set_name");
            presets.Columns.Add("references");
            foreach (var s in sets)
            {
                var parts = s.Split(new[] { ':' }, 2);
                presets.Rows.Add(parts[0], parts.Length > 1 ? parts[1] : "");
            }
            if (extra != null) request.Tables.Add(extra);
            return Package(svc, Zip.Write(request, "package.xml", null), r.User, r.Hh, r.Id, r.Company, "2026-01-05T00:00:00");
        }

        /// <summary>get_package by SOAP as a device of user u on route r of company c asks for the given sets, dated now.</summary>
        public static DataSet GetPackage(string svc, string user, string hh, string route, string company, params string[] sets)
        {
            return Package(svc, Presets(sets), user, hh, route, company, DateTime.Now);
        }

        /// <summary>get_package by SOAP with the given request (a plain zip of the device's DataSet).</summary>
        public static DataSet Package(string svc, string request, string user, string hh, string route, string company, object date, string dsId = "1")
        {
            return Zip.ReadGzip(Soap.Result(svc, "get_package", "zipppedFile", request, "strDsId", dsId, "strUserId", user, "strPassword", "x",
                "strHhId", hh, "strRouteId", route, "strSystemCompanyId", company, "dtFechaRuta", date));
        }

        /// <summary>A device's get_package request: a plain zip of a DataSet whose t_presets names the sets.</summary>
        public static string Presets(params string[] sets)
        {
            var ds = new DataSet();
            var t = ds.Tables.Add("t_presets");
            t.Columns.Add("set_name");
            foreach (var s in sets) t.Rows.Add(s);
            return Zip.Write(ds, "package.xml", null);
        }

        /// <summary>Checks that the reply's first t_result row is the ERR of a device without licence on route r.</summary>
        public static void RefusedForLicence(DataSet ds, string route)
        {
            var t = ds.Tables["t_result"];
            Assert.Equal("ERR", t.Rows[0]["result_type"]);
            Assert.Contains("Licencia no valida para el dispositivo en la ruta " + route, (string)t.Rows[0]["description"]);
        }

        /// <summary>Fails with the package's ERR rows, if any.</summary>
        public static void NoErrors(DataSet ds)
        {
            var errors = ds.Tables["t_result"].Rows.Cast<DataRow>().Where(x => (string)x["result_type"] == "ERR")
                .Select(x => x["set_name"] + ": " + x["description"]).ToArray();
            Assert.True(errors.Length == 0, string.Join("\n", errors));
        }

        /// <summary>The values of a column of a package table, sorted (none when the table came empty).</summary>
        public static string[] Column(DataSet ds, string table, string column)
        {
            if (!ds.Tables.Contains(table)) return new string[0];
            return ds.Tables[table].Rows.Cast<DataRow>().Select(x => Convert.ToString(x[column])).OrderBy(x => x).ToArray();
        }

        /// <summary>The column's values, sorted (ordinal).</summary>
        public static string[] Col(DataTable t, string col) => t.Rows.Cast<DataRow>().Select(x => x[col].ToString()).OrderBy(x => x, StringComparer.Ordinal).ToArray();
        public static string[] Col(DataSet ds, string table, string col) => Col(ds.Tables[table], col);

        /// <summary>The values, sorted (ordinal).</summary>
        public static string[] Set(params string[] ids) => ids.OrderBy(x => x, StringComparer.Ordinal).ToArray();

        /// <summary>The result_type of each row of the package's result table (the unnamed one), with its set_name and description.</summary>
        public static string[] Results(DataSet ds) =>
            ds.Tables.Cast<DataTable>().First(t => t.Columns.Contains("result_type")).Rows.Cast<DataRow>()
                .Select(r => string.Join(" ", new[] { "result_type", "set_name", "description" }.Where(r.Table.Columns.Contains).Select(c => r[c]))).ToArray();

        /// <summary>Company c (its ERP tables in this database), route r of user u on warehouse W/L and price list P,
        /// customers on the route with price list P, products with stock and prices.</summary>
        public static void Seed(string c, string r, string u, string[] cust, string[] items)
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
}
