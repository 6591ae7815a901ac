/*
 * Serves route data to mobile devices and takes their uploads back, inheriting the sync framework
 * from WsEsfa3 and overriding its package builders and SQL for this deployment. ObtenerRutaInicial
 * builds a full dataset of packages for a user's route, ties the calling device id to that route
 * in T_ROUTE, and returns the dataset zipped. ObtenerPaquete unzips an uploaded dataset and walks
 * its t_presets rows, filling one result row per requested set, then zips the built packages with
 * the result table. Both first resolve the route context (company, route, price list, warehouse,
 * location, supervisor, user database) into inherited properties, and every package and query
 * method below reads those properties, so they must be set before any package is built.
 */
using System;
using System.Data;
using System.Web.Services;
using System.Text;
using System.Globalization;
using System.Threading;
using System.ComponentModel;
using Cytenor.Data;

namespace EsfaServicio.WebServices.Esfa3
{
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [ToolboxItem(false)]
    public class WsEsfaZenrifen : WsEsfa3
    {
        #region Principal get and send information

        protected override byte[] ObtenerRutaInicial(string strUserId, string strPassword, string strHhId)
        {
            // Setting the thread culture makes date and number conversions done while building and
            // zipping the packages follow es-GT formatting for the rest of this request.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            // Begin returns an integer handle; the same handle indexes DBManager here and must be
            // passed to Commit or Rollback, so it is kept for both exit paths.
            int trans = this.DBManager.Transaction.Begin();
            this.DBManager[trans].CreateCommand().CommandTimeout = 1200;
            DatFechaRuta = System.DateTime.Now;
            DataSet ds = new DataSet();
            string strRouteId;
            StringBuilder strSql = new StringBuilder();
            // Holds the name of the step in progress and is prefixed to any rethrown message, so a
            // timeout in ObtenerPaqueteCliente reaches the caller as "obtenerPaqueteCliente
            // timeout".
            string strError = "";
            // Becomes true once the first transaction is committed, so the outer catch skips
            // rolling back a handle that is already closed when the later device-binding step
            // fails.
            bool blnTransCerrada = false;
            try
            {
                strError = "get_route_values";
                string strSystemCompanyId, strPriceListId, strUserDb, strSupervisorId, strLocationId, strWarehouseId;
                // Resolves the route context from the user id; strUserId is passed by ref, so the
                // value after this call is the one stored in IdUsuarioRuta and given to zip_ds.
                get_route_values(ref strUserId, out strRouteId, out strSystemCompanyId, out strPriceListId, out strWarehouseId, out strLocationId, out strSupervisorId);
                Criptografia.CriptografiaServicio objCriptografia = new Criptografia.CriptografiaServicio();
                // The incoming password argument is overwritten with the encrypted device id, and
                // that encrypted value is what the license check below receives.
                strPassword = objCriptografia.Encriptar(strHhId);
                // If the license check throws, control goes to the outer catch, which rolls back
                // the still-open first transaction and prefixes the step name.
                objCriptografia.VerificaLicencia(strPassword, strSystemCompanyId, strRouteId);
                strSql = new StringBuilder();
                // Cleared before GetUserDB, so a failure in that lookup reaches the caller with
                // only a leading space and no step name.
                strError = "";
                strUserDb = DBManager.GetUserDB(strSystemCompanyId, -1);
                // These inherited properties are the shared context read by every ObtenerPaquete*
                // method that follows, for example ObtenerPaqueteListaPrecio reads UsuarioDb,
                // IdListaPrecios, IdEmpresa and IdRuta, so they are set before the first package
                // is built.
                IdBodega = strWarehouseId;
                IdEmpresa = strSystemCompanyId;
                IdListaPrecios = strPriceListId;
                IdRuta = strRouteId;
                IdUsuarioRuta = strUserId;
                Ubicacion = strLocationId;
                UsuarioDb = strUserDb;
                IdSupervisor = strSupervisorId;

                // Each package adds its tables to the single dataset ds, so table names must be
                // unique across all packages, since DataTableCollection.Add throws on a duplicate
                // name; any failure aborts the whole initial load.
                strError = "obtenerPaqueteProducto";
                ObtenerPaqueteProducto(ref ds);
                strError = "obtenerPaqueteCliente";
                ObtenerPaqueteCliente(ref ds);
                strError = "obtenerPaquetePromo";
                ObtenerPaquetePromo(ref ds);
                strError = "ObtenerPaqueteSerie";
                ObtenerPaqueteSerie(ref ds);
                strError = "ObtenerPaqueteFinanza";
                ObtenerPaqueteFinanza(ref ds);
                strError = "ObtenerPaqueteMensaje";
                ObtenerPaqueteMensaje(ref ds);
                strError = "ObtenerPaqueteGrupoProducto";
                ObtenerPaqueteGrupoProducto(ref ds);
                strError = "ObtenerPaqueteListaPrecio";
                ObtenerPaqueteListaPrecio(ref ds);
                strError = "obtenerPaqueteFiltros";
                ObtenerPaqueteFiltros(ref ds);
                strError = "obtenerPaquetePrivilegio";
                ObtenerPaquetePrivilegio(ref ds);
                strError = "obtenerPaqueteRuta";
                ObtenerPaqueteRuta(ref ds);
                // All reads are committed before the device check starts, so a device mismatch
                // below does not undo them, but the method still throws and returns no data.
                DBManager.Transaction.Commit(trans);
                blnTransCerrada = true;
                strError = "Me.DBManager.Transaction.Begin()";

                // A separate transaction covers only the device check and update, so its rollback
                // touches nothing from the package reads.
                int trans1 = this.DBManager.Transaction.Begin();
                try
                {
                    // Returns "1" only when the route exists for the company and either no device
                    // is bound yet or the bound device is this one; a route bound to another
                    // device yields no row and the else branch throws.
                    strSql.Append("select  1  from T_ROUTE  rut ");
                    strSql.Append("where rut.ROUTE_ID ='");
                    strSql.Append(EscaparSql(strRouteId));
                    strSql.Append("' ");
                    strSql.Append("and system_company_Id = '");
                    strSql.Append(EscaparSql(strSystemCompanyId));
                    strSql.Append("' ");
                    strSql.Append("and (HH_ID is null or HH_ID ='");
                    strSql.Append(EscaparSql(strHhId));
                    strSql.Append("') ");
                    if (DBManager.GetString(strSql.ToString(), trans1) == "1")
                    {
                        strSql.Length = 0;

                        // Writes this device id onto the route; when the same device was already
                        // bound, the value is simply rewritten.
                        strSql.Append("update T_ROUTE ");
                        strSql.Append("set HH_ID  =  '");
                        strSql.Append(EscaparSql(strHhId));
                        strSql.Append("'");
                        strSql.Append("where ROUTE_ID ='");
                        strSql.Append(EscaparSql(strRouteId));
                        strSql.Append("' ");
                        strSql.Append("and system_company_Id = '");
                        strSql.Append(EscaparSql(strSystemCompanyId));
                        strSql.Append("' ");
                        strError = "update T_ROUTE ";

                        // The affected-row count must be exactly one; zero or several matching
                        // routes both end in "Acceso Denegado!".
                        if (DBManager.ExecuteUpdate(strSql.ToString(), trans1) != 1)
                        {
                            throw (new Exception("Acceso Denegado!"));
                        }
                    }
                    else
                    {
                        throw (new Exception("Este Dispositivo no coincide con esta Ruta"));
                    }
                    DBManager.Transaction.Commit(trans1);

                }
                catch (Exception ex)
                {
                    // The inner rollback closes trans1, and the rethrown message is wrapped again
                    // by the outer catch, so a failed update arrives as "update T_ROUTE  update
                    // T_ROUTE  Acceso Denegado!".
                    DBManager.Transaction.Rollback(trans1);
                    throw (new Exception(strError + " " + ex.Message));
                }
            }
            catch (Exception ex)
            {
                // Only a failure before the first commit still owns an open first transaction;
                // after the commit only trans1 needed rolling back, which the inner catch already
                // did.
                if (!blnTransCerrada)
                {
                    DBManager.Transaction.Rollback(trans);
                }
                throw (new Exception(strError + " " + ex.Message));
            }
            // The sync log entry is written only after both transactions have succeeded, since
            // every failure path above throws before reaching here.
            GrabarBitacoraSync("ObtenerRutaInicial", "RutaInicial", "D");
            // The package dataset is compressed with the resolved route and user id, which
            // get_dataset_from_zip in ObtenerPaquete receives again when the device uploads.
            return zip_ds(ds, strRouteId, strUserId);
        }

        /// <summary>
        /// Errors from a single set are caught in its case and written to dtResult, while anything
        /// failing outside the loop rolls back the whole transaction and returns a zipped dataset
        /// holding one "ERR" row, so this method returns a zip instead of throwing.
        /// </summary>
        protected override byte[] ObtenerPaquete(byte[] zipppedFile, string strDsId, string strUserId, string strPassword,
            string strHhId, string strRouteId, string strSystemCompanyId, DateTime dtFechaRuta)
        {
            int trans = this.DBManager.Transaction.Begin();
            this.DBManager[trans].CreateCommand().CommandTimeout = 1200;
            try
            {
                // The device id is written to the route before validate_curr_hh checks it, so the
                // update and the check run in this order inside the same transaction.
                update_hh_id(strSystemCompanyId, strRouteId, strHhId);
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
                DatFechaRuta = dtFechaRuta;
                if (!this._objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                {
                    throw (new Exception("Este Dispositivo no coincide con esta Ruta"));
                }
                // DsData is an inherited field holding the uploaded tables; update_series,
                // update_route, update_vehicle and ObtenerPaqueteEstadoFactura read it, and the
                // finantials and route cases remove tables from it.
                DsData = get_dataset_from_zip(zipppedFile, strRouteId, strUserId);
                // The license check runs only when the upload carries a t_esfa_licenses table;
                // uploads without it skip the check.
                if (DsData.Tables.Contains("t_esfa_licenses"))
                {
                    Criptografia.CriptografiaServicio objCriptografia = new Criptografia.CriptografiaServicio();
                    objCriptografia.VerificarLicenciaSincronizacion(DsData.Tables["t_esfa_licenses"], strSystemCompanyId, strRouteId);
                }
                // Gathers one row per processed set, with the columns result_type, set_name,
                // description, package_id, status and date as filled in the catch below; it is
                // added to dsResult only after the loop.
                DataTable dtResult = CreateDtResult();
                DataSet dsResult = new DataSet();
                string strRouteId_, strSystemCompanyId_, strSupervisorId, strPriceListId, strLocationId, strWarehouseId;
                string strUserDb;
                // IdEmpresa and IdRuta take the values resolved from the user, while UsuarioDb is
                // looked up from the strSystemCompanyId argument and the later update and invoice
                // calls receive the strRouteId argument.
                get_route_values(ref strUserId, out strRouteId_, out strSystemCompanyId_, out strPriceListId, out strWarehouseId, out strLocationId, out strSupervisorId);
                strUserDb = DBManager.GetUserDB(strSystemCompanyId, -1);
                IdBodega = strWarehouseId;
                IdEmpresa = strSystemCompanyId_;
                IdListaPrecios = strPriceListId;
                IdRuta = strRouteId_;
                IdUsuarioRuta = strUserId;
                Ubicacion = strLocationId;
                UsuarioDb = strUserDb;
                IdSupervisor = strSupervisorId;


                // A set name matching no case is skipped and produces no result row; a missing
                // t_presets table makes the indexer return null, and the resulting exception goes
                // to the outer catch.
                foreach (DataRow dr in DsData.Tables["t_presets"].Rows)
                {
                    switch (dr["set_name"].ToString())
                    {
                        case "MovimientoDeInventario":
                            try
                            {
                                // The reference string must hold at least five '|'-separated
                                // parts; for "a|b|c|d|e" the call gets a, Ubicacion, b, IdRuta, c,
                                // user, company, warehouse, d, e, and fewer parts throw
                                // IndexOutOfRangeException, recorded as this set's error.
                                string[] arrReferencia = dr["references"].ToString().Split(Convert.ToChar("|"));
                                // This is the only call site in the method that passes true as the
                                // last argument of AgregarResultadoDePaquetes.
                                AgregarResultadoDePaquetes(DsData, ObtenerRequisicionDeInventario(arrReferencia[0], Ubicacion,
                                                                                arrReferencia[1], IdRuta, arrReferencia[2],
                                                                                strUserId, IdEmpresa, IdBodega,
                                                                                arrReferencia[3], arrReferencia[4])
                                    , ref dtResult, strDsId, ref dsResult, true);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "CodigosDeAutorizacion":
                            try
                            {
                                // A fresh dataset per set keeps each package's tables apart, so
                                // the same table name can be built again by a later preset row
                                // without a duplicate-name failure.
                                DataSet dsPaquete = new DataSet();
                                ObtenerPaqueteCodigoAutorizacion(ref dsPaquete);
                                AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "items":
                            try
                            {
                                DataSet dsPaquete = new DataSet();
                                ObtenerPaqueteProducto(ref dsPaquete);
                                AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "onlyitems":
                            try
                            {
                                DataSet dsPaquete = new DataSet();
                                ObtenerPaqueteSoloProductos(ref dsPaquete);
                                AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "customers":
                            try
                            {
                                DataSet dsPaquete = new DataSet();
                                ObtenerPaqueteCliente(ref dsPaquete);
                                AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "promos":

                            try
                            {
                                DataSet dsPaquete = new DataSet();
                                ObtenerPaquetePromo(ref dsPaquete);
                                AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "surveys":
                            try
                            {
                                DataSet dsPaquete = new DataSet();
                                ObtenerPaqueteEncuesta(ref dsPaquete);
                                AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "finantials":
                            try
                            {
                                // drRes is never added to dtResult; it only carries update_series'
                                // outcome, and the serie package is rebuilt only when that outcome
                                // is "MSG", while the finance package is always rebuilt.
                                DataRow drRes = dtResult.NewRow();
                                DataSet dsPaquete = new DataSet();
                                update_series(DsData, drRes);
                                if (drRes["result_type"].ToString() == "MSG")
                                    ObtenerPaqueteSerie(ref dsPaquete);
                                ObtenerPaqueteFinanza(ref dsPaquete);
                                // CanRemove returns false for a missing t_serie as well, so an
                                // upload without that table ends this set with the "Error al
                                // sobreescribir" message.
                                if (DsData.Tables.CanRemove(DsData.Tables["t_serie"]))
                                    DsData.Tables.Remove(DsData.Tables["t_serie"]);
                                else
                                    throw (new Exception("Error al sobreescribir tabal de series (ws)"));
                                AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "messages":
                            try
                            {
                                DataSet dsPaquete = new DataSet();
                                ObtenerPaqueteMensaje(ref dsPaquete);
                                AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "sale_goals":
                            try
                            {
                                DataSet dsPaquete = new DataSet();
                                ObtenerPaqueteObjetivo(ref dsPaquete);
                                AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "invoices":
                            try
                            {
                                // drRes only carries get_invoices' outcome; if the user row is
                                // missing, get_invoices returns without writing to it, result_type
                                // stays DBNull, converts to "", and the set is recorded as an
                                // error with an empty description.
                                DataRow drRes = dtResult.NewRow();
                                DataSet dsPaquete = new DataSet();
                                get_invoices(strRouteId, ref dsPaquete, drRes);
                                if (drRes["result_type"].ToString().Equals("MSG"))
                                {
                                    AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                                }
                                else
                                {
                                    AgregarResultadoDeErrorEnPaquete(new Exception(drRes["description"].ToString()), dr["set_name"].ToString(), strDsId, ref dtResult);
                                }
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "sale_orders":
                            try
                            {
                                // Same status-carrier pattern as invoices: anything other than
                                // "MSG" in drRes, including the untouched DBNull when no user row
                                // exists, becomes an error row carrying drRes' description.
                                DataRow drRes = dtResult.NewRow();
                                DataSet dsPaquete = new DataSet();
                                get_sale_orders(strRouteId, ref dsPaquete, drRes);
                                if (drRes["result_type"].ToString().Equals("MSG"))
                                {
                                    AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                                }
                                else
                                {
                                    AgregarResultadoDeErrorEnPaquete(new Exception(drRes["description"].ToString()), dr["set_name"].ToString(), strDsId, ref dtResult);
                                }
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "item_group":
                            try
                            {
                                DataSet dsPaquete = new DataSet();
                                ObtenerPaqueteGrupoProducto(ref dsPaquete);
                                AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "price_list":

                            try
                            {
                                DataSet dsPaquete = new DataSet();
                                ObtenerPaqueteListaPrecio(ref dsPaquete);
                                AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "filters":
                            try
                            {
                                DataSet dsPaquete = new DataSet();
                                ObtenerPaqueteFiltros(ref dsPaquete);
                                AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "privileges":
                            try
                            {
                                DataSet dsPaquete = new DataSet();
                                ObtenerPaquetePrivilegio(ref dsPaquete);
                                AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "route":
                            try
                            {
                                // guarda rutas
                                DataSet dsPaquete = new DataSet();
                                // The device's current date, week and trip id are read from the
                                // uploaded row before the route is updated and re-read from the
                                // server, so they can be copied onto the returned row; a DBNull
                                // curr_date fails the cast and an empty t_route fails the index,
                                // both ending as this set's error.
                                DateTime currentrouteDate = (DateTime)DsData.Tables["t_route"].Rows[0]["curr_date"];
                                object currentRouteWeek = DsData.Tables["t_route"].Rows[0]["curr_week"];
                                object idViaje = DsData.Tables["t_route"].Rows[0]["id_viaje"];

                                // actualiza los campos de la ruta
                                update_route(DsData);
                                // actualiza el codigo del carro en la ruta
                                update_vehicle(DsData);
                                // Regresa la ruta
                                ObtenerPaqueteRuta(ref dsPaquete);
                                // Only curr_date and id_viaje are added as columns, so the server
                                // t_route table must already contain curr_week for the next
                                // assignments to succeed.
                                dsPaquete.Tables["t_route"].Columns.Add("curr_date", typeof(DateTime));
                                dsPaquete.Tables["t_route"].Columns.Add("id_viaje");
                                dsPaquete.Tables["t_route"].Rows[0]["curr_date"] = currentrouteDate;
                                dsPaquete.Tables["t_route"].Rows[0]["curr_week"] = currentRouteWeek;
                                dsPaquete.Tables["t_route"].Rows[0]["id_viaje"] = idViaje;
                                // The returned route row always carries status "1", whatever
                                // status the server row held.
                                dsPaquete.Tables["t_route"].Rows[0]["status"] = "1";
                                // The uploaded t_route is removed from DsData before the results
                                // are merged; if removal is not allowed, an exception with the
                                // default message is recorded as this set's error.
                                if (DsData.Tables.CanRemove(DsData.Tables["t_route"]))
                                    DsData.Tables.Remove(DsData.Tables["t_route"]);
                                else
                                    throw new Exception();
                                AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "verificarEstadoFactura":
                            try
                            {
                                DataSet dsPaquete = new DataSet();
                                ObtenerPaqueteEstadoFactura(DsData, ref dsPaquete);
                                AgregarResultadoDePaquetes(DsData, dsPaquete, ref dtResult, strDsId, ref dsResult, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                    }
                }
                // The commit runs even when some sets recorded errors, so database changes made by
                // the sets that did succeed are kept.
                DBManager.Transaction.Commit(trans);
                // The result table goes in last, after all package tables
                // AgregarResultadoDePaquetes placed in dsResult.
                dsResult.Tables.Add(dtResult);
                return zip_ds(dsResult, strRouteId, strUserId);
            }
            catch (Exception ex)
            {
                // Any failure outside the per-set handlers undoes the whole transaction and
                // answers with one row: result_type "ERR", set_name "error", status "P" and the
                // exception message.
                DBManager.Transaction.Rollback(trans);
                DataTable dtResult = CreateDtResult();
                DataRow drResult = dtResult.NewRow();
                drResult["result_type"] = "ERR";
                drResult["set_name"] = "error";
                drResult["description"] = ex.Message;
                drResult["package_id"] = strDsId;
                drResult["status"] = "P";
                drResult["date"] = System.DateTime.Now;
                dtResult.Rows.Add(drResult);
                DataSet ds = new DataSet();
                ds.Tables.Add(dtResult);
                return zip_ds(ds, strRouteId, strUserId);
            }
        }

        #endregion Principal get and send information

        #region

        /// <summary>
        /// Campos para productos utilizados en paquetes
        /// </summary>
        /// <returns></returns>
        protected override string ObtenerCamposDeProducto()
        {
            // The select list ends without a trailing comma, so callers such as get_item can
            // append " from " directly; the #trim# markers are left in the text as-is, and this
            // method does no substitution.
            StringBuilder strSql = new StringBuilder();

            strSql.Append("  #trim#(c.producto_id) item_id,");
            strSql.Append("  c.producto_dsc description,");
            strSql.Append("  c.producto_ldsc large_description,");
            strSql.Append("  #trim#(c.familia_id) family_id ,");
            strSql.Append("  #trim#(c.familia_dsc) family_dsc,");
            strSql.Append("  c.familia_ldsc family_ldsc,");
            strSql.Append("  #trim#(c.marca_id) brand_id,");
            strSql.Append("  #trim#(c.marca_dsc) brand_dsc,");
            strSql.Append("  #trim#(c.sabor_id) flavor_id,");
            strSql.Append("  #trim#(c.sabor_dsc) flavor_dsc,");
            strSql.Append("  c.std2_familia_id std2_family_id,");
            strSql.Append("  c.std2_familia_dsc std2_family_dsc,");
            strSql.Append("  c.std2_familia_ldsc std2_family_ldsc,");
            strSql.Append("  c.std2_marca_id std2_brand_id,");
            strSql.Append("  c.std2_marca_dsc std2_brand_dsc,");
            strSql.Append("  c.pro_total_id pro_total_id,");
            strSql.Append("  c.pro_total_dsc pro_total_dsc,");
            strSql.Append("  #trim#(c.stock_um) stock_um ");

            return strSql.ToString();
        }

        /// <summary>
        /// Appends the customer columns to the caller's builder, which must already hold the select
        /// keyword; get_customers adds "select distinct" before calling and the from clause after
        /// it.
        /// </summary>
        protected override void ObtenerColumnasCliente(ref StringBuilder strSql)
        {
            strSql.Append("   #trim#(b.customer_id) customer_id,");
            strSql.Append("   #trim#(b.system_company_id) system_company_id,");
            strSql.Append("   #trim#(b.business_type_id) business_type_id,");
            strSql.Append("   b.level_id,");
            strSql.Append("   #trim#(b.group_id) group_id,");
            strSql.Append("   b.name,");
            strSql.Append("   b.company_name,");
            strSql.Append("   b.address,");
            strSql.Append("   b.zone,");
            strSql.Append("   b.colony,");
            strSql.Append("   b.village,");
            strSql.Append("   b.small_village,");
            strSql.Append("   b.canton,");
            strSql.Append("   b.phones,");
            strSql.Append("   #trim#(b.channel_id) channel_id,");
            strSql.Append("   b.credit_line,");
            strSql.Append("   b.e_mail,");
            strSql.Append("   b.mail_address,");
            strSql.Append("   b.birthday,");
            strSql.Append("   b.anniversary,");
            strSql.Append("   b.nit,");
            strSql.Append("   b.trade_name,");
            strSql.Append("   b.address2,");
            strSql.Append("   b.apply_discounts,");
            strSql.Append("   b.apply_advantages,");
            // ALL_INVOICE_DPI is returned under the name c_status, and further down DPI is
            // returned as contact_person, so the device sees these source columns under those
            // aliases.
            strSql.Append("   b.ALL_INVOICE_DPI c_status,");
            strSql.Append("   b.warehouse_id,");
            strSql.Append("   b.c_type,");
            strSql.Append("   b.show_sale_history,");
            strSql.Append("   b.price_list,");
            strSql.Append("   b.latitude,");
            strSql.Append("   b.longitude,");
            strSql.Append("   b.DPI contact_person,");
            strSql.Append("   b.fax,");
            strSql.Append("   b.discount,");
            strSql.Append("   b.cellular,");
            // Every customer row is sent with the constant new = '0'; barcode has no table alias
            // and ends the list without a comma.
            strSql.Append("   '0' new ,");
            strSql.Append("   barcode ");
        }

        /// <summary>
        /// Adds four tables built from the route context; since they join the shared dataset in
        /// ObtenerRutaInicial, their table names must not clash with any other package's names.
        /// </summary>
        protected override void ObtenerPaqueteListaPrecio(ref DataSet ds)
        {
            ds.Tables.Add(get_discount_price_x_date(UsuarioDb, IdListaPrecios, IdEmpresa, IdRuta));
            ds.Tables.Add(get_dates_discount(IdRuta));
            ds.Tables.Add(get_volume_discount(IdRuta));
            ds.Tables.Add(get_customer_discount(IdRuta));
        }

        /// <summary>
        /// Adds six tables; the first three query by company or route, and the last three come from
        /// methods that read the context properties themselves.
        /// </summary>
        protected override void ObtenerPaqueteFiltros(ref DataSet ds)
        {
            ds.Tables.Add(get_non_sale_reasons(IdEmpresa));
            ds.Tables.Add(get_print_x_route(IdRuta, IdEmpresa));
            ds.Tables.Add(get_business_type(IdEmpresa));
            ds.Tables.Add(ObtenerValidacionesFinDeDia());
            ds.Tables.Add(ObtenerFormatosDeImpresion());
            ds.Tables.Add(ObtenerConfiguraciones());
        }

        /// <summary>
        /// The base customer package comes first, then the per-customer messages; the catch
        /// rethrows a new Exception with only the message, so callers lose the original exception
        /// type and stack trace.
        /// </summary>
        protected override void ObtenerPaqueteCliente(ref DataSet ds)
        {
            base.ObtenerPaqueteCliente(ref ds);
            try
            {
                ObtenerMensajesXCliente(ref ds);
            }
            catch (Exception ex)
            {
                throw (new Exception(ex.Message));
            }
        }

        /// <summary>
        /// Returns one value per T_CONFIG item, taking the route's override when one exists: an
        /// item whose default is "N" with a route row of "Y" returns "Y", and with no route row it
        /// returns "N".
        /// </summary>
        protected override DataTable ObtenerConfiguraciones()
        {
            StringBuilder strSql = new StringBuilder();
            strSql.Append("SELECT ");
            strSql.Append("tc.SYSTEM_COMPANY_ID, ");
            strSql.Append("tc.item_id ITEM_ID, ");
            strSql.Append("ISNULL(tcxr.value, tc.value) VALUE ");
            // The subquery is filtered to the current route before the left join, so items with no
            // override still appear once, with a null route value that ISNULL replaces.
            strSql.Append("FROM T_CONFIG tc LEFT JOIN (SELECT * FROM T_CONFIG_X_ROUTE WHERE route_id = '" + EscaparSql(IdRuta) + "') tcxr ");
            strSql.Append("ON tc.item_id = tcxr.item_id ");
            return DBManager.GetDatatable(strSql.ToString(), false, "T_CONFIG", -1);
        }
        #endregion

        #region Métodos (privados)

        /// <summary>
        /// Builds a T_MESSAGE table of text messages for every customer on the current route,
        /// combining rows tagged 'OFERTAS' and 'INNOVACION' from two views in the company's user
        /// database.
        /// </summary>
        private void ObtenerMensajesXCliente(ref DataSet ds)
        {
            // Each text field is joined with CR LF line breaks and amounts are cast to
            // decimal(19,2) before becoming text, so a normal price of 10.5 shows as "Precio
            // Normal: Q.10.50".
            string strQuery =
                " SELECT a.[CUSTUMER_ID] as customer_id,  'OFERTAS' as message_type,  (trim(SKU) + CHAR(13) + CHAR(10)  + trim(DESCRIPTION) + CHAR(13) + CHAR(10)  + 'Precio Normal: Q.' + cast(cast(precio_normal as decimal(19,2)) as varchar) + CHAR(13) + CHAR(10)  + 'Precio Oferta: Q.' + cast(cast(default_unit_price as decimal(19,2)) as varchar) + CHAR(13) + CHAR(10)  + '    Descuento: Q.' + cast(cast(descuento as decimal(19,2)) as varchar)) as text  from " + DBManager.GetUserDB(IdEmpresa, -1)
                + ".[veldara_ofertas] a  join T_CUSTOMERS_X_T_ROUTE b on a.CUSTUMER_ID = b.CUSTOMER_ID  where b.ROUTE_ID = '" +
                EscaparSql(IdRuta) + "'  union all  SELECT a.[CUSTUMER_ID] as customer_id,  'INNOVACION' as message_type,  (trim(SKU) + CHAR(13) + CHAR(10)  + trim(DESCRIPTION) + CHAR(13) + CHAR(10)  + 'Precio: Q.' + cast(cast([DEFAULT_UNIT_PRICE] as decimal(19,2)) as varchar)) as text  from " + DBManager.GetUserDB(
                IdEmpresa, -1) + ".[veldara_innovaciones] a  join T_CUSTOMERS_X_T_ROUTE b on a.CUSTUMER_ID = b.CUSTOMER_ID  where b.ROUTE_ID = '" +
                EscaparSql(IdRuta) + "' ";

            ds.Tables.Add(DBManager.GetDatatable(strQuery, false, "T_MESSAGE", -1));
        }

        /// <summary>
        /// Doubles every single quote so the value can sit inside a quoted SQL literal, e.g. a'b
        /// becomes a''b; a null input returns null, and an empty string is returned unchanged.
        /// </summary>
        private static string EscaparSql(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }

        #endregion

        #region Métodos (sobreescritos)

        /// <summary>
        /// Reads from t_group2 but names the result t_group, so the device receives it under the
        /// t_group table name.
        /// </summary>
        protected override DataTable get_groups()
        {
            string strQuery = "select" +
                              " group_id," +
                              " level_id," +
                              " group_type_id," +
                              " level_id_2," +
                              " parent_group," +
                              " description" +
                              " from t_group2";
            return DBManager.GetDatatable(strQuery, false, "t_group", -1);
        }

        /// <summary>
        /// The route's customers joined to their customer record; distinct collapses repeated joins
        /// for the same customer, and the company text from DarEmpresasXRuta is appended straight
        /// after a.system_company_Id, so it must complete that condition.
        /// </summary>
        protected override DataTable get_customers(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder strSql = new StringBuilder();

            strSql.Append("   select distinct ");
            ObtenerColumnasCliente(ref strSql);
            strSql.Append("   from t_customers_x_t_route a, t_customer b");
            strSql.Append("   where a.customer_id = b.customer_id");
            strSql.Append("   and a.route_id = '" + EscaparSql(strRouteId) + "'");
            strSql.Append("   and a.system_company_Id ");
            strSql.Append(DarEmpresasXRuta(strRouteId, strSystemCompanyId));
            strSql.Append("  and b.system_company_Id = a.system_company_Id ");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_customer", -1);
        }

        /// <summary>
        /// Returns the route's visit schedule rows; the company condition comes from
        /// DarEmpresasXRuta as in get_customers, and every row starts with attended = 'N'.
        /// </summary>
        protected override DataTable get_customers_x_route(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder strSql = new StringBuilder();

            strSql.Append(" select");
            strSql.Append(" #trim#(customer_id) customer_id");
            strSql.Append(" , #trim#(route_id) route_id");
            strSql.Append(" , #trim#(system_company_Id) system_company_Id");
            strSql.Append(" , sync");
            strSql.Append(" , day_");
            strSql.Append(" , #trim#(week_) week_");
            strSql.Append(" , priority");
            strSql.Append(" , deactivate");
            strSql.Append(" , deactivate_comment");
            strSql.Append(",'N' attended  ");
            strSql.Append(" from t_customers_x_t_route");
            strSql.Append(" where route_id ='");
            strSql.Append(EscaparSql(strRouteId));
            strSql.Append("'");
            strSql.Append(" and system_company_Id ");
            strSql.Append(DarEmpresasXRuta(strRouteId, strSystemCompanyId));
            return DBManager.GetDatatable(strSql.ToString(), false, "t_customers_x_t_route", -1);
        }

        /// <summary>
        /// Selects the product columns from esfa_producto in the given user database schema; the
        /// query has no where clause, so every row of that view is returned as t_item.
        /// </summary>
        protected override DataTable get_item(string strDbUser, string strDiscountCode, string strLocationId,
            string strWarehouseId)
        {
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" select");
            // Campos del producto
            strSql.Append(ObtenerCamposDeProducto());

            strSql.Append(" from ");
            strSql.Append(strDbUser);
            strSql.Append(".esfa_producto c");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_item", -1);
        }

        /// <summary>
        /// Stock per product for one warehouse: the inner join drops products with no row for that
        /// warehouse, a null qty becomes 0 in both on_hand and initial_on_hand, and the other
        /// counters always start at 0.
        /// </summary>
        protected override DataTable get_item_x_warehouse(string strWarehouseId, string strLocationId, string strUserId,
            string strRouteId, string strsystemCompanyId)
        {
            StringBuilder strSql = new StringBuilder();

            strSql.Append(" select");
            strSql.Append(" ep.producto_id item_id,");
            strSql.Append(" epxu.warehouse_id,");
            strSql.Append(" epxu.location_id,");
            // The user id is written into every row as a quoted literal, so the caller's value is
            // escaped and placed in the select list itself.
            strSql.Append(" '" + EscaparSql(strUserId) + "' user_id,");
            strSql.Append(" isnull(epxu.qty, 0) on_hand,");
            strSql.Append(" 0 is_commited,");
            strSql.Append(" 0 counted,");
            strSql.Append(" 0 on_order,");
            strSql.Append(" 0 on_hand2,");
            strSql.Append(" 0 is_commited2,");
            strSql.Append(" isnull(epxu.qty, 0) initial_on_hand");
            strSql.Append(" from");
            strSql.Append(" " + DBManager.GetUserDB(strsystemCompanyId, -1) + ".esfa_producto ep INNER JOIN");
            strSql.Append(" (select * from " + DBManager.GetUserDB(strsystemCompanyId, -1) + ".esfa_producto_x_ubicacion");
            strSql.Append(" WHERE warehouse_id = '" + EscaparSql(strWarehouseId) + "' ) epxu");
            strSql.Append(" ON ep.producto_id = epxu.part_id");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_item_x_warehouse", -1);
        }

        /// <summary>
        /// Date-ranged discount rows for customers on the given route, matched by CARD_CODE against
        /// the route's customer ids.
        /// </summary>
        private DataTable get_dates_discount(string strRouteId)
        {
            StringBuilder strSql = new StringBuilder();
            strSql.Append(
                "SELECT a.ITEM_CODE, a.CARD_CODE, a.PRICE, a.DISCOUNT, a.DISC_TYPE, a.FROM_DATE, a.TO_DATE FROM T_DATES_DISCOUNT a JOIN T_CUSTOMERS_X_T_ROUTE b ON a.CARD_CODE = b.CUSTOMER_ID WHERE b.ROUTE_ID = '" +
                EscaparSql(strRouteId) + "'");
            return DBManager.GetDatatable(strSql.ToString(), false, "t_dates_discount", -1);
        }

        /// <summary>
        /// Volume discount rows for the route's customers; only this query renames ITEM_CODE to
        /// item_id.
        /// </summary>
        private DataTable get_volume_discount(string strRouteId)
        {
            StringBuilder strSql = new StringBuilder();
            strSql.Append(
                "SELECT a.ITEM_CODE item_id, a.CARD_CODE, a.PRICE, a.DISCOUNT, a.AMOUNT, a.FROM_DATE, a.TO_DATE FROM T_VOLUME_DISCOUNT a JOIN T_CUSTOMERS_X_T_ROUTE b ON a.CARD_CODE = b.CUSTOMER_ID WHERE b.ROUTE_ID = '" +
                EscaparSql(strRouteId) + "'");
            return DBManager.GetDatatable(strSql.ToString(), false, "t_volume_discount", -1);
        }

        /// <summary>
        /// Per-customer discount rows for the route's customers, including SLP_CODE, returned as
        /// t_customer_discount.
        /// </summary>
        private DataTable get_customer_discount(string strRouteId)
        {
            StringBuilder strSql = new StringBuilder();
            strSql.Append(
                "SELECT a.ITEM_CODE, a.CARD_CODE, a.PRICE, a.DISCOUNT, a.SLP_CODE FROM T_CUSTOMER_DISCOUNT a JOIN T_CUSTOMERS_X_T_ROUTE b ON a.CARD_CODE = b.CUSTOMER_ID WHERE b.ROUTE_ID = '" +
                EscaparSql(strRouteId) + "'");
            return DBManager.GetDatatable(strSql.ToString(), false, "t_customer_discount", -1);
        }

        /// <summary>
        /// Looks up the route user's vendedor_id and uses it to pull sale orders from the ERP
        /// views, adding four tables to dsData; with no user row it returns at once without
        /// touching dr, and tables added before a failure stay in dsData.
        /// </summary>
        protected override void get_sale_orders(string strRouteId, ref DataSet dsData, DataRow dr)
        {
            try
            {
                DataTable dt = DBManager.GetDatatable("select * from t_user where user_id = '" + EscaparSql(IdUsuarioRuta) + "'",
                    false, "t_user", -1);
                if (dt.Rows.Count <= 0) return;
                // The vendor id is escaped once here and then embedded in all four queries below.
                string vendId = EscaparSql(dt.Rows[0]["vendedor_id"].ToString());
                StringBuilder str = new StringBuilder();

                str.Append(" select doc_entry, system_company_Id, doc_num, doc_date, doc_due_date, card_code, card_name, address, ");
                str.Append(" doc_total, comments, series ");
                str.Append(" from " + DBManager.GetUserDB(IdEmpresa, -1) + ".v_sale_order_erp where TRIM(object_type) = '" +
                           vendId + "' ");
                dsData.Tables.Add(DBManager.GetDatatable(str.ToString(), false, "t_sale_order_history", -1));
                str.Length = 0;

                // base_line is returned under the name system_company_Id and the rows are matched
                // on base_type, while the header queries match on object_type.
                str.Append(" select b.base_line system_company_Id, b.doc_entry, b.item_code, b.description, b.quantity, b.price, b.line_total ");
                str.Append(" from " + DBManager.GetUserDB(IdEmpresa, -1) + ".v_sale_order_row_erp b ");
                str.Append(" where TRIM(b.base_type) = '" + vendId + "' ");
                dsData.Tables.Add(DBManager.GetDatatable(str.ToString(), false, "t_sale_order_history_row", -1));

                str = new StringBuilder();

                // The same headers are reshaped into the inventory list layout: card_code becomes
                // user_id, card_name user_name, doc_total is cast to text as serie_type, and every
                // row is sent with sync 'N'.
                str.Append(" select doc_entry, system_company_Id, doc_num, doc_date date_, card_code user_id, card_name user_name, CAST(doc_total as varchar) serie_type, series serie_id, 'N' sync ");
                str.Append(" from " + DBManager.GetUserDB(IdEmpresa, -1) + ".v_sale_order_erp where TRIM(object_type) = '" +
                           vendId + "' ");
                dsData.Tables.Add(DBManager.GetDatatable(str.ToString(), false, "t_inventory_list", -1));
                str.Length = 0;

                // The order rows reshaped as inventory list detail: price is sent as erp,
                // line_total as sold_qty, and system_company_Id is a fixed literal rather than a
                // column.
                str.Append(" select 'ZENRIFEN' system_company_Id, b.doc_entry, b.item_code item_id, b.description item_desc, b.quantity qty_product, b.price erp, b.line_total sold_qty");
                str.Append(" from " + DBManager.GetUserDB(IdEmpresa, -1) + ".v_sale_order_row_erp b ");
                str.Append(" where TRIM(b.base_type) = '" + vendId + "' ");
                dsData.Tables.Add(DBManager.GetDatatable(str.ToString(), false, "t_inventory_list_detail", -1));

                // A null dr means the caller wants no status; otherwise "MSG" with "Proceso
                // exitoso" signals success to the ObtenerPaquete cases.
                if (dr == null) return;
                dr["result_type"] = "MSG";
                dr["description"] = "Proceso exitoso";
                dr["date"] = System.DateTime.Now;
            }
            catch (Exception ex)
            {
                // On failure dr receives "ERR" and the exception text, which the sale_orders and
                // invoices cases turn into an error row.
                if (dr == null) return;
                dr["result_type"] = "ERR";
                dr["description"] = ex.Message;
                dr["date"] = System.DateTime.Now;
            }
        }

        /// <summary>
        /// Pulls ERP invoices whose ROUTE_ID equals the route user's vendedor_id into a t_invoice
        /// table; a missing user row returns early and leaves dr untouched.
        /// </summary>
        protected override void get_invoices(string strRouteId, ref DataSet dsData, DataRow dr)
        {
            try
            {
                DataTable dt = DBManager.GetDatatable("select * from t_user where user_id = '" + EscaparSql(IdUsuarioRuta) + "'",
                    false, "t_user", -1);
                if (dt.Rows.Count <= 0) return;
                string vendId = EscaparSql(dt.Rows[0]["vendedor_id"].ToString());
                StringBuilder strSql = new StringBuilder();

                // Fields the ERP table lacks are filled with constants: doc_entry doubles as
                // doc_num, ref2 is 'ERP', canceled and printed are 'N', sync is 'Y', serie_type is
                // 'IN', and the discount and tax amounts are 0.
                strSql.Append(" select b.doc_entry, 'ZENRIFEN' system_company_Id, b.doc_entry doc_num, b.doc_type,  ");
                strSql.Append(" b.doc_date,   b.doc_due_date, b.card_code, b.card_name,   b.address, b.doc_total,  ");
                strSql.Append(" b.paid_to_date, 'ERP' as ref2, b.comments, b.slp_code, 'N' canceled, 'N' printed, ");
                strSql.Append(" b.series, 'Y' as sync, 'IN' as serie_type, 0 disc_sum, 0 vat_sum, 0 disc_percent ");
                strSql.Append(" from " + DBManager.GetUserDB(IdEmpresa, -1) + ".t_invoice_erp b ");
                strSql.Append(" WHERE TRIM(b.ROUTE_ID) = '" + vendId + "' ");

                dsData.Tables.Add(DBManager.GetDatatable(strSql.ToString(), false, "t_invoice", -1));

                // As in get_sale_orders, a non-null dr gets "MSG" on success and "ERR" with the
                // exception message in the catch.
                if (dr == null) return;
                dr["result_type"] = "MSG";
                dr["description"] = "Proceso exitoso";
                dr["date"] = System.DateTime.Now;
            }
            catch (Exception ex)
            {
                if (dr == null) return;
                dr["result_type"] = "ERR";
                dr["description"] = ex.Message;
                dr["date"] = System.DateTime.Now;
            }
        }

        #endregion
    }
}
