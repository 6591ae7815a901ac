/*
 * Receives stock requisitions and package requests from a mobile device for a route and answers
 * each with a status string or a zipped DataSet. Each entry point first sets the thread culture
 * and checks the device against the route through _objInv; the requisition methods then write one
 * header and one detail row per zipped line inside a single DBManager transaction. ObtenerPaquete
 * unzips the request, loads route values into shared instance members, runs one package builder
 * per row of t_presets, records each outcome in a result table, and zips that table together with
 * every built package. Failures come back as "ERR|..." strings or as result rows with result_type
 * ERR.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Text;
using Cytenor.Data;
using System.Configuration;
using System.Globalization;
using System.Threading;

using C1.C1Zip;
using Cytenor.Application.eSFA.Bizz;

namespace EsfaServicio.WebServices
{
    public partial class WsEsfaMobile38 : WsCommonService
    {
        #region metodos web

        /// <summary>
        /// Web method for a stock requisition into t_movbode/t_movbodd. It answers "MSG|..." with
        /// the new document number when both inserts commit, or "ERR|" plus the exception message
        /// after a rollback.
        /// </summary>
        [
            WebMethod(EnableSession = false),
            SoapDocumentMethod(
                "http://tempuri.org/send_stock_req",
                RequestNamespace = "http://tempuri.org/",
                ResponseNamespace = "http://tempuri.org/",
                Use = System.Web.Services.Description.SoapBindingUse.Literal,
                ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)
        ]
        public virtual String send_stock_req(
            byte[] zippedfile, 
            String strDsId, 
            String strUserId,
            String strRouteId, 
            String strPassword,
            String strWarehouseId, 
            String strSystemCompany, 
            String strUserName,
            String strLocationId,
            String strHhId)
        {
            // Sets the culture of the request thread to es-GT, so any culture-sensitive formatting
            // or parsing later in this call uses it.
            var cInfo = new System.Globalization.CultureInfo("es-GT");
            Thread.CurrentThread.CurrentCulture = cInfo;

            // The device check gets strSystemCompany here. On refusal it returns before any
            // transaction is opened, so nothing needs to be rolled back.
            if (!_objInv.validate_curr_hh(strHhId, strSystemCompany, strRouteId))
                return "ERR|Este Dispositivo no coincide con esta Ruta";

            int tvar;
            String strResult;
            // tvar is the transaction handle. Each insert below passes it, so the header and all
            // of its lines commit together or not at all.
            tvar = DBManager.Transaction.Begin();

            var sb = new StringBuilder();
            try
            {
                // The document number comes from sequence s_stock_req. It is fetched inside the
                // try, so a failure here still reaches the rollback and the ERR reply.
                var nxId = DBManager.GetSequenceValue("s_stock_req");
                // Unzips the device payload into a DataSet. Its t_movbodd table supplies the
                // requested lines.
                DataSet DsData = get_dataset_from_zip(zippedfile, strRouteId, strUserId);
                sb.Append(" insert into ");
                sb.Append("t_movbode (");
                sb.Append("system_company_Id ,");
                sb.Append(" sede");
                sb.Append(" , tipo_doc");
                sb.Append(" , no_doc");
                sb.Append(" , fecha");
                sb.Append(" , status");
                sb.Append(" , customer_id");
                sb.Append(" , invoice_id");
                sb.Append(" , account_id");
                sb.Append(" , autorizado");
                sb.Append(" , descripcion");
                sb.Append(" , generado");
                sb.Append(" , req_date");
                sb.Append(" , user_id");
                sb.Append(" , user_name");
                sb.Append(" , req_status");
                sb.Append(" , route_id ");
                sb.Append(" ) ");
                // Column order above and values below must stay aligned, 17 each: the trimmed
                // route id fills customer_id, and the untrimmed route id fills route_id. Every
                // text argument goes through EscapeSqlLiteral. A null argument that gets trimmed
                // throws inside the try and ends in rollback plus ERR.
                sb.Append(" values (   '");
                sb.Append(EscapeSqlLiteral(strSystemCompany) + "','");
                sb.Append(EscapeSqlLiteral(strWarehouseId) + "' , ");
                sb.Append("'I'" + " , ");
                sb.Append(nxId + " , ");
                // The #SYSDATE# token is put into the SQL text as is, for both fecha and req_date,
                // and reaches ExecuteInsert unchanged.
                sb.Append(" #SYSDATE# " + " , ");
                sb.Append("'P'" + " , '");
                sb.Append(EscapeSqlLiteral(strRouteId.Trim()) + "' , ");
                sb.Append("null" + " , ");
                sb.Append(" null" + " , ");
                sb.Append(" null" + " , ");
                // The description embeds the sequence number. For nxId 57 it reads "requerimiento
                // de movimiento #: 57 enviado desde modulo movil".
                sb.Append(" 'requerimiento de movimiento #: " + nxId + " enviado desde modulo movil '" + " , ");
                sb.Append(" 'H'" + " , ");
                sb.Append(" #SYSDATE# " + " , '");
                sb.Append(EscapeSqlLiteral(strUserId.Trim()) + "' , '");
                sb.Append(EscapeSqlLiteral(strUserName.Trim()) + "' , ");
                sb.Append(" '0'");
                sb.Append(",'" + EscapeSqlLiteral(strRouteId) + "'");

                sb.Append(" )");

                DBManager.ExecuteInsert(sb.ToString(), tvar);

                int itemLinea = 1;
                // If the zip holds no table named t_movbodd, this lookup gives null and the loop
                // throws. The catch then rolls back the header too.
                foreach (DataRow dsrw in DsData.Tables["t_movbodd"].Rows)
                {
                    // Clears the builder so the next row's statement does not carry the previous
                    // text.
                    sb.Length = 0;
                    sb.Append(" insert into ");
                    sb.Append("t_movbodd (");
                    
                    sb.Append(" system_company_Id,");
                    sb.Append(" sede");
                    sb.Append(" , tipo_doc");
                    sb.Append(" , no_doc");
                    sb.Append(" , linea");
                    sb.Append(" , generado");
                    sb.Append(" , warehouse_d");
                    sb.Append(" , location_d");
                    sb.Append(" , part_id");
                    sb.Append(" , selling_um");
                    sb.Append(" , status");
                    sb.Append(" , req_qty");
                    sb.Append(" , us_qty");
                    sb.Append(" ) ");
                    sb.Append(" values ( ");
                    sb.Append(" '" + EscapeSqlLiteral(strSystemCompany) + "' , ");
                    sb.Append(" '" + EscapeSqlLiteral(strWarehouseId) + "' , ");
                    sb.Append(" 'I' , ");
                    sb.Append(" " + nxId + " , ");
                    sb.Append(string.Format(" {0} , ", itemLinea));
                    sb.Append(" 'H' , ");
                    sb.Append(" '" + EscapeSqlLiteral(strWarehouseId.Trim()) + "' , ");
                    sb.Append(" '" + EscapeSqlLiteral(strLocationId.Trim()) + "' , ");
                    // FormatD quotes part_id because Names is not Numeric. A null or DBNull part
                    // becomes the bare word NULL.
                    sb.Append(" " + FormatD(dsrw["part_id"], enu_format.Names, "NULL") + " , ");
                    sb.Append(" 'EA' , ");
                    sb.Append(" 'N' , ");
                    // The quantities use the Numeric branch, so they go in unquoted as
                    // DBManager.Formatter renders them. A DBNull quantity becomes NULL.
                    sb.Append(FormatD(dsrw["req_qty"], enu_format.Numeric, "NULL"));
                    sb.Append(" , " + FormatD(dsrw["us_qty"], enu_format.Numeric, "NULL"));
                    sb.Append(" )");
                    DBManager.ExecuteInsert(sb.ToString(), tvar);
                    itemLinea++;
                }
                // Commits only after the header and every line have been inserted.
                DBManager.Transaction.Commit(tvar);
                strResult = "MSG|se envio la requisicion # :" + nxId;
            }
            catch (Exception ex)
            {
                // Undoes the header and any lines already inserted. The device only gets the
                // exception message.
                DBManager.Transaction.Rollback(tvar);
                strResult = "ERR|" + ex.Message;
            }

            return strResult;
        }

        /// <summary>
        /// Variant of send_stock_req that writes to gt_movbode/gt_movbodd under the company's user
        /// database. It takes the route's device check and the schema name from two separate
        /// company arguments.
        /// </summary>
        [
            WebMethod(EnableSession = false),
            SoapDocumentMethod(
                "http://tempuri.org/send_stock_req_wh",
                RequestNamespace = "http://tempuri.org/",
                ResponseNamespace = "http://tempuri.org/",
                Use = System.Web.Services.Description.SoapBindingUse.Literal,
                ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped
                )
        ]

        public string send_stock_req_wh(
            byte[] zippedfile, 
            string strDsId, 
            string strUserId,
            string strRouteId, 
            string strPassword,
            string strWarehouseId,
            string strSystemCompany, 
            string strUserName,
            string strLocationId,
            string strHhId,
            String strSystemCompanyId
            )
        {

            var cInfo = new System.Globalization.CultureInfo("es-GT");
            Thread.CurrentThread.CurrentCulture = cInfo;

            // The device check here uses strSystemCompanyId, while the schema lookup below uses
            // strSystemCompany.
            if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                return "ERR|Este Dispositivo no coincide con esta Ruta";

            int tvar;
            string strResult;
            // userdb is fetched before the transaction begins and prefixes both table names as
            // "userdb.table".
            string userdb = DBManager.GetUserDB(strSystemCompany);
            tvar = DBManager.Transaction.Begin();

            var sb = new StringBuilder();

            try
            {
                // Same sequence as send_stock_req, so both variants draw document numbers from one
                // series.
                var nxId = DBManager.GetSequenceValue("s_stock_req");
                DataSet DsData = get_dataset_from_zip(zippedfile, strRouteId, strUserId);
                sb.Append(" insert into ");
                sb.Append(userdb);
                sb.Append(".");
                sb.Append("gt_movbode (");
                sb.Append(" sede");
                sb.Append(" , tipo_doc");
                sb.Append(" , no_doc");
                sb.Append(" , fecha");
                sb.Append(" , status");
                sb.Append(" , customer_id");
                sb.Append(" , invoice_id");
                sb.Append(" , account_id");
                sb.Append(" , autorizado");
                sb.Append(" , descripcion");
                sb.Append(" , generado");
                sb.Append(" , req_date");
                sb.Append(" , user_id");
                sb.Append(" , user_name");
                sb.Append(" , req_status");
                sb.Append(" ) ");
                sb.Append(" values (  ");
                // Header values, 15 in order: empty sede, tipo_doc from configuration, nxId,
                // DarFechaActual() for fecha, 'P', trimmed route as customer_id, three nulls,
                // description, 'H', DarFechaActual() for req_date, user id, user name, '0'.
                sb.Append(" '" + "" + "' , ");
                // The setting Erp_mov_inv_type goes in quoted but not escaped.
                // ConfigurationManager gives null for a missing key, and concatenation then yields
                // an empty literal ''.
                sb.Append("'" + ConfigurationManager.AppSettings["Erp_mov_inv_type"] + "'");
                sb.Append(" , ");
                sb.Append(nxId);
                sb.Append(" , ");
                // The text DarFechaActual() returns is inserted into the SQL raw, with no quoting
                // added here.
                sb.Append(" " + DarFechaActual() + "");
                sb.Append(" , ");
                sb.Append("'P'" + " , '");
                sb.Append(EscapeSqlLiteral(strRouteId.Trim()) + "' , ");
                sb.Append("null" + " , ");
                sb.Append(" null" + " , ");
                sb.Append(" null" + " , ");
                sb.Append(" 'requerimiento de movimiento #: " + nxId + " enviado desde modulo movil '" + " , ");
                sb.Append(" 'H'" + " , ");
                sb.Append(" " + DarFechaActual() + "");
                sb.Append(" , '");
                sb.Append(EscapeSqlLiteral(strUserId.Trim()) + "' , '");
                sb.Append(EscapeSqlLiteral(strUserName.Trim()) + "' , ");
                sb.Append(" '0'");

                sb.Append(" )");

                DBManager.ExecuteInsert(sb.ToString(), tvar);

                int itemLinea = 1;
                // Reads the first table of the zip by position, not by name. Each row must have
                // item_id, stock_um and max_quantity.
                foreach (DataRow dsrw in DsData.Tables[0].Rows)
                {
                    sb.Length = 0;
                    sb.Append(" insert into ");
                    sb.Append(userdb);
                    sb.Append(".");
                    sb.Append("gt_movbodd (");
                    sb.Append(" sede");
                    sb.Append(" , tipo_doc");
                    sb.Append(" , no_doc");
                    sb.Append(" , linea");
                    sb.Append(" , generado");
                    sb.Append(" , pending_id_o");
                    sb.Append(" , pending_id_d");
                    sb.Append(" , transaction_id_o");
                    sb.Append(" , transaction_date_o");
                    sb.Append(" , warehouse_o");
                    sb.Append(" , location_o");
                    sb.Append(" , anula_tr_id_o");
                    sb.Append(" , anula_tr_date_o");
                    sb.Append(" , transaction_id_d");
                    sb.Append(" , transaction_date_d");
                    sb.Append(" , warehouse_d");
                    sb.Append(" , location_d");
                    sb.Append(" , anula_tr_id_d");
                    sb.Append(" , anula_tr_date_d");
                    sb.Append(" , part_id");
                    sb.Append(" , us_qty");
                    sb.Append(" , selling_um");
                    sb.Append(" , status");
                    sb.Append(" , anula_razon");
                    sb.Append(" , anula_autorizado");
                    sb.Append(" , anula_cantidad");
                    sb.Append(" , account_id");
                    sb.Append(" , req_qty");
                    sb.Append(" , approved_qty");

                    sb.Append(" ) ");
                    sb.Append(" values ( ");
                    // Detail values, 29 in order: empty sede, tipo_doc, nxId, linea, 'H', ten
                    // nulls (pending ids through transaction_date_d), warehouse_d, location_d, two
                    // nulls, part_id, null us_qty, selling_um, 'N', four nulls through account_id,
                    // req_qty, null approved_qty.
                    sb.Append(" '" + "" + "' , ");
                    sb.Append("'" + ConfigurationManager.AppSettings["Erp_mov_inv_type"] + "'");
                    sb.Append(" , ");
                    sb.Append(nxId);
                    sb.Append(" , ");
                    sb.Append(itemLinea);
                    sb.Append(" , ");
                    sb.Append("'H'");
                    sb.Append(" , ");
                    // These ten nulls fill pending_id_o through transaction_date_d, so warehouse_o
                    // and location_o stay null and only the destination is set.
                    sb.Append(" null");
                    sb.Append(" , ");
                    sb.Append(" null");
                    sb.Append(" , ");
                    sb.Append(" null");
                    sb.Append(" , ");
                    sb.Append(" null");
                    sb.Append(" , ");
                    sb.Append(" null");
                    sb.Append(" , ");
                    sb.Append(" null");
                    sb.Append(" , ");
                    sb.Append(" null");
                    sb.Append(" , ");
                    sb.Append(" null");
                    sb.Append(" , ");
                    sb.Append(" null");
                    sb.Append(" , ");
                    sb.Append(" null");
                    sb.Append(" , '");
                    // The request's warehouse and location become warehouse_d and location_d.
                    sb.Append(EscapeSqlLiteral(strWarehouseId.Trim()) + "' , '");
                    sb.Append(EscapeSqlLiteral(strLocationId.Trim()) + "' , ");
                    sb.Append(" null");
                    sb.Append(" , ");
                    sb.Append(" null");
                    sb.Append(" , ");
                    // item_id fills part_id, quoted by FormatD; DBNull gives NULL.
                    sb.Append(FormatD(dsrw["item_id"], enu_format.Names, "NULL"));
                    sb.Append(" , ");
                    sb.Append(" null");
                    sb.Append(" , ");
                    // stock_um fills selling_um, where send_stock_req uses a fixed 'EA'.
                    sb.Append(FormatD(dsrw["stock_um"], enu_format.Names, "NULL"));
                    sb.Append(" , ");
                    sb.Append(" 'N'");
                    sb.Append(" , ");
                    sb.Append(" null");
                    sb.Append(" , ");
                    sb.Append(" null");
                    sb.Append(" , ");
                    sb.Append(" null");
                    sb.Append(" , ");
                    sb.Append(" null");
                    sb.Append(" , ");
                    // req_qty is whatever convert_um_to_fardo returns for the item, its unit, the
                    // max_quantity text and strSystemCompany, put into the SQL without further
                    // formatting. Any exception it throws rolls back the whole requisition.
                    sb.Append(
                        convert_um_to_fardo(dsrw["item_id"].ToString(), dsrw["stock_um"].ToString(),
                                            dsrw["max_quantity"].ToString(), strSystemCompany));
                    sb.Append(" , ");
                    sb.Append(" null ");
                    sb.Append(" )");
                    DBManager.ExecuteInsert(sb.ToString(), tvar);
                    itemLinea++;
                }
                // Header and all detail rows commit together. Any earlier exception goes to the
                // rollback instead.
                DBManager.Transaction.Commit(tvar);
                strResult = "MSG|se envio la requisicion # :" + nxId;
            }
            catch (Exception ex)
            {
                DBManager.Transaction.Rollback(tvar);
                strResult = "ERR|" + ex.Message;
            }

            return strResult;
        }

        /// <summary>
        /// Doubles each single quote so the value can sit between quotes in SQL text: O'Brien
        /// becomes O''Brien. Null stays null, and "'" + null + "'" then gives the empty literal ''.
        /// </summary>
        private static String EscapeSqlLiteral(String value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Builds one UPDATE of t_route.last_inventory_task, keyed on route_id and
        /// system_company_Id from the same row. All three values go through FormatD.
        /// </summary>
        private String get_sql_route_update(DataRow drRoute)
        {
            var sb = new StringBuilder();
            sb.Append(" update t_route");
            sb.Append(" set    last_inventory_task = ");
            // Alfanumerico is not Numeric, so FormatD quotes the value. DBNull clears the column
            // to NULL.
            sb.Append(FormatD(drRoute["last_inventory_task"], enu_format.Alfanumerico, "NULL"));
            sb.Append(" where  route_id            = ");
            sb.Append(FormatD(drRoute["route_id"], enu_format.Names, "NULL"));
            sb.Append(" and    system_company_Id   = ");
            sb.Append(FormatD(drRoute["system_company_Id"], enu_format.Names, "NULL"));
            return sb.ToString();
        }

        /// <summary>
        /// Applies every row of the t_route table from the device in one transaction of its own.
        /// </summary>
        protected void update_route(DataSet ds)
        {
            // With no rows it returns before opening a transaction. A DataSet without a t_route
            // table throws here, because the lookup gives null.
            if (ds.Tables["t_route"].Rows.Count == 0) return;
            // This transaction is separate from the vehicle update, so route changes committed
            // here stay even if update_vehicle fails afterwards.
            int tvar = DBManager.Transaction.Begin();
            try
            {
                foreach (DataRow dsRw in ds.Tables["t_route"].Rows)
                {
                    DBManager.ExecuteUpdate(get_sql_route_update(dsRw), tvar);
                }
                DBManager.Transaction.Commit(tvar);
            }
            catch (Exception ex)
            {
                // Rolls back all route rows, then throws a new plain Exception that carries only
                // the original message.
                DBManager.Transaction.Rollback(tvar);
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Builds one UPDATE of t_vehicle.current_kilometrage, keyed on vehicle_id and
        /// system_company_Id.
        /// </summary>
        private String get_sql_vehicle_update(DataRow drVh)
        {
            var sb = new StringBuilder();
            sb.Append(" update t_vehicle");
            sb.Append(" set    current_kilometrage = ");
            // Numeric format leaves the kilometrage unquoted. A DBNull reading sets the column to
            // NULL.
            sb.Append(FormatD(drVh["current_kilometrage"], enu_format.Numeric, "NULL"));
            sb.Append(" where  vehicle_id          = ");
            sb.Append(FormatD(drVh["vehicle_id"], enu_format.Names, "NULL"));
            sb.Append(" and    system_company_Id   = ");
            sb.Append(FormatD(drVh["system_company_Id"], enu_format.Names, "NULL"));
            return sb.ToString();
        }

        /// <summary>
        /// Same pattern as update_route, applied to the t_vehicle table: skipped when empty, one
        /// transaction for all rows, and rollback with the message rethrown.
        /// </summary>
        protected void update_vehicle(DataSet ds)
        {
            if (ds.Tables["t_vehicle"].Rows.Count == 0) return;
            int tvar = DBManager.Transaction.Begin();
            try
            {
                foreach (DataRow dsRw in ds.Tables["t_vehicle"].Rows)
                {
                    DBManager.ExecuteUpdate(get_sql_vehicle_update(dsRw), tvar);
                }
                DBManager.Transaction.Commit(tvar);
            }
            catch (Exception ex)
            {
                DBManager.Transaction.Rollback(tvar);
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Builds the reply to get_package. It is virtual, so a derived service can replace the
        /// whole flow while keeping the web method's signature.
        /// </summary>
        protected virtual byte[] ObtenerPaquete(byte[] zipppedFile,
                                                string strDsId,
                                                string strUserId,
                                                string strPassword,
                                                string strHhId,
                                                String strRouteId,
                                                String strSystemCompanyId,
                                                DateTime dtFechaRuta)
        {
            try
            {
                // Runs before the device check. If the route has no device recorded, this one is
                // written to it first, so validate_curr_hh then compares against the id just
                // stored.
                update_hh_id(strSystemCompanyId, strRouteId, strHhId);

                var cInfo = new System.Globalization.CultureInfo("es-GT");
                Thread.CurrentThread.CurrentCulture = cInfo;

                // DatFechaRuta and DsData are instance members, written here and read later in
                // this call by whatever uses them.
                DatFechaRuta = dtFechaRuta;
                // Throwing here does not reach the caller as a SOAP fault. The outer catch turns
                // it into a zipped "error" result row.
                if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                {
                    throw new Exception("Este Dispositivo no coincide con esta Ruta");
                }
                // A payload without t_presets makes the loop below throw, which also lands in the
                // outer catch.
                DsData = get_dataset_from_zip(zipppedFile, strRouteId, strUserId);
                DataTable DtResult = CreateDtResult();
                var output = new DataSet();

                string strRouteIdi;
                string strEmpresa;
                string strListaPrecio;
                string strSupervisor;
                string strBodega;
                string strUbicacion;
                // Route, company, price list, warehouse, location and supervisor are looked up
                // from the user id. IdRuta therefore holds the looked-up route, while zip_ds and
                // the invoice and order helpers get the strRouteId parameter.
                get_route_values(ref strUserId, out strRouteIdi, out strEmpresa, out strListaPrecio, out strBodega,
                                 out strUbicacion, out strSupervisor);

                // The schema name, like the route values, is stored on instance members before the
                // loop. The package builders are called with no route, company or warehouse
                // arguments.
                string strUserDB = DBManager.GetUserDB(strSystemCompanyId);

                // Options
                IdBodega = strBodega;
                IdEmpresa = strEmpresa;
                IdListaPrecios = strListaPrecio;
                IdRuta = strRouteIdi;
                IdUsuarioRuta = strUserId;
                Ubicacion = strUbicacion;
                UsuarioDb = strUserDB;
                IdSupervisor = strSupervisor;

                // One result row per requested set, in request order. Each case catches its own
                // exception, so one failed set records ERR and the following sets still run.
                foreach (DataRow RwSet in DsData.Tables["t_presets"].Rows)
                {
                    DataRow RwResult = DtResult.NewRow();
                    RwResult["set_name"] = RwSet["set_name"];
                    // A set name that matches no case still adds a row. Only set_name is filled in
                    // it.
                    switch (RwSet["set_name"].ToString())
                    {
                        case "CodigosDeAutorizacion":
                            try
                            {
                                ObtenerPaqueteCodigoAutorizacion(ref output);

                                RwResult["result_type"] = "MSG";
                                RwResult["description"] = "Proceso Exitoso!";
                                RwResult["date"] = DateTime.Now;
                            }
                            catch (Exception ex)
                            {
                                RwResult["result_type"] = "ERR";
                                RwResult["description"] = ex.Message;
                                RwResult["date"] = DateTime.Now;
                            }
                            break;
                        case "items":
                            try
                            {
                                ObtenerPaqueteProducto(ref output);
                                RwResult["result_type"] = "MSG";
                                RwResult["description"] = "Proceso exitoso";
                                RwResult["date"] = DateTime.Now;
                            }
                            catch (Exception ex)
                            {
                                RwResult["result_type"] = "ERR";
                                RwResult["description"] = ex.Message;
                                RwResult["date"] = DateTime.Now;
                            }
                            break;
                        case "customers":
                            try
                            {
                                ObtenerPaqueteCliente(ref output);
                                RwResult["result_type"] = "MSG";
                                RwResult["description"] = "Proceso exitoso";
                                RwResult["date"] = DateTime.Now;
                            }
                            catch (Exception ex)
                            {
                                RwResult["result_type"] = "ERR";
                                RwResult["description"] = ex.Message;
                                RwResult["date"] = DateTime.Now;
                            }
                            break;
                        case "promos":
                            try
                            {
                                ObtenerPaquetePromo(ref output);
                                RwResult["result_type"] = "MSG";
                                RwResult["description"] = "Proceso exitoso";
                                RwResult["date"] = DateTime.Now;
                            }
                            catch (Exception ex)
                            {
                                RwResult["result_type"] = "ERR";
                                RwResult["description"] = ex.Message;
                                RwResult["date"] = DateTime.Now;
                            }
                            break;
                        case "surveys":
                            try
                            {
                                ObtenerPaqueteEncuesta(ref output);
                                RwResult["result_type"] = "MSG";
                                RwResult["description"] = "Proceso exitoso";
                                RwResult["date"] = DateTime.Now;
                            }
                            catch (Exception ex)
                            {
                                RwResult["result_type"] = "ERR";
                                RwResult["description"] = ex.Message;
                                RwResult["date"] = DateTime.Now;
                            }
                            break;
                        case "finantials":
                            try
                            {
                                // update_series writes its own outcome into RwResult, and the
                                // series package is added only when that outcome is MSG.
                                update_series(DsData, RwResult);
                                // If update_series left result_type unset, DBNull.ToString() is
                                // "". The series package is then skipped, while the row still ends
                                // as MSG below.
                                if (RwResult["result_type"].ToString() == "MSG")
                                {
                                    ObtenerPaqueteSerie(ref output);
                                }
                                // The finance package is built whatever update_series reported.
                                ObtenerPaqueteFinanza(ref output);

                                // An ERR from update_series is kept, not overwritten with success,
                                // even though the finance package was added.
                                if (RwResult["result_type"].ToString() != "ERR")
                                {
                                    RwResult["result_type"] = "MSG";
                                    RwResult["description"] = "Proceso exitoso";
                                    RwResult["date"] = DateTime.Now;
                                }
                            }
                            catch (Exception ex)
                            {
                                RwResult["result_type"] = "ERR";
                                RwResult["description"] = ex.Message;
                                RwResult["date"] = DateTime.Now;
                            }
                            break;
                        case "messages":
                            try
                            {
                                ObtenerPaqueteMensaje(ref output);
                                RwResult["result_type"] = "MSG";
                                RwResult["description"] = "Proceso exitoso";
                                RwResult["date"] = DateTime.Now;
                            }
                            catch (Exception ex)
                            {
                                RwResult["result_type"] = "ERR";
                                RwResult["description"] = ex.Message;
                                RwResult["date"] = DateTime.Now;
                            }
                            break;
                        case "sale_goals":
                            try
                            {
                                ObtenerPaqueteObjetivo(ref output);
                                RwResult["result_type"] = "MSG";
                                RwResult["description"] = "procoeso exitoso!";
                                RwResult["date"] = DateTime.Now;
                            }
                            catch (Exception ex)
                            {
                                RwResult["result_type"] = "ERR";
                                RwResult["description"] = ex.Message;
                                RwResult["date"] = DateTime.Now;
                            }
                            break;
                        case "invoices":
                            try
                            {
                                // get_invoices and get_sale_orders fill RwResult themselves, so
                                // only their exceptions are recorded here.
                                get_invoices(strRouteId, ref output, RwResult);
                            }
                            catch (Exception ex)
                            {
                                RwResult["result_type"] = "ERR";
                                RwResult["description"] = ex.Message;
                                RwResult["date"] = DateTime.Now;
                            }
                            break;
                        case "sale_orders":
                            try
                            {
                                get_sale_orders(strRouteId, ref output, RwResult);
                            }
                            catch (Exception ex)
                            {
                                RwResult["result_type"] = "ERR";
                                RwResult["description"] = ex.Message;
                                RwResult["date"] = DateTime.Now;
                            }
                            break;
                        case "item_group":
                            try
                            {
                                ObtenerPaqueteGrupoProducto(ref output);
                                RwResult["result_type"] = "MSG";
                                RwResult["description"] = "procoeso exitoso!";
                                RwResult["date"] = DateTime.Now;
                            }
                            catch (Exception ex)
                            {
                                RwResult["result_type"] = "ERR";
                                RwResult["description"] = ex.Message;
                                RwResult["date"] = DateTime.Now;
                            }
                            break;
                        case "price_list":
                            try
                            {
                                ObtenerPaqueteListaPrecio(ref output);
                                RwResult["result_type"] = "MSG";
                                RwResult["description"] = "procoeso exitoso!";
                                RwResult["date"] = DateTime.Now;
                            }
                            catch (Exception ex)
                            {
                                RwResult["result_type"] = "ERR";
                                RwResult["description"] = ex.Message;
                                RwResult["date"] = DateTime.Now;
                            }
                            break;
                        case "filters":
                            try
                            {
                                ObtenerPaqueteFiltros(ref output);
                                RwResult["result_type"] = "MSG";
                                RwResult["description"] = "procoeso exitoso!";
                                RwResult["date"] = DateTime.Now;
                            }
                            catch (Exception ex)
                            {
                                RwResult["result_type"] = "ERR";
                                RwResult["description"] = ex.Message;
                                RwResult["date"] = DateTime.Now;
                            }
                            break;
                        case "privileges":
                            try
                            {
                                ObtenerPaquetePrivilegio(ref output);
                                RwResult["result_type"] = "MSG";
                                RwResult["description"] = "procoeso exitoso!";
                                RwResult["date"] = DateTime.Now;
                            }
                            catch (Exception ex)
                            {
                                RwResult["result_type"] = "ERR";
                                RwResult["description"] = ex.Message;
                                RwResult["date"] = DateTime.Now;
                            }
                            break;
                        case "route":
                            try
                            {
                                // Route and vehicle updates each commit on their own before the
                                // route package is built. If update_route throws, the vehicle
                                // update and the route package are both skipped.
                                update_route(DsData);
                                update_vehicle(DsData);
                                ObtenerPaqueteRuta(ref output);
                                RwResult["result_type"] = "MSG";
                                RwResult["description"] = "procoeso exitoso!";
                                RwResult["date"] = DateTime.Now;
                            }
                            catch (Exception ex)
                            {
                                RwResult["result_type"] = "ERR";
                                RwResult["description"] = ex.Message;
                                RwResult["date"] = DateTime.Now;
                            }
                            break;
                        case "verificarEstadoFactura":
                            try
                            {
                                ObtenerPaqueteEstadoFactura(DsData, ref output);
                                RwResult["result_type"] = "MSG";
                                RwResult["description"] = "procoeso exitoso!";
                                RwResult["date"] = DateTime.Now;
                            }
                            catch (Exception ex)
                            {
                                RwResult["result_type"] = "ERR";
                                RwResult["description"] = ex.Message;
                                RwResult["date"] = DateTime.Now;
                            }
                            break;
                    }
                    // The row is added whatever its outcome, so the device gets one status per
                    // requested set.
                    DtResult.Rows.Add(RwResult);
                }
                // The status table is added after all packages, so it is the last table in the
                // zipped reply.
                output.Tables.Add(DtResult);

                // Zips with the request's route and user ids, the same pair used to unzip the
                // payload.
                return zip_ds(output, strRouteId, strUserId);
            }
            catch (Exception ex)
            {
                // Any failure outside the per-set handlers still returns a zip: a one-table
                // DataSet with a single ERR row named "error" that holds the message.
                DataTable DtResult = CreateDtResult();
                DataRow dr = DtResult.NewRow();
                dr["result_type"] = "ERR";
                dr["date"] = DateTime.Now;
                dr["set_name"] = "error";
                dr["description"] = ex.Message;
                DtResult.Rows.Add(dr);
                DataSet dsError = new DataSet();
                dsError.Tables.Add(DtResult);
                return zip_ds(dsError, strRouteId, strUserId);
            }
        }

        /// <summary>
        /// Obtiene paquete de la ruta comprimido
        /// </summary>
        [
            WebMethod(EnableSession = false),
            SoapDocumentMethod(
                "http://tempuri.org/get_package",
                RequestNamespace = "http://tempuri.org/",
                ResponseNamespace = "http://tempuri.org/",
                Use = System.Web.Services.Description.SoapBindingUse.Literal,
                ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped
                )
        ]
        public byte[] get_package(
            byte[] zipppedFile, 
            string strDsId, 
            string strUserId, 
            string strPassword, 
            string strHhId,
            String strRouteId,
            String strSystemCompanyId,
            DateTime dtFechaRuta)
            {
                // Delegates to the virtual ObtenerPaquete, which does all the work and error
                // packaging.
                return ObtenerPaquete(zipppedFile, strDsId, strUserId, strPassword, strHhId, strRouteId, strSystemCompanyId, dtFechaRuta);
            }

        /// <summary>
        /// Fills CANCELED on each row of the incoming t_invoices_status table, then returns a copy
        /// of that table. The rows of the passed DataSet are changed too.
        /// </summary>
        private DataTable DarEstadoFactura(DataSet dsData)
        {
            // Requires the table to exist. Otherwise it throws, and the message names the missing
            // table.
            if (!dsData.Tables.Contains("t_invoices_status")) throw new Exception("No se econtro la tabla t_invoices_status");
            foreach (DataRow dr in dsData.Tables["t_invoices_status"].Rows)
            {
                // Each row gets its own query on t_invoice, matching DOC_NUM, SERIES and
                // system_company_Id from that row. The values are passed to the QueryBuilder and
                // not concatenated into SQL.
                var qb = DBManager.Query;
                qb.Select("CANCELED");
                qb.Where("DOC_NUM", QueryBuilder.RelOps.Equals, dr["doc_num"].ToString());
                qb.Where("SERIES", QueryBuilder.RelOps.Equals, dr["SERIES"].ToString());
                qb.Where("system_company_Id", QueryBuilder.RelOps.Equals, dr["system_company_Id"].ToString());
                qb.From("t_invoice");
                // Takes DBManager.GetString()'s result as the row's CANCELED value.
                dr["CANCELED"] = DBManager.GetString();
            }
            // Copy() returns a new table with the same schema and the filled rows.
            return dsData.Tables["t_invoices_status"].Copy();
        }

        /// <summary>
        /// Web method that returns zipped stock quantities per part for a warehouse and location.
        /// </summary>
        [
            WebMethod(EnableSession = false),
            SoapDocumentMethod(
                "http://tempuri.org/get_qty_product",
                RequestNamespace = "http://tempuri.org/",
                ResponseNamespace = "http://tempuri.org/",
                Use = System.Web.Services.Description.SoapBindingUse.Literal,
                ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public byte[] get_qty_product(string strJj, 
            string warehouse, 
            String strRouteId, 
            String strUserId, 
            string strPassword, 
            string strLocationId, 
            string systemCompanyId, 
            string strHhId)
            {
                return ObtenerQtyProduct(strJj, warehouse, strRouteId, strUserId, strPassword, strLocationId, systemCompanyId, strHhId);
            }

        /// <summary>
        /// Virtual, like ObtenerPaquete. Unlike ObtenerPaquete, it does not register the device
        /// with update_hh_id, and its errors are not packed into a zip.
        /// </summary>
        protected virtual byte[] ObtenerQtyProduct(string strJj, string warehouse, String strRouteId, String strUserId,
                                      string strPassword, string strLocationId, string systemCompanyId, string strHhId)
        {
            var cInfo = new System.Globalization.CultureInfo("es-GT");
            Thread.CurrentThread.CurrentCulture = cInfo;

            // No route date comes with this request, so the current time is stored instead.
            DatFechaRuta = DateTime.Now;
            // A refused device makes this method throw, so the caller gets a SOAP fault and not a
            // zipped ERR row.
            if (!_objInv.validate_curr_hh(strHhId, systemCompanyId, strRouteId))
                throw new Exception("Este Dispositivo no coincide con esta Ruta");

            // The trailing dot is added here, so userdb is ready to prefix the view name.
            String userdb = DBManager.GetUserDB(systemCompanyId) + ".";
            // Sums qty per part over the matching rows of esfa_producto_x_ubicacion. Rows (P1,5),
            // (P1,3), (P2,2) for one warehouse and location give P1 8 and P2 2.
            var st = "select distinct b.part_id, ";
            st += "  sum(b.qty) cantidad";
            st += " from " + userdb + "esfa_producto_x_ubicacion b ";
            st += " where ";
            st += " b.warehouse_id = '" + EscapeSqlLiteral(warehouse.Trim()) + "'";
            st += " and b.location_id = '" + EscapeSqlLiteral(strLocationId.Trim()) + "'";
            // Warehouse and location are fixed by the filter, so grouping yields one row per
            // part_id.
            st += " group by b.warehouse_id,b.location_id,b.part_id";
            var output = new DataSet();
            output.Tables.Add(DBManager.GetDatatable(st, false, "t_item_x_warehouse"));
            return zip_ds(output, strRouteId, strUserId);
        }

        /// <summary>
        /// Stores the device id on the route only when the route has none recorded. A route that
        /// already has a device is left unchanged here.
        /// </summary>
        protected void update_hh_id(String strSystemCompanyId, String strRouteId, String strHhId)
        {
            
            // strSystemCompanyId goes by ref, and the UPDATE below uses whatever value it holds
            // after this call.
            String currHhId = _objInv.get_curren_hh_id(ref strSystemCompanyId, strRouteId);
            // Null or empty means no device is recorded yet. Any other value skips the update
            // entirely.
            if (String.IsNullOrEmpty(currHhId))
            {
                StringBuilder sb = new StringBuilder() { Length = 0 };
                sb.Append("update T_ROUTE ");
                sb.Append("set HH_ID  =  '");
                sb.Append(EscapeSqlLiteral(strHhId));
                sb.Append("'");
                sb.Append("where ROUTE_ID ='");
                sb.Append(EscapeSqlLiteral(strRouteId));
                sb.Append("' ");
                sb.Append("and system_company_Id = '");
                sb.Append(EscapeSqlLiteral(strSystemCompanyId));
                sb.Append("' ");
                // A null device id writes HH_ID = '', because EscapeSqlLiteral returns null and
                // concatenation adds nothing.
                long rowsAfected = DBManager.ExecuteUpdate(sb.ToString());
                // Zero affected rows means no T_ROUTE row matches this route and company. The
                // request is then refused with "Acceso Denegado!".
                if (rowsAfected == 0)
                {
                    throw new Exception("Acceso Denegado!");
                }

            }                  

        }
        #endregion
    }
}
