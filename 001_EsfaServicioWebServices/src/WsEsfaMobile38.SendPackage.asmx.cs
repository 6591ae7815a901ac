/*
 * Handles a route device's synchronization as part of a partial SOAP web service class.
 * send_package passes its arguments to EnviarPaquete, which stores the company, route and user in
 * shared instance members and checks the device against the route. It then unpacks the upload
 * through put_file_to_incoming, updates the route row and returns a zipped result DataSet; a
 * failure comes back the same way as an "error" row, not as a SOAP fault. accept_file moves a
 * received file from the incoming inbox folder to the pending one. Each Obtener* method appends
 * the tables for one data area to a caller's DataSet, reading route, company, user and related
 * values from instance members, so those must be set before they run; many of them then log the
 * step through GrabarBitacoraSync.
 */
using System;
using System.Configuration;
using System.Data;
using Cytenor.Data;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Globalization;


using System.Text;


namespace EsfaServicio.WebServices
{

    /// <summary>
    /// Servicio Móvil eSFA
    /// </summary>
    public partial class WsEsfaMobile38 : WsCommonService
    {
        /// <summary>
        /// Envía paquete de la ruta
        /// </summary>
        protected virtual byte[] EnviarPaquete(byte[] zipppedFile, string strDsId, string strUserId, string strRouteId,
                                              string strPassword, string strSystemCompanyId, ref string strHhId,
                                              byte[] zippedFileHeader, string strVersionActual)
        {
            string query = string.Empty;

            try
            {
                // These shared members are what GrabarBitacoraSync and the Obtener* methods read
                // later, so they are assigned before anything else can run or fail.
                IdEmpresa = strSystemCompanyId;
                IdRuta = strRouteId;
                IdUsuarioRuta = strUserId;
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
                DatFechaRuta = DateTime.Now;


                // Runs before the device check below, so validate_curr_hh sees whatever state this
                // call leaves for the company and route.
                update_hh_id(strSystemCompanyId, strRouteId, strHhId);


                // A false result aborts the whole package; the catch turns the message into a
                // single ERR row for the device.
                if (_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId) == false)
                    throw new Exception("Este Dispositivo no coincide con esta Ruta");


                // Returns the unpacked package data and, through the out parameter, the file name
                // assigned on the server, which is echoed back in the "filename" result row.
                DataSet ds = put_file_to_incoming(zipppedFile, strRouteId, strUserId, out string strFilename,
                                                  zippedFileHeader);


                // The license check runs only when the package carries t_esfa_licenses; if it
                // throws, the package stops here and the error row is returned.
                if (ds.Tables.Contains("t_esfa_licenses"))
                {
                    var objEsfa = new EsfaServicio.Criptografia.CriptografiaServicio();
                    objEsfa.VerificarLicenciaSincronizacion(ds.Tables["t_esfa_licenses"], strSystemCompanyId, strRouteId);
                }

                DataTable dtValidacionDocumentos = new DataTable();

                if (ds.Tables.Contains("t_validation_document"))
                {
                    // The returned table is the same instance that belongs to ds, with status and
                    // local filled in for each document.
                    dtValidacionDocumentos = ActualizarResultadosDeValidacion(ds.Tables["t_validation_document"]);
                    dtValidacionDocumentos.TableName = "t_validation_document";
                }

                // Builds an UPDATE of t_route that always stores the device's reported version
                // and, when present, the day-end time.
                var queryRuta = ((DBManager)DBManager).Query;
                queryRuta.From("t_route ");
                queryRuta.Update("version", strVersionActual);

                // Only the first row of t_route is read; a t_route table with no rows would throw
                // here and the package would fail as a whole.
                if (ds.Tables.Contains("t_route")) queryRuta.Update("complete_day", Convert.ToDateTime(ds.Tables["t_route"].Rows[0]["day_ended"]));
                // Both filters limit the update to this route within this company.
                queryRuta.Where("route_id", QueryBuilder.RelOps.Equals, strRouteId);
                queryRuta.Where("system_company_Id", QueryBuilder.RelOps.Equals, strSystemCompanyId);

                query = ((DBManager)DBManager).Query.GetQueryString();
                DBManager.ExecuteNonQuery(query);

                // The result table gets one row per processed set, each tagged with the package id
                // and status "P".
                var newDt = CreateDtResult();
                var row = newDt.NewRow();

                row["set_name"] = "series";
                row["package_id"] = strDsId;
                row["status"] = "P";

                // update_series fills this row in place before it is added, so the row describes
                // the outcome of the series update.
                update_series(ds, row);

                newDt.Rows.Add(row);
                row = newDt.NewRow();

                row["set_name"] = "route";
                row["package_id"] = strDsId;
                row["status"] = "P";

                // send_route writes the outcome of saving the route data into this row.
                send_route(ds, ref row);

                newDt.Rows.Add(row);
                row = newDt.NewRow();

                row["set_name"] = "filename";
                row["description"] = strFilename;
                row["package_id"] = strDsId;
                row["status"] = "P";
                row["result_type"] = "MSG";
                row["date"] = DateTime.Now;

                newDt.Rows.Add(row);

                var dsRespuesta = new DataSet();

                dsRespuesta.Tables.Add(newDt);
                // Copy is required because the validation table may already belong to ds, and a
                // DataTable can be in only one DataSet at a time; adding it directly would throw.
                dsRespuesta.Tables.Add(dtValidacionDocumentos.Copy());

                // The response is compressed the same way on success and failure, so the device
                // has to inspect result_type ("MSG" or "ERR") to tell them apart.
                return zip_ds(dsRespuesta, strRouteId, strUserId);
            }
            catch (Exception ex)
            {
                // Error path: builds the same result layout with a single "error" row whose
                // description is the exception message followed by any SQL text captured in query.
                var newDt = CreateDtResult();
                var row = newDt.NewRow();

                row["set_name"] = "error";
                row["result_type"] = "ERR";
                row["description"] = ex.Message + query;
                row["package_id"] = strDsId;
                row["status"] = "P";
                row["date"] = DateTime.Now;

                newDt.Rows.Add(row);

                var dsRespuesta = new DataSet();
                dsRespuesta.Tables.Add(newDt);

                return zip_ds(dsRespuesta, strRouteId, strUserId);
            }
        }

        /// <summary>
        /// Envía el paquete de la ruta
        /// </summary>
        /// <param name="zipppedFile">archivo zip</param>
        /// <param name="strDsId">DsId</param>
        /// <param name="strUserId">usuario</param>
        /// <param name="strRouteId">ruta</param>
        /// <param name="strPassword">password</param>
        /// <param name="strSystemCompanyId">empresa</param>
        /// <param name="strHhId">dispositivo</param>
        /// <param name="zippedFileHeader">archivo header zip</param>
        /// <returns></returns>
        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/send_package", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public byte[] send_package(byte[] zipppedFile, string strDsId, string strUserId, string strRouteId,
                                              string strPassword, string strSystemCompanyId, ref string strHhId,
                                              byte[] zippedFileHeader, string strVersionActual)
        {
            // Public SOAP entry point; all work is done in the virtual EnviarPaquete, which
            // derived services can override.
            return EnviarPaquete(zipppedFile, strDsId, strUserId, strRouteId, strPassword, strSystemCompanyId, ref strHhId,
                                 zippedFileHeader, strVersionActual);
        }


        /// <summary>
        /// Prepara un valor para usarlo dentro de un literal de texto SQL
        /// </summary>
        protected static string EscaparSql(object valor)
        {
            // Doubles every single quote so the value can sit inside a quoted SQL literal; for
            // example ab'c becomes ab''c. A null or DBNull value becomes an empty string.
            return Convert.ToString(valor).Replace("'", "''");
        }


        /// <summary>
        /// Checks, for each document row the device sent, whether that document already exists on
        /// the server, and writes the answer into the same rows.
        /// </summary>
        protected virtual DataTable ActualizarResultadosDeValidacion(DataTable dtValidacionDocumento)
        {
            try
            {
                // id_uk is removed only when there are rows; if the column is absent, Remove
                // throws and the whole package fails.
                if (dtValidacionDocumento.Rows.Count > 0)
                    dtValidacionDocumento.Columns.Remove("id_uk");


                foreach (DataRow row in dtValidacionDocumento.Rows)
                {
                    // The table name cannot be quoted like a value, so it must consist only of
                    // letters, digits, underscore, dot, dollar and hash; for example t_invoice
                    // passes while "t x" or "t;" is rejected.
                    string tabla = Convert.ToString(row["table_id"]);
                    if (!Regex.IsMatch(tabla, @"^[A-Za-z0-9_.$#]+$"))
                        throw new Exception("Tabla no válida: " + tabla);

                    StringBuilder sb = new StringBuilder();
                    sb.Append(@"Select * from "); sb.Append(tabla);
                    // Every compared value goes through EscaparSql before being placed inside
                    // quotes.
                    sb.Append(" where doc_num='" + EscaparSql(row["doc_num"]) + "'");
                    sb.Append(" and series='" + EscaparSql(row["series"]) + "'");
                    sb.Append(" and serie_type='" + EscaparSql(row["serie_type"]) + "'");
                    sb.Append(" and system_company_id='" + EscaparSql(row["system_company_id"]) + "'");

                    DataTable result = base.DBManager.GetDatatable(sb.ToString(), true, "my_table");

                    // At least one matching row means the document exists on the server ("Y"); no
                    // match gives "N". Every row also gets local set to "N".
                    if (result.Rows.Count > 0)
                    {
                        row["status"] = "Y";
                    }
                    else
                    {
                        row["status"] = "N";
                    }

                    row["local"] = "N";
                }

                // Returns the same table instance it received, modified in place.
                return dtValidacionDocumento;

            }
            catch (Exception ex)
            {
                // Only the message is carried into the new exception.
                throw new Exception(ex.Message);
            }
        }


        /// <summary>
        /// Método a ser llamado una vez se hayan recibido satisfactoriamente todos los archivos.
        /// </summary>
        /// <param name="strFileName">Nombre del paquete</param>
        /// <returns></returns>
        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/accept_file", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string accept_file(string strFileName)
        {
            try
            {
                // Both folders sit under the MapPath setting. GetFullPath resolves any ".."
                // segments in the file name before the folder checks below.
                string sIncomingPath = Path.GetFullPath(Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/"));
                string sPendingPath = Path.GetFullPath(Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/pending/"));
                string sFilePath = Path.GetFullPath(sIncomingPath + strFileName);
                string sFinalFilePath = Path.GetFullPath(sPendingPath + strFileName);

                // If EstaDentroDeCarpeta returns false for either resolved path, the call returns
                // ERR without touching any file.
                if (!EstaDentroDeCarpeta(sFilePath, sIncomingPath) || !EstaDentroDeCarpeta(sFinalFilePath, sPendingPath))
                {
                    return "ERR|" + strFileName + "|Error al validar el envio";
                }

                if (File.Exists(sFilePath))
                {
                    // File.Move throws if the pending file already exists; the catch then returns
                    // ERR with that message.
                    File.Move(sFilePath, sFinalFilePath);
                }
                else
                {
                    return "ERR|" + strFileName + "|Error al validar el envio";
                }
            }
            catch (Exception ex)
            {
                return "ERR|" + strFileName + "|" + ex.Message;
            }

            // Replies use pipe-separated text: "MSG|name" on success, "ERR|name|reason" on
            // failure.
            return "MSG|" + strFileName;
        }


        /// <summary>
        /// Obtiene información del esquema de la BD
        /// </summary>
        /// <returns>Nombre de la BD</returns>
        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/get_schema_info", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string get_schema_info()
        {
            // Splits the connection string on semicolons and returns segments 0 and 2 joined by a
            // space; a string with fewer than three segments throws IndexOutOfRangeException, and
            // a missing setting throws on Split.
            string[] p_info = ConfigurationManager.AppSettings["ConnectionString"].Split(Convert.ToChar(";"));

            return p_info[0] + " " + p_info[2];
        }

        /// <summary>
        /// Obtiene el detalle de paquete de productos
        /// </summary>
        /// <param name="ds">dataset de datos de la sincronización</param>
        protected virtual void ObtenerPaqueteProducto(ref DataSet ds)
        {
            try
            {
                // Each table is added in its own try so the rethrown message names the failing
                // step, for example "get_units:<message>". Tables added before a failure stay in
                // ds.
                ds.Tables.Add(get_item_x_warehouse(IdBodega, Ubicacion, IdUsuarioRuta, IdRuta, IdEmpresa));
            }
            catch(Exception ex)
            {
                throw new Exception("get_item_x_warehouse:" + ex.Message);
            }

            try
            {
                ds.Tables.Add(get_item(UsuarioDb, IdListaPrecios, Ubicacion, IdBodega));
            }
            catch(Exception ex)
            {
                throw new Exception("get_item:" + ex.Message);
            }

            try
            {
                ds.Tables.Add(get_units(UsuarioDb));
            }
            catch(Exception ex)
            {
                throw new Exception("get_units:" + ex.Message);
            }

            try
            {
                ds.Tables.Add(get_part_unit_conv(UsuarioDb));
            }
            catch(Exception ex)
            {
                throw new Exception("get_part_unit_conv:" + ex.Message);
            }

            try
            {
                ds.Tables.Add(get_min_stock(IdRuta, IdEmpresa));
            }
            catch (Exception)
            {
                // Unlike the other steps, this rethrow drops the inner message and reports only
                // the step name.
                throw new Exception("get_min_stock");
            }

            try
            {
                ds.Tables.Add(DarSeriesXBodega(IdBodega, IdEmpresa));
            }
            catch (Exception ex)
            {
                throw new Exception("DarSeriesXBodega:" + ex.Message);
            }
        }


        /// <summary>
        /// Obtiene el detalle de paquete de clientes
        /// </summary>
        /// <param name="ds">dataset de datos de la sincronización</param>
        protected virtual void ObtenerPaqueteCliente(ref DataSet ds)
        {
            // Tracks the current step so the rethrown message starts with the name of the call
            // that failed.
            string strQuery = string.Empty;

            try
            {
                strQuery = "get_customers_x_route";
                ds.Tables.Add(get_customers_x_route(IdRuta, IdEmpresa));

                strQuery = "get_customers";
                ds.Tables.Add(get_customers(IdRuta, IdEmpresa));

                strQuery = "DarTiposDePagoPorCliente";
                ds.Tables.Add(DarTiposDePagoPorCliente(IdRuta, IdEmpresa));

                // The sync log row is written only after all three customer tables were added.
                GrabarBitacoraSync("obtenerPaqueteCliente", "Clientes", "D");
            }
            catch (Exception ex)
            {
                throw new Exception(strQuery + " " +  ex.Message);
            }
        }


        protected virtual void ObtenerPaqueteSoloCliente(ref DataSet ds)
        {
            string strQuery = string.Empty;

            try
            {
                strQuery = "get_customers";
                ds.Tables.Add(get_customers(IdRuta, IdEmpresa));

                GrabarBitacoraSync("obtenerPaqueteSoloCliente", "Clientes", "D");
            }
            catch (Exception ex)
            {
                throw new Exception(strQuery + " " + ex.Message);
            }
        }

        /// <summary>
        /// Obtiene el paquete de promociones
        /// </summary>
        /// <param name="ds">dataset de datos de la sincronización</param>
        protected virtual void ObtenerPaquetePromo(ref DataSet ds)
        {
            //Promo
            ds.Tables.Add(get_promo(IdRuta, IdEmpresa));
            // These promotion calls are outside any try, so a failure propagates without a log row
            // being written.
            ds.Tables.Add(get_conditions(IdRuta, IdEmpresa));
            ds.Tables.Add(get_condition_group_det(IdRuta, IdEmpresa));
            ds.Tables.Add(get_actions(IdRuta, IdEmpresa));
            ds.Tables.Add(get_actions_group_det(IdRuta, IdEmpresa));
            ds.Tables.Add(get_promo_x_customer(IdRuta, IdEmpresa));
            ds.Tables.Add(get_promo_x_route(IdRuta, IdEmpresa));
            
            // The combo queries are not filtered by route or company, and any failure is
            // swallowed, so ds may lack these tables while the log row is still written.
            try
            {
                //Combos
                StringBuilder query = new StringBuilder();

                query.Append(" SELECT SYSTEM_COMPANY_ID, COMBO_ID, INCLUSIVE, TYPE, QUANTITY, AMOUNT FROM T_PROMO_COMBO");
                ds.Tables.Add(base.DBManager.GetDatatable(query.ToString(), false, "t_promo_combo"));

                //combos detallados
                query.Length = 0;
                query.Append("SELECT COMBO_ID, ITEM_ID, QUANTITY, AMOUNT, TYPE FROM T_PROMO_COMBO_DETAIL");
                ds.Tables.Add(base.DBManager.GetDatatable(query.ToString(), false, "t_promo_combo_detail"));

            }
            catch (Exception)
            {

            }

            GrabarBitacoraSync("obtenerPaquetePromo", "Promociones", "D");
        }


        /// <summary>
        /// Obtiene el paquete de encuestas
        /// </summary>
        /// <param name="ds">dataset de datos de la sincronización</param>
        protected virtual void ObtenerPaqueteEncuesta(ref DataSet ds)
        {
            // i records the step reached; a failure in get_answer, for example, produces "survey:
            // <message> 4".
            int i = 1;
            try
            {
                //Encuesta
                ds.Tables.Add(get_survey(IdRuta, IdEmpresa));
                i = 2;
                ds.Tables.Add(get_question_type());
                i = 3;
                ds.Tables.Add(get_question(IdRuta, IdEmpresa));
                i = 4;
                ds.Tables.Add(get_answer(IdRuta, IdEmpresa));
                i = 5;
                ds.Tables.Add(get_question_x_suvey(IdRuta, IdEmpresa));
                i = 6;
                ds.Tables.Add(get_answer_x_question(IdRuta, IdEmpresa));
                i = 7;
                ds.Tables.Add(get_question_set(IdRuta, IdEmpresa));
                i = 8;
                ds.Tables.Add(get_survey_x_group(IdRuta, IdEmpresa));
                i = 9;
                ds.Tables.Add(get_survey_x_channel(IdRuta, IdEmpresa));
                i = 10;
                ds.Tables.Add(get_survey_x_customer(IdRuta, IdEmpresa));
                i = 11;
                ds.Tables.Add(get_survey_x_route(IdRuta, IdEmpresa));
            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("survey: {0} {1}", ex.Message, i));                
            }

            GrabarBitacoraSync("obtenerPaqueteEncuesta", "Encuesta", "D");
        }
        /// <summary>
        /// Obtiene el paquete de series
        /// </summary>
        /// <param name="ds">dataset de datos de la sincronización</param>
        protected virtual void ObtenerPaqueteSerie(ref DataSet ds)
        {
            // Series tables are added without a try, so any failure goes straight to the caller.
            ds.Tables.Add(get_series(IdRuta, IdEmpresa));
            ds.Tables.Add(get_series_x_route(IdRuta, IdEmpresa));

            GrabarBitacoraSync("obtenerPaqueteSerie", "SeriesDoc", "D");
        }


        /// <summary>
        /// Obtiene el paquete de finanzas
        /// </summary>
        /// <param name="ds">dataset de datos de la sincronización</param>
        protected virtual void ObtenerPaqueteFinanza(ref DataSet ds)
        {
            ds.Tables.Add(get_banks(IdEmpresa, IdRuta));
            ds.Tables.Add(get_currencies());
            ds.Tables.Add(get_currency_x_system_company(IdEmpresa));
            ds.Tables.Add(get_fc_rate(IdEmpresa));
            ds.Tables.Add(get_payment_method(IdEmpresa));
            ds.Tables.Add(get_taxes());
            ds.Tables.Add(get_taxes_x_customers(IdEmpresa, IdRuta));
            ds.Tables.Add(DarCuentasXRuta());
            GrabarBitacoraSync("obtenerPaqueteFinanza", "Finanzas", "D");
        }

        /// <summary>
        /// Obtiene el paquete de mensajes, if globalmensajes=1 mensajes para todos los usuarios del sistema
        /// </summary>
        /// <param name="ds">dataset de datos de la sincronización</param>
        protected virtual void ObtenerPaqueteMensaje(ref DataSet ds)
        {
            // Messages are selected only by the route user.
            ds.Tables.Add(get_messages( IdUsuarioRuta));
            GrabarBitacoraSync("obtenerPaqueteMensaje", "Mensajes", "D");
        }

        /// <summary>
        /// Obtiene el paquete de objetivos
        /// </summary>
        /// <param name="ds">dataset de datos de la sincronización</param>
        protected virtual void ObtenerPaqueteObjetivo(ref DataSet ds)
        {
            ds.Tables.Add(get_sale_goals(IdEmpresa, IdRuta));
            ds.Tables.Add(get_sale_goals_det(IdEmpresa, IdRuta));
            ds.Tables.Add(get_sale_goals_x_customer(IdEmpresa, IdRuta));
            ds.Tables.Add(get_sale_goals_x_customer_det(IdRuta, IdEmpresa));
            ds.Tables.Add(DarObjetivosXfAmilia(IdRuta, IdEmpresa));
            GrabarBitacoraSync("obtenerPaqueteObjetivo", "Objetivos", "D");
        }

        /// <summary>
        /// Obtiene el paquete de la agrupación de productos
        /// </summary>
        /// <param name="ds">dataset de datos de la sincronización</param>
        protected virtual void ObtenerPaqueteGrupoProducto(ref DataSet ds)
        {
            ds.Tables.Add(get_families(UsuarioDb, IdListaPrecios, Ubicacion,IdBodega));
            ds.Tables.Add(get_brands(UsuarioDb, IdListaPrecios, IdBodega, Ubicacion));

            ds.Tables.Add(get_flavors(UsuarioDb, IdListaPrecios, IdBodega, Ubicacion));

            GrabarBitacoraSync("obtenerPaqueteGrupoProducto", "AgrupacionProds", "D");
        }

        /// <summary>
        /// obtiene el paquete de lista de precio
        /// </summary>
        /// <param name="ds">dataset de datos de la sincronización</param>
        protected virtual void ObtenerPaqueteListaPrecio(ref DataSet ds)
        {
            ds.Tables.Add(get_discount_price_x_date(UsuarioDb, IdListaPrecios, IdEmpresa, IdRuta));
            ds.Tables.Add(get_discount_customer_price(UsuarioDb, IdRuta));
            GrabarBitacoraSync("obtenerPaqueteListaPrecio", "ListaPrecios", "D");
        }


        /// <summary>
        /// Obtiene una lista de tareas
        /// </summary>
        /// <returns></returns>
        protected DataTable ObtenerListaDeTareas()
        {
            // Joins t_todo_list with t_task_x_route on company and task id, keeping only the tasks
            // assigned to the current route and company. The parameterless GetDatatable runs the
            // query just built.
            var q = ((DBManager)DBManager).Query;

            q.Select("a.system_company_Id");
            q.Select("a.task_id");
            q.Select("a.sequence");
            q.Select("a.priority");
            q.Select("a.type");
            q.Select("a.description");
            q.From("t_todo_list", "a");
            q.From("t_task_x_route", "b");
            q.WhereFieldsEqual("a.system_company_Id", "b.system_company_Id");
            q.WhereFieldsEqual("a.task_id", "b.task_id");
            q.Where("b.route_id", QueryBuilder.RelOps.Equals, IdRuta);
            q.Where("b.system_company_Id", QueryBuilder.RelOps.Equals, IdEmpresa);

            DataTable dt = ((DBManager)DBManager).GetDatatable();
            // The table name is set explicitly so it does not collide with other tables in the
            // sync DataSet.
            dt.TableName = "t_todo_list";

            return dt;
        }

        /// <summary>
        /// Same join as ObtenerListaDeTareas, but over t_task, returning task descriptions for this
        /// route.
        /// </summary>
        protected virtual DataTable ObtenerTareas()
        {
            var q = ((DBManager)DBManager).Query;

            q.Select("a.system_company_Id");
            q.Select("a.task_id");
            q.Select("a.description");
            q.From("t_task", "a");
            q.From("t_task_x_route", "b");
            q.WhereFieldsEqual("a.system_company_Id", "b.system_company_Id");
            q.WhereFieldsEqual("a.task_id", "b.task_id");
            q.Where("b.route_id", QueryBuilder.RelOps.Equals, IdRuta);
            q.Where("b.system_company_Id", QueryBuilder.RelOps.Equals, IdEmpresa);

            DataTable dt = ((DBManager)DBManager).GetDatatable();
            dt.TableName = "t_task";

            return dt;
        }


        /// <summary>
        /// Obtiene el paquete de filtros
        /// </summary>
        /// <param name="ds">dataset de datos de la sincronización</param>
        protected virtual void ObtenerPaqueteFiltros(ref DataSet ds)
        {
           ds.Tables.Add(get_non_sale_reasons(IdEmpresa));
           ds.Tables.Add(get_print_x_route(IdRuta, IdEmpresa));
           ds.Tables.Add(get_business_type(IdEmpresa));
           ds.Tables.Add(DarSincronizacionAutomatica(IdEmpresa));
           // The filter package is also where the task lists reach the device.
           ds.Tables.Add(ObtenerListaDeTareas());
           ds.Tables.Add(ObtenerTareas());

           GrabarBitacoraSync("obtenerPaqueteFiltros", "Filtros", "D");
       }


        /// <summary>
        /// Obtiene el paquete de privilegios
        /// </summary>
        /// <param name="ds">dataset de datos de la sincronización</param>
        protected virtual void ObtenerPaquetePrivilegio(ref DataSet ds)
        {
            ds.Tables.Add(get_privileges());
            ds.Tables.Add(get_priv_role(IdUsuarioRuta, IdSupervisor, IdEmpresa));

            // Both this method and ObtenerPaqueteRuta add t_user and t_user_x_t_system_company
            // only when absent, so calling both, in either order, avoids a duplicate table name
            // exception.
            if(!ds.Tables.Contains("t_user_x_t_system_company"))
                ds.Tables.Add(get_user_x_company(IdUsuarioRuta, IdSupervisor, IdEmpresa));

            if(!ds.Tables.Contains("t_user"))
                ds.Tables.Add(get_users(IdUsuarioRuta));

            // IdRuta and IdEmpresa are passed by ref, so any reassignment inside these helpers
            // changes the shared values for every later step.
            ds.Tables.Add(get_priorities_x_route(ref IdRuta, ref IdEmpresa));
            ds.Tables.Add(get_priorities_x_customers(ref IdRuta, ref IdEmpresa));
            ds.Tables.Add(get_priority_x_t_sec_privilege(ref IdRuta, ref IdEmpresa));

            GrabarBitacoraSync("obtenerPaquetePrivilegio", "Privilegios", "D");
        }

        /// <summary>
        /// Obtiene el paquete de la ruta
        /// </summary>
        /// <param name="ds">dataset de datos de la sincronización</param>
        protected virtual void ObtenerPaqueteRuta(ref DataSet ds)
        {
            ds.Tables.Add(get_calendar_detail(IdRuta, IdEmpresa));
            ds.Tables.Add(DarMaxEfectivoXDia(IdRuta, IdEmpresa));
            ds.Tables.Add(get_groups());
            ds.Tables.Add(get_routes(IdUsuarioRuta));
            ds.Tables.Add(get_start_point());
            ds.Tables.Add(get_system_company(IdEmpresa));

            if(!ds.Tables.Contains("t_user"))
                ds.Tables.Add(get_users(IdUsuarioRuta));

            if(!ds.Tables.Contains("t_user_x_t_system_company"))
                ds.Tables.Add(get_user_x_company(IdUsuarioRuta, IdSupervisor, IdEmpresa));

            ds.Tables.Add(get_vehicles(IdUsuarioRuta));

            GrabarBitacoraSync("obtenerPaqueteRuta", "Ruta", "D");
        }

        /// <summary>
        /// Obtiene el paquete de facturas abiertas de los clientes de la ruta
        /// </summary>
        /// <param name="ds">dataset de datos de la sincronización</param>
        protected virtual void ObtenerPaqueteFacturas(ref DataSet ds)
        {
            // get_invoices reports failure through this row rather than an exception, so
            // result_type is checked and an ERR is turned into an exception.
            DataRow dr = CreateDtResult().NewRow();
            get_invoices(IdRuta, ref ds, dr);
            if (dr["result_type"].ToString() == "ERR")
                throw new Exception(dr["description"].ToString());
            GrabarBitacoraSync("obtenerPaqueteFacturas", "Facturas", "D");
        }

        /// <summary>
        /// Unlike the other steps, this one builds its table from a separate dataset supplied by
        /// the caller and writes no log row.
        /// </summary>
        protected virtual void ObtenerPaqueteEstadoFactura(DataSet dsData, ref DataSet ds)
        {
            ds.Tables.Add(DarEstadoFactura(dsData));
        }


        /// <summary>
        /// Obtiene el código de autorización
        /// </summary>
        /// <param name="ds">dataset con datos de sincronización</param>
        protected virtual void ObtenerPaqueteCodigoAutorizacion(ref DataSet ds)
        {
            ds.Tables.Add(DarCodigoDeAutorizacion(IdRuta, IdEmpresa));
            GrabarBitacoraSync("obtenerPaqueteCodigoAutorizacion", "CodigosAutorizacion", "D");
        }

        protected virtual void ObtenerPaqueteConfiguraciones(ref DataSet ds)
        {
            ds.Tables.Add(DarConfiguraciones(IdRuta, IdEmpresa));
        }


        /// <summary>
        /// Inserts one T_SYNC_LOG row with the current company, route and user plus the given
        /// package, contents and direction; every caller here passes "D". Errors are swallowed so
        /// logging never stops a sync.
        /// </summary>
        protected void GrabarBitacoraSync(string packid, string conten, string direction)
        {
            try
            {
                var q = ((DBManager)DBManager).Query;

                q.Insert("SYSTEM_COMPANY_ID", IdEmpresa);
                q.Insert("ROUTE_ID", IdRuta);
                q.Insert("SALE_EMPLOYEE_ID", IdUsuarioRuta);
                q.Insert("PACKAGE_ID", packid);
                q.Insert("CONTENTS", conten);
                q.Insert("DIRECTION", direction);
                q.From("T_SYNC_LOG");

                ((DBManager)DBManager).ExecuteNonQuery();
            }
            catch (Exception)
            { }
        }

        /// <summary>
        /// This group of condominium and property steps adds one table each and writes no log row.
        /// </summary>
        protected virtual void ObtenerCondominio(ref DataSet ds)
        {
            ds.Tables.Add(DarCondominio(IdRuta, IdEmpresa));
        }


        protected virtual void ObtenerContadorCondominio(ref DataSet ds)
        {
            ds.Tables.Add(DarContadorCondominio(IdRuta, IdEmpresa));
        }


        protected virtual void ObtenerLecturasContadorCondominio(ref DataSet ds)
        {
            ds.Tables.Add(DarLecturaContadorCondominio(IdRuta, IdEmpresa));
        }

        protected virtual void ObtenerInmueble(ref DataSet ds)
        {

            ds.Tables.Add(DarInmueble(IdRuta, IdEmpresa));
        }

        protected virtual void ObtenerTipoInmueble(ref DataSet ds)
        {
            ds.Tables.Add(DarTipoInmueble(IdRuta, IdEmpresa));
        }

        protected virtual void ObtenerContadorInmueble(ref DataSet ds)
        {
            ds.Tables.Add(DarContadorInmueble(IdRuta, IdEmpresa));
        }


        protected virtual void ObtenerRubrosEncabezado(ref DataSet ds)
        {
            ds.Tables.Add(DarRubrosEncabezado(IdRuta, IdEmpresa));
        }


        protected virtual void ObtenerRubrosDetalle(ref DataSet ds)
        {
            ds.Tables.Add(DarRubrosDetalle(IdRuta, IdEmpresa));
        }

        protected virtual void ObtenerRubrosHistorialLecturas(ref DataSet ds)
        {
            ds.Tables.Add(DarRubrosHitorsialLecturas(IdRuta, IdEmpresa));
        }


        protected virtual void ObtenerPropiedadesPorRuta(ref DataSet ds)
        {
            
            ds.Tables.Add(DarPropiedadesPorRuta(IdRuta, IdEmpresa));
        }

        protected virtual void ObtenerEstadoContador(ref DataSet ds)
        {
            ds.Tables.Add(DarEstadoContador(IdRuta, IdEmpresa));
        }

        protected virtual void ObtenerObservacionCondominio(ref DataSet ds)
        {
            ds.Tables.Add(DarObservacionCondominio(IdRuta, IdEmpresa));
        }

        protected virtual void ObtenerReglasParaProductos(ref DataSet ds)
        {
            // The product rules are read by company only, not by route.
            ds.Tables.Add(DarReglasParaProductos(IdEmpresa));
        }
    }
}
