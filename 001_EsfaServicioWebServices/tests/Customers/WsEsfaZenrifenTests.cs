/*
 * Tests the WsEsfaZenrifen endpoint. Over SOAP it checks the licence refusal, and it checks a
 * package with the salesman's ERP invoices and sale orders. The initial-route builders run through
 * the Behind subclass. They are expected to return stock from any location of the route's
 * warehouse, customer flags, offer and innovation messages formatted per customer, and discounts
 * limited to the route's customers. Seed builds a company, route, salesman and two customers, and
 * Rows picks this test's rows in the given order.
 */
using System;
using System.Data;
using System.Linq;
using EsfaServicio.WebServices.Esfa3;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    /// <summary>WsEsfaZenrifen: stock per warehouse, offer/innovation messages per customer, its
    /// discounts, and the ERP's invoices and orders of the route's salesman.</summary>
    public class WsEsfaZenrifenTests
    {
        const string Ws = "WsEsfaZenrifen";

        /// <summary>
        /// The subclass sets the fields a licence-checked initial route would set and exposes the
        /// protected builders.
        /// </summary>
        class Behind : WsEsfaZenrifen
        {
            /// <summary>
            /// Unlike VPB2, the route user is a separate id and not the route id.
            /// </summary>
            public Behind(string route, string user, string company)
            {
                IdRuta = route; IdUsuarioRuta = user; IdEmpresa = company;
                IdBodega = "W" + route; Ubicacion = "L" + route; IdListaPrecios = "PL"; IdSupervisor = "SUP";
                UsuarioDb = DBManager.GetUserDB(company, -1); DatFechaRuta = DateTime.Now;
            }
            /// <summary>
            /// Runs eleven builders, including the promotions builder, into one DataSet.
            /// </summary>
            public DataSet InitialRoute()
            {
                var ds = new DataSet();
                ObtenerPaqueteProducto(ref ds); ObtenerPaqueteCliente(ref ds); ObtenerPaquetePromo(ref ds);
                ObtenerPaqueteSerie(ref ds); ObtenerPaqueteFinanza(ref ds); ObtenerPaqueteMensaje(ref ds);
                ObtenerPaqueteGrupoProducto(ref ds); ObtenerPaqueteListaPrecio(ref ds); ObtenerPaqueteFiltros(ref ds);
                ObtenerPaquetePrivilegio(ref ds); ObtenerPaqueteRuta(ref ds);
                return ds;
            }
        }

        /// <summary>A company, its route and salesman (t_user with vendedor_id V+route), two customers on the route.</summary>
        static (string c, string r, string u, string k1, string k2) Seed(string hhId = null)
        {
            string c = Db.NewId("CZ"), r = Db.NewId("RZ"), u = Db.NewId("UZ"), k1 = Db.NewId("K"), k2 = Db.NewId("K");
            Db.Exec($"insert into t_system_company(system_company_id, description, user_db) values ('{c}', 'Zenrifen', 'esfa.dbo')");
            Db.Exec($"insert into t_route(system_company_id, route_id, sale_employee_id, warehouse_id, location, supervisor, discount_code, hh_id) " +
                    $"values ('{c}', '{r}', '{u}', 'W{r}', 'L{r}', 'SUP', 'PL', {(hhId == null ? "null" : "'" + hhId + "'")})");
            // The salesman's vendedor_id is 'V' plus the route id. The ERP invoices and orders in
            // the package test are seeded under that code.
            Db.Exec($"insert into t_user(user_id, first_name, user_type, vendedor_id) values ('{u}', 'Vendedor', 'H', 'V{r}')");
            // all_invoice_dpi and dpi are expected back as c_status and contact_person of
            // t_customer.
            Db.Exec($"insert into t_customer(system_company_id, customer_id, name, all_invoice_dpi, dpi) values ('{c}', '{k1}', 'Ana', 'Y', 'D1'), ('{c}', '{k2}', 'Beto', 'N', 'D2')");
            Db.Exec($"insert into t_customers_x_t_route(system_company_id, route_id, customer_id) values ('{c}', '{r}', '{k1}'), ('{c}', '{r}', '{k2}')");
            return (c, r, u, k1, k2);
        }

        /// <summary>
        /// Filters a table to the given values and orders the rows by the position of each value
        /// among them.
        /// </summary>
        static DataRow[] Rows(DataSet ds, string table, string column, params string[] values) =>
            ds.Tables[table].Select().Where(x => values.Contains(Convert.ToString(x[column]))).OrderBy(x => Array.IndexOf(values, Convert.ToString(x[column]))).ToArray();

        [Fact]
        public void Initial_route_is_refused_without_licence()
        {
            var (_, r, u, _, _) = Seed();
            var response = Soap.Call(Ws, "get_initial_route", "strUserId", u, "strPassword", "x", "strHhId", "HH1");
            Assert.Contains("Licencia no valida para el dispositivo en la ruta " + r, response.Value);
        }

        [Fact]
        public void Initial_route_builders_give_warehouse_stock_customer_messages_and_discounts()
        {
            InProcess.Context();
            var (c, r, u, k1, k2) = Seed();
            string p1 = Db.NewId("P"), p2 = Db.NewId("P"), p3 = Db.NewId("P"), other = Db.NewId("K");
            Db.Exec($"insert into esfa_producto(producto_id, producto_dsc) values ('{p1}', 'Uno'), ('{p2}', 'Dos'), ('{p3}', 'Tres')");
            // stock in the route's warehouse in any location; p3 has none
            Db.Exec($"insert into esfa_producto_x_ubicacion(part_id, warehouse_id, location_id, qty) values ('{p1}', 'W{r}', 'A', 5), ('{p2}', 'W{r}', 'B', 3)");
            // The sku is padded with spaces, and the message text is expected to start with the
            // bare product id.
            Db.Exec($"insert into veldara_ofertas(custumer_id, sku, description, precio_normal, default_unit_price, descuento) values ('{k1}', ' {p1} ', 'Uno', 10, 8, 2)");
            // The trailing space in 'Dos ' does not appear in the expected text.
            Db.Exec($"insert into veldara_innovaciones(custumer_id, sku, description, default_unit_price) values ('{k2}', '{p2}', 'Dos ', 4.5)");
            // Each of the three discount tables gets a row for another customer. Only the route's
            // customers are expected back.
            Db.Exec($"insert into t_dates_discount(item_code, card_code, price) values ('{p1}', '{k1}', 1), ('{p1}', '{other}', 9)");
            Db.Exec($"insert into t_volume_discount(item_code, card_code, amount) values ('{p1}', '{k1}', 10), ('{p2}', '{k2}', 20)");
            Db.Exec($"insert into t_customer_discount(item_code, card_code, discount) values ('{p2}', '{k2}', 5), ('{p2}', '{other}', 6)");

            var ds = new Behind(r, u, c).InitialRoute();

            // Only two on_hand values come back for three products, so p3, which has no stock row,
            // is left out.
            Assert.Equal(new object[] { 5m, 3m }, Rows(ds, "t_item_x_warehouse", "item_id", p1, p2, p3).Select(x => x["on_hand"]));
            Assert.Equal(new[] { "Y|D1", "N|D2" }, Rows(ds, "t_customer", "customer_id", k1, k2).Select(x => x["c_status"] + "|" + x["contact_person"]));
            var messages = Rows(ds, "T_MESSAGE", "customer_id", k1, k2);
            Assert.Equal(new[] { "OFERTAS", "INNOVACION" }, messages.Select(x => (string)x["message_type"]));
            // An offer message is made of the sku, the description, the normal price, the offer
            // price and the discount, joined with CRLF. Prices are written as Q. with two
            // decimals. For example, 10, 8 and 2 become "Q.10.00", "Q.8.00" and "Q.2.00".
            Assert.Equal(p1 + "\r\nUno\r\nPrecio Normal: Q.10.00\r\nPrecio Oferta: Q.8.00\r\n    Descuento: Q.2.00", messages[0]["text"]);
            // An innovation message has only the sku, the description and "Precio: Q.4.50" for a
            // default unit price of 4.5.
            Assert.Equal(p2 + "\r\nDos\r\nPrecio: Q.4.50", messages[1]["text"]);
            Assert.Equal(new[] { k1 }, Rows(ds, "t_dates_discount", "CARD_CODE", k1, other).Select(x => (string)x["CARD_CODE"]));
            Assert.Equal(new[] { p1, p2 }, Rows(ds, "t_volume_discount", "CARD_CODE", k1, k2).Select(x => (string)x["item_id"]));
            Assert.Equal(new[] { k2 }, Rows(ds, "t_customer_discount", "CARD_CODE", k2, other).Select(x => (string)x["CARD_CODE"]));
        }

        [Fact]
        public void Package_sends_the_salesmans_erp_invoices_and_sale_orders()
        {
            var (c, r, u, k1, k2) = Seed("HHZ");
            // Invoices 1 and 2 carry the salesman's code 'V' plus the route id, and invoice 3
            // carries 'X' plus the route id. Only the first two are expected.
            Db.Exec($"insert into t_invoice_erp(doc_entry, route_id, card_code, doc_total) values (1, 'V{r}', '{k1}', 100), (2, 'V{r}', '{k2}', 50), (3, 'X{r}', '{k2}', 1)");
            Db.Exec($"insert into v_sale_order_erp(doc_entry, object_type, card_code, doc_total) values (7, 'V{r}', '{k1}', 70), (8, 'V{r}', '{k2}', 80)");
            // Order rows are linked to their orders by doc_entry and carry the salesman's code in
            // base_type.
            Db.Exec($"insert into v_sale_order_row_erp(doc_entry, base_type, item_code, quantity) values (7, 'V{r}', 'I1', 2), (8, 'V{r}', 'I2', 3)");
            var ds = Esfa3Kit.Package(Ws, Esfa3Kit.Presets("invoices", "sale_orders"), u, "HHZ", r, c, "2026-01-05T00:00:00", "D1");
            Assert.DoesNotContain(ds.Tables["t_result"].Select(), x => (string)x["result_type"] == "ERR");
            // doc_total is parsed as a decimal, so a returned "100.00" still compares as 100.
            Assert.Equal(new[] { k1 + "|100", k2 + "|50" }, Rows(ds, "t_invoice", "card_code", k1, k2).Select(x => x["card_code"] + "|" + decimal.Parse((string)x["doc_total"])));
            Assert.Equal(new[] { "7", "8" }, Rows(ds, "t_sale_order_history", "card_code", k1, k2).Select(x => (string)x["doc_entry"]));
            // system_company_Id in the detail rows is expected to read ZENRIFEN, not the seeded
            // company id.
            Assert.Equal(new[] { "ZENRIFEN|2", "ZENRIFEN|3" }, Rows(ds, "t_inventory_list_detail", "item_id", "I1", "I2").Select(x => x["system_company_Id"] + "|" + decimal.Parse((string)x["qty_product"])));
        }
    }
}
