/*
 * Changes the base service for product, customer, stock, price list and invoice data. Items are
 * left out if they are already in DsData's t_item table. Customers and route links cover the
 * companies that DarEmpresasXRuta selects. Stock is gathered from the route warehouse plus CL0001
 * and CL0002. A T_CUSTOMER_DISCOUNT table is added to the price list package. get_invoices builds
 * no invoice table and only sets the status row.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Services;

namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// Descripción breve de WsEsfa3Nortavia
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]

    public class WsEsfa3Nortavia : WsEsfa3
    {


        /// <summary>
        /// Items priced under strDiscountCode and stocked at strLocationId in any warehouse that
        /// ObtenerBodegasDeLaRuta returns, using the columns from ObtenerCamposDeProducto.
        /// strLocationId is trimmed first, so a null location throws before any query runs.
        /// </summary>
        protected override DataTable get_item(string strDbUser, string strDiscountCode, string strLocationId, string strWarehouseId)
        {

            StringBuilder sb = new StringBuilder();

            sb.Append("  select");
            sb.Append(ObtenerCamposDeProducto());
            sb.Append(" from ");
            sb.Append(strDbUser);
            sb.Append(".esfa_producto c");
            sb.Append("  where c.producto_id in ");
            sb.Append(" (select distinct b.part_id  from ");
            sb.Append(strDbUser);
            sb.Append(".esfa_discount_price_date b,  ");
            sb.Append(strDbUser);
            sb.Append(".esfa_producto_x_ubicacion a where a.location_id = '");
            sb.Append(EscaparTexto(strLocationId.Trim()));
            sb.Append("'     and a.warehouse_id in (");
            // The returned text is placed inside IN (...), so it must be a comma-separated list of
            // SQL values.
            sb.Append(ObtenerBodegasDeLaRuta(IdRuta, IdBodega));
            sb.Append(")     and a.part_id = b.part_id ");
            sb.Append("  and b.discount_code = '");
            sb.Append(EscaparTexto(strDiscountCode));
            sb.Append("')");

            // The read runs inside its own transaction, which is committed only if no step before
            // the return throws.
            int trId = this.DBManager.Transaction.Begin();
            System.Data.IDbCommand cmd = this.DBManager[trId].CreateCommand();
            cmd.CommandTimeout = 1000;




            DataTable productosNortavia = this.DBManager.GetDatatable(sb.ToString(),
                                 false, "t_item");

            // Drops from the result every item_id that already appears in DsData's t_item.
            // Example: DsData holds A1 and B2, and the query returns A1 and C3, so only C3 is
            // returned. Nothing is removed when DsData is null or has no t_item table.
            if (DsData != null)
            {

                if (DsData.Tables.Count > 0)
                {
                    if (DsData.Tables.Contains("t_item"))
                    {

                        foreach (DataRow rw in DsData.Tables["t_item"].Rows)
                        {
                            DataRow[] drs = productosNortavia.Select(" item_id = '" + rw["item_id"] + "'");
                            if (drs.Length > 0)
                            {
                                productosNortavia.Rows.Remove(drs[0]);

                            }

                        }
                    }
                }
            }
            this.DBManager.Transaction.Commit(trId);
            return productosNortavia;
        }
        /// <summary>
        /// Active customers (c_status '0') linked to the route. DarEmpresasXRuta's text follows
        /// "system_company_Id" directly, so it must begin with its own comparison operator.
        /// date_created is the database time when the query runs, new is '0', and barcode repeats
        /// customer_id.
        /// </summary>
        protected override DataTable get_customers(string strRouteId, string strSystemCompanyId)
        {


            StringBuilder sb = new StringBuilder();

            sb.Append("   select distinct ");
            sb.Append("   #trim#(b.customer_id) customer_id,");
            sb.Append("   #trim#(b.system_company_id) system_company_id,");
            sb.Append("   #trim#(b.business_type_id) business_type_id,");
            sb.Append("   b.level_id,");
            sb.Append("   #trim#(b.group_id) group_id,");
            sb.Append("   b.name,");
            sb.Append("   b.company_name,");
            sb.Append("   b.address,");
            sb.Append("   b.zone,");
            sb.Append("   b.colony,");
            sb.Append("   b.village,");
            sb.Append("   b.small_village,");
            sb.Append("   b.canton,");
            sb.Append("   b.phones,");
            sb.Append("   #trim#(b.channel_id) channel_id,");
            sb.Append("   b.credit_line,");
            sb.Append("   b.e_mail,");
            sb.Append("   b.mail_address,");
            sb.Append("   b.birthday,");
            sb.Append("   b.anniversary,");
            sb.Append("   b.nit,");
            sb.Append("   b.trade_name,");
            sb.Append("   b.address2,");
            sb.Append("   b.apply_discounts,");
            sb.Append("   b.apply_advantages,");
            sb.Append("   b.c_status,");
            sb.Append("   b.warehouse_id,");
            sb.Append("   b.c_type,");
            sb.Append("   b.show_sale_history,");
            sb.Append("   b.price_list,");
            sb.Append("   b.latitude,");
            sb.Append("   b.longitude,");
            sb.Append("   b.contact_person,");
            sb.Append("   b.last_atention,");
            sb.Append("   getdate() date_created,");
            sb.Append("   b.fax,");
            sb.Append("   b.discount,");
            sb.Append("   b.cellular,");
            sb.Append("   '0' new ,");
            sb.Append("   #trim#(b.customer_id) barcode ");
            sb.Append("   from t_customers_x_t_route a, t_customer b");
            sb.Append("   where a.customer_id = b.customer_id");
            sb.Append("   and a.route_id = '" + EscaparTexto(strRouteId) + "'");
            sb.Append("   and a.system_company_Id " + DarEmpresasXRuta(strRouteId, strSystemCompanyId));
            sb.Append("  and b.system_company_Id = a.system_company_Id ");
            sb.Append("   and b.c_status ='0'");
            



            return this.DBManager.GetDatatable(sb.ToString(),
                                false, "t_customer");
        }

        /// <summary>
        /// Route-customer links with the same company filter as get_customers. attended is always
        /// 'N' in the download.
        /// </summary>
        protected override DataTable get_customers_x_route(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(" select");
            sb.Append(" #trim#(customer_id) customer_id");
            sb.Append(" , #trim#(route_id) route_id");
            sb.Append(" , #trim#(system_company_Id) system_company_Id");
            sb.Append(" , sync");
            sb.Append(" , day_");
            sb.Append(" , #trim#(week_) week_");
            sb.Append(" , priority");
            sb.Append(" , deactivate");
            sb.Append(" , deactivate_comment");
            sb.Append(",'N' attended  ");
            sb.Append(" from t_customers_x_t_route");
            sb.Append(" where route_id ='");
            sb.Append(EscaparTexto(strRouteId));
            sb.Append("'");
            sb.Append(" and system_company_Id ");
            sb.Append(DarEmpresasXRuta(strRouteId, strSystemCompanyId));



            return this.DBManager.GetDatatable(sb.ToString(),
                                                 false, "t_customers_x_t_route");

        }


        /// <summary>
        /// Three SELECTs joined by UNION. The first takes the route warehouse at location '0',
        /// labelled with bodega. The second and third take CL0001 and CL0002 at any location except
        /// '0', labelled with those ids. Every row gets is_commited '0', with on_hand and
        /// initial_on_hand set to qty. UNION also removes rows that are identical across the three
        /// parts.
        /// </summary>
        protected override DataTable ObtenerProductosPorBodega(string bodega, string ubicacion, string usuario, string ruta, string empresa)
        {
            DataTable dt = null;
            try
            {
                StringBuilder sb = new StringBuilder();

                #region Consulta a nivel de matriz de para productos en consignación.



                sb.Append(" SELECT DISTINCT stock.part_id AS 'item_id', '" + EscaparTexto(bodega) + "' AS 'warehouse_id', stock.location_id AS 'location_id',");
                sb.Append(" stock.qty AS 'on_hand', '0' AS 'is_commited', '0' AS 'counted', '" + EscaparTexto(usuario) + "' AS 'user_id', ");
                sb.Append(" '0' AS 'on_order', '0' AS 'on_hand2', '0' AS 'is_commited2', stock.qty AS 'initial_on_hand'");
                sb.Append(" FROM " + DBManager.GetUserDB(empresa) + ".esfa_producto_x_ubicacion stock,");
                sb.Append(" " + DBManager.GetUserDB(empresa) + ".esfa_discount_price_date ListaDePrecios ");
                sb.Append(" WHERE  (stock.part_id = ListaDePrecios.part_id)");
                sb.Append(" AND  (ListaDePrecios.discount_code = '" + EscaparTexto(IdListaPrecios) + "')");
                sb.Append(" AND  (stock.warehouse_id = '" + EscaparTexto(bodega) + "')");
                sb.Append(" AND  (stock.location_id = '0')");

                sb.Append(" UNION ");
                sb.Append(" SELECT DISTINCT stock.part_id AS 'item_id', 'CL0001' AS 'warehouse_id', stock.location_id AS 'location_id',");
                sb.Append(" stock.qty AS 'on_hand', '0' AS 'is_commited', '0' AS 'counted', '" + EscaparTexto(usuario) + "' AS 'user_id', ");
                sb.Append(" '0' AS 'on_order', '0' AS 'on_hand2', '0' AS 'is_commited2', stock.qty AS 'initial_on_hand'");
                sb.Append(" FROM " + DBManager.GetUserDB(empresa) + ".esfa_producto_x_ubicacion stock,");
                sb.Append(" " + DBManager.GetUserDB(empresa) + ".esfa_discount_price_date ListaDePrecios ");
                sb.Append(" WHERE  (stock.part_id = ListaDePrecios.part_id)");
                sb.Append(" AND  (ListaDePrecios.discount_code = '" + EscaparTexto(IdListaPrecios) + "')");
                sb.Append(" AND  (stock.warehouse_id = 'CL0001')");
                sb.Append(" AND  (stock.location_id <> '0')");

                sb.Append(" UNION ");
                sb.Append(" SELECT DISTINCT stock.part_id AS 'item_id', 'CL0002' AS 'warehouse_id', stock.location_id AS 'location_id',");
                sb.Append(" stock.qty AS 'on_hand', '0' AS 'is_commited', '0' AS 'counted', '" + EscaparTexto(usuario) + "' AS 'user_id', ");
                sb.Append(" '0' AS 'on_order', '0' AS 'on_hand2', '0' AS 'is_commited2', stock.qty AS 'initial_on_hand'");
                sb.Append(" FROM " + DBManager.GetUserDB(empresa) + ".esfa_producto_x_ubicacion stock,");
                sb.Append(" " + DBManager.GetUserDB(empresa) + ".esfa_discount_price_date ListaDePrecios ");
                sb.Append(" WHERE  (stock.part_id = ListaDePrecios.part_id)");
                sb.Append(" AND  (ListaDePrecios.discount_code = '" + EscaparTexto(IdListaPrecios) + "')");
                sb.Append(" AND  (stock.warehouse_id = 'CL0002')");
                sb.Append(" AND  (stock.location_id <> '0')");



                #endregion Consulta Matriz para productos en consignación.

                // The result is named t_item_x_warehouse, the same name the other
                // ObtenerProductosPorBodega in this document gives its table.
                dt = DBManager.GetDatatable(sb.ToString(), false, "t_item_x_warehouse");
            }
            catch (Exception e)
            {
                // Writes the message to the console and rethrows the same exception with its
                // stack.
                System.Console.WriteLine(e.Message);
                throw;
            }



            return dt;
        }


        private static string EscaparTexto(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }

        /// <summary>
        /// Base price list tables first, then T_CUSTOMER_DISCOUNT; the base must not already add a
        /// table with that name.
        /// </summary>
        protected override void ObtenerPaqueteListaPrecio(ref DataSet ds)
        {
            

            base.ObtenerPaqueteListaPrecio(ref ds);
            ds.Tables.Add(ObtenerDescXCliente());

        }

        /// <summary>
        /// Reads every row of T_CUSTOMER_DISCOUNT, with no route or customer filter and no
        /// DISTINCT.
        /// </summary>
        protected DataTable ObtenerDescXCliente()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append(" select");
            sb.Append(" dxv.ITEM_CODE,");
            sb.Append(" dxv.CARD_CODE,");
            sb.Append(" dxv.PRICE,");
            sb.Append(" dxv.DISCOUNT");
            sb.Append(" FROM T_CUSTOMER_DISCOUNT dxv");

            DataTable dtDescuentoXCliente =
                        DBManager.GetDatatable(sb.ToString(), false, "T_CUSTOMER_DISCOUNT");


            return dtDescuentoXCliente;
        }


        /// <summary>
        /// No invoice query is run and no t_invoice table is added; dr, if given, is only marked as
        /// a success.
        /// </summary>
        protected override void get_invoices(string strRouteId, ref DataSet dsData, DataRow dr)
        {
            try
            {
                if (dr != null)
                {
                    dr["result_type"] = "MSG";
                    dr["description"] = "Proceso exitoso";
                    dr["date"] = DateTime.Now;

                }



            }
            catch (Exception e)
            {
                if (dr != null)
                {
                    dr["result_type"] = "ERR";
                    dr["description"] = e.Message;
                    dr["date"] = DateTime.Now;

                }
            }

        }

    }
}
