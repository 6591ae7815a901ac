/*
 * Serves route devices through ASMX web methods: it loads a route's open, unsynced invoices into a
 * DataSet, raises numbering series in T_SERIE, returns an approved stock request from the ERP
 * tables as the zipped DataSet built by zip_ds, and records a request as used. The web methods set
 * the thread culture to es-GT and check the device, company and route with
 * _objInv.validate_curr_hh before any SQL runs. SQL is built as text, with SqlText and SqlNumber
 * preparing values, and ERP tables are prefixed with the schema DBManager.GetUserDB returns for
 * the company. Outcomes come back as MSG|/ERR| strings, as status columns on a caller's DataRow,
 * or as exceptions.
 */
using System;
using System.Data;
using System.Linq;
using System.Text;
using System.Web.Services;
using Cytenor.Data;
using Cytenor;
using System.ServiceModel;
using System.Threading;
using System.Globalization;
using System.Configuration;





namespace EsfaServicio.WebServices
{
    public partial class WsEsfaMobile38 : WsCommonService
    {
        //Obtiene Facturas
        protected virtual void get_invoices(string strRouteId, ref DataSet dsData, DataRow dr)
        {
            // Fills dsData with three tables for one route: invoice headers as t_invoice, their
            // lines as t_invoice_row and rows of t_invoice_x_cond_group as
            // t_invoice_row_x_t_condition_group. dsData must already exist, since only its Tables
            // collection is changed. dr must have result_type, description and date columns. The
            // outcome is written to dr, not returned or thrown, and a failure after the first Add
            // leaves the tables already added in dsData.
            StringBuilder strSql = new StringBuilder();
            //Obtiene las facturas
            #region
            try
            {
                // Header filter: customers linked to the route in t_customers_x_t_route, with sync
                // N, canceled N, doc_status O and esfa_status other than '*' or '-'. The table
                // name comes from DarNombreTablaFactura. The #trim# markers are part of the text
                // handed to DBManager, not plain SQL.
                strSql.Append("  select b.doc_entry, #trim#(b.system_company_Id) system_company_Id, b.doc_num,   b.doc_type, b.canceled, b.hand_written,   b.printed, b.object_type, b.doc_date,   b.doc_due_date, #trim#(b.card_code) card_code, b.card_name,   b.address, b.vat_sum, b.vat_sum_fc,   b.disc_percent, b.disc_sum, b.disc_sum_fc,   #trim#(b.doc_curr) doc_curr, b.doc_rate, b.doc_total,   b.doc_total_fc, b.paid_to_date, b.paid_fc,   b.ref1, b.ref2, b.comments,   b.doc_time, #trim#(b.slp_code) slp_code, b.confirmed,   b.create_date, #trim#(b.series) series, #trim#(b.serie_type) serie_type,   b.tax_date, b.address2, b.paid_sum,   b.paid_sum_fc, b.update_date, b.closing_date,   b.vat_date, b.cancel_date, b.doc_status,   b.sync, b.esfa_status, b.error_code,   b.error_description, b.vm_reference, #trim#(b.route_id) route_id,   b.doc_entry_hh,payment_method_id from " + DarNombreTablaFactura() + " b where  card_code in (");
                strSql.Append("  select distinct a.customer_id from t_customers_x_t_route a ");
                strSql.Append("  where a.route_id = '");
                // SqlText doubles single quotes, so a route id such as R'1 is sent as 'R''1' and
                // stays inside the literal.
                strSql.Append(SqlText(strRouteId));
                strSql.Append("')");
                strSql.Append("  and  b.sync ='N'");
                strSql.Append("  and   b.canceled= 'N'");
                strSql.Append("  and  b.doc_status ='O'");
                strSql.Append("  and b.esfa_status not in ('*','-')");



                // If dsData already holds a table named t_invoice, DataTableCollection.Add throws
                // DuplicateNameException and the catch reports ERR. Calling this twice on the same
                // DataSet therefore fails.
                dsData.Tables.Add(DBManager.GetDatatable(strSql.ToString(), false, "t_invoice", -1));
                // Clearing the builder lets the next query reuse it; without this the line query
                // would be appended to the header SQL.
                strSql.Length = 0;

                //Obtiene los detalles de las facturas
                strSql.Append("  select b.line_num, #trim#(b.system_company_Id) system_company_Id, b.doc_entry,   b.target_type, b.target_entry, b.base_ref,   b.base_type, b.base_entry, b.base_line,   b.line_status, #trim#(b.item_code)  item_code, b.description,   b.quantity, b.ship_date, b.open_qty,   b.price, #trim#(b.currency) currency, b.rate,   b.disc_prcnt, b.line_total, b.total_frgn,   b.open_sum, b.open_sum_fc, #trim#(b.whs_code) whs_code,   #trim#(b.slp_code) slp_code, b.commission, b.tax_status,   b.vat_prcnt, b.tax_type, #trim#(b.tax_code) tax_code,   b.vat_sum, b.vat_sum_frgn, b.base_qty,   b.base_open_qty, #trim#(b.family_id) family_id, #trim#(b.family_dsc) family_dsc,   #trim#(b.brand_id) brand_id, #trim#(b.brand_dsc) brand_dsc, #trim#(b.flavor_id) flavor_id,   #trim#(b.flavor_dsc) flavor_dsc, b.promotional, #trim#(b.selling_um) selling_um,   b.acct_code, #trim#(b.stock_um) stock_um, b.selling_qty  from " + DarNombreTablaFactura() + "_row b  where");
                // The line query repeats the header filter as a subquery on doc_entry, so it
                // returns only lines of invoices that pass the same route, sync, cancel, status
                // and esfa_status tests. A change to the header filter has to be made in all three
                // queries, or the three tables stop matching.
                strSql.Append("  doc_entry  in (select doc_entry from " + DarNombreTablaFactura() + " b where  card_code in (");
                strSql.Append("  select distinct a.customer_id from t_customers_x_t_route a ");
                strSql.Append("  where a.route_id = '");
                strSql.Append(SqlText(strRouteId));
                strSql.Append("')");
                strSql.Append("  and  b.sync ='N'");
                strSql.Append("  and   b.canceled= 'N'");
                strSql.Append("  and  b.doc_status ='O'");
                strSql.Append("  and b.esfa_status not in ('*','-'))");
                dsData.Tables.Add(DBManager.GetDatatable(strSql.ToString(), false, "t_invoice_row", -1));
                strSql.Length = 0;

                // Condition-group rows come from t_invoice_x_cond_group, a fixed name, while the
                // other two queries use DarNombreTablaFactura.
                strSql.Append("  select  id, doc_entry, #trim#(system_company_Id) system_company_Id,   line_num, #trim#(promo_id) promo_id, condition_group_id,   prcnt_appl, amount, qty,   #trim#(item_code)  item_code, #trim#(family_id) family_id, #trim#(brand_id) brand_id,   #trim#(flavor_id) flavor_id, cond_qty, cond_amount from t_invoice_x_cond_group where ");
                strSql.Append("  doc_entry  in (select doc_entry from " + DarNombreTablaFactura() + " b where  card_code in (");
                strSql.Append("  select distinct a.customer_id from t_customers_x_t_route a ");
                strSql.Append("  where a.route_id = '");
                strSql.Append(SqlText(strRouteId));
                strSql.Append("')");
                strSql.Append("  and  b.sync ='N'");
                strSql.Append("  and   b.canceled= 'N'");
                strSql.Append("  and  b.doc_status ='O'");
                strSql.Append("  and b.esfa_status not in ('*','-'))");



                // The table is added under t_invoice_row_x_t_condition_group, not under its source
                // table's name, so readers of dsData must look it up by that name.
                dsData.Tables.Add(DBManager.GetDatatable(strSql.ToString(), false, "t_invoice_row_x_t_condition_group", -1));




                // MSG is written only after all three tables were added.
                dr["result_type"] = "MSG";
                dr["description"] = "Proceso exitoso";
                dr["date"] = DateTime.Now;

            }
            catch (Exception e)
            {
                // Only the exception message is kept in dr; the exception type and stack trace are
                // dropped.
                dr["result_type"] = "ERR";
                dr["description"] = e.Message;
                dr["date"] = DateTime.Now;
            }
            #endregion
        }


        // Se actualiza series con las series del reintegro
        protected void update_series(DataSet dsSeries, DataRow dr)
        {
            // Raises each series in T_SERIE to the next_number sent in dsSeries.Tables["t_serie"]
            // and never lowers it. All rows share one transaction, so either every update is
            // committed or all are rolled back.
            StringBuilder strSql = new StringBuilder();
            int intTransid = this.DBManager.Transaction.Begin();
            try
            {
                // A missing t_serie table makes the lookup return null, so the Count access
                // throws, which rolls back and reports ERR. With zero rows no update runs and the
                // empty transaction is still committed with a MSG result.
                if (dsSeries.Tables["t_serie"].Rows.Count > 0)
                {
                    foreach (DataRow drSeries in dsSeries.Tables["t_serie"].Rows)
                    {
                        // next_number goes through SqlNumber, so a DBNull, empty or non-numeric
                        // value throws FormatException and rolls back the updates already made for
                        // earlier rows.
                        Object objSiguienteNumero = SqlNumber(drSeries["next_number"]);
                        Object objIdSerie = SqlText(Convert.ToString(drSeries["serie_id"]));
                        Object objTipoSerie = SqlText(Convert.ToString(drSeries["serie_type"]));
                        Object objIdEmpresa = SqlText(Convert.ToString(drSeries["system_company_Id"]));
                        strSql.Length = 0;
                        strSql.Append(" update T_SERIE set NEXT_NUMBER = ");
                        // The CASE keeps the larger of the sent and stored numbers. With 120
                        // stored, a sent 118 leaves 120 and a sent 125 stores 125, so an older
                        // value in dsSeries cannot move a series back.
                        strSql.Append(string.Format(" CASE WHEN {0} >= (select NEXT_NUMBER from T_SERIE where SERIE_ID = '{1}' and SERIE_TYPE = '{2}' and SYSTEM_COMPANY_ID = '{3}') ", objSiguienteNumero, objIdSerie, objTipoSerie, objIdEmpresa));
                        strSql.Append(string.Format(" then {0} else (select NEXT_NUMBER from T_SERIE where SERIE_ID = '{1}' and SERIE_TYPE = '{2}' and SYSTEM_COMPANY_ID = '{3}') END ", objSiguienteNumero, objIdSerie, objTipoSerie, objIdEmpresa));
                        strSql.Append(string.Format(" where SERIE_ID = '{0}' and SERIE_TYPE = '{1}' and SYSTEM_COMPANY_ID = '{2}' ", objIdSerie, objTipoSerie, objIdEmpresa));

                        // The affected-row count is not checked. A series, type and company
                        // combination that is absent from T_SERIE updates nothing and still ends
                        // in MSG.
                        DBManager.ExecuteUpdate(strSql.ToString(), intTransid);
                    }
                }


                // Commit runs once, after the loop, so the whole batch ends with one commit under
                // intTransid.
                DBManager.Transaction.Commit(intTransid);

                dr["result_type"] = "MSG";
                dr["description"] = "Proceso exitoso";
                dr["date"] = DateTime.Now;
            }

            catch (Exception e)
            {
                // Rolling back intTransid undoes every update made for rows before the one that
                // failed.
                DBManager.Transaction.Rollback(intTransid);

                dr["result_type"] = "ERR";
                dr["description"] = e.Message;
                dr["date"] = DateTime.Now;

            }

        }


        //Metodo para marcar las solicitudes como utilizadas
        [WebMethod(EnableSession = false)]
        public string mark_as_use_stock_req(string strSystemCompanyId,
                                             string strWarehouseId,
                                             string strReqNum,
                                             string strRouteId,
                                             string strHhId)
        {
            // Sets the culture to es-GT on this request thread. Culture-sensitive formatting and
            // parsing on the thread follow it, while SqlNumber stays invariant.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            // If the device does not match the company and route, the caller gets an ERR| string
            // and nothing is written.
            if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                return "ERR|Este Dispositivo no coincide con esta Ruta";

            try
            {
                // Passes the fixed generado value H, the same value get_stock_req filters
                // gt_movbode on.
                return mark_as_use_stock_req_wh(strSystemCompanyId,
                                                        strWarehouseId,
                                                        strReqNum,
                                                        strRouteId,
                                                        strHhId,
                                                        "H");
            }
            catch (Exception ex)
            {
                // MarkAsUseStockReqWh catches its own SQL errors inside its try, so this catch
                // handles exceptions from its device check, which runs before that try, and turns
                // them into an ERR| string.
                return "ERR|" + ex.Message;
            }
        }

        //Metodo para marcar las solicitudes como utilizadas
        [WebMethod(EnableSession = false)]
        public string mark_as_use_stock_req_wh(string strSystemCompanyId,
                                             string strWarehouseId,
                                             string strReqNum,
                                             string strRouteId,
                                             string strHhId,
                                             string strReqNumLine)
        {
            // The work is in MarkAsUseStockReqWh, which is virtual, so a subclass can replace it
            // without changing this web method. The caller chooses the generado value.
            return MarkAsUseStockReqWh(strSystemCompanyId,
                                        strWarehouseId,
                                        strReqNum,
                                        strRouteId,
                                        strHhId,
                                        strReqNumLine);
        }

        /// <summary>
        /// Records a stock request as used by inserting one row into gt_movbode_status in the
        /// company's ERP schema, with req_status 2. It returns MSG|Proceso exitoso when the insert
        /// reports affected rows and an ERR| string naming the request number when it reports none.
        /// When the SQL fails, including a non-numeric strReqNum rejected by SqlNumber, it returns
        /// ERR| with the exception message.
        /// </summary>
        protected virtual string MarkAsUseStockReqWh(string strSystemCompanyId,
                                             string strWarehouseId,
                                             string strReqNum,
                                             string strRouteId,
                                             string strHhId,
                                             string strReqNumLine)
        {
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                return "ERR|Este Dispositivo no coincide con esta Ruta";


            StringBuilder strSql = new StringBuilder();

            try
            {
                // GetUserDB maps the company to the schema that qualifies the ERP table names; the
                // ERP tables in this file are prefixed this way.
                String dbUser = this.DBManager.GetUserDB(strSystemCompanyId);

                strSql.Append(" insert into  ");
                strSql.Append(dbUser);
                strSql.Append(".");
                strSql.Append("gt_movbode_status (sede, tipo_doc, no_doc, generado, req_status) values ");
                strSql.Append(" ('" + SqlText(strWarehouseId) + "', ");
                // tipo_doc comes from the Erp_mov_inv_type app setting, the same setting
                // get_stock_req_wh filters on. get_stock_req filters on a fixed 'I' instead.
                strSql.Append(" '" + ConfigurationManager.AppSettings["Erp_mov_inv_type"] + "', ");
                strSql.Append(SqlNumber(strReqNum));
                strSql.Append(",");
                // The generado flag is taken from strReqNumLine. The value 2 is the
                // status that get_stock_req rejects as "ya fue utilizada".
                strSql.Append("'" + SqlText(strReqNumLine) + "', 2)");

                // Success depends only on ExecuteUpdate returning a count above zero; any other
                // count gives the ERR| message with the request number.
                if (DBManager.ExecuteUpdate(strSql.ToString()) > 0)
                {
                    return "MSG|Proceso exitoso";
                }
                else
                {
                    return "ERR|no existen datos para la solicitud : # " + strReqNum;
                }
            }
            catch (Exception e)
            {
                return "ERR|" + e.Message;
            }
        }


        /// <summary>
        /// Returns a new DataTable with no columns and no rows. get_stock_req renames it
        /// t_lots_x_item and adds it to the zipped DataSet whenever detail rows exist, so an
        /// override that returns lot data changes that payload without other edits. An override
        /// must not return null, because the caller sets TableName on the result.
        /// </summary>
        protected virtual DataTable DarDataTableLotes(string strReqNum, string strDbUser, string strSystemCompanyId)
        {
            DataTable dtLotsXItems = new DataTable();

            return dtLotsXItems;
        }


        //Retorna un data table donde las columnas son las mismas que el ERP y las filas son las series
        protected virtual DataTable ObtenerSeriesPorProductoParaSolicitudDeInventario(String esquemaBd, String numeroDeRequisicion, String strIdEmpresa, String idBodega)
        {
            // Builds the series query on DBManager.Query and then calls GetDatatable(-1), which
            // receives no SQL text. The builder steps therefore have to come before that call.
            QueryBuilder query = DBManager.Query;
            query.From(esquemaBd + ".gt_movbods");
            // Rows are matched on no_doc only. The company id and the status F are added to every
            // row as literals.
            query.Where("no_doc", QueryBuilder.RelOps.Equals, numeroDeRequisicion);
            query.Select("part_id", "item_id");
            query.Select("serie", "serie_num");
            query.SelectLiteral(strIdEmpresa, "system_company_Id");
            query.SelectLiteral("F", "status");
            DataTable dataTable = DBManager.GetDatatable(-1);

            // The name t_series_x_item is the key under which get_stock_req's DataSet carries this
            // table.
            dataTable.TableName = "t_series_x_item";

            return dataTable;
        }

        //Obtiene solicitud de inventario
        [WebMethod(EnableSession = false)]
        public byte[] get_stock_req(string strUserName,
                                        string strSerieId,
                                        string strLocationId,
                                        string strDocEntry,
                                        string strRouteId,
                                        string strReqNum,
                                        string strUserId,
                                        string strPassword,
                                        string strSystemCompanyId,
                                        string strWarehouseId,
                                        string strHhId)
        {
            // Returns an approved stock request as the byte array from zip_ds and reports request
            // state through exceptions. Messages starting with 10, 11 or 12 are all thrown inside
            // the try. The catch rewraps them with 13, the ws_mobile prefix and the current
            // strQuery label.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            // DatFechaRuta is set before the device check, so it changes even when the check then
            // fails.
            DatFechaRuta = DateTime.Now;

            // Unlike the mark methods, a device mismatch throws here. The throw is outside the
            // try, so its message is not prefixed with 13.
            if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                throw new Exception("Este Dispositivo no coincide con esta Ruta");

            StringBuilder strSql = new StringBuilder();
            // strQuery holds the label of the query about to run. The catch puts it into the
            // message, so a failure is tied to the last query started.
            string strQuery = string.Empty;
            try
            {
                String dbUser = this.DBManager.GetUserDB(strSystemCompanyId);

                strSql.Append(" select");
                strSql.Append(" sede,");
                strSql.Append(" tipo_doc,");
                strSql.Append(" #TO_CHAR#(no_doc) as no_doc,");
                strSql.Append(" fecha,");
                strSql.Append(" status,");
                strSql.Append(" #trim#(customer_id) customer_id,");
                strSql.Append(" invoice_id,");
                strSql.Append(" account_id,");
                strSql.Append(" autorizado,");
                strSql.Append(" descripcion,");
                strSql.Append(" generado,");
                strSql.Append(" req_date,");
                strSql.Append(" #trim#(user_id) user_id,");
                strSql.Append(" user_name ,");
                strSql.Append(" req_status,");
                strSql.Append(" esfa_doc_num, ");
                strSql.Append(" esfa_series ");
                strSql.Append(" from ");
                strSql.Append(dbUser);
                strSql.Append(".");
                strSql.Append("gt_movbode");
                strSql.Append(" where sede ='");
                strSql.Append(SqlText(strWarehouseId));
                strSql.Append("'");
                strSql.Append(" and tipo_doc ='I'");
                strSql.Append(" and no_doc = ");
                strSql.Append(SqlNumber(strReqNum));
                // Only headers with sede equal to the warehouse, tipo_doc 'I' and generado 'H' are
                // found; H is the value mark_as_use_stock_req writes.
                strSql.Append(" and generado= 'H'");
                strQuery = "Error en Q1 Consulta a t_gt_mobode";
                DataTable dtRequerimientos = DBManager.GetDatatable(strSql.ToString(), false, "t_gt_mobode");

                // Only the first matching row's req_status is read; any further matching rows do
                // not affect the result.
                if (dtRequerimientos.Rows.Count > 0)
                {
                    String stkRequestMarkId = dtRequerimientos.Rows[0]["req_status"].ToString();

                    // req_status is compared as text: 1 builds the payload, 0 and 2 throw, and any
                    // other value returns null without an exception.
                    switch (stkRequestMarkId)
                    {
                        case "1":
                            #region
                            /*Consulta para Solicitud de Inventario */
                            strSql.Length = 0;
                            // The header is not read from a table. It is a select of literals and
                            // caller values closed with #FROM_DUAL#, and its doc_entry is the
                            // strDocEntry sent by the caller.
                            strSql.Append(" select ");
                            strSql.Append(SqlNumber(strDocEntry));
                            strSql.Append(" doc_entry ,");
                            strSql.Append(" '");
                            strSql.Append(SqlText(strSystemCompanyId));
                            strSql.Append("' system_company_id ,");
                            strSql.Append(" 'CA' doc_type ,");
                            strSql.Append(" 'N' canceled ,");
                            strSql.Append(" 'N' printed ,");
                            // DarFechaActual supplies a date expression that is placed straight
                            // into the SQL, for both date_ and update_date.
                            strSql.Append(" " + DarFechaActual() + " date_ ,");
                            strSql.Append(" '");
                            strSql.Append(SqlText(strUserId));
                            strSql.Append("' user_id ,");
                            strSql.Append(" '");
                            strSql.Append(SqlText(strUserName));
                            strSql.Append("' user_name ,");
                            strSql.Append(" '");
                            strSql.Append(SqlText(strSerieId));
                            strSql.Append("' serie_id ,");
                            strSql.Append(" " + DarFechaActual() + " update_date ,");
                            strSql.Append(" null cancel_date ,");
                            strSql.Append(" '");
                            strSql.Append(SqlText(strWarehouseId));
                            strSql.Append("' warehouse_id ,");
                            strSql.Append(" '");
                            strSql.Append(SqlText(strLocationId));
                            strSql.Append("' location_id ,");
                            strSql.Append(" '");
                            strSql.Append(SqlText(strRouteId));
                            strSql.Append("' route_id ,");
                            strSql.Append(" 'N' sync ,");
                            strSql.Append(" '7' type_document ,");
                            strSql.Append(" 1 times_printed");
                            strSql.Append(" #FROM_DUAL#");
                            strQuery = "Error en Q2 Consulta a t_inventory_list";
                            DataTable dtRequerimientoEnc = DBManager.GetDatatable(strSql.ToString(), false, "t_inventory_list");

                            /*Consulta para Solicitud de Inventario */
                            #region
                            strSql.Length = 0;
                            strSql.Append(" select");
                            strSql.Append(" '");
                            // Detail rows carry the trimmed company id, while the header row above
                            // uses strSystemCompanyId as sent.
                            strSql.Append(SqlText(strSystemCompanyId.Trim()));
                            strSql.Append("' system_company_Id ,");
                            strSql.Append(SqlNumber(strDocEntry));
                            strSql.Append(" doc_entry ,");
                            strSql.Append(" #trim#(a.part_id) item_id,");
                            strSql.Append(" 'bueno' state,");
                            strSql.Append(" b.producto_dsc item_desc,");
                            strSql.Append(" b.familia_id id_family,");
                            strSql.Append(" b.familia_dsc dsc_family ,");
                            strSql.Append(" b.sabor_id id_flavor,");
                            strSql.Append(" b.sabor_dsc dsc_flavor ,");
                            strSql.Append(" b.marca_id id_brand,");
                            strSql.Append(" b.marca_dsc dsc_brand,");
                            // Only lines with approved_qty above zero are kept. They are
                            // inner-joined to esfa_producto for family, flavor and brand, so a
                            // part with no esfa_producto row drops out.
                            strSql.Append(" #TO_CHAR#(a.approved_qty) qty_product,");
                            strSql.Append(" #trim#(a.selling_um) stock_um");
                            strSql.Append(" from ");
                            strSql.Append(dbUser);
                            strSql.Append(".");
                            strSql.Append("gt_movbodd a,");
                            strSql.Append(dbUser);
                            strSql.Append(".");
                            strSql.Append("esfa_producto b");
                            strSql.Append(" where a.part_id = b.producto_id");
                            strSql.Append(" and a.approved_qty > 0");
                            strSql.Append(" and a.sede = '");
                            strSql.Append(SqlText(strWarehouseId));
                            strSql.Append("'");
                            strSql.Append(" and a.tipo_doc ='I'");
                            strSql.Append(" and a.no_doc = ");
                            strSql.Append(SqlNumber(strReqNum));
                            strSql.Append(" and a.generado ='H'");
                            strQuery = "Error en Q3 Consulta a t_inventory_list_detail";
                            DataTable dtRequerimientoDet = DBManager.GetDatatable(strSql.ToString(), false, "t_inventory_list_detail");

                            DataTable dtSeriesPorItem = this.ObtenerSeriesPorProductoParaSolicitudDeInventario(dbUser, strReqNum, strSystemCompanyId, this.IdBodega);

                            DataTable dtLotsXItems = DarDataTableLotes(strReqNum, dbUser, strSystemCompanyId);
                            // The name is set here rather than inside DarDataTableLotes, so every
                            // override's table ships under the same name.
                            dtLotsXItems.TableName = "t_lots_x_item";

                            #endregion

                            // With no approved detail lines the switch breaks out, and the code
                            // throws the 11 "no posee cantidades" error instead of returning a
                            // payload.
                            if (dtRequerimientoDet.Rows.Count > 0)
                            {
                                DataSet dsProd = new DataSet();

                                dsProd.Tables.Add(dtRequerimientoEnc);
                                dsProd.Tables.Add(dtRequerimientoDet);
                                dsProd.Tables.Add(dtSeriesPorItem);
                                // The gt_movbode header row read by Q1 is shipped as well, under
                                // the name t_gt_mobode.
                                dsProd.Tables.Add(dtRequerimientos);
                                dsProd.Tables.Add(dtLotsXItems);


                                return zip_ds(dsProd, strRouteId, strUserId);

                            }
                            break;
                            #endregion
                        case "0":
                            // This throw happens inside the try, so the caller sees it wrapped.
                            // For request 55 the message is: 13ws_mobile:send_stock_req Error en
                            // Q1 Consulta a t_gt_mobode:10ws_mobile:send_stock_req la solicitud  :
                            // # 55no ha sido aprobada.
                            throw new Exception("10" + "ws_mobile:send_stock_req" + " la solicitud  : # " + strReqNum + "no ha sido aprobada");
                        case "2":
                            throw new Exception("12" + "ws_mobile:send_stock_req" + " la solicitud  : # " + strReqNum + " ya fue utilizada");
                        default:
                            // Any other status returns null, which the web method sends as a null
                            // byte array, not as an error.
                            return null;
                    }


                    // Reached only through the break when status 1 has no detail rows; strQuery
                    // still holds the Q3 label at that point.
                    throw new Exception("11" + "ws_mobile:send_stock_req" + " la solicitud  : # " + strReqNum + " no posee cantidades en sus lineas");
                }
                // Reached when Q1 finds no header, for example when the request was stored with
                // another generado value or warehouse.
                throw new Exception("11" + "ws_mobile:send_stock_req" + " no existen datos para la solicitud : # " + strReqNum);
            }
            catch (Exception e)
            {
                // Every exception from the try is replaced by a new Exception that carries only
                // the text. The original is not attached as an inner exception.
                throw new Exception("13" + "ws_mobile:send_stock_req " + strQuery + ":" + e.Message);
            }
        }


        //Obtiene solicitud de inventario
        [WebMethod(EnableSession = false)]
        public byte[] get_stock_req_wh(string strUserName,
                                        string strSerieId,
                                        string strLocationId,
                                        string strDocEntry,
                                        string strRouteId,
                                        string strReqNum,
                                        string strUserId,
                                        string strPassword,
                                        string strSystemCompanyId,
                                        string strWarehouseId,
                                        string strHhId)
        {
            // Variant of get_stock_req with a different header filter. The header is found by
            // request number, the Erp_mov_inv_type setting and generado 'E', with no sede
            // condition. The payload holds only t_inventory_list and t_inventory_list_detail.
            // Status handling and the error texts match get_stock_req.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            DatFechaRuta = DateTime.Now;

            if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                throw new Exception("Este Dispositivo no coincide con esta Ruta");

            StringBuilder strSql = new StringBuilder();
            string strQuery = string.Empty;
            try
            {
                String dbUser = this.DBManager.GetUserDB(strSystemCompanyId);

                strSql.Append(" select");
                strSql.Append(" sede,");
                strSql.Append(" tipo_doc,");
                strSql.Append(" #TO_CHAR#(no_doc) as no_doc,");
                strSql.Append(" fecha,");
                strSql.Append(" status,");
                strSql.Append(" #trim#(customer_id) customer_id,");
                strSql.Append(" invoice_id,");
                strSql.Append(" account_id,");
                strSql.Append(" autorizado,");
                strSql.Append(" descripcion,");
                strSql.Append(" generado,");
                strSql.Append(" req_date,");
                strSql.Append(" #trim#(user_id) user_id,");
                strSql.Append(" user_name ,");
                // This header select ends at req_status and leaves out esfa_doc_num and
                // esfa_series, which get_stock_req reads.
                strSql.Append(" req_status");
                strSql.Append(" from ");
                strSql.Append(dbUser);
                strSql.Append(".");
                strSql.Append("gt_movbode");
                // With no sede condition, a request number stored in several warehouses gives
                // several rows, and only the first row's req_status is used below.
                strSql.Append(" where tipo_doc ='");
                strSql.Append(ConfigurationManager.AppSettings["Erp_mov_inv_type"]);
                strSql.Append("'");
                strSql.Append(" and no_doc = ");
                strSql.Append(SqlNumber(strReqNum));
                strSql.Append(" and generado= 'E'");
                strQuery = "Error en Q1 Consulta a t_gt_mobode";
                DataTable dtRequerimientos = DBManager.GetDatatable(strSql.ToString(), false, "t_gt_mobode");

                if (dtRequerimientos.Rows.Count > 0)
                {
                    String stkRequestMarkId = dtRequerimientos.Rows[0]["req_status"].ToString();

                    switch (stkRequestMarkId)
                    {
                        case "1":
                            #region
                            /*Consulta para Solicitud de Inventario */
                            #region
                            strSql.Length = 0;
                            strSql.Append(" select ");
                            strSql.Append(SqlNumber(strDocEntry));
                            strSql.Append(" doc_entry ,");
                            strSql.Append(" '");
                            strSql.Append(SqlText(strSystemCompanyId));
                            strSql.Append("' system_company_id ,");
                            strSql.Append(" 'CA' doc_type ,");
                            strSql.Append(" 'N' canceled ,");
                            strSql.Append(" 'N' printed ,");
                            strSql.Append(" " + DarFechaActual() + " date_ ,");
                            strSql.Append(" '");
                            strSql.Append(SqlText(strUserId));
                            strSql.Append("' user_id ,");
                            strSql.Append(" '");
                            strSql.Append(SqlText(strUserName));
                            strSql.Append("' user_name ,");
                            strSql.Append(" '");
                            strSql.Append(SqlText(strSerieId));
                            strSql.Append("' serie_id ,");
                            strSql.Append(" " + DarFechaActual() + " update_date ,");
                            strSql.Append(" null cancel_date ,");
                            strSql.Append(" '");
                            strSql.Append(SqlText(strWarehouseId));
                            strSql.Append("' warehouse_id ,");
                            strSql.Append(" '");
                            strSql.Append(SqlText(strLocationId));
                            strSql.Append("' location_id ,");
                            strSql.Append(" '");
                            strSql.Append(SqlText(strRouteId));
                            strSql.Append("' route_id ,");
                            strSql.Append(" 'N' sync ,");
                            strSql.Append(" '7' type_document ,");
                            strSql.Append(" 1 times_printed");
                            strSql.Append(" #FROM_DUAL#");
                            strQuery = "Error en Q2 Consulta a t_inventory_list";
                            DataTable dtRequerimientoEnc = DBManager.GetDatatable(strSql.ToString(), false, "t_inventory_list");
                            #endregion

                            /*Consulta para Solicitud de Inventario */
                            #region
                            strSql.Length = 0;
                            strSql.Append(" select");
                            strSql.Append(" '");
                            strSql.Append(SqlText(strSystemCompanyId.Trim()));
                            strSql.Append("' system_company_Id ,");
                            strSql.Append(SqlNumber(strDocEntry));
                            strSql.Append(" doc_entry ,");
                            strSql.Append(" #trim#(a.part_id) item_id,");
                            strSql.Append(" 'bueno' state,");
                            strSql.Append(" b.producto_dsc item_desc,");
                            strSql.Append(" b.familia_id id_family,");
                            strSql.Append(" b.familia_dsc dsc_family ,");
                            strSql.Append(" b.sabor_id id_flavor,");
                            strSql.Append(" b.sabor_dsc dsc_flavor ,");
                            strSql.Append(" b.marca_id id_brand,");
                            strSql.Append(" b.marca_dsc dsc_brand,");
                            strSql.Append(" #TO_CHAR#(a.approved_qty) qty_product,");
                            strSql.Append(" #trim#(a.selling_um) stock_um");
                            strSql.Append(" from ");
                            strSql.Append(dbUser);
                            strSql.Append(".");
                            strSql.Append("gt_movbodd a,");
                            strSql.Append(dbUser);
                            strSql.Append(".");
                            strSql.Append("esfa_producto b");
                            strSql.Append(" where a.part_id = b.producto_id");
                            strSql.Append(" and a.approved_qty > 0");
                            // Detail lines are matched on the warehouse_d column here, where
                            // get_stock_req uses sede.
                            strSql.Append(" and a.warehouse_d = '");
                            strSql.Append(SqlText(strWarehouseId));
                            strSql.Append("'");
                            strSql.Append(" and a.tipo_doc ='" + ConfigurationManager.AppSettings["Erp_mov_inv_type"] + "'");
                            strSql.Append(" and a.no_doc = ");
                            strSql.Append(SqlNumber(strReqNum));
                            strSql.Append(" and a.generado ='E'");
                            strQuery = "Error en Q3 Consulta a t_inventory_list_detail";
                            DataTable dtRequerimientoDet = DBManager.GetDatatable(strSql.ToString(), false, "t_inventory_list_detail");
                            #endregion


                            if (dtRequerimientoDet.Rows.Count > 0)
                            {
                                DataSet dsProd = new DataSet();

                                // No series, lots or gt_movbode table is added, so the zipped
                                // DataSet has two tables.
                                dsProd.Tables.Add(dtRequerimientoEnc);
                                dsProd.Tables.Add(dtRequerimientoDet);


                                return zip_ds(dsProd, strRouteId, strUserId);
                            }
                            break;
                            #endregion
                        case "0":
                            throw new Exception("10" + "ws_mobile:send_stock_req" + " la solicitud  : # " + strReqNum + "no ha sido aprobada");
                        case "2":
                            throw new Exception("12" + "ws_mobile:send_stock_req" + " la solicitud  : # " + strReqNum + " ya fue utilizada");
                        default:
                            return null;
                    }


                    throw new Exception("11" + "ws_mobile:send_stock_req" + " la solicitud  : # " + strReqNum + " no posee cantidades en sus lineas");
                }
                throw new Exception("11" + "ws_mobile:send_stock_req" + " no existen datos para la solicitud : # " + strReqNum);
            }
            catch (Exception e)
            {
                throw new Exception("13" + "ws_mobile:send_stock_req " + strQuery + ":" + e.Message);
            }
        }

        /// <summary>
        /// Builds SQL expression text, not a number. For part P1, unit CJ and quantity 30 it
        /// yields, spacing aside, ( #TRUNC_TO_DATE#(30*schema.CONVERT('P1','CJ','FARDO'))
        /// )/schema.CONVERT('P1','CJ','FARDO'), with schema taken from GetUserDB. strQty is
        /// inserted as written, while the part and the unit go through SqlText.
        /// </summary>
        private string convert_um_to_fardo(string strPartId, string strToUm, string strQty, string strSystemCompanyId)
        {
            String dbUser = this.DBManager.GetUserDB(strSystemCompanyId);

            StringBuilder strValue = new StringBuilder();

            strValue.Append("( ");
            strValue.Append("   #TRUNC_TO_DATE#(");
            strValue.Append(strQty);
            strValue.Append("*");
            strValue.Append(dbUser);
            strValue.Append(".CONVERT('");
            strValue.Append(SqlText(strPartId));
            strValue.Append("','");
            strValue.Append(SqlText(strToUm));
            strValue.Append("','FARDO')) ");
            strValue.Append(") ");
            strValue.Append("/");
            strValue.Append(dbUser);
            strValue.Append(".CONVERT('");
            strValue.Append(SqlText(strPartId));
            strValue.Append("','");
            strValue.Append(SqlText(strToUm));
            strValue.Append("','FARDO')");


            return strValue.ToString();
        }

        /// <summary>
        /// Doubles each single quote so the value can sit between quotes in SQL text; l'eau becomes
        /// l''eau. A null input returns null, and StringBuilder.Append then adds nothing between
        /// the quotes.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Trims the value, parses it with invariant culture allowing only a leading sign and a
        /// decimal point, and prints it back invariantly, whatever the thread culture is. For
        /// example, " -12.50 " becomes -12.50 and "7" stays 7. Group separators, exponents, empty
        /// text, null and DBNull throw FormatException, and values beyond the decimal range throw
        /// OverflowException, so the statement is never built with them.
        /// </summary>
        private static string SqlNumber(object value)
        {
            decimal number = decimal.Parse(Convert.ToString(value, CultureInfo.InvariantCulture).Trim(),
                                           NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint,
                                           CultureInfo.InvariantCulture);
            return number.ToString(CultureInfo.InvariantCulture);
        }
    }
}
