/*
 * Serves route data as compressed DataSet packages and accepts uploaded packages, on top of the
 * WsEsfa3 base service. Each entry point first reads the route's row in t_route, through the base
 * get_route_values or through get_route_values2, and copies its company, warehouse, price list,
 * location and supervisor into instance properties (IdEmpresa, IdBodega and the like) before any
 * package method runs. ObtenerRutaInicial builds every package inside one transaction.
 * ObtenerPaquete rebuilds only the packages named in the upload's t_presets table. EnviarPaquete
 * stores an upload and writes version and series data back. Each result goes back through zip_ds
 * with the route and user ids.
 */
using EsfaServicio.WebServices;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Data;
using System.Xml.Serialization;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Globalization;
using System.Linq;
using System.Threading;
using Cytenor.Data;
using EsfaServicio;

namespace EsfaServicio.WebServices.Esfa3
{
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [ToolboxItem(false)]
    public class WsEsfa3Tellara : WsEsfa3
    {
        /// <summary>
        /// Returns user_id, names, user_type, password and locked for every t_user row whose
        /// user_type is 'H'. The strUserId argument plays no part in the query, so each caller gets
        /// the same list.
        /// </summary>
        protected override DataTable get_users(string strUserId)
        {
            string strSql = "select #trim#"
                + "(user_id) user_id, first_name, last_name, #trim#(user_type) user_type" + ", password"
                + ", #trim#"
                + "(locked) locked " + " "
                + "from t_user where user_type = 'H'";

            return DBManager.GetDatatable(strSql, false, "t_user", -1);

        }

        /// <summary>
        /// Finds the route by a case-insensitive match on route_id and returns its settings through
        /// the out parameters. Only the first matching row is read. route_id and system_company_Id
        /// are converted as they come. The four nullable columns go through check_db_null, which
        /// gives "" for a null value. strUserId is replaced with the route's sale_employee_id, so
        /// after the call the caller holds the employee id rather than the id it passed in, or ""
        /// if that column is null.
        /// </summary>
        protected void get_route_values2(ref string strUserId, string route, out string strRouteId, out string strSystemCompanyId, out string strDiscountCode, out string strWarehouseId, out string strLocationId, out string strSupervisor)
        {
            // Every single quote in the route is doubled so the value stays inside the SQL
            // literal. For example, ab'c becomes 'AB''C' after ToUpper.
            string strSql = " select route_id, system_company_Id, discount_code,warehouse_id,location, supervisor ,sale_employee_id "
                + "from t_route where upper(route_id) = '" + route.ToUpper().Replace("'", "''") + "'";

            DataTable dt = DBManager.GetDatatable(strSql, false, "t_route", -1);

            // An unknown route ends the call with an exception. The number is joined to the text
            // with no space, giving "1676ws_mobile:get_route_valuesacceso denegado!".
            if (dt.Rows.Count == 0)
                throw new Exception(1676 + "ws_mobile:get_route_values" + "acceso denegado!");

            strRouteId = dt.Rows[0]["route_id"].ToString();
            strSystemCompanyId = dt.Rows[0]["system_company_Id"].ToString();
            strDiscountCode = check_db_null(dt.Rows[0]["discount_code"], "").ToString();
            strWarehouseId = check_db_null(dt.Rows[0]["warehouse_id"],"").ToString();
            strLocationId = check_db_null(dt.Rows[0]["location"],"").ToString();
            strSupervisor = check_db_null(dt.Rows[0]["supervisor"],"").ToString();
            strUserId = check_db_null(dt.Rows[0]["sale_employee_id"],"").ToString();
        }

        /// <summary>
        /// Builds the full first download for a route. The route lookup and all fifteen package
        /// builders run inside one DBManager transaction and fill a single DataSet. The transaction
        /// is committed only when every step succeeds. A failure rolls it back and rethrows with
        /// the name of the failing step in front of the message. The sync log entry is written only
        /// after a commit, because the catch always rethrows.
        /// </summary>
        protected override byte[] ObtenerRutaInicial(string strUserId, string strPassword, string strHhId)
        {
            // Sets the thread culture to es-GT, so any culture-sensitive formatting or parsing
            // later on this thread uses that culture.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            // i_trans identifies the transaction. The commit, the rollback and the command timeout
            // all refer to it.
            int i_trans = this.DBManager.Transaction.Begin();
            //setear el timeout de comando
            this.DBManager[i_trans].CreateCommand().CommandTimeout = 1200;
            // DatFechaRuta is stamped with the server's current time for this download.
            DatFechaRuta = DateTime.Now;
            DataSet dtPaquetes = new DataSet();

            string strRouteId;
            // strContext holds the name of the step that is running. The catch puts it in front of
            // the error message, so the caller can see which step failed.
            string strContext = "";
            try
            {
                strContext = "get_route_values";
                string strSystemCompanyId;
                string strDiscount;
                string strWarehouseId;
                string strLocationId;
                string strSupervisor;
                // strUserId is passed by reference, so from here on it holds whatever value
                // get_route_values leaves in it. zip_ds at the end uses that value.
                this.get_route_values(ref strUserId, out strRouteId, out strSystemCompanyId, out strDiscount, out strWarehouseId, out strLocationId, out strSupervisor);

                // Reset to "" so that a failure in GetUserDB or in the property assignments is
                // reported with no step prefix.
                strContext = "";
                string userDb = this.DBManager.GetUserDB(strSystemCompanyId, -1);

                // These properties carry the route's settings to the package builders below, so
                // they must be set before the first ObtenerPaquete call.
                this.IdBodega = strWarehouseId;
                this.IdEmpresa = strSystemCompanyId;
                this.IdListaPrecios = strDiscount;
                this.IdRuta = strRouteId;
                this.IdUsuarioRuta = strUserId;
                this.Ubicacion = strLocationId;
                this.UsuarioDb = userDb;
                this.IdSupervisor = strSupervisor;

                // The packages are added to the shared dtPaquetes one after another. Each step
                // sets strContext just before its call, so an error names that step.
                strContext = "obtenerPaqueteProducto";
                this.ObtenerPaqueteProducto(ref dtPaquetes);

                strContext = "obtenerPaqueteCliente";
                this.ObtenerPaqueteCliente(ref dtPaquetes);

                strContext = "obtenerPaquetePromo";
                this.ObtenerPaquetePromo(ref dtPaquetes);

                strContext = "obtenerPaqueteEncuesta";
                this.ObtenerPaqueteEncuesta(ref dtPaquetes);

                strContext = "ObtenerPaqueteSerie";
                this.ObtenerPaqueteSerie(ref dtPaquetes);

                strContext = "ObtenerPaqueteFinanza";
                this.ObtenerPaqueteFinanza(ref dtPaquetes);

                strContext = "ObtenerPaqueteMensaje";
                this.ObtenerPaqueteMensaje(ref dtPaquetes);

                strContext = "ObtenerPaqueteObjetivo";
                this.ObtenerPaqueteObjetivo(ref dtPaquetes);

                strContext = "ObtenerPaqueteGrupoProducto";
                this.ObtenerPaqueteGrupoProducto(ref dtPaquetes);

                strContext = "ObtenerPaqueteListaPrecio";
                this.ObtenerPaqueteListaPrecio(ref dtPaquetes);

                strContext = "obtenerPaqueteFiltros";
                this.ObtenerPaqueteFiltros(ref dtPaquetes);

                strContext = "obtenerPaquetePrivilegio";
                this.ObtenerPaquetePrivilegio(ref dtPaquetes);

                strContext = "obtenerPaqueteRuta";
                this.ObtenerPaqueteRuta(ref dtPaquetes);

                strContext = "obtenerPaqueteCodigoAutorizacion";
                this.ObtenerPaqueteCodigoAutorizacion(ref dtPaquetes);

                strContext = "obtenerPaqueteConfiguraciones";
                this.ObtenerPaqueteConfiguraciones(ref dtPaquetes);

                // The commit is reached only after all fifteen packages are built. None of the
                // builders' work is committed partly.
                this.DBManager.Transaction.Commit(i_trans);
            }
            catch (Exception ex)
            {
                // Roll back first, then throw a new exception. Only the step name and the original
                // message are kept.
                this.DBManager.Transaction.Rollback(i_trans);
                throw new Exception(strContext + " " + ex.Message);
            }
            //insert a bitacora
            GrabarBitacoraSync("ObtenerRutaInicial", "RutaInicial", "D");
            // strRouteId is definitely assigned here, because the catch always throws and control
            // only gets past the try when get_route_values has returned.
            return zip_ds(dtPaquetes,strRouteId,strUserId);
        }

        /// <summary>
        /// Answers a request for selected packages. The uploaded zip is unpacked into DsData, and
        /// each row of its t_presets table picks one package to build by set_name. Every preset has
        /// its own try/catch: a failing preset adds an error row to dtResultado and the loop goes
        /// on to the next preset. Preset names that match no case add nothing. A name that appears
        /// twice is built twice. A failure outside the loop, such as an unknown route or a missing
        /// t_presets table, falls to the outer catch, which returns a single error row.
        /// </summary>
        protected override byte[] ObtenerPaquete(byte[] zipppedFile, string strDsId, string strUserId, string strPassword, string strHhId, string strRouteId, string strSystemCompanyId, DateTime dtFechaRuta)
        {
            try
            {
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
                DatFechaRuta = dtFechaRuta;
                // DsData is an instance member. Later cases read it and change it, for example by
                // removing t_serie or t_route, so the order of the presets can matter.
                DsData = get_dataset_from_zip(zipppedFile,strRouteId,strUserId);
                DataTable dtResultado = CreateDtResult();
                DataSet dsPaquetes = new DataSet();
                //obtenemos datos de ruta, bodega, etc
                string strRouteIdDb;
                string strSystemCompanyI;
                string strDiscount;
                string strWarehouseId;
                string strLocationId;
                string strSupervisor;
                get_route_values2(ref strUserId, strRouteId, out strRouteIdDb, out strSystemCompanyI, out strDiscount, out strWarehouseId, out strLocationId, out strSupervisor);

                // GetUserDB gets the company id the caller sent. IdEmpresa, set below, gets the
                // value read from t_route.
                string userDb = this.DBManager.GetUserDB(strSystemCompanyId, -1);
                //asignar variables globales
                this.IdBodega = strWarehouseId;
                this.IdEmpresa = strSystemCompanyI;
                this.IdListaPrecios = strDiscount;
                this.IdRuta = strRouteIdDb;
                this.IdUsuarioRuta = strUserId;
                this.Ubicacion = strLocationId;
                this.UsuarioDb = userDb;
                this.IdSupervisor = strSupervisor;
                // Each preset row drives one package. dsPaquetes gathers the merged tables, and
                // dtResultado gathers one status row per attempt.
                foreach (DataRow rowPreset in DsData.Tables["t_presets"].Rows)
                {
                    switch (rowPreset["set_name"].ToString())
                    {
                        case "MovimientoDeInventario":
                            try
                            {

                                // references must hold at least five '|'-separated fields. For
                                // "a|b|c|d|e", a, b and c go to the first, third and fifth
                                // arguments, and d and e go to the last two. With fewer fields,
                                // the indexing throws and the catch below records an error row for
                                // this preset.
                                string[] datosMovInventario = rowPreset["references"].ToString().Split(
                                   Convert.ToChar("|")
                                   );
                                // This is the only call that passes true as the last argument to
                                // AgregarResultadoDePaquetes. All other cases pass false.
                                AgregarResultadoDePaquetes(DsData,
                                    ObtenerRequisicionDeInventario(datosMovInventario[0], Ubicacion, datosMovInventario[1], IdRuta, datosMovInventario[2], strUserId, this.IdEmpresa, this.IdBodega,datosMovInventario[3], datosMovInventario[4]),
                                    ref dtResultado, strDsId, ref dsPaquetes, true);

                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;

                        case "CodigosDeAutorizacion":
                            try
                            {
                                // Each case builds into a new local DataSet, so a builder that
                                // fails part way leaves nothing in dsPaquetes.
                                DataSet localPaquetes = new DataSet();
                                this.ObtenerPaqueteCodigoAutorizacion(ref localPaquetes);
                                AgregarResultadoDePaquetes(DsData, localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);

                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;

                        case "items":
                            try
                            {
                                DataSet localPaquetes = new DataSet();
                                this.ObtenerPaqueteProducto(ref localPaquetes);
                                AgregarResultadoDePaquetes(DsData, localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);

                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;
                        case "onlyitems":
                            try
                            {
                                DataSet localPaquetes = new DataSet();
                                this.ObtenerPaqueteSoloProductos(ref localPaquetes);
                                AgregarResultadoDePaquetes(DsData, localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);

                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;
                        case "customers":
                            try
                            {
                                DataSet localPaquetes = new DataSet();
                                this.ObtenerPaqueteCliente(ref localPaquetes);
                                AgregarResultadoDePaquetes(DsData, localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);
                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }

                            break;
                        case "promos":
                            try
                            {
                                DataSet localPaquetes = new DataSet();
                                this.ObtenerPaquetePromo(ref localPaquetes);
                                AgregarResultadoDePaquetes(DsData, localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);

                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;
                        case "surveys":
                            try
                            {
                                DataSet localPaquetes = new DataSet();
                                this.ObtenerPaqueteEncuesta(ref localPaquetes);
                                AgregarResultadoDePaquetes(DsData, localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);

                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;
                        // drResult is only a carrier for update_series's result. It is never added
                        // to dtResultado.
                        case "finantials":

                            try
                            {
                                DataRow drResult = dtResultado.NewRow();
                                DataSet localPaquetes = new DataSet();
                                // update_series processes the uploaded series in DsData and
                                // reports its outcome in drResult.
                                this.update_series(DsData, drResult);

                                // The series package is rebuilt only when update_series reports
                                // "MSG". The finance package is rebuilt in every case.
                                if (drResult["result_type"].ToString() =="MSG")
                                    this.ObtenerPaqueteSerie(ref localPaquetes);

                                this.ObtenerPaqueteFinanza(ref localPaquetes);

                                // The uploaded t_serie table is removed from DsData before the
                                // merge call. CanRemove returns false when the table is absent,
                                // and the exception then becomes this preset's error row.
                                if (DsData.Tables.CanRemove(DsData.Tables["t_serie"]))
                                    DsData.Tables.Remove(DsData.Tables["t_serie"]);
                                else
                                    throw new Exception("Error al sobreescribir tabal de series (ws)");
                                
                                AgregarResultadoDePaquetes(DsData, localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);

                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;
                        case "messages":
                            try
                            {
                                DataSet localPaquetes = new DataSet();
                                this.ObtenerPaqueteMensaje(ref localPaquetes);
                                AgregarResultadoDePaquetes(DsData, localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);

                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;
                        case "sale_goals":
                            try
                            {
                                DataSet localPaquetes = new DataSet();
                                this.ObtenerPaqueteObjetivo(ref localPaquetes);
                                AgregarResultadoDePaquetes(DsData, localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);

                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;
                        case "invoices":
                            try
                            {
                                // get_invoices signals its outcome in drResult rather than by
                                // throwing. A "MSG" result merges the package. Any other result
                                // becomes an error row that carries drResult's description.
                                DataRow drResult = dtResultado.NewRow();
                                DataSet localPaquetes = new DataSet();
                                // The route id passed here is the one the caller sent, not
                                // strRouteIdDb read from t_route.
                                this.get_invoices(strRouteId, ref localPaquetes, drResult);
                                if (drResult["result_type"].ToString().Equals("MSG"))
                                {
                                    AgregarResultadoDePaquetes(DsData, localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);
                                }
                                else
                                {
                                    AgregarResultadoDeErrorEnPaquete(new Exception(drResult["description"].ToString()), rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                                }

                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;
                        case "sale_orders":
                            try
                            {
                                // Works the same way as the invoices case. get_sale_orders reports
                                // through drResult, and only a "MSG" result is merged.
                                DataRow drResult = dtResultado.NewRow();
                                DataSet localPaquetes = new DataSet();
                                this.get_sale_orders(strRouteId, ref localPaquetes, drResult);
                                if (drResult["result_type"].ToString().Equals("MSG"))
                                {
                                    AgregarResultadoDePaquetes(DsData, localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);
                                }
                                else
                                {
                                    AgregarResultadoDeErrorEnPaquete(new Exception(drResult["description"].ToString()), rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                                }
                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;
                        case "item_group":
                            try
                            {
                                DataSet localPaquetes = new DataSet();
                                this.ObtenerPaqueteGrupoProducto(ref localPaquetes);
                                AgregarResultadoDePaquetes(DsData, localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);

                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;
                        case "price_list":
                            try
                            {
                                DataSet localPaquetes = new DataSet();
                                this.ObtenerPaqueteListaPrecio(ref localPaquetes);
                                AgregarResultadoDePaquetes(DsData, localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);

                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;
                        case "filters":
                            try
                            {
                                DataSet localPaquetes = new DataSet();
                                this.ObtenerPaqueteFiltros(ref localPaquetes);
                                AgregarResultadoDePaquetes(DsData, localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);

                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;
                        case "privileges":
                            try
                            {
                                DataSet localPaquetes = new DataSet();
                                this.ObtenerPaquetePrivilegio(ref localPaquetes);
                                AgregarResultadoDePaquetes(DsData, localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);

                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;
                        case "route":
                            try
                            {
                                // The device's current date, week and trip id are taken from the
                                // uploaded t_route table before update_route, update_vehicle and
                                // the removal of that table. They are then written into the
                                // rebuilt route package. A null curr_date makes the cast throw,
                                // and the catch records the error.
                                DataSet localPaquetes = new DataSet();

                                DateTime curr_date = (DateTime)DsData.Tables["t_route"].Rows[0]["curr_date"];
                                object curr_week = DsData.Tables["t_route"].Rows[0]["curr_week"];
                                object id_viaje = DsData.Tables["t_route"].Rows[0]["id_viaje"];

                                this.update_route(DsData);
                                this.update_vehicle(DsData);

                                this.ObtenerPaqueteRuta(ref localPaquetes);

                                // curr_date and id_viaje are added to the rebuilt table. curr_week
                                // is written without being added, so it has to come already in the
                                // t_route table that ObtenerPaqueteRuta returns, or the assignment
                                // throws.
                                localPaquetes.Tables["t_route"].Columns.Add("curr_date", typeof(DateTime));
                                localPaquetes.Tables["t_route"].Columns.Add("id_viaje");

                                // Only the first row is changed. An empty rebuilt t_route table
                                // makes this indexing throw.
                                localPaquetes.Tables["t_route"].Rows[0]["curr_date"] = curr_date;
                                localPaquetes.Tables["t_route"].Rows[0]["curr_week"] = curr_week;
                                localPaquetes.Tables["t_route"].Rows[0]["id_viaje"] = id_viaje;
                                // Marks the route row with status "1" before it is returned.
                                localPaquetes.Tables["t_route"].Rows[0]["status"] = "1";

                                // The uploaded t_route table is removed before the merge. If it
                                // cannot be removed, an exception with the default message becomes
                                // this preset's error row.
                                if (DsData.Tables.CanRemove(DsData.Tables["t_route"]))
                                    DsData.Tables.Remove(DsData.Tables["t_route"]);
                                else
                                    throw new Exception();

                                AgregarResultadoDePaquetes(DsData,
                                    localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);

                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;
                        case "verificarEstadoFactura":
                            try
                            {
                                DataSet localPaquetes = new DataSet();
                                // This is the only builder that receives the uploaded DsData, so
                                // its answer depends on what the device sent.
                                this.ObtenerPaqueteEstadoFactura(DsData, ref localPaquetes);
                                AgregarResultadoDePaquetes(DsData, localPaquetes, ref dtResultado, strDsId, ref dsPaquetes,false);

                            }
                            catch (Exception e)
                            {
                                AgregarResultadoDeErrorEnPaquete(e, rowPreset["set_name"].ToString(), strDsId, ref dtResultado);
                            }
                            break;
                    }
                }
                // The status table travels in the same DataSet as the packages, after all presets
                // have been handled.
                dsPaquetes.Tables.Add(dtResultado);
                return zip_ds(dsPaquetes,strRouteId,strUserId);
            }
            catch (Exception e)
            {
                // The outer failure path throws away any packages already built and returns one
                // "ERR" row with set_name "error", status "P" and the exception message.
                DataTable dtResultado = CreateDtResult();
                DataRow drResult = dtResultado.NewRow();
                drResult["result_type"] = "ERR";
                drResult["set_name"] = "error";
                drResult["description"] = e.Message;
                drResult["package_id"] = strDsId;
                drResult["status"] = "P";
                drResult["date"] = DateTime.Now;
                dtResultado.Rows.Add(drResult);

                DataSet ds = new DataSet();
                ds.Tables.Add(dtResultado);

                return zip_ds(ds,strRouteId,strUserId);

            }
        }

        /// <summary>
        /// Takes an upload, stores it, and reports per-area outcomes. The route lookup must succeed
        /// first: an unknown route throws and the caller gets a single error row. The upload is
        /// unpacked, and any validation table is processed. The route's version and, when the
        /// upload contains t_route, its complete_day are updated. Series and route data are then
        /// applied in that order, each producing a result row, and a final row carries the stored
        /// file name. Any exception discards the partial results and returns one error row.
        /// </summary>
        protected override byte[] EnviarPaquete(byte[] zipppedFile, string strDsId, string strUserId, string strRouteId, string strPassword, string strSystemCompanyId, ref string strHhId, byte[] zippedFileHeader, string strVersionActual)
        {

            // Holds the generated SQL once it is built, so that a failure from then on reports the
            // statement after the exception message.
            string errorMessage = string.Empty;
            try
            {
                string strRouteIdDb;
                string strSystemCompanyI;
                string strDiscount;
                string strWarehouseId;
                string strLocationId;
                string strSupervisor;
                // The call checks that the route exists and replaces strUserId with the route's
                // sale_employee_id. Of its outputs, only that new strUserId is used later.
                // IdEmpresa and IdRuta below take the ids the caller sent.
                get_route_values2(ref strUserId, strRouteId, out strRouteIdDb, out strSystemCompanyI, out strDiscount, out strWarehouseId, out strLocationId, out strSupervisor);


                this.IdEmpresa = strSystemCompanyId;
                this.IdRuta = strRouteId;
                this.IdUsuarioRuta = strUserId;
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
                DatFechaRuta = DateTime.Now;
                string file_name;
                // put_file_to_incoming unpacks the upload into ds and returns, through file_name,
                // the name it was stored under. The last result row reports that name.
                DataSet ds = put_file_to_incoming(zipppedFile, strRouteId, strUserId, out file_name,zippedFileHeader);

                //algo con las validaciones de la data
                DataTable dtResults = new DataTable();
                if (ds.Tables.Contains("t_validation_document"))
                {
                    // The processed validation results are renamed t_validation_document so they
                    // go back under the same table name the device sent.
                    dtResults= ActualizarResultadosDeValidacion(ds.Tables["t_validation_document"]);
                    dtResults.TableName = "t_validation_document";
                }

                QueryBuilder q = DBManager.Query;
                // The UPDATE always sets version to the reported client version. complete_day is
                // set only when t_route was uploaded.
                q.From("t_route ");
                q.Update("version", strVersionActual);

                if (ds.Tables.Contains("t_route"))
                {
                    // day_ended is read from the first t_route row. A null value makes
                    // Convert.ToDateTime throw, and the whole call returns an error row.
                    q.Update("complete_day", Convert.ToDateTime(ds.Tables["t_route"].Rows[0]["day_ended"]));
                }
                // The update is limited to the row with this route id and company id. Both ids
                // come from the caller, not from the lookup above.
                q.Where("route_id", QueryBuilder.RelOps.Equals, strRouteId);
                q.Where("system_company_Id", QueryBuilder.RelOps.Equals, strSystemCompanyId);
                // The statement is built into errorMessage before it runs, so an execution failure
                // reports the SQL text.
                errorMessage = DBManager.Query.GetQueryString();
                DBManager.ExecuteNonQuery(errorMessage, -1);

                // The series row starts with set_name, package_id and status. update_series fills
                // in the outcome fields before the row is added.
                DataTable dtResultado = CreateDtResult();
                DataRow drResult = dtResultado.NewRow();

                drResult["set_name"] = "series";
                drResult["package_id"] = strDsId;
                drResult["status"] = "P";

                // Series are applied before the route data. If update_series throws, send_route
                // never runs.
                update_series(ds, drResult);
                dtResultado.Rows.Add(drResult);

                drResult = dtResultado.NewRow();
                drResult["set_name"] = "route";
                drResult["package_id"] = strDsId;
                drResult["status"] = "P";

                // send_route gets drResult by reference and completes the route row's outcome.
                send_route(ds, ref drResult);
                dtResultado.Rows.Add(drResult);

                // The last row is always "MSG" and its description is the name under which the
                // upload was stored.
                drResult = dtResultado.NewRow();
                drResult["set_name"] = "filename";
                drResult["description"] = file_name;
                drResult["package_id"] = strDsId;
                drResult["status"] = "P";
                drResult["result_type"] = "MSG";
                drResult["date"] = DateTime.Now;
                dtResultado.Rows.Add(drResult);
                DataSet dsResult = new DataSet();
                dsResult.Tables.Add(dtResultado);
                // Copy gives a table with no owner, since a DataTable that already belongs to
                // another DataSet cannot be added to dsResult.
                dsResult.Tables.Add(dtResults.Copy());
                return zip_ds(dsResult, strRouteId, strUserId);
            }
            catch (Exception e)
            {

                DataTable dtResultado = CreateDtResult();
                DataRow drResult = dtResultado.NewRow();
                drResult["set_name"] = "error";
                
                drResult["result_type"] = "ERR";
                // errorMessage is empty if the failure came before the SQL was built. Otherwise
                // the SQL text follows the exception message with no separator.
                drResult["description"] = e.Message + errorMessage;
                drResult["package_id"] = strDsId;
                drResult["status"] = "P";
                drResult["date"] = DateTime.Now;
                dtResultado.Rows.Add(drResult);

                DataSet ds = new DataSet();
                ds.Tables.Add(dtResultado);
                return zip_ds(ds, strRouteId, strUserId);

            }

        }
    }
}
