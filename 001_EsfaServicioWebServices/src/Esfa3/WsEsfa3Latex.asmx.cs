/*
 * Changes four points of the base service: the product column list, the stock query, the price
 * list package and the invoice query. Each query is put together as SQL text, with values passed
 * through EscaparTexto, and read through the inherited DBManager. IdListaPrecios and IdRuta come
 * from inherited state that must be set before these methods run.
 */
using System;
using System.Data;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Services;

namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// Descripción breve de WsEsfa3Latex
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3Latex : WsEsfa3
    {

        /// <summary>
        /// Column list for the product query, with each source column renamed to an English alias,
        /// for example producto_id to item_id. The last column has no trailing comma, so the caller
        /// can put "select" before the list and " from ..." after it.
        /// </summary>
        protected override string ObtenerCamposDeProducto()
        {

            StringBuilder sb = new StringBuilder();

            
            sb.Append("  c.producto_id item_id,");
            sb.Append("  c.producto_dsc description,");
            sb.Append("  c.producto_ldsc large_description,");
            sb.Append("  c.familia_id family_id ,");
            sb.Append("  c.familia_dsc family_dsc,");
            sb.Append("  c.familia_ldsc family_ldsc,");
            sb.Append("  c.marca_id brand_id,");
            sb.Append("  c.marca_dsc brand_dsc,");
            sb.Append("  c.sabor_id flavor_id,");
            sb.Append("  c.sabor_dsc flavor_dsc,");
            sb.Append("  c.std2_familia_id std2_family_id,");
            sb.Append("  c.std2_familia_dsc std2_family_dsc,");
            sb.Append("  c.std2_familia_ldsc std2_family_ldsc,");
            sb.Append("  c.std2_marca_id std2_brand_id,");
            sb.Append("  c.std2_marca_dsc std2_brand_dsc,");
            sb.Append("  c.pro_total_id pro_total_id,");
            sb.Append("  c.pro_total_dsc pro_total_dsc,");
            sb.Append("  c.serial serial,");
            sb.Append("  c.stock_um stock_um ");

            return sb.ToString();
        }

        /// <summary>
        /// One row per part that is in the location table and priced in list IdListaPrecios.
        /// on_hand and initial_on_hand both take qty, and is_commited comes from the stock row.
        /// counted and the order columns are the constant '0'. location_id and user_id are the
        /// passed values rather than columns.
        /// </summary>
        protected override DataTable ObtenerProductosPorBodega(string bodega, string ubicacion, string usuario, string ruta, string empresa)
        {
            DataTable dt = null;
            try
            {
                StringBuilder sb = new StringBuilder();



                #region Consulta a nivel de matriz de para productos en Almacen.


                sb.Append(" SELECT DISTINCT stock.part_id AS 'item_id', stock.warehouse_id AS 'warehouse_id', '" + EscaparTexto(ubicacion) + "' AS 'location_id',");
                sb.Append(" stock.qty AS 'on_hand', stock.Is_Commited AS 'is_commited', '0' AS 'counted', '" + EscaparTexto(usuario) + "' AS 'user_id', ");
                sb.Append(" '0' AS 'on_order', '0' AS 'on_hand2', '0' AS 'is_commited2', stock.qty AS 'initial_on_hand'");
                // GetUserDB(empresa) gives the schema prefix for the company's ESFA tables; it is
                // called once for each table in the FROM.
                sb.Append(" FROM " + DBManager.GetUserDB(empresa) + ".esfa_producto_x_ubicacion stock,");
                sb.Append(" " + DBManager.GetUserDB(empresa) + ".esfa_discount_price_date ListaDePrecios ");
                sb.Append(" WHERE  (stock.part_id = ListaDePrecios.part_id)");
                sb.Append(" AND  (ListaDePrecios.discount_code = '" + EscaparTexto(IdListaPrecios) + "')");


                #endregion Consulta Matriz para productos en Almacén.


                dt = DBManager.GetDatatable(sb.ToString(), false, "t_item_x_warehouse");
            }
            catch (Exception e)
            {
                // Writes the message to the console, then rethrows the same exception with its
                // stack, so the caller's step name is still put in front.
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
        /// The base price list tables come first, then T_CUSTOMER_DISCOUNT is added. The base must
        /// not already add a table with that name, or Add throws.
        /// </summary>
        protected override void ObtenerPaqueteListaPrecio(ref DataSet ds)
        {
            

            base.ObtenerPaqueteListaPrecio(ref ds);
            ds.Tables.Add(ObtenerDescXCliente());

        }



        /// <summary>
        /// Discounts only for customers linked to route IdRuta. The collate clause compares
        /// CARD_CODE and CUSTOMER_ID under SQL_Latin1_General_CP1_CI_AS, so the two columns can be
        /// matched even when their collations differ. DISTINCT removes repeats when the join
        /// matches the same discount more than once.
        /// </summary>
        protected DataTable ObtenerDescXCliente()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append(" select distinct");
            sb.Append(" dxv.ITEM_CODE,");
            sb.Append(" dxv.CARD_CODE,");
            sb.Append(" dxv.PRICE,");
            sb.Append(" dxv.DISCOUNT");
            sb.Append(" FROM T_CUSTOMER_DISCOUNT dxv");
            sb.Append(" join T_CUSTOMERS_X_T_ROUTE b on dxv.CARD_CODE = b.CUSTOMER_ID collate SQL_Latin1_General_CP1_CI_AS and b.ROUTE_ID = '" + EscaparTexto(IdRuta) + "'");

            DataTable dtDescuentoXCliente =
                        DBManager.GetDatatable(sb.ToString(), false, "T_CUSTOMER_DISCOUNT");


            return dtDescuentoXCliente;
        }

        /// <summary>
        /// Open invoices: canceled 'N' and doc_status 'O', for customers on route IdRuta, and only
        /// where slp_code equals some t_user vendedor_id. ref2 is fixed to 'ERP', sync to 'N' and
        /// serie_type to 'IN'. On failure nothing is thrown: dr, if given, gets ERR and the
        /// message, and t_invoice is not added.
        /// </summary>
        protected override void get_invoices(string strRouteId, ref DataSet dsData, DataRow dr)
        {
            try
            {



                StringBuilder sb = new StringBuilder();
                sb.Append(" select b.doc_entry, b.system_company_Id, b.doc_num, b.doc_type, b.canceled, ");
                sb.Append(" b.printed, b.object_type, b.doc_date, b.doc_due_date, b.card_code card_code, b.card_name, b.address, ");
                sb.Append(" b.vat_sum, b.vat_sum_fc, b.disc_percent, b.disc_sum, b.disc_sum_fc, b.doc_curr doc_curr, b.doc_rate, b.doc_total, ");
                sb.Append(" b.doc_total_fc, b.paid_to_date, b.paid_fc, b.ref1, 'ERP' as ref2, b.comments, b.doc_time, b.slp_code, ");
                sb.Append(" b.confirmed, b.create_date, b.series,  b.tax_date, b.address2, b.paid_sum, b.paid_sum_fc, ");
                sb.Append(" b.update_date, b.vat_date, b.cancel_date, b.doc_status, 'N' as sync, 'IN' as serie_type ");
                sb.Append(" from t_invoice_erp b ");
                sb.Append(" where  card_code in ( ");
                sb.Append(" select distinct a.customer_id from t_customers_x_t_route a ");
                sb.Append(" where a.route_id = '" + EscaparTexto(IdRuta) + "') ");
                sb.Append(" and  b.slp_code in ( ");
                sb.Append(" select  c.vendedor_id from t_user c ");
                sb.Append(" where c.vendedor_id = b.slp_code) ");
                sb.Append(" and   b.canceled= 'N' ");
                sb.Append(" and  b.doc_status ='O' ");



                dsData.Tables.Add(DBManager.GetDatatable(sb.ToString(), false, "t_invoice"));


                // dr is an optional status row, filled with MSG and "Proceso exitoso" once the
                // table has been added.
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
