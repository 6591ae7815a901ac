/*
 * Extends a web service so that its price-list package also carries per-customer discounts, and so
 * that invoice loading reads open ERP invoices. Both queries are limited to the customers linked
 * to the current route IdRuta. Each builds SQL text with that route id embedded as a quoted
 * literal and runs it through DBManager.GetDatatable. The invoice loader reports success or
 * failure through an optional status row instead of throwing.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Data;
using System.Text;
using mdl_invoicing_bo;

namespace EsfaServicio.WebServices.Esfa3
{
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3Galdetro : WsEsfa3
    {
        /// <summary>
        /// The base class fills ds first, and the discount table is then appended after whatever
        /// tables it added.
        /// </summary>
        protected override void ObtenerPaqueteListaPrecio(ref DataSet ds)
        {
            base.ObtenerPaqueteListaPrecio(ref ds);
            ds.Tables.Add(ObtenerDescXCliente());
        }

        protected DataTable ObtenerDescXCliente()
        {
            StringBuilder strQuery = new StringBuilder();
            strQuery.Append(" select");
            strQuery.Append(" dxv.ITEM_CODE,");
            strQuery.Append(" dxv.CARD_CODE,");
            strQuery.Append(" dxv.PRICE,");
            strQuery.Append(" dxv.DISCOUNT");
            strQuery.Append(" FROM T_CUSTOMER_DISCOUNT dxv");
            strQuery.Append(" where dxv.CARD_CODE in");
            strQuery.Append(" (select");
            strQuery.Append(" distinct(cxr.CUSTOMER_ID)");
            strQuery.Append(" from T_CUSTOMERS_X_T_ROUTE cxr");
            strQuery.Append(" where cxr.ROUTE_ID =");
            strQuery.Append(" '");
            // A null route becomes an empty literal, and each single quote is doubled so the value
            // stays inside one SQL string; for example a'b is written as 'a''b'.
            strQuery.Append((IdRuta ?? string.Empty).Replace("'", "''"));
            strQuery.Append("')");
            // The result table is named t_customer_discount, and it holds one row per discount
            // entry for each customer on the route.
            DataTable dtbLista = DBManager.GetDatatable(strQuery.ToString(), false, "t_customer_discount", -1);
            return dtbLista;
        }

        protected override void get_invoices(string strRouteId, ref DataSet dsData, DataRow dr)
        {
            try
            {

                StringBuilder strQuery = new StringBuilder();
                strQuery.Append(" select b.doc_entry, #trim#(b.system_company_Id) system_company_Id, b.doc_num,   b.doc_type, b.canceled, " );
                strQuery.Append(" b.printed, b.object_type, b.doc_date,   b.doc_due_date, #trim#(b.card_code) card_code, b.card_name,   b.address, " );
                strQuery.Append(" b.vat_sum, b.vat_sum_fc,   b.disc_percent, b.disc_sum, b.disc_sum_fc,   #trim#(b.doc_curr) doc_curr, b.doc_rate, b.doc_total, " );
                // The constant columns ref2 'ERP', sync 'N' and serie_type 'IN' are added to every
                // returned row.
                strQuery.Append(" b.doc_total_fc, b.paid_to_date, b.paid_fc,   b.ref1, 'ERP' as ref2, #trim#(b.comments) comments,   b.doc_time, #trim#(b.slp_code) slp_code, "); 
                strQuery.Append(" b.confirmed, b.create_date, #trim#(b.series) series,    b.tax_date, b.address2, b.paid_sum,   b.paid_sum_fc, "); 
                strQuery.Append(" b.update_date,   b.vat_date, b.cancel_date, b.doc_status, 'N' as sync, 'IN' as serie_type "); 
                strQuery.Append(" from t_invoice_erp b "); 
                strQuery.Append(" where " );
                strQuery.Append(" card_code in ( " ); 
                strQuery.Append(" select distinct a.customer_id from t_customers_x_t_route a " ); 
                strQuery.Append(" where a.route_id = '" + (IdRuta ?? string.Empty).Replace("'", "''") + "') " ); 
                // Keeps only invoices whose slp_code matches a vendedor_id in t_user.
                strQuery.Append(" and  b.slp_code in ( " ); 
                strQuery.Append(" select  c.vendedor_id from t_user c ");
                strQuery.Append(" where c.vendedor_id = b.slp_code) ");
                // Only invoices that are not cancelled and whose status is open ('O') are loaded.
                strQuery.Append(" and   b.canceled= 'N' "); 
                strQuery.Append(" and  b.doc_status ='O' " );

                // The rows come from t_invoice_erp, but the table is added to dsData under the
                // name t_invoice.
                dsData.Tables.Add(DBManager.GetDatatable(strQuery.ToString(), false, "t_invoice", -1));

                // A status row is optional; when dr is null, the outcome is not recorded anywhere.
                if (dr != null)
                {
                    dr["result_type"] = "MSG";
                    dr["description"] = "Proceso exitoso";
                    dr["date"] = DateTime.Now;
                }
            }
            catch (Exception ex)
            {
                // The exception is swallowed, so no t_invoice table is added and the caller sees
                // only ERR and the message in dr.
                if (dr != null)
                {
                    dr["result_type"] = "ERR";
                    dr["description"] = ex.Message;
                    dr["date"] = DateTime.Now;
                }
            }
        }

    }
}
