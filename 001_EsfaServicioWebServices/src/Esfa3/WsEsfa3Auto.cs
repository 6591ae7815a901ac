/*
 * Builds and exchanges zipped DataSet packages between this web service and handheld route
 * devices, reading route, product, customer, promotion, survey and privilege data from SQL tables.
 * ObtenerRutaInicial logs in or registers a user and resolves the user's route with
 * ObtenerRouteValues. It then stores route, company, price list, warehouse and location in shared
 * base-class fields and calls every ObtenerPaquete* builder to fill one DataSet inside a database
 * transaction before zipping it. ObtenerPaquete reads a device zip and, for each set name in its
 * t_presets table, builds that one package and records a success or error row per set.
 * EnviarPaquete takes device data, updates the route's version and series, and answers with a
 * zipped results table. The shared fields must be set before any builder runs, because the
 * builders read them instead of taking parameters.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Text;
using System.Configuration;
using System.Data;


using drawing = System.Drawing;
using io = System.IO;

using C1.C1Zip;
using System.Data.SqlClient;

using mdl_invoicing_bo;
using Cytenor.Data;

namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// Generacion de rutas y paquetes de sincronizacion
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3Auto : WsEsfa3
    {
        /// <summary>
        /// Initial full load for a device. With an empty strHhId the user must already exist and
        /// match the password; with a non-empty one, CrearRuta first registers a new user,
        /// customer, route and series. Every package builder then writes into one DataSet, the
        /// transaction is committed, and the zip of that DataSet is returned. Any failure is
        /// rethrown with the name of the step that was running, and rolls the transaction back only
        /// if the commit has not happened yet.
        /// </summary>
        protected override byte[] ObtenerRutaInicial(string strUserId, string strPassword, string strHhId)
        {
            // Set before any work, so culture-dependent conversions and formatting on this request
            // thread follow es-GT.
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-GT");

            // Begin returns the id that the later Commit or Rollback must receive; the 1200-second
            // timeout is set on a command created through that id.
            int transactionId = this.DBManager.Transaction.Begin();
            this.DBManager[transactionId].CreateCommand().CommandTimeout = 1200;

            // The route date for a full load is the server's current time, unlike ObtenerPaquete,
            // which takes it from the device.
            DatFechaRuta = DateTime.Now;

            DataSet dsPaquetes = new DataSet(); //Aquí se alistaran los paquetes del ds

            // Holds the name of the step in progress and prefixes every rethrown message. For
            // example, a failing customer query surfaces as "obtenerPaqueteCliente get_customers
            // <error>", because ObtenerPaqueteCliente adds its own prefix as well.
            string method = "";
            string usuarioDbEsfa = string.Empty;
            // Set only right after Commit, so the catch block can tell whether a rollback is still
            // allowed.
            bool paquetesConfirmados = false;
            try
            {
                method = "create_user";
                // An empty device id means login of an existing user. Two separate queries let the
                // error say whether the user id or the password was wrong.
                if (string.IsNullOrEmpty(strHhId))
                {
                    // User id and password go into the SQL text after EscaparValorSql doubles
                    // their single quotes.
                    DataTable dtUser = this.DBManager.GetDatatable("select * from t_user where user_id = '" + EscaparValorSql(strUserId) + "'", false, "t_user");
                    if (dtUser.Rows.Count == 0) throw new Exception("Usuario Invalido");

                    dtUser = this.DBManager.GetDatatable("select * from t_user where user_id = '" + EscaparValorSql(strUserId) + "' and password = '" + EscaparValorSql(strPassword) + "'", false, "t_user");
                    if (dtUser.Rows.Count == 0) throw new Exception("Constraseña Invalida");
                }
                else
                {
                    // A non-empty strHhId is read as registration data. CrearRuta expects at least
                    // four '|'-separated fields and throws if the user id already exists.
                    this.CrearRuta(strUserId, strPassword, strHhId);
                }
                string routeId, systemCompanyId, discountCode, warehouseId, location;

                // Resolves the route through t_route.sale_employee_id. For a user just created by
                // CrearRuta that column holds the user id, so the new route is found here.
                ObtenerRouteValues(strUserId, out routeId, out systemCompanyId, out discountCode, out warehouseId, out location);

                // Cleared so that a failure in GetUserDB is reported without a step name in front.
                method = "";

                ///POR AHORA, EN EL AUTO, ESTOY PONIENDOLO EN DURO, 
                ///A FUTURO SE REQUERIRA QUE ESTO TODO ESTE ALGO MAS FLEXIBLE
                ///
                usuarioDbEsfa = this.DBManager.GetUserDB(systemCompanyId);
                // These fields are read by the package builders instead of being passed to them,
                // so all of them must be set before the first ObtenerPaquete* call. UsuarioDb is
                // the prefix that get_families, get_brands, get_flavors and get_item_temp place
                // before ".esfa_producto" and ".esfa_discount_price_date".
                IdBodega = warehouseId;
                IdEmpresa = systemCompanyId;
                IdListaPrecios = discountCode;
                IdRuta = routeId;
                IdUsuarioRuta = strUserId;
                Ubicacion = location;
                UsuarioDb = usuarioDbEsfa;
                // IdRol is assigned here, after CrearRuta has already read this.IdRol for the new
                // route's KIND_ID.
                IdRol = "ESFAUTO";

                //Productos
                method = "obtenerPaqueteProducto";
                // All builders add to the same DataSet, and table names in a DataSet must be
                // unique. If two builders produced a table with the same name, Add would throw
                // DuplicateNameException and the whole load would roll back.
                this.ObtenerPaqueteProducto(ref dsPaquetes);
                //Clientes
                method = "obtenerPaqueteCliente";
                this.ObtenerPaqueteCliente(ref dsPaquetes);
                //Promo
                method = "obtenerPaquetePromo";
                this.ObtenerPaquetePromo(ref dsPaquetes);
                //Encuesta
                method = "obtenerPaqueteEncuesta";
                this.ObtenerPaqueteEncuesta(ref dsPaquetes);
                //Series
                method = "ObtenerPaqueteSerie";
                this.ObtenerPaqueteSerie(ref dsPaquetes);
                //Mensajes
                method = "ObtenerPaqueteMensaje";
                this.ObtenerPaqueteMensaje(ref dsPaquetes);
                //Objetivo
                method = "ObtenerPaqueteObjetivo";
                this.ObtenerPaqueteObjetivo(ref dsPaquetes);
                //Privilegios
                method = "obtenerPaquetePrivilegio";
                this.ObtenerPaquetePrivilegio(ref dsPaquetes);
                // Tablas Adicionales para recargas fuera de ruta
                method = "obtenerPaqueteRuta";
                this.ObtenerPaqueteRuta(ref dsPaquetes);

                // Commit happens before zipping, so a zip failure can no longer undo the database
                // work; that is why paquetesConfirmados is set right after.
                this.DBManager.Transaction.Commit(transactionId);
                paquetesConfirmados = true;

                try
                {
                    // A zip failure is wrapped here and again by the outer catch, so its message
                    // carries the last step name twice, e.g. "obtenerPaqueteRuta
                    // obtenerPaqueteRuta <error>".
                    return this.zip_ds(dsPaquetes, IdRuta, IdUsuarioRuta);
                }
                catch (Exception exZip)
                {
                    throw new Exception(method + " " + exZip.Message);
                }
            }
            catch (Exception ex)
            {
                // Rollback is skipped once Commit has already been called for this transaction id.
                if (!paquetesConfirmados)
                    this.DBManager.Transaction.Rollback(transactionId);
                throw new Exception(method + " " + ex.Message);
            }
        }

        /// <summary>
        /// Incremental download. The device zip is opened into DsData, the route is resolved again
        /// from the user id, and each row of DsData's t_presets table selects one package by its
        /// set_name. Each package is built into its own DataSet and handed to
        /// AgregarResultadoDePaquetes. A failure in one set becomes an error row in dtResults and
        /// the loop goes on; set names not listed in the switch are skipped with no result row.
        /// Errors come back as a zipped results table instead of being thrown.
        /// </summary>
        protected override byte[] ObtenerPaquete(byte[] zipppedFile, string strDsId, string strUserId, string strPassword, string strHhId,
            string strRouteId, string strSystemCompanyId, DateTime dtFechaRuta)
        {
            try
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-GT");

                // The route date comes from the caller here, not from the server clock.
                DatFechaRuta = dtFechaRuta;


                // DsData holds the device's uploaded tables and is passed to
                // AgregarResultadoDePaquetes with each new package. It must contain t_presets;
                // otherwise reading its Rows throws and the general catch answers with a single
                // error row.
                DsData = this.get_dataset_from_zip(zipppedFile, strRouteId, strUserId);

                // CreateDtResult gives success and error rows the same columns; one row is added
                // per processed set.
                DataTable dtResults = CreateDtResult();
                DataSet dsPaquetes = new DataSet();

                string discountCode, warehouseId, location;

                // The strRouteId and strSystemCompanyId arguments are overwritten with the values
                // stored in t_route for this user, so the values the device sent for them are not
                // used from here on.
                ObtenerRouteValues(strUserId, out strRouteId, out strSystemCompanyId, out discountCode, out warehouseId, out location);



                // Same shared-field setup as in ObtenerRutaInicial; every builder in the switch
                // depends on it.
                string usuarioDbEsfa = this.DBManager.GetUserDB(strSystemCompanyId);
                IdBodega = warehouseId;
                IdEmpresa = strSystemCompanyId;
                IdListaPrecios = discountCode;
                IdRuta = strRouteId;
                IdUsuarioRuta = strUserId;
                Ubicacion = location;
                UsuarioDb = usuarioDbEsfa;
                IdRol = "ESFAUTO";

                //Crear los paquetes de ds
                foreach (DataRow row in DsData.Tables["t_presets"].Rows)
                {
                    // Each case builds a fresh dsAuxiliar, so one set's tables never clash with
                    // another's, and has its own try/catch, so an error is charged to that
                    // set_name only.
                    switch (row["set_name"].ToString())
                    {
                        case "CodigosDeAutorizacion":
                            try
                            {
                                DataSet dsAuxiliar = new DataSet();
                                this.ObtenerPaqueteCodigoAutorizacion(ref dsAuxiliar);
                                // dtResults and dsPaquetes are passed by ref, so the results and
                                // merged package tables built across all iterations reach the
                                // final zip.
                                AgregarResultadoDePaquetes(DsData, dsAuxiliar, ref dtResults, strDsId, ref dsPaquetes, false);
                            }
                            catch (Exception exItem)
                            {
                                AgregarResultadoDeErrorEnPaquete(exItem, row["set_name"].ToString(), strDsId, ref dtResults);
                            }
                            break;

                        //Productos
                        case "items":
                            try
                            {
                                DataSet dsAuxiliar = new DataSet();
                                this.ObtenerPaqueteProducto(ref dsAuxiliar);
                                AgregarResultadoDePaquetes(DsData, dsAuxiliar, ref dtResults, strDsId, ref dsPaquetes, false);
                            }
                            catch (Exception exItem)
                            {
                                AgregarResultadoDeErrorEnPaquete(exItem, row["set_name"].ToString(), strDsId, ref dtResults);
                            }
                            break;
                        //Clientes
                        case "customers":
                            try
                            {
                                DataSet dsAuxiliar = new DataSet();
                                this.ObtenerPaqueteCliente(ref dsAuxiliar);
                                AgregarResultadoDePaquetes(DsData, dsAuxiliar, ref dtResults, strDsId, ref dsPaquetes, false);
                            }
                            catch (Exception exItem)
                            {
                                AgregarResultadoDeErrorEnPaquete(exItem, row["set_name"].ToString(), strDsId, ref dtResults);
                            }
                            break;
                        //Promo
                        case "promos":
                            try
                            {
                                DataSet dsAuxiliar = new DataSet();
                                this.ObtenerPaquetePromo(ref dsAuxiliar);
                                AgregarResultadoDePaquetes(DsData, dsAuxiliar, ref dtResults, strDsId, ref dsPaquetes, false);
                            }
                            catch (Exception exItem)
                            {
                                AgregarResultadoDeErrorEnPaquete(exItem, row["set_name"].ToString(), strDsId, ref dtResults);
                            }
                            break;
                        //Encuesta
                        case "surveys":
                            try
                            {
                                DataSet dsAuxiliar = new DataSet();
                                this.ObtenerPaqueteEncuesta(ref dsAuxiliar);
                                AgregarResultadoDePaquetes(DsData, dsAuxiliar, ref dtResults, strDsId, ref dsPaquetes, false);
                            }
                            catch (Exception exItem)
                            {
                                AgregarResultadoDeErrorEnPaquete(exItem, row["set_name"].ToString(), strDsId, ref dtResults);
                            }
                            break;
                        //Mensajes
                        case "messages":
                            try
                            {
                                DataSet dsAuxiliar = new DataSet();
                                this.ObtenerPaqueteMensaje(ref dsAuxiliar);
                                AgregarResultadoDePaquetes(DsData, dsAuxiliar, ref dtResults, strDsId, ref dsPaquetes, false);
                            }
                            catch (Exception exItem)
                            {
                                AgregarResultadoDeErrorEnPaquete(exItem, row["set_name"].ToString(), strDsId, ref dtResults);
                            }
                            break;

                        //Objetivo
                        case "sale_goals":
                            try
                            {
                                DataSet dsAuxiliar = new DataSet();
                                this.ObtenerPaqueteObjetivo(ref dsAuxiliar);
                                AgregarResultadoDePaquetes(DsData, dsAuxiliar, ref dtResults, strDsId, ref dsPaquetes, false);
                            }
                            catch (Exception exItem)
                            {
                                AgregarResultadoDeErrorEnPaquete(exItem, row["set_name"].ToString(), strDsId, ref dtResults);
                            }
                            break;

                        //Facturas
                        case "invoices":
                            try
                            {
                                DataRow drDocument = dtResults.NewRow();
                                DataSet dsAuxiliar = new DataSet();
                                // drDocument comes from dtResults only to carry the outcome and is
                                // never added to it. get_invoices catches its own errors and
                                // writes "MSG" or "ERR" into the row's result_type.
                                this.get_invoices(strRouteId, ref dsAuxiliar, drDocument);
                                // Only a "MSG" outcome merges the invoices. Otherwise the
                                // description that get_invoices stored becomes the message of the
                                // error row for "invoices".
                                if (drDocument["result_type"].ToString().Equals("MSG"))
                                {
                                    AgregarResultadoDePaquetes(DsData, dsAuxiliar, ref dtResults, strDsId, ref dsPaquetes, false);
                                }
                                else
                                {
                                    AgregarResultadoDeErrorEnPaquete(new Exception(drDocument["description"].ToString()), row["set_name"].ToString(), strDsId, ref dtResults);
                                }
                            }
                            catch (Exception exItem)
                            {
                                AgregarResultadoDeErrorEnPaquete(exItem, row["set_name"].ToString(), strDsId, ref dtResults);
                            }
                            break;
                        //Pedidos
                        case "sale_orders":
                            try
                            {
                                DataRow drDocument = dtResults.NewRow();
                                DataSet dsAuxiliar = new DataSet();
                                // Same outcome-row pattern as for invoices, using get_sale_orders,
                                // which adds the t_sale_order_history and t_sale_order_history_row
                                // tables.
                                this.get_sale_orders(strRouteId, ref dsAuxiliar, drDocument);
                                if (drDocument["result_type"].ToString().Equals("MSG"))
                                {
                                    AgregarResultadoDePaquetes(DsData, dsAuxiliar, ref dtResults, strDsId, ref dsPaquetes, false);
                                }
                                else
                                {
                                    AgregarResultadoDeErrorEnPaquete(new Exception(drDocument["description"].ToString()), row["set_name"].ToString(), strDsId, ref dtResults);
                                }
                            }
                            catch (Exception exItem)
                            {
                                AgregarResultadoDeErrorEnPaquete(exItem, row["set_name"].ToString(), strDsId, ref dtResults);
                            }
                            break;
                        //GrupoProductos/reporte de artículos
                        case "item_group":
                            try
                            {
                                DataSet dsAuxiliar = new DataSet();
                                // Item groups and price lists come from
                                // ObtenerPaqueteGrupoProducto and ObtenerPaqueteListaPrecio, which
                                // are only reachable through these presets and are not part of the
                                // initial load.
                                this.ObtenerPaqueteGrupoProducto(ref dsAuxiliar);
                                AgregarResultadoDePaquetes(DsData, dsAuxiliar, ref dtResults, strDsId, ref dsPaquetes, false);
                            }
                            catch (Exception exItem)
                            {
                                AgregarResultadoDeErrorEnPaquete(exItem, row["set_name"].ToString(), strDsId, ref dtResults);
                            }
                            break;
                        //LISTA DE PRECIOS
                        case "price_list":
                            try
                            {
                                DataSet dsAuxiliar = new DataSet();
                                this.ObtenerPaqueteListaPrecio(ref dsAuxiliar);
                                AgregarResultadoDePaquetes(DsData, dsAuxiliar, ref dtResults, strDsId, ref dsPaquetes, false);
                            }
                            catch (Exception exItem)
                            {
                                AgregarResultadoDeErrorEnPaquete(exItem, row["set_name"].ToString(), strDsId, ref dtResults);
                            }
                            break;

                        //Privilegios
                        case "privileges":
                            try
                            {
                                DataSet dsAuxiliar = new DataSet();
                                this.ObtenerPaquetePrivilegio(ref dsAuxiliar);
                                AgregarResultadoDePaquetes(DsData, dsAuxiliar, ref dtResults, strDsId, ref dsPaquetes, false);
                            }
                            catch (Exception exItem)
                            {
                                AgregarResultadoDeErrorEnPaquete(exItem, row["set_name"].ToString(), strDsId, ref dtResults);
                            }
                            break;
                        // Tablas Adicionales para recargas fuera de ruta
                        case "route":
                            try
                            {
                                DataSet dsAuxiliar = new DataSet();
                                this.ObtenerPaqueteRuta(ref dsAuxiliar);

                                // The device's own t_route table is removed from DsData before
                                // merging the newly built one. If DsData has no t_route, the
                                // indexer yields null, CanRemove returns false, and the
                                // message-less exception makes the "route" set report an error.
                                if (DsData.Tables.CanRemove(DsData.Tables["t_route"]))
                                    DsData.Tables.Remove(DsData.Tables["t_route"]);
                                else
                                    throw new Exception();

                                AgregarResultadoDePaquetes(DsData, dsAuxiliar, ref dtResults, strDsId, ref dsPaquetes, false);
                            }
                            catch (Exception exItem)
                            {
                                AgregarResultadoDeErrorEnPaquete(exItem, row["set_name"].ToString(), strDsId, ref dtResults);
                            }
                            break;
                    }
                }
                // The results table is added last, after all package tables, and travels in the
                // same zip.
                dsPaquetes.Tables.Add(dtResults);

                return this.zip_ds(dsPaquetes, strRouteId, strUserId);
            }
            catch (Exception exGral)
            {
                // Any failure outside the per-set catches, such as an unreadable zip or an unknown
                // user, is answered with a one-row table of result_type "ERR" and set_name
                // "error". strRouteId still holds the device's value if the failure came before
                // ObtenerRouteValues assigned it.
                DataTable dtResults = CreateDtResult();
                DataRow drNueva = dtResults.NewRow();
                drNueva["result_type"] = "ERR";
                drNueva["set_name"] = "error";
                drNueva["description"] = exGral.Message;
                drNueva["package_id"] = strDsId;
                drNueva["status"] = "P";
                drNueva["date"] = DateTime.Now;
                dtResults.Rows.Add(drNueva);
                DataSet dsPaquetes = new DataSet();
                dsPaquetes.Tables.Add(dtResults);
                return this.zip_ds(dsPaquetes, strRouteId, strUserId);
            }
        }

        /// <summary>
        /// Upload from the device. put_file_to_incoming stores the zip and loads it, and any
        /// t_validation_document table is updated through ActualizarResultadosDeValidacion. The
        /// route row then gets the device's version and, when sent, the completed day, and
        /// update_series and send_route each fill one result row. The reply zip holds the results
        /// table and a validation table; any exception is turned into a single "ERR" row instead.
        /// </summary>
        protected override byte[] EnviarPaquete(byte[] zipppedFile, string strDsId, string strUserId, string strRouteId, string strPassword,
            string strSystemCompanyId, ref string strHhId, byte[] zippedFileHeader, string strVersionActual)
        {
            string methodName = string.Empty;

            string discountCode;
            string warehouseId;
            string location;

            try
            {
                // Throws early when no t_route row matches the user. The company, route and user
                // fields are then taken from the arguments, not from t_route.
                this.ObtenerRouteValues(strUserId, out discountCode, out warehouseId, out location, out discountCode, out warehouseId);
                IdEmpresa = strSystemCompanyId;
                IdRuta = strRouteId;
                IdUsuarioRuta = strUserId;

                // The es-GT culture is in place before the day_ended value is converted below.
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-GT");

                DatFechaRuta = DateTime.Now;

                IdPaquete = strDsId;
                DataSet dsData;
                string fileName;
                //Carga el contenido del archivo zip y lo convierte en el older incoming
                dsData = this.put_file_to_incoming(zipppedFile, strRouteId, strUserId, out fileName, zippedFileHeader);

                // Starts as an empty table, so the reply still carries a validation table when the
                // device sent none.
                DataTable dtValidation = new DataTable();
                if (dsData.Tables.Contains("t_validation_document"))
                {
                    dtValidation = this.ActualizarResultadosDeValidacion(dsData.Tables["t_validation_document"]);
                    dtValidation.TableName = "t_validation_document";
                }

                // Builds an UPDATE of t_route for this route and company. It always sets version,
                // and sets complete_day only when the device sent a t_route table.
                var qryHelper = this.DBManager.Query;
                qryHelper.From("t_route ");
                qryHelper.Update("version", strVersionActual);

                if (dsData.Tables.Contains("t_route"))
                {
                    // Reads only the first row's day_ended. A t_route table with no rows makes
                    // Rows[0] throw, which ends in the error reply.
                    qryHelper.Update("complete_day", Convert.ToDateTime(dsData.Tables["t_route"].Rows[0]["day_ended"]));
                }
                qryHelper.Where("route_id", QueryBuilder.RelOps.Equals, strRouteId);
                qryHelper.Where("system_company_Id", QueryBuilder.RelOps.Equals, strSystemCompanyId);

                // Keeps the SQL text in methodName, so from here on any failure appends that
                // statement to the error description sent back.
                methodName = this.DBManager.Query.GetQueryString();
                this.DBManager.ExecuteNonQuery(methodName, -1);

                DataTable dtResults = CreateDtResult();

                // Only set_name, package_id and status "P" are filled here. The row goes to
                // update_series before it is added, so any other columns come from that call.
                DataRow drNueva = dtResults.NewRow();
                drNueva["set_name"] = "series";
                drNueva["package_id"] = strDsId;
                drNueva["status"] = "P";
                this.update_series(dsData, drNueva);
                dtResults.Rows.Add(drNueva);

                drNueva = dtResults.NewRow();
                drNueva["set_name"] = "route";
                drNueva["package_id"] = strDsId;
                drNueva["status"] = "P";
                // send_route takes the row by ref; the row added is whatever drNueva holds after
                // the call.
                this.send_route(dsData, ref drNueva);
                dtResults.Rows.Add(drNueva);

                // The "filename" row is the only one marked "MSG" here; it tells the device under
                // which name its upload was stored.
                drNueva = dtResults.NewRow();
                drNueva["set_name"] = "filename";
                drNueva["description"] = fileName;
                drNueva["package_id"] = strDsId;
                drNueva["status"] = "P";
                drNueva["result_type"] = "MSG";
                drNueva["date"] = DateTime.Now;
                dtResults.Rows.Add(drNueva);

                DataSet dsPaquetes = new DataSet();
                dsPaquetes.Tables.Add(dtResults);
                // Copy gives a table that belongs to no DataSet. A DataTable already held by one
                // DataSet cannot be added to another.
                dsPaquetes.Tables.Add(dtValidation.Copy());

                return this.zip_ds(dsPaquetes, strRouteId, strUserId);
            }
            catch (Exception exGral)
            {
                DataTable dtResults = CreateDtResult();
                DataRow drNueva = dtResults.NewRow();
                drNueva["set_name"] = "error";
                drNueva["result_type"] = "ERR";
                // methodName is empty when the failure came before the update statement text was
                // captured, and holds that statement otherwise.
                drNueva["description"] = exGral.Message + methodName;
                drNueva["package_id"] = strDsId;
                drNueva["status"] = "P";
                drNueva["date"] = DateTime.Now;
                dtResults.Rows.Add(drNueva);
                DataSet dsPaquetes = new DataSet();
                dsPaquetes.Tables.Add(dtResults);
                return this.zip_ds(dsPaquetes, strRouteId, strUserId);
            }
        }

        /// <summary>
        /// Adds product families, brands, flavors and items, in that order. All are read from the
        /// UsuarioDb-prefixed tables and limited to products with a price row for IdListaPrecios.
        /// An error from any of them is rethrown with the prefix "get_item:", and the tables
        /// already added stay in ds.
        /// </summary>
        protected override void ObtenerPaqueteProducto(ref DataSet ds)
        {
            try
            {
                ds.Tables.Add(this.get_families(UsuarioDb, IdListaPrecios, Ubicacion, IdBodega));
                ds.Tables.Add(this.get_brands(UsuarioDb, IdListaPrecios, IdBodega, Ubicacion));
                ds.Tables.Add(this.get_flavors(UsuarioDb, IdListaPrecios, IdBodega, Ubicacion));
                ds.Tables.Add(this.get_item_temp(UsuarioDb, IdListaPrecios, IdBodega, Ubicacion));
            }
            catch (Exception ex)
            {
                throw new Exception("get_item:" + ex.Message);
            }
        }

        protected override void ObtenerPaqueteCliente(ref DataSet ds)
        {
            // Set before the call so that the rethrown message names the query, e.g.
            // "get_customers <error>".
            string method = string.Empty;
            try
            {
                method = "get_customers";
                ds.Tables.Add(this.get_customers(IdRuta, IdEmpresa));
            }
            catch (Exception ex)
            {
                throw new Exception(method + " " + ex.Message);
            }
        }

        protected override void ObtenerPaquetePromo(ref DataSet ds)
        {

            // The six promotion tables are added without a local catch, so their errors reach the
            // caller unchanged.
            ds.Tables.Add(this.get_promo(IdRuta, IdEmpresa));
            ds.Tables.Add(this.get_conditions(IdRuta, IdEmpresa));
            ds.Tables.Add(this.get_condition_group_det(IdRuta, IdEmpresa));
            ds.Tables.Add(this.get_actions(IdRuta, IdEmpresa));
            ds.Tables.Add(this.get_actions_group_det(IdRuta, IdEmpresa));
            ds.Tables.Add(this.get_promo_x_customer(IdRuta, IdEmpresa));

            // The combo tables are read from all of T_PROMO_COMBO and T_PROMO_COMBO_DETAIL, with
            // no route or company filter. Any exception here is swallowed: if the first query
            // fails neither combo table is added, and if the second fails only t_promo_combo is.
            try
            {
                StringBuilder sql = new StringBuilder();
                sql.Append(" SELECT SYSTEM_COMPANY_ID, COMBO_ID, INCLUSIVE, TYPE, QUANTITY, AMOUNT FROM T_PROMO_COMBO");
                ds.Tables.Add(this.DBManager.GetDatatable(sql.ToString(), false, "t_promo_combo"));

                // Setting Length to 0 empties the builder so it can hold the next statement.
                sql.Length = 0;
                sql.Append("SELECT COMBO_ID, ITEM_ID, QUANTITY, AMOUNT, TYPE FROM T_PROMO_COMBO_DETAIL");
                ds.Tables.Add(this.DBManager.GetDatatable(sql.ToString(), false, "t_promo_combo_detail"));
            }
            catch (Exception)
            {

            }
        }

        protected override void ObtenerPaqueteEncuesta(ref DataSet ds)
        {
            // Adds nine survey tables. The first error stops the remaining ones and is rethrown
            // with the prefix "survey: ", keeping the tables already added in ds.
            try
            {
                ds.Tables.Add(this.get_survey(IdRuta, IdEmpresa));
                ds.Tables.Add(this.get_question_type());
                ds.Tables.Add(this.get_question(IdRuta, IdEmpresa));
                ds.Tables.Add(this.get_answer(IdRuta, IdEmpresa));
                ds.Tables.Add(this.get_question_x_suvey(IdRuta, IdEmpresa));
                ds.Tables.Add(this.get_answer_x_question(IdRuta, IdEmpresa));
                ds.Tables.Add(this.get_question_set(IdRuta, IdEmpresa));
                ds.Tables.Add(this.get_survey_x_channel(IdRuta, IdEmpresa));
                ds.Tables.Add(this.get_survey_x_customer(IdRuta, IdEmpresa));
            }
            catch (Exception ex)
            {
                throw new Exception("survey: " + ex.Message);
            }
        }

        protected override void ObtenerPaqueteSerie(ref DataSet ds)
        {
            // Series and their route assignments, with no local catch.
            ds.Tables.Add(this.get_series(IdRuta, IdEmpresa));
            ds.Tables.Add(this.get_series_x_route(IdRuta, IdEmpresa));
        }

        protected override void ObtenerPaqueteMensaje(ref DataSet ds)
        {
            // Messages are looked up by the route user id, not by the route id.
            ds.Tables.Add(this.get_messages(IdUsuarioRuta));
        }
        protected override void ObtenerPaqueteObjetivo(ref DataSet ds)
        {
        }

        protected override void ObtenerPaquetePrivilegio(ref DataSet ds)
        {
            // Privileges are selected through get_priv_role, which filters on IdUsuarioRuta and
            // IdEmpresa.
            ds.Tables.Add(this.get_privileges());
            ds.Tables.Add(this.get_priv_role(IdUsuarioRuta, IdSupervisor, IdEmpresa));
        }

        // Tablas Adicionales para recargas fuera de ruta
        protected override void ObtenerPaqueteRuta(ref DataSet ds)
        {
            // Five tables describing the route, its company, its user, the user-company links and
            // the configuration. ObtenerPaquete's "route" case sends this same set after removing
            // the device's t_route.
            ds.Tables.Add(this.get_routes(IdUsuarioRuta));
            ds.Tables.Add(this.get_system_company(IdEmpresa));
            ds.Tables.Add(this.get_users(IdUsuarioRuta));
            ds.Tables.Add(get_user_x_company(IdUsuarioRuta, IdSupervisor, IdEmpresa));
            ds.Tables.Add(ObtenerConfiguraciones());
        }

        /// <summary>
        /// Reads ERP sale order headers and lines for the route into t_sale_order_history and
        /// t_sale_order_history_row. Nothing is thrown: the outcome goes into dr as "MSG" or "ERR"
        /// with a description and the time, and with a null dr it is dropped. If the line query
        /// fails, the header table is already in dsData.
        /// </summary>
        protected override void get_sale_orders(string strRouteId, ref DataSet dsData, DataRow dr)
        {
            try
            {
                StringBuilder sql = new StringBuilder();
                sql.Append(" select doc_entry, system_company_Id, doc_num, doc_date, doc_due_date, card_code, card_name, address, ");
                sql.Append(" doc_total, comments, series ");
                sql.Append(" from t_sale_order_erp where route_id = '" + EscaparValorSql(strRouteId) + "' ");
                dsData.Tables.Add(this.DBManager.GetDatatable(sql.ToString(), false, "t_sale_order_history"));
                sql.Length = 0;
                sql.Append(" select b.base_line, b.system_company_Id, b.doc_entry, b.item_code, b.description, b.quantity, b.price, b.line_total ");
                sql.Append(" from t_sale_order_row_erp b ");
                sql.Append(" where route_id = '" + EscaparValorSql(strRouteId) + "' ");
                dsData.Tables.Add(this.DBManager.GetDatatable(sql.ToString(), false, "t_sale_order_history_row"));

                if (dr == null) return;
                // "Proceso exitoso" is the success text; result_type "MSG" is what ObtenerPaquete
                // tests for.
                dr["result_type"] = "MSG";
                dr["description"] = "Proceso exitoso";
                dr["date"] = DateTime.Now;
            }
            catch (Exception e)
            {
                if (dr == null) return;
                dr["result_type"] = "ERR";
                dr["description"] = e.Message;
                dr["date"] = DateTime.Now;
            }
        }

        /// <summary>
        /// Builds t_invoice from t_invoice_erp for the route and fills device-side columns with
        /// constants. The company is IdEmpresa, doc_num equals doc_entry, ref2 is 'ERP', canceled
        /// and printed are 'N', sync is 'Y', serie_type is 'IN', and discount and tax are zero.
        /// Errors are reported through dr the same way as in get_sale_orders.
        /// </summary>
        protected override void get_invoices(string strRouteId, ref DataSet dsData, DataRow dr)
        {
            try
            {
                StringBuilder sql = new StringBuilder();
                // IdEmpresa is written into the SELECT as a literal, so every row carries the
                // company of the current route whatever t_invoice_erp stores.
                sql.Append(" select b.doc_entry, '" + EscaparValorSql(IdEmpresa) + "' system_company_Id, b.doc_entry doc_num, b.doc_type,  ");
                sql.Append(" b.doc_date,   b.doc_due_date, b.card_code, b.card_name,   b.address, b.doc_total,  ");
                sql.Append(" b.paid_to_date, 'ERP' as ref2, b.comments, b.slp_code, 'N' canceled, 'N' printed, ");
                sql.Append(" b.series, 'Y' as sync, 'IN' as serie_type, 0 disc_sum, 0 vat_sum, 0 disc_percent ");
                sql.Append(" from t_invoice_erp b ");
                sql.Append(" WHERE b.ROUTE_ID = '" + EscaparValorSql(strRouteId) + "' ");

                dsData.Tables.Add(this.DBManager.GetDatatable(sql.ToString(), false, "t_invoice"));

                if (dr == null) return;
                dr["result_type"] = "MSG";
                dr["description"] = "Proceso exitoso";
                dr["date"] = DateTime.Now;
            }
            catch (Exception e)
            {
                if (dr == null) return;
                dr["result_type"] = "ERR";
                dr["description"] = e.Message;
                dr["date"] = DateTime.Now;
            }
        }

        #region "Tablas HANA"
        /// <summary>
        /// Distinct product families that have a price row with the given discount code, returned
        /// as t_family.
        /// </summary>
        protected override DataTable get_families(string strDbUser, string strDiscountCode, string strLocationId, string strWarehouseId)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append(" select distinct ");
            sql.Append(" c.familia_id family_id ,");
            sql.Append(" c.familia_dsc description");
            sql.Append(" from " + strDbUser + ".esfa_producto c");
            sql.Append(" join " + strDbUser + ".esfa_discount_price_date b on c.producto_id = b.part_id ");
            sql.Append(" where b.discount_code = '" + EscaparValorSql(strDiscountCode) + "' ");
            return this.DBManager.GetDatatable(sql.ToString(), false, "t_family");
        }

        /// <summary>
        /// Distinct family and brand pairs for products priced under the discount code, returned as
        /// t_brand.
        /// </summary>
        protected override DataTable get_brands(string strDbUser, string strDiscountCode, string strWarehouseId, string strLocationId)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("  select distinct ");
            sql.Append("  #trim#(c.familia_id) family_id ,");
            sql.Append("  #trim#(c.marca_id) brand_id,");
            sql.Append("  c.marca_dsc description");
            sql.Append(" from " + strDbUser + ".esfa_producto c");
            sql.Append(" join " + strDbUser + ".esfa_discount_price_date b on c.producto_id = b.part_id ");
            sql.Append(" where b.discount_code = '" + EscaparValorSql(strDiscountCode) + "' ");
            return this.DBManager.GetDatatable(sql.ToString(), false, "t_brand");
        }

        /// <summary>
        /// Distinct family, brand and flavor triples under the same product and price filter,
        /// returned as t_flavor.
        /// </summary>
        protected override DataTable get_flavors(string strDbUser, string strDiscountCode, string strWarehouseId, string strLocationId)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("  select distinct");
            sql.Append("  #trim#(c.familia_id) family_id ,");
            sql.Append("  #trim#(c.marca_id) brand_id,");
            sql.Append("  #trim#(c.sabor_id) flavor_id,");
            sql.Append("  c.sabor_dsc description");
            sql.Append(" from " + strDbUser + ".esfa_producto c");
            sql.Append(" join " + strDbUser + ".esfa_discount_price_date b on c.producto_id = b.part_id ");
            sql.Append(" where b.discount_code = '" + EscaparValorSql(strDiscountCode) + "' ");
            return this.DBManager.GetDatatable(sql.ToString(), false, "t_flavor");
        }
        #endregion
        #region "Tablas eSFA"
        /// <summary>
        /// Returns at most one row because of "top 1": the t_customer row whose customer_id equals
        /// IdUsuarioRuta, which is the key CrearRuta gives the customer it inserts for a new user.
        /// </summary>
        protected override DataTable get_customers(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("select top 1 ");
            sql.Append("   customer_id,");
            sql.Append("   system_company_id,");
            sql.Append("   business_type_id,");
            sql.Append("   level_id,");
            sql.Append("   group_id,");
            sql.Append("   name,");
            sql.Append("   company_name,");
            sql.Append("   address,");
            sql.Append("   zone,");
            sql.Append("   colony,");
            sql.Append("   village,");
            sql.Append("   small_village,");
            sql.Append("   canton,");
            sql.Append("   phones,");
            sql.Append("   channel_id,");
            sql.Append("   credit_line,");
            sql.Append("   e_mail,");
            sql.Append("   mail_address,");
            sql.Append("   birthday,");
            sql.Append("   anniversary,");
            sql.Append("   nit,");
            sql.Append("   trade_name,");
            sql.Append("   address2,");
            sql.Append("   apply_discounts,");
            sql.Append("   apply_advantages,");
            sql.Append("   c_status,");
            sql.Append("   warehouse_id,");
            sql.Append("   c_type,");
            sql.Append("   show_sale_history,");
            sql.Append("   price_list,");
            sql.Append("   latitude,");
            sql.Append("   longitude,");
            sql.Append("   contact_person,");
            sql.Append("   last_atention,");
            sql.Append("   fax,");
            sql.Append("   discount,");
            sql.Append("   cellular,");
            // date_created is today's date formatted with the invariant culture as yyyy-MM-dd, so
            // the es-GT thread culture cannot change its layout.
            sql.Append("'" + DateTime.Now.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) + "' date_created ");
            sql.Append("from t_customer where customer_id = '" + EscaparValorSql(IdUsuarioRuta) + "' ");
            return this.DBManager.GetDatatable(sql.ToString(), false, "t_customer");
        }

        protected override DataTable get_promo(string strRouteId, string strsystemCompanyId)
        {
            // The promo list is the shared SELECT from get_sql_promo_select, run on its own.
            return this.DBManager.GetDatatable(get_sql_promo_select(strRouteId, strsystemCompanyId), false, "t_promo");
        }

        /// <summary>
        /// Condition groups of the promos chosen by get_sql_promo_select, joined on company and
        /// promo id. They are kept only when the value from DarFechaActual falls between start_date
        /// and end_date.
        /// </summary>
        protected override DataTable get_conditions(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("  select");
            sql.Append("  a.condition_group_id, a.system_company_Id, a.promo_id, a.description, a.group_type");
            sql.Append("  from t_condition_group a , (");
            sql.Append(get_sql_promo_select(strRouteId, strSystemCompanyId));
            sql.Append(") b ");
            sql.Append("  where a.system_company_Id = b.system_company_Id ");
            sql.Append("  and  a.promo_id = b.promo_id ");
            sql.Append("  and " + DarFechaActual() + " between start_date and end_date ");
            return this.DBManager.GetDatatable(sql.ToString(), false, "t_condition_group");
        }

        /// <summary>
        /// Condition details of the chosen promos, with the same company, promo and date filter as
        /// the condition groups.
        /// </summary>
        protected override DataTable get_condition_group_det(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append(" select ");
            sql.Append(" #trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.condition_group_id, ");
            sql.Append(" a.line_number, #trim#(a.condition_type_id) condition_type_id, #trim#(a.item_id) item_id, ");
            sql.Append(" a.item_type, a.value, a.min_value, ");
            sql.Append(" a.max_value, a.item_level, #trim#(a.item_description) item_description, ");
            sql.Append(" #trim#(a.family_id) family_id, a.flovor_id, #trim#(a.brand_id) brand_id, ");
            sql.Append(" a.family_description, a.flavor_description, a.brand_description");
            sql.Append(" from t_condition_group_detail a , (");
            sql.Append(get_sql_promo_select(strRouteId, strSystemCompanyId, true));
            sql.Append(") b ");
            sql.Append("  where #trim#(a.system_company_Id) = b.system_company_Id ");
            sql.Append("  and  #trim#(a.promo_id) = b.promo_id ");
            sql.Append("  and " + DarFechaActual() + " between start_date and end_date ");
            return this.DBManager.GetDatatable(sql.ToString(), false, "t_condition_group_detail");
        }

        /// <summary>
        /// Action groups of the chosen promos, with the same company, promo and date filter.
        /// </summary>
        protected override DataTable get_actions(string strRouteId, string strSystemComapanyId)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("  select");
            sql.Append("  a.system_company_Id,a.promo_id, a.action_group_id, a.condition_group_id, a.description");
            sql.Append("  from t_action_group a ,(");
            sql.Append(get_sql_promo_select(strRouteId, strSystemComapanyId));
            sql.Append(") b ");
            sql.Append("  where a.system_company_Id = b.system_company_Id ");
            sql.Append("  and  a.promo_id = b.promo_id ");
            sql.Append("  and " + DarFechaActual() + " between start_date and end_date ");
            return this.DBManager.GetDatatable(sql.ToString(), false, "t_action_group");
        }

        /// <summary>
        /// Action details of the chosen promos. They carry plus_value in addition to the columns of
        /// the condition details.
        /// </summary>
        protected override DataTable get_actions_group_det(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("  select");
            sql.Append("  #trim#(a.promo_id) promo_id,");
            sql.Append("  #trim#(a.system_company_Id) system_company_Id,");
            sql.Append("  a.action_group_id,");
            sql.Append("  a.line_number,");
            sql.Append("  #trim#(a.action_type_id) action_type_id,");
            sql.Append("  #trim#(a.item_id) item_id,");
            sql.Append("  a.item_type,");
            sql.Append("  a.value,");
            sql.Append("  a.min_value,");
            sql.Append("  a.max_value,");
            sql.Append("  a.item_level,");
            sql.Append("  #trim#(a.item_description) item_description,");
            sql.Append("  #trim#(a.family_id) family_id,");
            sql.Append("  #trim#(a.flavor_id) flavor_id,");
            sql.Append("  #trim#(a.brand_id) brand_id,");
            sql.Append("  a.family_description,");
            sql.Append("  a.flavor_description,");
            sql.Append("  a.brand_description,");
            sql.Append("  a.plus_value");
            sql.Append("  from t_action_group_detail a ,( ");
            sql.Append(get_sql_promo_select(strRouteId, strSystemCompanyId, true));
            sql.Append(" ) b ");
            sql.Append("  where #trim#(a.system_company_Id) = b.system_company_Id ");
            sql.Append("  and  #trim#(a.promo_id) = b.promo_id ");
            sql.Append("  and " + DarFechaActual() + " between start_date and end_date ");
            return this.DBManager.GetDatatable(sql.ToString(), false, "t_action_group_detail");
        }

        /// <summary>
        /// Promos assigned directly to the customer whose customer_id equals strRouteId. For a
        /// route created by CrearRuta, the route id and customer id are both the user id, so they
        /// match. DISTINCT drops repeated assignment rows.
        /// </summary>
        protected override DataTable get_promo_x_customer(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append(" select distinct ");
            sql.Append(" b.system_company_Id, b.promo_id, b.customer_id");
            sql.Append(" from t_promo a, t_promo_x_t_customer b");
            sql.Append(" where a.promo_id = b.promo_id");
            sql.Append(" and a.system_company_Id = b.system_company_Id");
            sql.Append(" and b.customer_id = '" + EscaparValorSql(strRouteId) + "'");
            return this.DBManager.GetDatatable(sql.ToString(), false, "t_promo_x_t_customer");
        }

        /// <summary>
        /// Handheld (role_type 'H') privileges of the role linked to the user in the given company
        /// through t_user_x_t_system_company.
        /// </summary>
        protected override DataTable get_priv_role(string strUserId, string strSupervisorId, string strSystemCompanyId)
        {
            string str;
            str = "";
            str += "  select";
            str += "  #trim#(a.privilege_id) privilege_id, #trim#(a.role_id) role_id, #trim#(a.system_company_Id) system_company_Id, a.role_type";
            str += "  from t_priv_x_role a, t_user b, t_user_x_t_system_company c";
            str += "  where a.role_type = 'H'";
            str += "  and b.user_id = c.user_id";
            str += "  and c.system_company_Id ='" + EscaparValorSql(strSystemCompanyId) + "'";
            str += "  and c.role_type = a.role_type";
            str += "  and c.role_id = a.role_id";
            str += "  and c.user_id = '" + EscaparValorSql(strUserId) + "'";
            return this.DBManager.GetDatatable(str, false, "t_priv_x_role");
        }
        #endregion

        /// <summary>
        /// Returns SQL text, not data. It is the union of promos linked to the route's channel and
        /// active on the DarFechaActual date, and promos linked directly to a customer id equal to
        /// strRouteId. The date check sits only in the channel branch; get_conditions,
        /// get_condition_group_det, get_actions and get_actions_group_det add their own date filter
        /// when they join this text. UNION returns a promo found by both branches once.
        /// </summary>
        protected override string get_sql_promo_select(string strRouteId, string strsystemCompanyId, bool blnIncludCustomers = false)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append(" select a.promo_id, a.system_company_Id, a.radom, a.description, a.name, a.start_date, a.end_date, a.show_reminder, a.message, a.type_2, a.exclusive");
            sql.Append(" from t_promo a, t_promo_x_t_channel  b, t_route c");
            sql.Append(" where");
            sql.Append(" a.system_company_Id = b.system_company_Id");
            sql.Append(" and a.promo_id = b.promo_id");
            sql.Append(" and b.channel_id = c.channel_id");
            sql.Append(" and b.system_company_Id = c.system_company_Id");
            sql.Append(" and  " + DarFechaActual() + " between a.start_date and a.end_date");
            sql.Append(" and c.route_id = '" + EscaparValorSql(strRouteId) + "'");
            sql.Append(" union ");
            sql.Append(" select distinct ");
            sql.Append(" a.promo_id, a.system_company_Id, a.radom, a.description, a.name, a.start_date, a.end_date, a.show_reminder, a.message, a.type_2, a.exclusive");
            sql.Append(" from t_promo a, t_promo_x_t_customer b");
            sql.Append(" where a.promo_id = b.promo_id");
            sql.Append(" and a.system_company_Id = b.system_company_Id");
            sql.Append(" and b.customer_id = '" + EscaparValorSql(strRouteId) + "'");
            return sql.ToString();
        }

        /// <summary>
        /// Same two-branch shape for surveys, matched by the route's channel and by a customer id
        /// equal to strRouteId, with the date check in both branches.
        /// </summary>
        protected override string get_survey_sql(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append(" select distinct #trim#(a.survey_id) survey_id, #trim#(a.system_company_Id) system_company_Id, a.description, a.questions, a.name, a.title, a.start_date, a.end_date");
            sql.Append(" from t_survey a, t_survey_x_t_channel b, t_route c");
            sql.Append(" where a.survey_id = b.survey_id");
            sql.Append(" and a.system_company_Id  = b.system_company_Id");
            sql.Append(" and a.system_company_Id = c.system_company_Id");
            sql.Append(" and  " + DarFechaActual() + " between a.start_date and a.end_date ");
            sql.Append(" and b.channel_id = c.channel_id");
            sql.Append(" and c.route_id = '" + EscaparValorSql(strRouteId) + "'");
            sql.Append(" union ");
            sql.Append(" select distinct #trim#(a.survey_id) survey_id, #trim#(a.system_company_Id) system_company_Id, a.description, a.questions, a.name, a.title, a.start_date, a.end_date");
            sql.Append(" from t_survey a, t_survey_x_customer b");
            sql.Append(" where ");
            sql.Append(" a.survey_id  = b.survey_id");
            sql.Append(" and a.system_company_Id=  b.system_company_Id");
            sql.Append(" and  " + DarFechaActual() + " between a.start_date and a.end_date ");
            sql.Append(" and b.customer_id = '" + EscaparValorSql(strRouteId) + "'");
            return sql.ToString();
        }

        private void CrearRuta(string strUserId, string strPassword, string strHhId)
        {
            // All inputs are escaped first, so the name, surname, phone and email split from
            // strHhId already have their quotes doubled.
            strUserId = EscaparValorSql(strUserId);
            strPassword = EscaparValorSql(strPassword);
            strHhId = EscaparValorSql(strHhId);

            DataTable dtRuta = this.DBManager.GetDatatable("select * from t_user where user_id = '" + strUserId + "'", false, "t_user");
            // An existing user id stops registration, so a repeated call adds no second set of
            // rows.
            if (dtRuta.Rows.Count > 0) throw new Exception("Ya existe un usuario asi registrado");

            // Only the first company row is used. An empty t_system_company makes Rows[0] throw
            // before any insert.
            dtRuta = this.DBManager.GetDatatable("select system_company_id from t_system_company", false, "t_system_company");

            // strHhId must hold at least four '|'-separated fields: name, surname, phone and
            // email. Extra fields are ignored, and fewer make the indexing throw before any
            // insert.
            string[] arrHhId = strHhId.Split('|');
            string nombre = arrHhId[0];
            string apellido = arrHhId[1];
            string telefono = arrHhId[2];
            string correo = arrHhId[3];
            string systemCompanyId = EscaparValorSql(dtRuta.Rows[0]["system_company_id"].ToString());

            try
            {
                // The inserts run one after another. If a later one fails, the rows already
                // inserted are not removed here, and the error is rethrown with the "1677
                // ws_mobile:insert_values" prefix.
                StringBuilder sqlQueryString = new StringBuilder();
                #region "t_user"                
                sqlQueryString.Length = 0;
                // The user is a handheld user ('H'), unlocked ('N'), with no vendedor_id or
                // mmt_code.
                sqlQueryString.Append("INSERT INTO T_USER ");
                sqlQueryString.Append("(USER_ID, FIRST_NAME, LAST_NAME, USER_TYPE, PASSWORD, LOCKED, vendedor_id, mmt_code, email_address) ");
                sqlQueryString.Append("VALUES ");
                sqlQueryString.Append("('" + strUserId + "' ");
                sqlQueryString.Append(", '" + nombre + "' ");
                sqlQueryString.Append(", '" + apellido + "' ");
                sqlQueryString.Append(", 'H' ");
                sqlQueryString.Append(", '" + strPassword + "' ");
                sqlQueryString.Append(", 'N' ");
                sqlQueryString.Append(", NULL ");
                sqlQueryString.Append(", NULL ");
                sqlQueryString.Append(", '" + correo + "') ");
                this.DBManager.ExecuteInsert(sqlQueryString.ToString());
                #endregion
                #region "t_user_x_t_system_company"                
                sqlQueryString.Length = 0;
                // Links the user to the company with role type 'H' and role VENANDROID, the pair
                // that get_priv_role joins on to find privileges.
                sqlQueryString.Append("INSERT INTO T_USER_X_T_SYSTEM_COMPANY ");
                sqlQueryString.Append("(SYSTEM_COMPANY_ID, USER_ID, ROLE_TYPE, ROLE_ID) ");
                sqlQueryString.Append("VALUES ");
                sqlQueryString.Append("('" + systemCompanyId + "' ");
                sqlQueryString.Append(", '" + strUserId + "' ");
                sqlQueryString.Append(", 'H' ");
                sqlQueryString.Append(", 'VENANDROID') ");
                this.DBManager.ExecuteInsert(sqlQueryString.ToString());
                #endregion
                #region "t_customer"                
                sqlQueryString.Length = 0;
                // The customer uses the user id as customer_id, which is the key get_customers and
                // the promo and survey customer branches look up.
                sqlQueryString.Append("INSERT INTO t_customer ");
                sqlQueryString.Append("(system_company_id, customer_id, level_id, group_id ");
                sqlQueryString.Append(", name, company_name, address, phones, channel_id, e_mail, birthday ");
                sqlQueryString.Append(", nit, trade_name, apply_discounts, c_status, warehouse_id, c_type ");
                sqlQueryString.Append(", price_list, latitude, longitude, last_atention)");
                sqlQueryString.Append("VALUES ");
                sqlQueryString.Append("( ");
                sqlQueryString.Append("'" + systemCompanyId + "' ");
                sqlQueryString.Append(", '" + strUserId + "' ");
                sqlQueryString.Append(", 0 ");
                sqlQueryString.Append(", 0 ");
                sqlQueryString.Append(", N'" + nombre + "' ");
                sqlQueryString.Append(", N'' ");
                sqlQueryString.Append(", N'' ");
                sqlQueryString.Append(", N'" + telefono + "' ");
                sqlQueryString.Append(", '' ");
                sqlQueryString.Append(", '" + correo + "' ");
                sqlQueryString.Append(", GETDATE() ");
                sqlQueryString.Append(",N'' ");
                sqlQueryString.Append(",N'' ");
                sqlQueryString.Append(",'N' ");
                sqlQueryString.Append(",'0' ");
                sqlQueryString.Append(",'-' ");
                sqlQueryString.Append(",'' ");
                sqlQueryString.Append(",'' ");
                sqlQueryString.Append(",0 ");
                sqlQueryString.Append(",0 ");
                sqlQueryString.Append(",GETDATE()) ");
                this.DBManager.ExecuteInsert(sqlQueryString.ToString());
                #endregion
                #region "t_route"                
                sqlQueryString.Length = 0;
                // The route uses the user id as ROUTE_ID, SALE_EMPLOYEE_ID and NAME, so
                // ObtenerRouteValues finds it by user id. KIND_ID takes whatever this.IdRol holds
                // when CrearRuta runs.
                sqlQueryString.Append("INSERT INTO T_ROUTE(ROUTE_ID, SYSTEM_COMPANY_ID, KIND_ID, CALENDAR_ID, LEVEL_ID, SALE_EMPLOYEE_ID, GROUP_ID, CHANNEL_ID, DESCRIPTION, SUPERVISOR, WAREHOUSE_ID ");
                sqlQueryString.Append(", LOCATION, MAX_NEW_CUSTOMERS, WEEKS, RECORDS_HISOTRY, AVERAGE_KILOMETRAGE, LAST_INVENTORY_TASK, NAME, DB_WEEKS, DISCOUNT_CODE, HH_ID, VERSION, MAX_CASH) ");
                sqlQueryString.Append("VALUES( ");
                sqlQueryString.Append("'" + strUserId + "' ");
                sqlQueryString.Append(", '" + systemCompanyId + "' ");
                sqlQueryString.Append(", '" + this.IdRol + "' ");
                sqlQueryString.Append(", 'CALENDAR' ");
                sqlQueryString.Append(", 0 ");
                sqlQueryString.Append(", '" + strUserId + "' ");
                sqlQueryString.Append(", '1' ");
                sqlQueryString.Append(", 'CH001' ");
                sqlQueryString.Append(", 'Ruta eSFA' ");//DESCRIPCION
                sqlQueryString.Append(", '' ");
                sqlQueryString.Append(", '' ");
                sqlQueryString.Append(", '' ");//LOCATION
                sqlQueryString.Append(", 0 ");
                sqlQueryString.Append(", 0 ");
                sqlQueryString.Append(", 0 ");
                sqlQueryString.Append(", 0 ");
                sqlQueryString.Append(", GETDATE() ");
                sqlQueryString.Append(", '" + strUserId + "' ");//NAME
                sqlQueryString.Append(", 0 ");//DB_WEEKS
                // DISCOUNT_CODE comes from the DefaultPriceList app setting. When the setting is
                // absent, the null concatenates as nothing and the column gets ''.
                sqlQueryString.Append(", '" + ConfigurationManager.AppSettings["DefaultPriceList"] + "' ");
                sqlQueryString.Append(", null ");//HH_ID
                sqlQueryString.Append(", null ");//VERSION
                sqlQueryString.Append(", 0 ) "); //MAX_CASH
                this.DBManager.ExecuteInsert(sqlQueryString.ToString());
                #endregion
                #region "t_serie PO"                
                sqlQueryString.Length = 0;
                // Each series id is its type prefix plus the user id, e.g. user "v01" gets
                // "POv01", numbered from 1 up to 999999999.
                sqlQueryString.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sqlQueryString.Append("VALUES('PO" + strUserId + "', 'PO', '" + systemCompanyId + "', 'Pedidos ', 1, 1, 999999999, 'PO', GETDATE(), 'PO" + strUserId + "') ");
                this.DBManager.ExecuteInsert(sqlQueryString.ToString());
                #endregion
                #region "t_serie RC"                
                sqlQueryString.Length = 0;
                sqlQueryString.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sqlQueryString.Append("VALUES('RC" + strUserId + "', 'RC', '" + systemCompanyId + "', 'Pagos ', 1, 1, 999999999, 'RC', GETDATE(), 'RC" + strUserId + "') ");
                this.DBManager.ExecuteInsert(sqlQueryString.ToString());
                #endregion
                #region "t_serie SU"                
                sqlQueryString.Length = 0;
                sqlQueryString.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sqlQueryString.Append("VALUES('SU" + strUserId + "', 'SU', '" + systemCompanyId + "', 'Encuestas ', 1, 1, 999999999, 'SU', GETDATE(), 'SU" + strUserId + "') ");
                this.DBManager.ExecuteInsert(sqlQueryString.ToString());
                #endregion
                #region "t_serie PO"                
                sqlQueryString.Length = 0;
                // Assigns each of the three new series to the new route under the same ids.
                sqlQueryString.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('PO', 'PO" + strUserId + "', '" + strUserId + "', '" + systemCompanyId + "') ");
                this.DBManager.ExecuteInsert(sqlQueryString.ToString());
                #endregion
                #region "t_serie RC"                
                sqlQueryString.Length = 0;
                sqlQueryString.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RC', 'RC" + strUserId + "', '" + strUserId + "', '" + systemCompanyId + "') ");
                this.DBManager.ExecuteInsert(sqlQueryString.ToString());
                #endregion
                #region "t_serie SU"                
                sqlQueryString.Length = 0;
                sqlQueryString.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('SU', 'SU" + strUserId + "', '" + strUserId + "', '" + systemCompanyId + "') ");
                this.DBManager.ExecuteInsert(sqlQueryString.ToString());
                #endregion
            }
            catch (Exception exGral)
            {
                // The number is joined as text, giving "1677 ws_mobile:insert_values" followed
                // directly by the inner message with no space between them.
                throw new Exception(1677 + " ws_mobile:insert_values" + exGral.Message);
            }
        }

        /// <summary>
        /// Metodo comun a Pandacenter y eSFA que obtiene el RouteID
        /// </summary>
        /// <param name="strUserId"></param>
        /// <param name="strRouteId"></param>
        /// <param name="strSystemCompanyId"></param>
        /// <param name="strDiscountCode"></param>
        /// <param name="strWarehouseId"></param>
        /// <param name="strLocationId"></param>
        private void ObtenerRouteValues(string strUserId, out string strRouteId, out string strSystemCompanyId, out string strDiscountCode, out string strWarehouseId, out string strLocationId)
        {

            // The match ignores case by upper-casing both the column and the argument. A null
            // strUserId throws from ToUpper.
            string sql = " select route_id, system_company_Id, discount_code, warehouse_id, location from t_route where upper(sale_employee_id) = '" + EscaparValorSql(strUserId.ToUpper()) + "'";
            DataTable dtRoute = this.DBManager.GetDatatable(sql, false, "t_route");
            // With no matching route the message reads "1676ws_mobile:get_route_values Usuario
            // invalido", since the number is joined without a space.
            if (!(dtRoute.Rows.Count > 0)) throw new Exception(1676 + "ws_mobile:get_route_values " + "Usuario invalido");
            // With several matching routes only the first row is used, in whatever order the query
            // returns them.
            strRouteId = dtRoute.Rows[0]["route_id"].ToString();
            strSystemCompanyId = dtRoute.Rows[0]["system_company_Id"].ToString();
            // Nullable columns go through check_db_null with an empty-string default before
            // ToString, so the out values are strings the callers can concatenate.
            strDiscountCode = this.check_db_null(dtRoute.Rows[0]["discount_code"], "").ToString();
            strWarehouseId = this.check_db_null(dtRoute.Rows[0]["warehouse_id"], "").ToString();
            strLocationId = this.check_db_null(dtRoute.Rows[0]["location"], "").ToString();
        }

        /// <summary>
        /// Item list for the price list. Product data comes from the UsuarioDb-prefixed
        /// esfa_producto, the unit price from default_unit_price of the matching price row, and the
        /// stock and sales columns are constants for the device. Priority comes from
        /// t_item_priority through a LEFT JOIN, and a product without a priority row gets 1000.
        /// </summary>
        private DataTable get_item_temp(string strDbUser, string strDiscountCode, string strLocationId, string strWarehouseId)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("SELECT ");
            sql.Append("0 on_commited,  ");
            sql.Append("0 available,  ");
            sql.Append("t0.producto_id item_id, ");
            sql.Append("t0.producto_dsc description, ");
            sql.Append("t2.[default_unit_price] unit_price,  ");
            sql.Append("t0.stock_um stock_um, ");
            sql.Append("t0.familia_id family_id, ");
            sql.Append("t0.marca_id brand_id, ");
            sql.Append("t0.sabor_id flavor_id, ");
            sql.Append("t0.familia_dsc family_dsc, ");
            sql.Append("t0.marca_dsc brand_dsc, ");
            sql.Append("t0.sabor_dsc flavor_dsc, ");
            sql.Append("0 serial,  ");
            sql.Append("'' quantity, ");
            sql.Append("0 avg_sale, ");
            // ISNULL supplies 1000 when the LEFT JOIN finds no t_item_priority row, e.g. a new
            // product with no priority entry.
            sql.Append("ISNULL(t3.[priority], 1000) priority ");
            sql.Append("FROM ");
            sql.Append(strDbUser + ".esfa_producto AS t0 ");
            sql.Append("INNER JOIN " + strDbUser + ".esfa_discount_price_date AS t2 ");
            sql.Append("ON (t0.producto_id = t2.part_id) ");
            sql.Append("LEFT JOIN[t_item_priority] AS t3 ");
            sql.Append("ON(t0.producto_id = t3.[item_id]) ");
            sql.Append("WHERE t2.discount_code = '" + EscaparValorSql(strDiscountCode) + "' ");
            return this.DBManager.GetDatatable(sql.ToString(), false, "t_item_temp");
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a '...' SQL literal, e.g. O'Neil
        /// becomes O''Neil. A null stays null, which string concatenation writes as nothing, giving
        /// ''.
        /// </summary>
        private string EscaparValorSql(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }
    }
}
