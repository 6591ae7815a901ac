/*
 * Verifies one service's refusal of the initial load. It then checks that the price-list package
 * adds three kinds of discount to the dated prices: customer discounts, the salesman's date
 * discounts, and volume discounts. Volume discounts are built from each customer's department
 * price list, its quantity tiers and the items' brand.
 */
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3VeltetecTests
    {
        const string Svc = "WsEsfa3Veltetec";

        [Fact]
        public void Initial_route_is_refused_and_the_price_list_adds_customer_date_and_volume_discounts()
        {
            var r = Esfa3Kit.NewRoute();
            var customers = Esfa3Kit.Customers(r);
            var items = Esfa3Kit.Products(r);
            string dept = Db.NewId("D"), list = Db.NewId("LP"), brand = Db.NewId("B");
            foreach (var c in customers)
            {
                Db.Exec("insert into t_customer_discount(item_code, card_code, price, discount) values ('" + items[0] + "', '" + c + "', 9, 1)");
                // Every customer belongs to the same department.
                Db.Exec("insert into vw_ocrd(cardcode, departamento, empresa) values ('" + c + "', '" + dept + "', 1)");
            }
            // Date discounts for both items for the first customer, under the route's salesman as
            // slp_code.
            Db.Exec("insert into t_dates_discount(item_code, card_code, price, discount, slp_code) values ('" + items[0] + "', '" + customers[0] + "', 8, 2, '" + r.User + "')");
            Db.Exec("insert into t_dates_discount(item_code, card_code, price, discount, slp_code) values ('" + items[1] + "', '" + customers[0] + "', 8, 2, '" + r.User + "')");
            Db.Exec("insert into tbl_listapreciosdepartamentos(departamento, id) values ('" + dept + "', '" + list + "')");
            // The department's list has two quantity tiers, inserted as 10 then 1.
            Db.Exec("insert into tbl_listaprecios(id, cantidaddel) values ('" + list + "', 10)");
            Db.Exec("insert into tbl_listaprecios(id, cantidaddel) values ('" + list + "', 1)");
            foreach (var item in items)
            {
                Db.Exec("insert into vw_lista_precios_articulos(idlista, codigo, preciolista) values ('" + list + "', '" + item + "', 4)");
                // Every item has list price 4 and the same brand.
                Db.Exec("insert into t_item(item_id, brand_id) values ('" + item + "', '" + brand + "')");
            }

            Assert.Contains("Licencia no valida", Esfa3Kit.Error(Esfa3Kit.InitialRoute(Svc, r)));

            var ds = Esfa3Kit.Package(Svc, r, "price_list");
            Esfa3Kit.NoErrors(ds);
            Assert.Equal(items, Esfa3Kit.Column(ds, "t_discount_price_date", "part_id"));
            Assert.Equal(customers, Esfa3Kit.Column(ds, "T_CUSTOMER_DISCOUNT", "CARD_CODE"));
            Assert.Equal(items, Esfa3Kit.Column(ds, "T_DATES_DISCOUNT", "ITEM_CODE"));
            var volume = ds.Tables["T_VOLUME_DISCOUNT"];
            // Both items share one brand, so the two tiers give two rows, not four.
            Assert.Equal(2, volume.Rows.Count);
            // Row values are brand, department, tier quantity and list price. The tiers come back
            // ascending, so 1 precedes 10 although it was inserted second.
            Assert.Equal(new object[] { brand, dept, "1", "4" }, volume.Rows[0].ItemArray);
            Assert.Equal(new object[] { brand, dept, "10", "4" }, volume.Rows[1].ItemArray);
        }
    }
}
