/*
 * Builds the first download package a handheld device gets for its sales route, as a variant of
 * WsEsfa3 whose overrides change which tables go into the package. ObtenerRutaInicial wraps
 * ObtenerRuta and turns any failure into a zipped one-row error result. ObtenerRuta looks up the
 * route from the user, checks the device licence, copies the route context into inherited
 * properties, and then calls the package methods in a fixed order inside one transaction. The
 * overrides read those properties rather than their parameters. After that commit, a second
 * transaction ties the device id to the route before the DataSet is zipped.
 */
using System;
using System.Data;
using System.Text;
using System.Web.Services;

namespace EsfaServicio.WebServices.Esfa3
{
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3Galneren : WsEsfa3
    {
        /// <summary>
        /// Callers never get an exception from here. Any failure comes back as a zipped DataSet
        /// with one result row, and zip_ds gets "ERR" as its label in place of a route id.
        /// </summary>
        protected override byte[] ObtenerRutaInicial(string strUserId, string strPassword, string strHhId)
        {
            try
            {
                return ObtenerRuta(strUserId, strPassword, strHhId);                   
            }
            catch (Exception exc)
            {
                // The row fills the result_type, description, package_id and date columns of the
                // table built by CreateDtResult. The description carries the prefixed message that
                // ObtenerRuta built.
                DataTable oDtResult = this.CreateDtResult();
                DataSet dsData = new DataSet();
                DataRow drRow = oDtResult.NewRow();
                drRow["result_type"] = "ERR";
                drRow["description"] = exc.Message;
                drRow["package_id"] = "-1";
                drRow["date"] = DateTime.Now;
                oDtResult.Rows.Add(drRow);
                dsData.Tables.Add(oDtResult);

                return this.zip_ds(dsData, "ERR", strUserId);
            }
        }

        private byte[] ObtenerRuta(string strUserId, string strPassword, string strHhId)
        {
            // Sets the culture of the current thread, so every date or number formatted later in
            // this request on this thread uses es-GT. Nothing here sets it back.
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-GT");

            int intTransactionId = this.DBManager.Transaction.Begin();
            this.DBManager[intTransactionId].CreateCommand().CommandTimeout = 1200;

            // Sets the route timestamp before any package method runs, so all of them see the same
            // value.
            DatFechaRuta = DateTime.Now;

            DataSet dsData = new DataSet();
            // Holds the name of the step now running, and the catch blocks put it in front of the
            // error text. For example, if ObtenerPaquetePromo throws "x", the outer catch rethrows
            // "obtenerPaquetePromo x".
            string strSourceTable = "";
            string strRouteId = "";
            // Stays true until the first commit. After that, a failure in the device-binding step
            // does not roll back the package transaction that was already committed.
            bool blnTransaccionActiva = true;
            StringBuilder strSQL = new StringBuilder();

            try
            {
                strSourceTable = "get_route_values";

                // =====    sección para extraer la ruta de una manera mas eficiente, 
                // para luego sacar el paquete de datos
                string strPriceList = "";
                string strIdEmpresa = "";
                string strIdBodega = "";
                string strSupervisor = "";
                string strUbicacion = "";

                // strUserId is passed by ref, so the value used later for IdUsuarioRuta and zip_ds
                // is whatever get_route_values leaves in it.
                this.get_route_values(ref strUserId, out strRouteId, out strIdEmpresa, out strPriceList, out strIdBodega, out strUbicacion, out strSupervisor);

                EsfaServicio.Criptografia.CriptografiaServicio serv = new Criptografia.CriptografiaServicio();

                string encriptedHeader = serv.Encriptar(strHhId);

                // Checks the licence with the encrypted device id, the company and the route.
                // strSourceTable is still "get_route_values" here, so a licence failure reaches
                // the caller with that prefix.
                serv.VerificaLicencia(encriptedHeader, strIdEmpresa, strRouteId);

                strSQL = new StringBuilder();
                // Cleared so that a GetUserDB failure is reported with an empty prefix, which
                // means the message starts with a space.
                strSourceTable = "";
                string strUserDb = this.DBManager.GetUserDB(strIdEmpresa);

                // The package overrides below take the warehouse, company, price list, route,
                // user, location, schema and supervisor from these properties, so they must be set
                // before the first package call.
                IdBodega = strIdBodega;
                IdEmpresa = strIdEmpresa;
                IdListaPrecios = strPriceList;
                IdRuta = strRouteId;
                IdUsuarioRuta = strUserId;
                Ubicacion = strUbicacion;
                UsuarioDb = strUserDb;
                IdSupervisor = strSupervisor;

                // Each package adds tables to the same DataSet. Adding a table name that is
                // already there makes DataSet.Tables.Add throw, so the order and table names
                // across packages matter.
                strSourceTable = "obtenerPaqueteProducto";
                this.ObtenerPaqueteProducto(ref dsData);
                strSourceTable = "obtenerPaqueteCliente";
                this.ObtenerPaqueteCliente(ref dsData);
                strSourceTable = "obtenerPaquetePromo";
                this.ObtenerPaquetePromo(ref dsData);
                strSourceTable = "ObtenerPaqueteSerie";
                this.ObtenerPaqueteSerie(ref dsData);
                strSourceTable = "ObtenerPaqueteFinanza";
                this.ObtenerPaqueteFinanza(ref dsData);
                strSourceTable = "ObtenerPaqueteGrupoProducto";
                this.ObtenerPaqueteGrupoProducto(ref dsData);
                strSourceTable = "ObtenerPaqueteListaPrecio";
                this.ObtenerPaqueteListaPrecio(ref dsData);
                strSourceTable = "obtenerPaqueteFiltros";
                this.ObtenerPaqueteFiltros(ref dsData);
                strSourceTable = "obtenerPaquetePrivilegio";
                this.ObtenerPaquetePrivilegio(ref dsData);
                strSourceTable = "obtenerPaqueteRuta";
                this.ObtenerPaqueteRuta(ref dsData);
                strSourceTable = "obtenerPaqueteConfiguraciones";
                this.ObtenerPaqueteConfiguraciones(ref dsData);
                
                // All package tables are read before this commit. A failure in any of them rolls
                // back the whole read through the outer catch.
                this.DBManager.Transaction.Commit(intTransactionId);
                blnTransaccionActiva = false;

                strSourceTable = "Me.DBManager.Transaction.Begin()";
                int npTransaction_WsServer = this.DBManager.Transaction.Begin();

                try
                {
                    // Returns "1" only when the route exists for this company and has no HH_ID yet
                    // or already has this device's id. A route bound to another device falls to
                    // the "does not match" error.
                    strSQL.Append("select  1  from T_ROUTE  rut ");
                    strSQL.Append("where rut.ROUTE_ID ='");
                    strSQL.Append(strRouteId);
                    strSQL.Append("' ");
                    strSQL.Append("and system_company_Id = '");
                    strSQL.Append(strIdEmpresa);
                    strSQL.Append("' ");
                    strSQL.Append("and (HH_ID is null or HH_ID ='");
                    // Single quotes in the device id are doubled so the id stays one SQL string
                    // literal.
                    strSQL.Append(strHhId.Replace("'", "''"));
                    strSQL.Append("') ");
                    if (this.DBManager.GetString(strSQL.ToString(), npTransaction_WsServer) == "1")
                    {
                        strSQL.Length = 0;
                        // Binds the device to the route. The first download from a device claims a
                        // free route, and later downloads from the same device pass the check
                        // above.
                        strSQL.Append("update T_ROUTE ");
                        strSQL.Append("set HH_ID  =  '");
                        strSQL.Append(strHhId.Replace("'", "''"));
                        strSQL.Append("'");
                        strSQL.Append("where ROUTE_ID ='");
                        strSQL.Append(strRouteId);
                        strSQL.Append("' ");
                        strSQL.Append("and system_company_Id = '");
                        strSQL.Append(strIdEmpresa);
                        strSQL.Append("' ");
                        strSourceTable = "update T_ROUTE ";
                        // Exactly one row must change; any other count is reported as "Acceso
                        // Denegado!".
                        if (this.DBManager.ExecuteUpdate(strSQL.ToString(), npTransaction_WsServer) != 1)
                        {
                            throw new System.Exception("Acceso Denegado!");
                        }
                    }
                    else
                    {
                        throw new System.Exception("Este Dispositivo no coincide con esta Ruta");
                    }

                    this.DBManager.Transaction.Commit(npTransaction_WsServer);
                }

                catch (Exception exc2)
                {
                    // Rolls back only the binding transaction and rethrows with the step name. The
                    // outer catch adds the name again, so an update failure reads "update T_ROUTE
                    // update T_ROUTE  Acceso Denegado!".
                    this.DBManager.Transaction.Rollback(npTransaction_WsServer);
                    throw new System.Exception(strSourceTable + " " + exc2.Message);
                }
            }
            catch (Exception exc)
            {
                if (blnTransaccionActiva) this.DBManager.Transaction.Rollback(intTransactionId);
                throw new System.Exception(strSourceTable + " " + exc.Message);
            }

            // The route id is the zip label on success, while the error path uses "ERR".
            return this.zip_ds(dsData, strRouteId, strUserId);
        }

        /// <summary>
        /// Adds the stock, item, unit and unit-conversion tables in that order. Each failure is
        /// renamed with its source method, and tables added before the failure stay in ds.
        /// </summary>
        protected override void ObtenerPaqueteProducto(ref DataSet ds)
        {
            try
            {
                ds.Tables.Add(this.get_item_x_warehouse(IdBodega, Ubicacion, IdUsuarioRuta, IdRuta, IdEmpresa));
            }
            catch (Exception exc)
            {
                throw new System.Exception("get_item_x_warehouse:" + exc.Message);
            }

            try
            {
                ds.Tables.Add(this.get_item(UsuarioDb, IdListaPrecios, Ubicacion, IdBodega));
            }
            catch (Exception exc)
            {
                throw new System.Exception("get_item:" + exc.Message);
            }

            try
            {
                ds.Tables.Add(this.get_units(UsuarioDb));
            }
            catch (Exception exc)
            {
                throw new System.Exception("get_units:" + exc.Message);
            }

            try
            {
                ds.Tables.Add(this.get_part_unit_conv(UsuarioDb));
            }
            catch (Exception exc)
            {
                throw new System.Exception("get_part_unit_conv:" + exc.Message);
            }
        }

        /// <summary>
        /// The user-per-company and user tables are added only if no earlier package has already
        /// put a table with that name in ds, which avoids a duplicate-name exception.
        /// </summary>
        protected override void ObtenerPaquetePrivilegio(ref DataSet ds)
        {
            ds.Tables.Add(this.get_privileges());
            ds.Tables.Add(this.get_priv_role(IdUsuarioRuta, IdSupervisor, IdEmpresa));
            if(!ds.Tables.Contains("t_user_x_t_system_company")) ds.Tables.Add(this.get_user_x_company(IdUsuarioRuta, IdSupervisor, IdEmpresa));
            if(!ds.Tables.Contains("t_user")) ds.Tables.Add(this.get_users(IdUsuarioRuta));
        }
        /// <summary>
        /// Adds route customers, customer details and payment types per customer. A failure names
        /// the step that was running when it happened.
        /// </summary>
        protected override void ObtenerPaqueteCliente(ref DataSet ds)
        {
            string strSourceTable = string.Empty;

            try
            {
                strSourceTable = "get_customers_x_route";
                ds.Tables.Add(this.get_customers_x_route(IdRuta, IdEmpresa));

                strSourceTable = "get_customers";
                ds.Tables.Add(this.get_customers(IdRuta, IdEmpresa));

                strSourceTable = "DarTiposDePagoPorCliente";
                ds.Tables.Add(this.DarTiposDePagoPorCliente(IdRuta, IdEmpresa));
            }
            catch (Exception exc)
            {
                throw new System.Exception(strSourceTable + " " + exc.Message);
            }

        }

        /// <summary>
        /// Reads open, uncanceled invoices for the customers of route IdRuta (not strRouteId) whose
        /// salesperson matches the route's sale employee. It does not throw: the outcome goes into
        /// dr as "MSG" or "ERR" when dr is given, and when dr is null a failure leaves only the
        /// missing t_invoice table.
        /// </summary>
        protected override void get_invoices(string strRouteId, ref DataSet dsData, DataRow dr)
        {
            try
            {
                StringBuilder strSQL = new StringBuilder();
                strSQL.Append(" select b.doc_entry, #trim#(b.system_company_Id) system_company_Id, b.doc_num,   b.doc_type, b.canceled, ");
                strSQL.Append(" b.printed, b.object_type, b.doc_date,   b.doc_due_date, #trim#(b.card_code) card_code, b.card_name,   b.address, ");
                strSQL.Append(" b.vat_sum, b.vat_sum_fc,   b.disc_percent, b.disc_sum, b.disc_sum_fc,   #trim#(b.doc_curr) doc_curr, b.doc_rate, b.doc_total, ");
                strSQL.Append(" b.doc_total_fc, b.paid_to_date, b.paid_fc,   b.ref1, 'EMM' as ref2, b.comments,   b.doc_time, #trim#(b.slp_code) slp_code, ");
                strSQL.Append(" b.confirmed, b.create_date, #trim#(b.series) series,    b.tax_date, b.address2, b.paid_sum,   b.paid_sum_fc, ");
                strSQL.Append(" b.update_date,   b.vat_date, b.cancel_date, b.doc_status, 'N' as sync, 'IN' as serie_type ");
                strSQL.Append(" from t_invoice_erp b ,  T_USER c ");
                strSQL.Append(" INNER JOIN T_ROUTE  d on c.USER_ID = d.SALE_EMPLOYEE_ID ");
                strSQL.Append(" where  card_code in ( ");
                strSQL.Append(" select distinct a.customer_id from t_customers_x_t_route a ");
                strSQL.Append(" where a.route_id = '" + IdRuta + "') ");
                strSQL.Append(" and   b.canceled= 'N' ");
                strSQL.Append(" and  b.doc_status ='O' ");
                strSQL.Append(" AND b.SLP_CODE = c.vendedor_id ");
                strSQL.Append(" and d.ROUTE_ID = '" + IdRuta + "' ");
                dsData.Tables.Add(this.DBManager.GetDatatable(strSQL.ToString(), false, "t_invoice"));

                if (dr != null)
                {
                    dr["result_type"] = "MSG";
                    dr["description"] = "Proceso exitoso";
                    dr["date"] = DateTime.Now;
                }
            }
            catch (Exception exc)
            {
                if (dr != null)
                {
                    dr["result_type"] = "ERR";
                    dr["description"] = exc.Message;
                    dr["date"] = DateTime.Now;
                }
            }
        }

        protected override System.Data.DataTable get_item(string strDbUser, string strDiscountCode, string strLocationId, string strWarehouseId)
        {
            // If the route has an item group, only items of that group that have a price in the
            // discount code and a stock row at the location in the route's warehouses are
            // returned. Otherwise the base list is used.
            string itemGroupId = this.DBManager.GetString("select item_group_id from t_route where route_id = '" + IdRuta + "'");
            if (!string.IsNullOrEmpty(itemGroupId))
            {
                StringBuilder strSQL = new StringBuilder();
                strSQL.Append(" select ");
                strSQL.Append(this.ObtenerCamposDeProducto());
                // The filter on c.producto_id in the WHERE clause drops group entries that have no
                // matching product, so the left join returns the same rows an inner join would.
                strSQL.Append(" from t_item_group_detail igd left join ");
                strSQL.Append(" " + strDbUser + ".esfa_producto c on igd.ITEM_ID = c.producto_id where c.producto_id in ");
                strSQL.Append(" (select distinct b.part_id from ");
                strSQL.Append(" " + strDbUser + ".esfa_discount_price_date b, " + strDbUser + ".esfa_producto_x_ubicacion a ");
                strSQL.Append(" where a.location_id = '" + strLocationId.Trim() + "' and a.warehouse_id in (" + this.ObtenerBodegasDeLaRuta(IdRuta, IdBodega) + ") and a.part_id = b.part_id ");
                strSQL.Append(" and b.discount_code = '" + strDiscountCode + "') ");
                strSQL.Append(" and GROUP_ID = (select item_group_id from t_route where ROUTE_ID = '" + IdRuta + "') ");

                return this.DBManager.GetDatatable(strSQL.ToString(), false, "t_item");
            }
            else
                return base.get_item(strDbUser, strDiscountCode, strLocationId, strWarehouseId);
        }
    }
}
