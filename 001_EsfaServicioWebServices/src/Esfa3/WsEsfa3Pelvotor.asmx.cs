/*
 * Changes the invoice download and the customer package. Invoices are the open, uncancelled ones
 * of the route's customers, with key columns wrapped in #trim# and ref2 set to 'IND'. The customer
 * package adds the get_address_x_customer table after the base tables.
 */
using Cytenor.Data;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Services;

namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// Descripción breve de WsEsfa3Pelvotor
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]

    public class WsEsfa3Pelvotor : WsEsfa3
    {

        /// <summary>
        /// Selects open (doc_status 'O'), uncancelled invoices of customers linked to IdRuta, with
        /// no salesperson filter, and names the result t_invoice. A failure is not thrown: it goes
        /// into dr when dr is given, and the table is then not added.
        /// </summary>
        protected override void get_invoices(string strRouteId, ref DataSet dsData, DataRow dr)
        {
            try
            {


                StringBuilder sb = new StringBuilder();
                sb.Append(" select b.doc_entry, #trim#(b.system_company_Id) system_company_Id, b.doc_num,   b.doc_type, b.canceled, ");
                sb.Append(" b.printed, b.object_type, b.doc_date,   b.doc_due_date, #trim#(b.card_code) card_code, b.card_name,   b.address, ");
                sb.Append(" b.vat_sum, b.vat_sum_fc,   b.disc_percent, b.disc_sum, b.disc_sum_fc,   #trim#(b.doc_curr) doc_curr, b.doc_rate, b.doc_total, ");
                sb.Append(" b.doc_total_fc, b.paid_to_date, b.paid_fc,   b.ref1, 'IND' as ref2, b.comments,   b.doc_time, #trim#(b.slp_code) slp_code, ");
                sb.Append(" b.confirmed, b.create_date, #trim#(b.series) series,    b.tax_date, b.address2, b.paid_sum,   b.paid_sum_fc, ");
                sb.Append(" b.update_date,   b.vat_date, b.cancel_date, b.doc_status, 'N' as sync, 'IN' as serie_type ");
                sb.Append(" from t_invoice_erp b ");
                sb.Append(" where  card_code in ( ");
                sb.Append(" select distinct a.customer_id from t_customers_x_t_route a ");
                sb.Append(" where a.route_id = '" + EscaparTexto(IdRuta) + "') ");
                sb.Append(" and   b.canceled= 'N' ");
                sb.Append(" and  b.doc_status ='O' ");
                


                dsData.Tables.Add(DBManager.GetDatatable(sb.ToString(), false, "t_invoice"));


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

        private static string EscaparTexto(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }

        /// <summary>
        /// The base customer package runs outside the try, so its errors pass through without an
        /// extra prefix. Only a get_address_x_customer failure is wrapped, with the text
        /// "get_customers_x_route" in front.
        /// </summary>
        protected override void ObtenerPaqueteCliente(ref DataSet ds)
        {
            string strError = string.Empty;
            base.ObtenerPaqueteCliente(ref ds);
            try
            {

                strError = "get_customers_x_route";
                ds.Tables.Add(get_address_x_customer(IdRuta));
               


            }
            catch (Exception ex)
            {
                throw new Exception(strError + " " + ex.Message);
            }
        }
    }
}
