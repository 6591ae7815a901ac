/*
 * Builds the compressed data package a handheld device downloads for its first route, and returns
 * a zipped error result instead of throwing when anything fails. ObtenerRuta resolves the route
 * values, checks the license and stores those values in base-class members. It then fills one
 * DataSet through the package methods inside a read transaction. In a second transaction it binds
 * the device id to the route row before zipping the DataSet. The overridden package methods add
 * route-scoped or whole tables using IdRuta, so they rely on ObtenerRuta having set it first, and
 * EscapeSql quotes every value put into their SQL.
 */
using Cytenor.Data;
using System;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Data.Odbc;
using System.Security.Cryptography;
using System.Text;
using System.Data.OleDb;
using System.Security.Policy;
using C1.C1Zip;

namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// Summary description for WsEsfa3
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3TalleDex : WsEsfa3
    {
        /// <summary>
        /// Metodo auxiliar para llamado de primera ruta
        /// </summary>
        /// <param name="strUserId"></param>
        /// <param name="strPassword"></param>
        /// <param name="strHhId"></param>
        /// <returns></returns>
        protected override byte[] ObtenerRutaInicial(string strUserId, string strPassword, string strHhId)
        {
            // Exceptions from building the route are not propagated: the caller always receives
            // zipped bytes, either the package or an error table.
            try
            {
                return ObtenerRuta(strUserId, strPassword, strHhId);
            }
            catch (Exception ex)
            {
                // The error payload is a single row with result_type ERR, the exception message,
                // package_id "-1" and the current time, zipped with "ERR" in the place where the
                // route id normally goes.
                DataTable dt = CreateDtResult();
                DataSet ds = new DataSet();
                DataRow dr = dt.NewRow();
                dr["result_type"] = "ERR";
                dr["description"] = ex.Message;
                dr["package_id"] = "-1";
                dr["date"] = DateTime.Now;
                dt.Rows.Add(dr);
                ds.Tables.Add(dt);
                return zip_ds(ds, "ERR", strUserId);
            }
        }
        /// <summary>
        /// Previo a retornar la ruta, veriifica que el HH sea compatible con la ruta
        /// </summary>
        /// <param name="strUserId"></param>
        /// <param name="strPassword"></param>
        /// <param name="strHhId"></param>
        private byte[] ObtenerRuta(string strUserId, string strPassword, string strHhId)
        {
            // Sets the es-GT culture on the request thread, so culture-sensitive date and number
            // formatting after this point uses that culture.
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-GT");

            string strRoute;
            string strIdEmpresa;
            string strIdListaPrecios;
            string strIdBodega;
            string strUbicacion;
            string strIdSupervisor;

            // The first transaction covers only the package reads; readCommitted records when it
            // has been committed, so the outer catch does not roll it back afterwards.
            int transactionId = base.DBManager.Transaction.Begin();
            bool readCommitted = false;
            //consultas de solo lectura
            IDbCommand cmd;
            cmd = base.DBManager[transactionId].CreateCommand();
            cmd.CommandTimeout = 1200;
            DatFechaRuta = DateTime.Now;

            DataSet ds = new DataSet();

            // query holds a label for the current step and is prefixed to any rethrown message, so
            // a failure inside ObtenerPaqueteCliente surfaces as "obtenerPaqueteCliente
            // <message>".
            String query = "";
            try
            {
                query = "get_route_values";
                // strUserId is passed by ref and may be changed here; the possibly changed value
                // is stored in IdUsuarioRuta and passed to zip_ds.
                get_route_values(ref strUserId, out strRoute, out strIdEmpresa, out strIdListaPrecios, out strIdBodega, out strUbicacion, out strIdSupervisor);
                //verificando licencia
                Criptografia.CriptografiaServicio oCriptografia = new Criptografia.CriptografiaServicio();
                // The license check receives the encrypted device id, not the raw one, together
                // with the company and route; its result is not read here.
                string stringHashPhone = oCriptografia.Encriptar(strHhId);

                oCriptografia.VerificaLicencia(stringHashPhone, strIdEmpresa, strRoute);
                StringBuilder sbUpdate = new StringBuilder();

                query = "";
                string strUsuarioDb = base.DBManager.GetUserDB(strIdEmpresa, -1);
                //actualizando las variables de retorno
                IdBodega = strIdBodega;
                IdEmpresa = strIdEmpresa;
                IdListaPrecios = strIdListaPrecios;
                IdRuta = strRoute;
                IdUsuarioRuta = strUserId;
                Ubicacion = strUbicacion;
                // These members must be assigned before the package calls below, because those
                // queries read them, for example IdRuta in the invoice and price filters.
                UsuarioDb = strUsuarioDb;
                IdSupervisor = strIdSupervisor;

                //llenado de datasets
                query = "obtenerPaqueteProducto";
                // Every package method adds its tables to the same DataSet, which becomes the
                // zipped response.
                ObtenerPaqueteProducto(ref ds);
                query = "obtenerPaqueteCliente";
                ObtenerPaqueteCliente(ref ds);
                query = "obtenerPaquetePromo";
                ObtenerPaquetePromo(ref ds);

                query = "ObtenerPaqueteSerie";
                ObtenerPaqueteSerie(ref ds);
                query = "ObtenerPaqueteFinanza";
                ObtenerPaqueteFinanza(ref ds);
                query = "ObtenerPaqueteObjetivo";
                ObtenerPaqueteObjetivo(ref ds);
                query = "ObtenerPaqueteGrupoProducto";
                ObtenerPaqueteGrupoProducto(ref ds);
                query = "ObtenerPaqueteListaPrecio";
                ObtenerPaqueteListaPrecio(ref ds);

                query = "obtenerPaqueteFiltros";
                ObtenerPaqueteFiltros(ref ds);

                query = "obtenerPaquetePrivilegio";
                ObtenerPaquetePrivilegio(ref ds);

                query = "obtenerPaqueteRuta";
                ObtenerPaqueteRuta(ref ds);

                query = "obtenerPaqueteConfiguraciones";
                ObtenerPaqueteConfiguraciones(ref ds);



                // The reads are committed before the device binding, so a binding failure cannot
                // undo them; readCommitted prevents a second rollback of this transaction.
                base.DBManager.Transaction.Commit(transactionId);
                readCommitted = true;

                query = "Me.DBManager.Transaction.Begin()";
                // The device binding gets its own transaction so that the check and the update
                // commit or roll back together.
                int tranConsultaActualizar = base.DBManager.Transaction.Begin();
                try
                {
                    // This check returns 1 only when the route exists for this company and its
                    // HH_ID is still empty or already equals this device.
                    sbUpdate.Append("select  1  from T_ROUTE  rut ");
                    sbUpdate.Append("where rut.ROUTE_ID ='");
                    sbUpdate.Append(EscapeSql(strRoute));
                    sbUpdate.Append("' ");
                    sbUpdate.Append("and system_company_Id = '");
                    sbUpdate.Append(EscapeSql(strIdEmpresa));
                    sbUpdate.Append("' ");
                    sbUpdate.Append("and (HH_ID is null or HH_ID ='");
                    sbUpdate.Append(EscapeSql(strHhId));
                    sbUpdate.Append("') ");
                    // Any result other than "1", including no row at all, is treated as a
                    // different device owning the route.
                    if (this.DBManager.GetString(sbUpdate.ToString(), tranConsultaActualizar) == "1")
                    {
                        sbUpdate.Length = 0;
                        // The update writes HH_ID even when it already matches, and it must touch
                        // exactly one row, or access is refused.
                        sbUpdate.Append("update T_ROUTE ");
                        sbUpdate.Append("set HH_ID  =  '");
                        sbUpdate.Append(EscapeSql(strHhId));
                        sbUpdate.Append("'");
                        sbUpdate.Append("where ROUTE_ID ='");
                        sbUpdate.Append(EscapeSql(strRoute));
                        sbUpdate.Append("' ");
                        sbUpdate.Append("and system_company_Id = '");
                        sbUpdate.Append(EscapeSql(strIdEmpresa));
                        sbUpdate.Append("' ");

                        query = "update T_ROUTE ";
                        if (this.DBManager.ExecuteUpdate(sbUpdate.ToString(), tranConsultaActualizar) != 1)
                        {
                            throw new Exception("Acceso Denegado!");
                        }
                    }
                    else
                    {
                        throw new Exception("Este Dispositivo no coincide con esta Ruta");
                    }
                    this.DBManager.Transaction.Commit(tranConsultaActualizar);
                }
                catch (Exception ex)
                {
                    // Both catches prefix the label, so the message is doubled: a refused update
                    // ends up as "update T_ROUTE  update T_ROUTE  Acceso Denegado!" in the error
                    // row.
                    this.DBManager.Transaction.Rollback(tranConsultaActualizar);
                    throw new Exception(query + " " + ex.Message);
                }

            }
            catch (Exception ex2)
            {
                // Rollback happens only if the read transaction failed before its commit.
                if (!readCommitted)
                {
                    base.DBManager.Transaction.Rollback(transactionId);
                }
                throw new Exception(query + " " + ex2.Message);
            }
            // On success the package is zipped under the resolved route id.
            return zip_ds(ds, strRoute, strUserId);
        }
        /// <summary>
        /// Obtiene la informacion de las facturas
        /// </summary>
        /// <param name="strRouteId"></param>
        /// <param name="dsData"></param>
        /// <param name="dr"></param>
        protected override void get_invoices(string strRouteId, ref DataSet dsData, DataRow dr)
        {
            // Failures are recorded in dr instead of thrown; when dr is null both success and
            // failure return silently.
            try
            {
                StringBuilder strbQuery = new StringBuilder();
                strbQuery.Append(" select b.doc_entry, #trim#(b.system_company_Id) system_company_Id, b.doc_num,   b.doc_type, b.canceled, ");
                strbQuery.Append(" b.printed, b.object_type, b.doc_date,   b.doc_due_date, #trim#(b.card_code) card_code, b.card_name,   b.address, ");
                strbQuery.Append(" b.vat_sum, b.vat_sum_fc,   b.disc_percent, b.disc_sum, b.disc_sum_fc,   #trim#(b.doc_curr) doc_curr, b.doc_rate, b.doc_total, ");
                // ref2, sync and serie_type are constants ('ERP', 'N', 'IN'), not stored values,
                // so every row carries the same markers.
                strbQuery.Append(" b.doc_total_fc, b.paid_to_date, b.paid_fc,   b.ref1, 'ERP' as ref2, b.comments,   b.doc_time, #trim#(b.slp_code) slp_code, ");
                strbQuery.Append(" b.confirmed, b.create_date, #trim#(b.series) series,    b.tax_date, b.address2, b.paid_sum,   b.paid_sum_fc, ");
                strbQuery.Append(" b.update_date,   b.vat_date, b.cancel_date, b.doc_status, 'N' as sync, 'IN' as serie_type ");
                strbQuery.Append(" from t_invoice_erp b ");

                // Filters by IdRuta rather than the strRouteId argument: only customers assigned
                // to that route, with invoices that are not canceled and have doc_status 'O'.
                strbQuery.Append(" where  card_code in ( ");
                strbQuery.Append(" select distinct a.customer_id from t_customers_x_t_route a ");
                strbQuery.Append(" where a.route_id = '" + EscapeSql(IdRuta) + "') ");
                strbQuery.Append(" and   b.canceled= 'N' ");
                strbQuery.Append(" and  b.doc_status ='O' ");

                // The table is named t_invoice even though it is read from t_invoice_erp.
                dsData.Tables.Add(this.DBManager.GetDatatable(strbQuery.ToString(), false, "t_invoice", -1));
                if (dr == null) return;
                dr["result_type"] = "MSG";
                dr["description"] = "Proceso exitoso";
                dr["date"] = DateTime.Now;
            }
            catch (Exception ex)
            {
                if (dr == null) return;
                dr["result_type"] = "ERR";
                dr["description"] = ex.Message;
                dr["date"] = DateTime.Now;
            }
        }

        /// <summary>
        /// Obtiene la lista de precio
        /// </summary>
        /// <param name="ds"></param>
        protected override void ObtenerPaqueteListaPrecio(ref DataSet ds)
        {
            // The base tables are added first, then each customer-specific item price for
            // customers on this route is appended as t_customer_discount.
            base.ObtenerPaqueteListaPrecio(ref ds);

            StringBuilder sbQuerySelect = new StringBuilder();
            sbQuerySelect.Append(" select a.CardCode as card_code, a.ItemCode as item_code, a.Price from t_customer_discount a inner join t_customers_x_t_route b on a.CardCode = b.customer_id ");
            sbQuerySelect.Append(" where route_id = '" + EscapeSql(IdRuta) + "' ");

            ds.Tables.Add(this.DBManager.GetDatatable(sbQuerySelect.ToString(), false, "t_customer_discount", -1));
        }

        protected override void ObtenerPaqueteGrupoProducto(ref DataSet ds)
        {
            // Both group tables are loaded in full with no route or company filter, added after
            // whatever the base adds.
            base.ObtenerPaqueteGrupoProducto(ref ds);

            //trea el grupo principal
            string strSelect = "select * from t_item_group";
            ds.Tables.Add(this.DBManager.GetDatatable(strSelect, false, "t_item_group", -1));

            //se trae el detalle
            strSelect = "select * from t_item_group_detail";
            ds.Tables.Add(this.DBManager.GetDatatable(strSelect, false, "t_item_group_detail", -1));
        }

        /// <summary>
        /// Escapa comillas simples para valores dentro de literales SQL
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        private static string EscapeSql(string value)
        {
            // Doubles each single quote so the value stays inside its SQL literal, for example a'b
            // becomes a''b. Null stays null, and StringBuilder.Append then adds nothing, leaving
            // an empty literal.
            return value == null ? null : value.Replace("'", "''");
        }

    }
}
