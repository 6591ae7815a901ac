/*
 * Tests for WsEsfa3LANTERIX, built on the Esfa3Kit helpers that create a route with its customers
 * and products. The first load must be refused for the licence. An EVTANDROID user on an EVENTOS
 * warehouse must still get the route series. Packages are checked for which items, customers,
 * prices and tables they carry.
 */
using System;
using System.Data;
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
            // NewRoute gives an object whose Company, User and Id feed the other Esfa3Kit calls.
            var r = Esfa3Kit.NewRoute();
            var customers = Esfa3Kit.Customers(r);
            var items = Esfa3Kit.Products(r);

            Assert.Contains("Licencia no valida", Esfa3Kit.InitialRouteFault(Svc, r));

            var ds = Esfa3Kit.Package(Svc, r, "items", "customers", "price_list");
            Esfa3Kit.NoErrors(ds);
            // Only the seeded items are compared, in the order the package sends them.
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_item", "item_id").Where(items.Contains));
            Assert.Contains(customers[1], Esfa3Kit.Column(ds, "t_customer", "barcode"));
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_discount_price_date", "part_id"));
            // No customer price table is sent.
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
            // Nine series, counted under the company id 'LANTERIX', must exist for the route after
            // the refused first load, each with a route link.
            Assert.Equal(9, Convert.ToInt32(Db.Scalar("select count(*) from t_serie where system_company_id = 'LANTERIX' and serie_id like '%" + r.Id + "'")));
            Assert.Equal(9, Convert.ToInt32(Db.Scalar("select count(*) from t_serie_x_t_route where route_id = '" + r.Id + "'")));

            var ds = Esfa3Kit.Package(Svc, r, "items");
            Esfa3Kit.NoErrors(ds);
            Assert.Contains(sale, Esfa3Kit.Column(ds, "t_item", "item_id"));
            // A fixed asset is seeded, yet no t_fixed_assets table may appear in the package.
            Assert.False(ds.Tables.Contains("t_fixed_assets"));
        }
    }
}
