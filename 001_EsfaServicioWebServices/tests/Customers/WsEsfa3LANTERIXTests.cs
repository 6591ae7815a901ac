using System;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3LANTERIXTests
    {
        const string Svc = "WsEsfa3LANTERIX";

        [Fact]
        public void Initial_route_is_refused_and_the_package_sends_all_products_and_customers_and_the_route_prices()
        {
            var r = Esfa3Kit.NewRoute();
            var customers = Esfa3Kit.Customers(r);
            var items = Esfa3Kit.Products(r);

            Assert.Contains("Licencia no valida", Esfa3Kit.InitialRouteFault(Svc, r));

            var ds = Esfa3Kit.Package(Svc, r, "items", "customers", "price_list");
            Esfa3Kit.NoErrors(ds);
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_item", "item_id").Where(items.Contains));
            Assert.Contains(customers[1], Esfa3Kit.Column(ds, "t_customer", "barcode"));
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_discount_price_date", "part_id"));
            Assert.False(ds.Tables.Contains("t_discount_customer_price"));
        }

        [Fact]
        public void First_load_of_an_EVTANDROID_user_creates_the_route_series_and_its_EVENTOS_package_has_no_fixed_assets()
        {
            var r = Esfa3Kit.NewRoute(warehouse: "EVENTOS");
            Db.Exec("insert into t_user_x_t_system_company(system_company_id, user_id, role_id, role_type) values ('" + r.Company + "', '" + r.User + "', 'EVTANDROID', 'H')");
            var sale = Db.NewId("P");
            Db.Exec("insert into esfa_producto_ventas(producto_id, producto_dsc) values ('" + sale + "', 'evento')");
            Db.Exec("insert into sbov_hh_activosfijos(item_code, item_name) values ('" + Db.NewId("A") + "', 'x')");

            Assert.Contains("Licencia no valida", Esfa3Kit.InitialRouteFault(Svc, r));
            Assert.Equal(9, Convert.ToInt32(Db.Scalar("select count(*) from t_serie where system_company_id = 'LANTERIX' and serie_id like '%" + r.Id + "'")));
            Assert.Equal(9, Convert.ToInt32(Db.Scalar("select count(*) from t_serie_x_t_route where route_id = '" + r.Id + "'")));

            var ds = Esfa3Kit.Package(Svc, r, "items");
            Esfa3Kit.NoErrors(ds);
            Assert.Contains(sale, Esfa3Kit.Column(ds, "t_item", "item_id"));
            Assert.False(ds.Tables.Contains("t_fixed_assets"));
        }
    }

    /// <summary>Routes, their data and the SOAP calls of a WsEsfa3 customer service (replies are gzip'd DataSets).</summary>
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

        public static DataSet Unzip(string base64)
        {
            using (var gz = new GZipStream(new MemoryStream(Convert.FromBase64String(base64)), CompressionMode.Decompress))
            {
                var ds = new DataSet();
                ds.ReadXml(gz);
                return ds;
            }
        }

        /// <summary>get_initial_route by SOAP, for a service whose override answers with a zipped t_result.</summary>
        public static DataSet InitialRoute(string svc, Route r, string password = "x")
        {
            return Unzip(Soap.Result(svc, "get_initial_route", "strUserId", r.User, "strPassword", password, "strHhId", r.Hh));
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
            return Unzip(Soap.Result(svc, "get_package", "zipppedFile", Zip.Write(request, "package.xml", null), "strDsId", "1",
                "strUserId", r.User, "strPassword", "x", "strHhId", r.Hh, "strRouteId", r.Id, "strSystemCompanyId", r.Company,
                "dtFechaRuta", "2026-01-05T00:00:00"));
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
    }
}
