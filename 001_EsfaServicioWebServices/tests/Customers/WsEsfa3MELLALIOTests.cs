/*
 * Verifies one service end to end. A new route's initial load is refused for want of a licence.
 * Its items package still returns exactly the route's seeded products, their stock rows at the
 * route's location, and the fixed assets. A product stocked only at another location of the same
 * warehouse must stay out of both item tables.
 */
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3MELLALIOTests
    {
        const string Svc = "WsEsfa3MELLALIO";

        [Fact]
        public void Initial_route_is_refused_and_the_items_package_holds_the_listed_products_at_the_location_and_the_fixed_assets()
        {
            var r = Esfa3Kit.NewRoute();
            var items = Esfa3Kit.Products(r);
            // This product is priced on the route's list and stocked in the route's warehouse, but
            // at location OTHER. Its absence below shows that the item tables filter on location
            // as well as warehouse.
            var elsewhere = Db.NewId("P");
            Db.Exec("insert into esfa_producto(producto_id, producto_dsc) values ('" + elsewhere + "', 'd')");
            Db.Exec("insert into esfa_discount_price_date(discount_code, part_id, default_unit_price) values ('" + r.PriceList + "', '" + elsewhere + "', 1)");
            Db.Exec("insert into esfa_producto_x_ubicacion(part_id, warehouse_id, location_id, qty) values ('" + elsewhere + "', '" + r.Warehouse + "', 'OTHER', 3)");
            var asset = Db.NewId("A");
            Db.Exec("insert into HANA_SBOV_HH_ActivosFijos(ItemCode, ItemName) values ('" + asset + "', 'x')");

            Assert.Contains("Licencia no valida", Esfa3Kit.Error(Esfa3Kit.InitialRoute(Svc, r)));

            var ds = Esfa3Kit.Package(Svc, r, "items");
            Esfa3Kit.NoErrors(ds);
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_item", "item_id"));
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_item_x_warehouse", "item_id"));
            Assert.Equal(new[] { "5", "5" }, Esfa3Kit.Column(ds, "t_item_x_warehouse", "initial_on_hand"));
            // Every returned stock row must carry the route's own location, never OTHER.
            Assert.Equal(new[] { r.Location, r.Location }, Esfa3Kit.Column(ds, "t_item_x_warehouse", "location_id"));
            // Only membership is checked, so rows already in the asset table do not affect the
            // result.
            Assert.Contains(asset, Esfa3Kit.Column(ds, "t_fixed_assets", "item_code"));
        }
    }
}
