/*
 * Serves a route-sales handheld over an ASMX web service by overriding the WsEsfa3 base.
 * ObtenerRutaInicial builds the first full download for a route and binds the device id to it,
 * while ObtenerPaquete unzips a device upload and answers each requested set with a fresh package
 * or an error row. Both entry points first resolve the route's company, warehouse, price list,
 * location, database user and supervisor into inherited fields such as IdRuta, IdEmpresa and
 * IdBodega. The loaders and query builders below read those fields rather than parameters, so they
 * must run only after that assignment. Results travel as DataSet tables that zip_ds compresses
 * together with the route and user ids.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Services;
using Cytenor.Data;
using System.Text;
using System.Threading;
using System.Globalization;
using EsfaServicio.Criptografia;
using EsfaServicio.WebServices;
using System.ComponentModel;
using System.Configuration;
using System.Net.Security;

namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// Registered as an ASMX service that conforms to WS-I Basic Profile 1.1. Every non-private
    /// member shown overrides a WsEsfa3 member. The private helpers at the end serve those
    /// overrides.
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3DordaVo : WsEsfa3
    {
        /*RutaInicial*******************************************************/
        protected override byte[] ObtenerRutaInicial(string strUserId, string strPassword, string strHhId)
        {
            // Sets es-GT on the request thread so that any culture-dependent formatting or parsing
            // in the steps below uses that culture's conventions for dates and numbers.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            // This transaction covers the route lookup, the series check and all ten package
            // loaders. It is committed once, after the last loader and before the device-binding
            // step starts.
            int intTrans = DBManager.Transaction.Begin();
            // CommandTimeout is in seconds, so 1200 allows 20 minutes on the command created from
            // this transaction's connection.
            DBManager[intTrans].CreateCommand().CommandTimeout = 1200;

            // An initial load dates the route with the server clock. ObtenerPaquete instead takes
            // the date sent by the device.
            DatFechaRuta = DateTime.Now;
            DataSet dsRute = new DataSet();
            string strLocation;
            String strRouteId;
            // strCommand holds the name of the step in progress and is prefixed to any error
            // message. For example, a failure inside ObtenerPaqueteCliente reaches the caller as
            // "obtenerPaqueteCliente " followed by the original message.
            string strCommand = "";
            // blnTransConfirmada becomes true right after the first commit, so the outer catch
            // does not try to roll back a transaction that has already been committed.
            bool blnTransConfirmada = false;

            try
            {
                strCommand = "get_route_values";
                String strSystemCompanyId;
                String strPriceListId;
                String strWarehouseId;
                String strSupervisorId;

                // strUserId is passed by ref, so get_route_values may replace it. The possibly
                // replaced value is what gets stored in IdUsuarioRuta and later passed to zip_ds.
                get_route_values(ref strUserId,
                out strRouteId,
                out strSystemCompanyId,
                out strPriceListId,
                out strWarehouseId,
                out strLocation,
                out strSupervisorId);

                strCommand = "verify_route_values";
                // Creates the route's document number series when they are absent. This must
                // happen before the finance loader, which ships the series to the device.
                VerificarRuta(strRouteId);

                // The device id is encrypted first, and the license is checked against that
                // encrypted form for the resolved company and route. Any exception raised here
                // aborts the load through the outer catch.
                CriptografiaServicio objCrip = new CriptografiaServicio();
                string strHhIdEncriptado = objCrip.Encriptar(strHhId);
                objCrip.VerificaLicencia(strHhIdEncriptado, strSystemCompanyId, strRouteId);

                StringBuilder strQryOne = new StringBuilder();
                // Cleared so that a failure in GetUserDB reaches the caller with an empty prefix,
                // as " " plus the message.
                strCommand = "";
                string strDbUser;
                strDbUser = DBManager.GetUserDB(strSystemCompanyId);

                // These shared fields feed every ObtenerPaquete* loader and every query builder.
                // They must be assigned before the first loader runs, or the loaders would query
                // with values left from an earlier call or with null.
                IdBodega = strWarehouseId;
                IdEmpresa = strSystemCompanyId;
                IdListaPrecios = strPriceListId;
                IdRuta = strRouteId;
                IdUsuarioRuta = strUserId;
                Ubicacion = strLocation;
                UsuarioDb = strDbUser;
                IdSupervisor = strSupervisorId;

                // Each loader adds its tables to the same dsRute. If two loaders produced tables
                // with the same name, DataSet.Tables.Add would throw DuplicateNameException and
                // abort the whole download.
                strCommand = "obtenerPaqueteProducto";
                ObtenerPaqueteProducto(ref dsRute);

                strCommand = "obtenerPaqueteCliente";
                ObtenerPaqueteCliente(ref dsRute);

                strCommand = "obtenerPaquetePromo";
                ObtenerPaquetePromo(ref dsRute);

                strCommand = "ObtenerPaqueteSerie";
                ObtenerPaqueteSerie(ref dsRute);

                strCommand = "ObtenerPaqueteFinanza";
                ObtenerPaqueteFinanza(ref dsRute);

                strCommand = "ObtenerPaqueteGrupoProducto";
                ObtenerPaqueteGrupoProducto(ref dsRute);

                strCommand = "ObtenerPaqueteListaPrecio";
                ObtenerPaqueteListaPrecio(ref dsRute);

                strCommand = "obtenerPaqueteFiltros";
                ObtenerPaqueteFiltros(ref dsRute);

                strCommand = "obtenerPaquetePrivilegio";
                ObtenerPaquetePrivilegio(ref dsRute);

                strCommand = "obtenerPaqueteRuta";
                ObtenerPaqueteRuta(ref dsRute);

                // The read transaction is committed here, before device binding. A binding failure
                // after this point therefore only rolls back intTransUpdate.
                DBManager.Transaction.Commit(intTrans);
                blnTransConfirmada = true;

                strCommand = "Me.DBManager.Transaction.Begin()";
                // A separate transaction handles binding the handheld id to the route. It is
                // committed only when the check and the update both succeed.
                int intTransUpdate = DBManager.Transaction.Begin();
                try
                {
                    // The query yields 1 when the route exists for this company and either has no
                    // device yet or already holds this same device. Each value is quote-escaped
                    // before being spliced in.
                    strQryOne.Append("select  1  from T_ROUTE  rut ");
                    strQryOne.Append("where rut.ROUTE_ID ='");
                    strQryOne.Append(EscaparSql(strRouteId));
                    strQryOne.Append("' ");
                    strQryOne.Append("and system_company_Id = '");
                    strQryOne.Append(EscaparSql(strSystemCompanyId));
                    strQryOne.Append("' ");
                    strQryOne.Append("and (HH_ID is null or HH_ID ='");
                    strQryOne.Append(EscaparSql(strHhId));
                    strQryOne.Append("') ");
                    // Any result other than "1", including no row at all, means the route belongs
                    // to another device and leads to the mismatch exception.
                    if (DBManager.GetString(strQryOne.ToString(), intTransUpdate) == "1")
                    {
                        // The builder is emptied and reused for the update statement.
                        strQryOne.Length = 0;

                        // The update writes HH_ID even when it already equals strHhId. This keeps
                        // the affected-row check below uniform for both the first binding and a
                        // repeat binding.
                        strQryOne.Append("update T_ROUTE ");
                        strQryOne.Append("set HH_ID  =  '");
                        strQryOne.Append(EscaparSql(strHhId));
                        strQryOne.Append("'");
                        strQryOne.Append("where ROUTE_ID ='");
                        strQryOne.Append(EscaparSql(strRouteId));
                        strQryOne.Append("' ");
                        strQryOne.Append("and system_company_Id = '");
                        strQryOne.Append(EscaparSql(strSystemCompanyId));
                        strQryOne.Append("' ");

                        strCommand = "update T_ROUTE ";
                        // Exactly one row must change. A count of 0 or more than 1 is reported as
                        // "Acceso Denegado!" and rolls back the binding.
                        if (DBManager.ExecuteUpdate(strQryOne.ToString(), intTransUpdate) != 1)
                        {
                            throw new System.Exception("Acceso Denegado!");
                        }

                    }
                    else
                    {
                        // A device mismatch surfaces with both prefixes. The inner catch produces
                        // "Me.DBManager.Transaction.Begin() Este Dispositivo…", and the outer
                        // catch prepends the same step name again.
                        throw new System.Exception("Este Dispositivo no coincide con esta Ruta");
                    }

                    DBManager.Transaction.Commit(intTransUpdate);
                }
                catch (System.Exception ex)
                {
                    // The binding is undone, and the error is rethrown with the current step name
                    // in front.
                    DBManager.Transaction.Rollback(intTransUpdate);
                    throw new System.Exception(strCommand + " " + ex.Message);
                }
            }
            catch (System.Exception ex)
            {
                // The read transaction is rolled back only if it was not yet committed. Once
                // blnTransConfirmada is true, only the binding transaction has anything left to
                // undo.
                if (!blnTransConfirmada)
                    DBManager.Transaction.Rollback(intTrans);
                throw new System.Exception(strCommand + " " + ex.Message);
            }
            // These lines run only when both transactions have committed. Every failure path above
            // throws before reaching them, so nothing is logged or returned for a failed load.
            GrabarBitacoraSync("ObtenerRutaInicial", "RutaInicial", "D");
            return zip_ds(dsRute, strRouteId, strUserId);
        }

        /*ObtenerPaquete****************************************************/
        protected override byte[] ObtenerPaquete(
            byte[] zipppedFile,
            string strDsId, string strUserId, string strPassword, string strHhId, string strRouteId, string strSystemCompanyId, DateTime dtFechaRuta)
        {
            // One transaction spans the whole upload. Sets that fail individually are still turned
            // into error rows and do not stop it from being committed.
            int intTrans = DBManager.Transaction.Begin();
            DBManager[intTrans].CreateCommand().CommandTimeout = 1200;
            try
            {

                // The device id is written for the route before validate_curr_hh runs. The
                // validation therefore sees the state after update_hh_id.
                update_hh_id(strSystemCompanyId, strRouteId, strHhId);
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
                // Unlike the initial load, the route date comes from the device. It is the value
                // behind DatFechaRuta for any later step that reads it.
                DatFechaRuta = dtFechaRuta;
                if (_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId) == false)
                    throw new Exception("Este Dispositivo no coincide con esta Ruta");
                // The upload is unzipped into the inherited DsData, which the per-set handlers
                // read and, for the route and finance sets, modify.
                DsData = get_dataset_from_zip(zipppedFile, strRouteId, strUserId);

                // The sync license check only runs when the device sent a t_esfa_licenses table.
                // An upload without it skips the check.
                if (DsData.Tables.Contains("t_esfa_licenses"))
                {
                    CriptografiaServicio objCrip = new CriptografiaServicio();
                    objCrip.VerificarLicenciaSincronizacion(DsData.Tables["t_esfa_licenses"], strSystemCompanyId, strRouteId);
                }

                // dtResult collects one status row per processed set. dsTemp collects the reply
                // tables and is zipped back to the device at the end.
                DataTable dtResult = CreateDtResult();
                DataSet dsTemp = new DataSet();

                String strRoutId;
                String strCompanyId;
                String strListaPrecios;
                String strBodegaId;
                String strLocation;
                String strSupervisorId;

                // The route values are resolved again from the user so that the shared fields
                // match this request before any handler runs.
                get_route_values(ref strUserId,
                    out strRoutId,
                    out strCompanyId,
                    out strListaPrecios,
                    out strBodegaId,
                    out strLocation,
                    out strSupervisorId);

                string strDbUser;
                strDbUser = DBManager.GetUserDB(strSystemCompanyId);
                IdBodega = strBodegaId;
                IdEmpresa = strCompanyId;
                IdListaPrecios = strListaPrecios;
                IdRuta = strRoutId;
                IdUsuarioRuta = strUserId;
                Ubicacion = strLocation;
                UsuarioDb = strDbUser;
                IdSupervisor = strSupervisorId;

                // DsData.Tables returns null for a missing table, so an upload without t_presets
                // fails on .Rows. The outer catch then turns that into a single ERR reply.
                foreach (DataRow dr in DsData.Tables["t_presets"].Rows)
                {
                    // Each set runs in its own try, so one failing set adds an error row and the
                    // loop moves on to the next. A set_name that matches no case is skipped and
                    // produces no result row.
                    switch (dr["set_name"].ToString())
                    {

                        case "MovimientoDeInventario":
                            try
                            {
                                string[] references;
                                // references must hold at least five '|'-separated parts. For
                                // example, "A|B|C|D|E" fills references[0] through references[4].
                                // With fewer parts, the index throws and the set becomes an error
                                // row.
                                references = dr["references"].ToString().Split(Convert.ToChar("|"));
                                // This is the only call that passes true as the last argument.
                                // Every other set passes false.
                                AgregarResultadoDePaquetes(DsData, ObtenerRequisicionDeInventario(references[0], Ubicacion, references[1], IdRuta, references[2], strUserId,
                                    IdEmpresa, IdBodega, references[3], references[4]), ref dtResult, strDsId, ref dsTemp, true);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "CodigosDeAutorizacion":
                            try
                            {
                                // Authorization codes are loaded into a fresh DataSet and merged
                                // into the reply like the other sets.
                                DataSet dsTempCodAu = new DataSet();
                                ObtenerPaqueteCodigoAutorizacion(ref dsTempCodAu);
                                AgregarResultadoDePaquetes(DsData, dsTempCodAu, ref dtResult, strDsId, ref dsTemp, false);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        // Three item variants exist. "items" sends the full product package,
                        // "onlyitems" sends just products, and "onlystock" sends just inventory,
                        // so the device can refresh part of the catalogue.
                        case "items":
                            try
                            {
                                DataSet dsItems = new DataSet();
                                ObtenerPaqueteProducto(ref dsItems);
                                AgregarResultadoDePaquetes(DsData, dsItems, ref dtResult, strDsId, ref dsTemp, false);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "onlyitems":
                            try
                            {
                                DataSet dsItems = new DataSet();
                                ObtenerPaqueteSoloProductos(ref dsItems);
                                AgregarResultadoDePaquetes(DsData, dsItems, ref dtResult, strDsId, ref dsTemp, false);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "onlystock":
                            try
                            {
                                DataSet dsItems = new DataSet();
                                ObtenerPaqueteSoloInventario(ref dsItems);
                                AgregarResultadoDePaquetes(DsData, dsItems, ref dtResult, strDsId, ref dsTemp, false);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        // Customers, promos, surveys and messages each reload their package the
                        // same way: into a new DataSet that is merged into the reply.
                        case "customers":
                            try
                            {
                                DataSet dsClientes = new DataSet();
                                ObtenerPaqueteCliente(ref dsClientes);
                                AgregarResultadoDePaquetes(DsData, dsClientes, ref dtResult, strDsId, ref dsTemp, false);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "promos":
                            try
                            {
                                DataSet dsPromos = new DataSet();
                                ObtenerPaquetePromo(ref dsPromos);
                                AgregarResultadoDePaquetes(DsData, dsPromos, ref dtResult, strDsId, ref dsTemp, false);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "surveys":
                            try
                            {
                                DataSet dsEncuestas = new DataSet();
                                ObtenerPaqueteEncuesta(ref dsEncuestas);
                                AgregarResultadoDePaquetes(DsData, dsEncuestas, ref dtResult, strDsId, ref dsTemp, false);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "finantials":
                            try
                            {
                                // drFinatials is never added to dtResult. It only receives the
                                // outcome of update_series, which writes into its result_type and
                                // description columns.
                                DataRow drFinatials = dtResult.NewRow();
                                DataSet dsFinantial = new DataSet();
                                update_series(DsData, drFinatials);
                                // The series package is included only when update_series reports
                                // "MSG". The finance package is sent either way.
                                if (drFinatials["result_type"].ToString() == "MSG")
                                    ObtenerPaqueteSerie(ref dsFinantial);
                                ObtenerPaqueteFinanza(ref dsFinantial);
                                // The uploaded t_serie table is removed from DsData before
                                // merging, so AgregarResultadoDePaquetes no longer sees it. If
                                // removal is not allowed, the set fails with a series-overwrite
                                // error.
                                if (DsData.Tables.CanRemove(DsData.Tables["t_serie"]))
                                    DsData.Tables.Remove(DsData.Tables["t_serie"]);
                                else
                                    throw new Exception("Error al sobreescribir tabal de series (ws)");
                                AgregarResultadoDePaquetes(DsData, dsFinantial, ref dtResult, strDsId, ref dsTemp, false);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "messages":
                            try
                            {
                                DataSet dsMensajes = new DataSet();
                                ObtenerPaqueteMensaje(ref dsMensajes);
                                AgregarResultadoDePaquetes(DsData, dsMensajes, ref dtResult, strDsId, ref dsTemp, false);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        // Sale goals are rebuilt from the server and sent as a fresh package.
                        case "sale_goals":
                            try
                            {
                                DataSet dsObjetivo = new DataSet();
                                ObtenerPaqueteObjetivo(ref dsObjetivo);
                                AgregarResultadoDePaquetes(DsData, dsObjetivo, ref dtResult, strDsId, ref dsTemp, false);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "invoices":
                            try
                            {
                                // get_invoices writes its outcome into drInvoice, a row that is
                                // only read and never added to dtResult.
                                DataRow drInvoice = dtResult.NewRow();
                                DataSet dsInvoice = new DataSet();
                                get_invoices(strRouteId, ref dsInvoice, drInvoice);
                                // "MSG" means success and the invoice package is merged. Any other
                                // type turns the row's description into an exception, so it is
                                // recorded like any failed set.
                                if (drInvoice["result_type"].ToString().Equals("MSG"))
                                {
                                    AgregarResultadoDePaquetes(DsData, dsInvoice, ref dtResult, strDsId, ref dsTemp, false);
                                }
                                else
                                {
                                    AgregarResultadoDeErrorEnPaquete(new System.Exception(drInvoice["description"].ToString()), dr["set_name"].ToString(), strDsId, ref dtResult);
                                }
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "sale_orders":
                            try
                            {
                                DataRow drSale = dtResult.NewRow();
                                DataSet dsResult = new DataSet();
                                // This follows the same pattern as invoices: the outcome row
                                // decides between merging the sale order package and recording its
                                // description as an error.
                                get_sale_orders(strRouteId, ref dsResult, drSale);
                                if (drSale["result_type"].ToString().Equals("MSG"))
                                {
                                    AgregarResultadoDePaquetes(DsData, dsResult, ref dtResult, strDsId, ref dsTemp, false);
                                }
                                else
                                {
                                    AgregarResultadoDeErrorEnPaquete(new System.Exception(drSale["description"].ToString()), dr["set_name"].ToString(), strDsId, ref dtResult);
                                }
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        // Item groups, price lists, filters and privileges simply reload their
                        // packages into a new DataSet.
                        case "item_group":
                            try
                            {
                                DataSet dsRes = new DataSet();
                                ObtenerPaqueteGrupoProducto(ref dsRes);
                                AgregarResultadoDePaquetes(DsData, dsRes, ref dtResult, strDsId, ref dsTemp, false);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "price_list":
                            try
                            {
                                DataSet dsRes = new DataSet();
                                ObtenerPaqueteListaPrecio(ref dsRes);
                                AgregarResultadoDePaquetes(DsData, dsRes, ref dtResult, strDsId, ref dsTemp, false);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "filters":
                            try
                            {
                                DataSet dsRes = new DataSet();
                                ObtenerPaqueteFiltros(ref dsRes);
                                AgregarResultadoDePaquetes(DsData, dsRes, ref dtResult, strDsId, ref dsTemp, false);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "privileges":
                            try
                            {
                                DataSet dsRes = new DataSet();
                                ObtenerPaquetePrivilegio(ref dsRes);
                                AgregarResultadoDePaquetes(DsData, dsRes, ref dtResult, strDsId, ref dsTemp, false);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        case "route":
                            try
                            {
                                // This dsRute is local to the route case and is unrelated to the
                                // initial-load DataSet.
                                DataSet dsRute = new DataSet();
                                // The device's curr_date, curr_week and id_viaje are read from the
                                // first uploaded route row before update_route and update_vehicle
                                // run. An empty t_route table, or a DBNull curr_date that fails
                                // the DateTime cast, turns the set into an error row.
                                DateTime dtCurrDate = (DateTime)DsData.Tables["t_route"].Rows[0]["curr_date"];
                                object curr_week = DsData.Tables["t_route"].Rows[0]["curr_week"];
                                object id_viaje = DsData.Tables["t_route"].Rows[0]["id_viaje"];
                                update_route(DsData);
                                update_vehicle(DsData);
                                // ObtenerPaqueteRuta also writes a sync log entry each time it
                                // runs.
                                ObtenerPaqueteRuta(ref dsRute);
                                // curr_date and id_viaje are added as new columns. curr_week is
                                // assigned without being added, so the route table built by
                                // ObtenerPaqueteRuta must already contain that column.
                                dsRute.Tables["t_route"].Columns.Add("curr_date", typeof(DateTime));
                                dsRute.Tables["t_route"].Columns.Add("id_viaje");
                                dsRute.Tables["t_route"].Rows[0]["curr_date"] = dtCurrDate;
                                dsRute.Tables["t_route"].Rows[0]["curr_week"] = curr_week;
                                dsRute.Tables["t_route"].Rows[0]["id_viaje"] = id_viaje;
                                // Status "1" is stamped on the returned route row regardless of
                                // its stored value.
                                dsRute.Tables["t_route"].Rows[0]["status"] = "1";

                                // The uploaded t_route table is removed from DsData before
                                // merging, as the finance set does with t_serie. If removal is not
                                // allowed, a bare exception makes this set an error row.
                                if (DsData.Tables.CanRemove(DsData.Tables["t_route"]))
                                    DsData.Tables.Remove(DsData.Tables["t_route"]);
                                else
                                    throw new System.Exception();

                                AgregarResultadoDePaquetes(DsData, dsRute, ref dtResult, strDsId, ref dsTemp, false);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        // Invoice status checks read the uploaded DsData to build their reply
                        // package.
                        case "verificarEstadoFactura":
                            try
                            {
                                DataSet dsFactura = new DataSet();
                                ObtenerPaqueteEstadoFactura(DsData, ref dsFactura);
                                AgregarResultadoDePaquetes(DsData, dsFactura, ref dtResult, strDsId, ref dsTemp, false);
                            }
                            catch (System.Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                    }
                }
                // The commit runs after the loop even if some sets failed, because those failures
                // were already caught and recorded as rows.
                DBManager.Transaction.Commit(intTrans);
                // The status table is added last, after every set's tables are in dsTemp.
                dsTemp.Tables.Add(dtResult);
                return zip_ds(dsTemp, strRouteId, strUserId);
            }
            catch (System.Exception ex)
            {
                // Any failure outside the per-set handlers rolls back everything and is answered
                // with a package instead of an exception. Examples are device validation, unzip,
                // license check, a missing t_presets table or the commit itself.
                DBManager.Transaction.Rollback(intTrans);
                // The reply holds one row with result_type "ERR", set_name "error", the exception
                // message, the package id, status "P" and the server time.
                DataTable dt = CreateDtResult();
                DataRow dtr = dt.NewRow();

                dtr["result_type"] = "ERR";
                dtr["set_name"] = "error";
                dtr["description"] = ex.Message;
                dtr["package_id"] = strDsId;
                dtr["status"] = "P";
                dtr["date"] = DateTime.Now;

                dt.Rows.Add(dtr);

                DataSet ds = new DataSet();
                ds.Tables.Add(dt);
                // The error reply is zipped with the same route and user ids as a normal reply.
                return zip_ds(ds, strRouteId, strUserId);

            }
        }

        /// <summary>
        /// Returns only a column list, with no SELECT or FROM, and get_item splices it in between
        /// those words. Every column except the last ends in a comma, so appending a column means
        /// adding a comma to the current last one.
        /// </summary>
        protected override string ObtenerCamposDeProducto()
        {
            StringBuilder strQry = new StringBuilder();
            strQry.Append("  #trim#(c.producto_id) item_id,");
            strQry.Append("  c.producto_dsc description,");
            strQry.Append("  c.producto_ldsc large_description,");
            strQry.Append("  #trim#(c.familia_id) family_id ,");
            strQry.Append("  #trim#(c.familia_dsc) family_dsc,");
            strQry.Append("  c.familia_ldsc family_ldsc,");
            strQry.Append("  #trim#(c.marca_id) brand_id,");
            strQry.Append("  #trim#(c.marca_dsc) brand_dsc,");
            strQry.Append("  #trim#(c.sabor_id) flavor_id,");
            strQry.Append("  #trim#(c.sabor_dsc) flavor_dsc,");
            strQry.Append("  c.std2_familia_id std2_family_id,");
            strQry.Append("  c.std2_familia_dsc std2_family_dsc,");
            strQry.Append("  c.std2_familia_ldsc std2_family_ldsc,");
            strQry.Append("  c.std2_marca_id std2_brand_id,");
            strQry.Append("  c.std2_marca_dsc std2_brand_dsc,");
            strQry.Append("  c.pro_total_id pro_total_id,");
            strQry.Append("  c.pro_total_dsc pro_total_dsc,");
            strQry.Append("  #trim#(c.stock_um) stock_um ");
            return strQry.ToString();
        }
        /// <summary>
        /// Returns T_CONFIG with each VALUE overridden in order of priority: a warehouse-derived
        /// value wins, then a route-specific value, then the global one. For example, FEL_Telefonos
        /// takes the warehouse's Building field when present, otherwise the T_CONFIG_X_ROUTE value
        /// for IdRuta, otherwise tc.value.
        /// </summary>
        protected override System.Data.DataTable ObtenerConfiguraciones()
        {
            StringBuilder strQry = new StringBuilder();
            strQry.Append("SELECT ");
            strQry.Append("    tc.SYSTEM_COMPANY_ID,  ");
            strQry.Append("    tc.item_id ITEM_ID, ");
            strQry.Append("    ISNULL(ISNULL(tcxp.value, tcxr.value), tc.value) VALUE  ");
            strQry.Append("FROM T_CONFIG tc ");
            strQry.Append("LEFT JOIN ( ");
            // The warehouse columns are first turned into item/value rows so they can be joined on
            // item_id like ordinary config entries.
            strQry.Append("        SELECT 'DORDAVO' SYSTEM_COMPANY_ID, VALUE, ITEM_ID FROM ");
            strQry.Append("        (select ");
            // UNPIVOT needs all of its source columns to share one type, hence the common
            // NCHAR(200). That type pads every value to 200 characters. FEL_Bodega is selected but
            // not listed in the UNPIVOT, so it never becomes a row.
            strQry.Append("        CONVERT(NCHAR(200), WhsCode) FEL_Bodega,  ");
            // The address is built from street, country name and city. Under SQL Server's default
            // null concatenation, one null part makes the whole address null, and UNPIVOT then
            // drops the row so the route or global value is used.
            strQry.Append("        CONVERT(NCHAR(200), (a.Street + ', ' + c.Name + ', ' + a.City)) FEL_Direccion, ");
            strQry.Append("        CONVERT(NCHAR(200), a.TaxOffice) FEL_CodigoEstablecimiento, ");
            strQry.Append("        CONVERT(NCHAR(200), a.Building) FEL_Telefonos, ");
            strQry.Append("        CONVERT(NCHAR(200), b.Location) FEL_NombreSucursal ");
            // The external database name comes from the DBSAP app setting and is spliced into the
            // query as written. The warehouse record is read from there, joined to its location
            // and country.
            strQry.Append("       from " + ConfigurationManager.AppSettings["DBSAP"] + ".dbo.OWHS a join " + ConfigurationManager.AppSettings["DBSAP"] + ".dbo.OLCT b on a.Location = b.Code JOIN " + ConfigurationManager.AppSettings["DBSAP"] + ".dbo.OCRY c ON a.Country = c.Code ");
            // Filters to the warehouse in IdBodega, so that field must already be set.
            strQry.Append("   where WhsCode = '" + EscaparSql(IdBodega) + "') AS SourceTable ");
            strQry.Append("UNPIVOT (VALUE ");
            strQry.Append("    FOR ITEM_ID IN( ");
            strQry.Append("    FEL_Direccion, ");
            strQry.Append("    FEL_CodigoEstablecimiento, ");
            strQry.Append("    FEL_Telefonos, ");
            strQry.Append("    FEL_NombreSucursal)) as o) tcxp ON tc.item_id = tcxp.item_id ");
            // Route overrides come from T_CONFIG_X_ROUTE for IdRuta. Items with no override leave
            // tcxr null and fall through to tc.value.
            strQry.Append("LEFT JOIN (SELECT * FROM T_CONFIG_X_ROUTE WHERE route_id = '" + EscaparSql(IdRuta) + "') tcxr ON tc.item_id = tcxr.item_id ");
            return DBManager.GetDatatable(strQry.ToString(), false, "T_CONFIG", -1);
        }
        /// <summary>
        /// The price list package holds two tables: date-based discounted prices for the current
        /// company, price list and route, and the per-customer discounts.
        /// </summary>
        protected override void ObtenerPaqueteListaPrecio(ref DataSet ds)
        {
            ds.Tables.Add(get_discount_price_x_date(UsuarioDb, IdListaPrecios, IdEmpresa, IdRuta));
            ds.Tables.Add(get_customer_discount(IdRuta));
        }
        /// <summary>
        /// Adds six tables to ds. The configuration table from ObtenerConfiguraciones is added last
        /// and depends on IdBodega and IdRuta.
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
        /// Adds nine finance tables, scoped by IdEmpresa and, for banks, customer taxes and route
        /// accounts, by IdRuta.
        /// </summary>
        protected override void ObtenerPaqueteFinanza(ref DataSet ds)
        {
            ds.Tables.Add(get_banks(IdEmpresa, IdRuta));
            ds.Tables.Add(get_currencies());
            ds.Tables.Add(get_currency_x_system_company(IdEmpresa));
            ds.Tables.Add(get_fc_rate(IdEmpresa));
            ds.Tables.Add(get_payment_method(IdEmpresa));
            ds.Tables.Add(get_taxes());
            ds.Tables.Add(get_credit_card(IdEmpresa));
            ds.Tables.Add(get_taxes_x_customers(IdEmpresa, IdRuta));
            ds.Tables.Add(DarCuentasXRuta());
        }
        /// <summary>
        /// Each of the three steps rethrows with its own prefix so the caller can tell which table
        /// failed. The third step replaces the original message with the fixed text "csclient".
        /// </summary>
        protected override void ObtenerPaqueteProducto(ref DataSet ds)
        {
            try
            {
                // The stock table is added before the product table. If it fails, no later step of
                // this loader runs.
                ds.Tables.Add(get_item_x_warehouse(IdBodega, Ubicacion, IdUsuarioRuta, IdRuta, IdEmpresa));
            }
            catch (System.Exception ex)
            {
                throw new System.Exception("get_item_x_warehouse:" + ex.Message);
            }
            try
            {
                ds.Tables.Add(get_item(UsuarioDb, IdListaPrecios, Ubicacion, IdBodega));
            }
            catch (System.Exception ex)
            {
                throw new System.Exception("get_item:" + ex.Message);
            }
            try
            {
                StringBuilder strQry = new StringBuilder();

                strQry.Append("SELECT");
                // The location-to-warehouse list is read from the company's schema resolved
                // through GetUserDB, with no filter.
                strQry.Append(" system_company_id, warehouse_id, warehouse_des FROM " + DBManager.GetUserDB(IdEmpresa) + ".esfa_ubicaciones_bodega ");
                ds.Tables.Add(DBManager.GetDatatable(strQry.ToString(), false, "t_location_x_warehouse"));
            }
            catch (System.Exception)
            {
                throw new System.Exception("csclient");
            }
        }
        /// <summary>
        /// Adds seven route tables for the current company and user, then writes a sync log entry.
        /// Both entry points therefore log each time this loader runs.
        /// </summary>
        protected override void ObtenerPaqueteRuta(ref DataSet ds)
        {
            ds.Tables.Add(get_calendar_detail(IdRuta, IdEmpresa));
            ds.Tables.Add(DarMaxEfectivoXDia(IdRuta, IdEmpresa));
            ds.Tables.Add(get_groups());
            ds.Tables.Add(get_routes(IdUsuarioRuta));
            ds.Tables.Add(get_start_point());
            ds.Tables.Add(get_system_company(IdEmpresa));
            ds.Tables.Add(get_vehicles(IdUsuarioRuta));
            GrabarBitacoraSync("obtenerPaqueteRuta", "Ruta", "D");
        }


        protected override DataTable get_users(String strUserId)
        {
            // Reads every row of v_user without a filter and returns it as t_user.
            string strQuery = "select #trim#(user_id) user_id, first_name, last_name, #trim#(user_type) user_type, password, #trim#(locked) locked, #trim#(mmt_code) mmt_code from v_user ";
            return DBManager.GetDatatable(strQuery, false, "t_user");
        }

        protected override DataTable get_user_x_company(String strUserId, String strSupervisorId, String strSystemCompanyId)
        {
            string strQuery = "";
            // Every row receives the same role_id, taken from the inherited IdRol field and
            // spliced in as a literal.
            strQuery += "select #trim#(system_company_Id) system_company_Id, #trim#(user_id) user_id, role_type, '" + IdRol + "' role_id ";
            strQuery += "from v_user_x_system_company";

            return DBManager.GetDatatable(strQuery, false, "t_user_x_t_system_company");
        }

        /// <summary>
        /// Returns distinct customer rows. date_created is the server time of the query, new is
        /// always '0', and barcode repeats the customer id.
        /// </summary>
        protected override DataTable get_customers(String strRouteId, String strSystemCompanyId)
        {
            StringBuilder strQuery = new StringBuilder();
            strQuery.Append("   select distinct ");
            strQuery.Append("   #trim#(b.customer_id) customer_id,");
            strQuery.Append("   #trim#(b.system_company_id) system_company_id,");
            strQuery.Append("   #trim#(b.business_type_id) business_type_id,");
            strQuery.Append("   b.level_id,");
            strQuery.Append("   #trim#(b.group_id) group_id,");
            strQuery.Append("   b.name,");
            strQuery.Append("   b.company_name,");
            strQuery.Append("   b.address,");
            strQuery.Append("   b.zone,");
            strQuery.Append("   b.colony,");
            strQuery.Append("   b.village,");
            strQuery.Append("   b.small_village,");
            strQuery.Append("   b.canton,");
            strQuery.Append("   b.phones,");
            strQuery.Append("   #trim#(b.channel_id) channel_id,");
            strQuery.Append("   b.credit_line,");
            strQuery.Append("   b.e_mail,");
            strQuery.Append("   b.mail_address,");
            strQuery.Append("   b.birthday,");
            strQuery.Append("   b.anniversary,");
            strQuery.Append("   b.nit,");
            strQuery.Append("   b.trade_name,");
            strQuery.Append("   b.address2,");
            strQuery.Append("   b.apply_discounts,");
            strQuery.Append("   b.apply_advantages,");
            strQuery.Append("   b.c_status,");
            strQuery.Append("   b.warehouse_id,");
            strQuery.Append("   b.c_type,");
            strQuery.Append("   b.show_sale_history,");
            strQuery.Append("   b.price_list,");
            strQuery.Append("   b.latitude,");
            strQuery.Append("   b.longitude,");
            strQuery.Append("   b.contact_person,");
            strQuery.Append("   b.last_atention,");
            strQuery.Append("   getdate() date_created,");
            strQuery.Append("   b.fax,");
            strQuery.Append("   b.discount,");
            strQuery.Append("   b.cellular,");
            strQuery.Append("   '0' new ,");
            strQuery.Append("   #trim#(b.customer_id) barcode ");
            strQuery.Append("   from t_customer b");
            return DBManager.GetDatatable(strQuery.ToString(), false, "t_customer");
        }

        /// <summary>
        /// Lists every customer in t_customer as belonging to strRouteId. Each row carries the same
        /// fixed values: company, sync 'Y', day and week '1', priority '0', and not deactivated or
        /// attended.
        /// </summary>
        protected override DataTable get_customers_x_route(String strRouteId, String strSystemCompanyId)
        {
            System.Text.StringBuilder strQuery = new System.Text.StringBuilder();
            strQuery.Append(" select");
            strQuery.Append(" customer_id");
            strQuery.Append(" , '" + EscaparSql(strRouteId) + "' route_id");
            strQuery.Append(" , 'DORDAVO' system_company_Id");
            strQuery.Append(" , 'Y' sync");
            strQuery.Append(" , '1' day_");
            strQuery.Append(" , '1' week_");
            strQuery.Append(" , '0' priority");
            strQuery.Append(" , 'N' deactivate");
            strQuery.Append(" , 'N' attended  ");
            strQuery.Append(" from t_customer");

            return DBManager.GetDatatable(strQuery.ToString(), false, "t_customers_x_t_route");
        }

        /// <summary>
        /// Only strDbUser affects the query, as the schema prefix for esfa_producto. The column
        /// list comes from ObtenerCamposDeProducto.
        /// </summary>
        protected override DataTable get_item(String strDbUser, String strDiscountCode, String strLocationId, String strWarehouseId)
        {
            StringBuilder strQuery = new StringBuilder();

            strQuery.Append(" select");
            strQuery.Append(ObtenerCamposDeProducto());
            strQuery.Append(" from ");
            strQuery.Append(strDbUser);
            strQuery.Append(".esfa_producto c");

            return DBManager.GetDatatable(strQuery.ToString(), false, "t_item");
        }

        /// <summary>
        /// The inner join keeps only products that have a location row in strWarehouseId. Products
        /// without stock there are left out, not reported as zero.
        /// </summary>
        protected override DataTable get_item_x_warehouse(String strWarehouseId, String strLocationId, String strUserId, String strRouteId, String strsystemCompanyId)
        {
            StringBuilder strQuery = new StringBuilder();

            strQuery.Append(" select");
            strQuery.Append(" ep.producto_id item_id,");
            strQuery.Append(" epxu.warehouse_id,");
            strQuery.Append(" epxu.location_id,");
            strQuery.Append(" '" + EscaparSql(strUserId) + "' user_id,");
            // A null quantity becomes 0. on_hand and initial_on_hand start equal, and the
            // committed, counted and on-order counters all start at 0.
            strQuery.Append(" isnull(epxu.qty, 0) on_hand,");
            strQuery.Append(" 0 is_commited,");
            strQuery.Append(" 0 counted,");
            strQuery.Append(" 0 on_order,");
            strQuery.Append(" 0 on_hand2,");
            strQuery.Append(" 0 is_commited2,");
            strQuery.Append(" isnull(epxu.qty, 0) initial_on_hand");
            strQuery.Append(" from");
            strQuery.Append(" " + DBManager.GetUserDB(strsystemCompanyId) + ".esfa_producto ep INNER JOIN");
            strQuery.Append(" (select * from " + DBManager.GetUserDB(strsystemCompanyId) + ".esfa_producto_x_ubicacion");
            strQuery.Append(" WHERE warehouse_id = '" + EscaparSql(strWarehouseId) + "' ) epxu");
            strQuery.Append(" ON ep.producto_id = epxu.part_id");

            return DBManager.GetDatatable(strQuery.ToString(), false, "t_item_x_warehouse");
        }

        /// <summary>
        /// Returns every exchange rate row, with ids trimmed through the #trim# token used across
        /// this class's queries.
        /// </summary>
        protected override DataTable get_fc_rate(String strSystemCompanyId)
        {
            String strQuery = "";
            strQuery += "  select";
            strQuery += "  a.rate_date, #trim#(a.system_company_Id) system_company_Id, #trim#(a.currency_id) currency_id, #trim#(a.user_id) user_id, a.rate";
            strQuery += "  from t_fc_rate a";

            return DBManager.GetDatatable(strQuery, false, "t_fc_rate");
        }

        /// <summary>
        /// Unions three promo sources: promos linked to a channel and active on DarFechaActual(),
        /// promos linked to strRouteId and active on that date, and promos linked to customers of
        /// strRouteId. UNION removes duplicates, so a promo reached through several links appears
        /// once.
        /// </summary>
        protected override string get_sql_promo_select(string strRouteId, string strsystemCompanyId, bool blnIncludCustomers = false)
        {
            StringBuilder strQry = new StringBuilder();
            strQry.Append(" select #trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.radom,   a.description, a.name, a.start_date,   a.end_date, a.show_reminder, a.message,   a.type_2, a.exclusive   from t_promo a, t_promo_x_t_channel  b ");
            strQry.Append(" where a.promo_id = b.promo_id");
            strQry.Append(" and " + DarFechaActual() + " between a.start_date and a.end_date");
            strQry.Append(" union  ");
            strQry.Append(" select #trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.radom,   a.description, a.name, a.start_date,   a.end_date, a.show_reminder, a.message,   a.type_2, a.exclusive  from t_promo a, t_promo_x_t_route  b ");
            strQry.Append(" where a.promo_id = b.promo_id");
            strQry.Append(" and  " + DarFechaActual() + " between a.start_date and a.end_date");
            strQry.Append(" and b.route_id = '" + EscaparSql(strRouteId) + "'");
            strQry.Append(" union  ");
            strQry.Append(" select #trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.radom,   a.description, a.name, a.start_date,   a.end_date, a.show_reminder, a.message,   a.type_2, a.exclusive  ");
            // This third branch joins through t_customers_x_t_route and has no date condition, so
            // customer-linked promos are included whatever their start and end dates.
            strQry.Append(" from t_promo a, t_promo_x_t_customer b, t_customers_x_t_route c");
            strQry.Append(" where a.promo_id = b.promo_id");
            strQry.Append(" and b.customer_id = c.customer_id");
            strQry.Append(" and c.route_id = '" + EscaparSql(strRouteId) + "'");
            return strQry.ToString();
        }

        /// <summary>
        /// Produces promo-customer pairs from two sources. One matches a promo's channel to each
        /// customer's CHANNEL_ID for promos active on DarFechaActual(). The other uses direct
        /// customer links for customers assigned to strRouteId.
        /// </summary>
        protected override string get_sql_promo_x_cust_select(string strRouteId, string strSystemCompanyId, string strTable)
        {
            StringBuilder strQry = new StringBuilder();
            strQry.Append(" select a.system_company_Id, a.promo_id, c.customer_id ");
            strQry.Append(" from t_promo a ");
            strQry.Append(" join T_PROMO_X_T_CHANNEL b on a.promo_id = b.promo_id ");
            strQry.Append(" join T_CUSTOMER c on b.CHANNEL_ID = c.CHANNEL_ID ");
            strQry.Append(" where " + DarFechaActual() + " between a.start_date and a.end_date ");
            strQry.Append(" union ");
            strQry.Append(" select b.system_company_Id, b.promo_id, b.customer_id ");
            strQry.Append(" from t_promo a, t_promo_x_t_customer b, t_customers_x_t_route c ");
            strQry.Append(" where a.promo_id = b.promo_id ");
            strQry.Append(" and b.customer_id = c.customer_id ");
            strQry.Append(" and c.route_id = '" + EscaparSql(strRouteId) + "' ");

            return strQry.ToString();
        }

        #region FELExtension

        /// <summary>
        /// Reads every row of T_CUSTOMER_DISCOUNT from the company schema resolved for IdEmpresa,
        /// returning card code and discount as t_customer_discount.
        /// </summary>
        private DataTable get_customer_discount(string strRouteId)
        {
            StringBuilder strQuery = new StringBuilder();
            strQuery.Append("SELECT CARD_CODE, DISCOUNT FROM " + DBManager.GetUserDB(IdEmpresa) + ".T_CUSTOMER_DISCOUNT ");
            return DBManager.GetDatatable(strQuery.ToString(), false, "t_customer_discount");
        }
        #endregion

        /// <summary>
        /// Reads the t_user row for IdUsuarioRuta. Any exception is swallowed and null is returned
        /// instead.
        /// </summary>
        private DataTable get_returns()
        {
            try
            {
                return DBManager.GetDatatable("select * from t_user where user_id = '" + EscaparSql(IdUsuarioRuta) + "'", false, "t_user");
            }
            catch (Exception)
            {

                return null;
            }



        }
        /// <summary>
        /// Makes sure the route has its document series. When the route's "IN" series already
        /// exists, nothing is done. Otherwise eight prefixed series and one customer series are
        /// inserted, plus a T_SERIE_X_T_ROUTE link for each, all in one transaction.
        /// </summary>
        private void VerificarRuta(String strRouteId)
        {
            // The id is escaped once here, and the escaped form is what ends up inside every
            // generated serie id.
            strRouteId = EscaparSql(strRouteId);
            DataTable dtRoute = DBManager.GetDatatable("select * from t_serie where serie_id = '" + strRouteId + "IN'", false, "t_route");
            // Only the IN series is checked. For route "R01" the lookup is serie_id "R01IN", and
            // if that row exists the other series are assumed to be present.
            if (dtRoute.Rows.Count > 0) return;
            // -1 marks "no open transaction", so the catch only rolls back when Begin has
            // succeeded.
            int transaccion = -1;
            try
            {
                transaccion = DBManager.Transaction.Begin();
                StringBuilder strQry = new StringBuilder();
                strQry.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                // For route "R01" this creates SERIE_ID "R01IN" and SERIE "INR01" with prefix
                // "IN-", numbered from 1 up to 99999999. The following inserts repeat this for the
                // NC, PO, RC, RT, DE, RL and SU types.
                strQry.Append("VALUES('" + strRouteId + "IN', 'IN', 'DORDAVO', 'Facturas ', 1, 1, 99999999, 'IN-', GETDATE(), 'IN" + strRouteId + "') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                strQry.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strQry.Append("VALUES('" + strRouteId + "NC', 'NC', 'DORDAVO', 'Notas de Credito ', 1, 1, 99999999, 'NC-', GETDATE(), 'NC" + strRouteId + "') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                strQry.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strQry.Append("VALUES('" + strRouteId + "PO', 'PO', 'DORDAVO', 'Pedidos ', 1, 1, 99999999, 'PO-', GETDATE(), 'PO" + strRouteId + "') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                strQry.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strQry.Append("VALUES('" + strRouteId + "RC', 'RC', 'DORDAVO', 'Pagos ', 1, 1, 99999999, 'RC-', GETDATE(), 'RC" + strRouteId + "') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                strQry.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strQry.Append("VALUES('" + strRouteId + "RT', 'RT', 'DORDAVO', 'Retornos ', 1, 1, 99999999, 'RT-', GETDATE(), 'RT" + strRouteId + "') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                strQry.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strQry.Append("VALUES('" + strRouteId + "DE', 'DE', 'DORDAVO', 'Deposito ', 1, 1, 99999999, 'DE-', GETDATE(), 'DE" + strRouteId + "') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                strQry.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strQry.Append("VALUES('" + strRouteId + "RL', 'RL', 'DORDAVO', 'Inventario ', 1, 1, 99999999, 'RL-', GETDATE(), 'RL" + strRouteId + "') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                strQry.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strQry.Append("VALUES('" + strRouteId + "SU', 'SU', 'DORDAVO', 'Encuestas ', 1, 1, 99999999, 'SU-', GETDATE(), 'SU" + strRouteId + "') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                strQry.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                // The customer series uses the bare route id as both SERIE_ID and SERIE, with a
                // smaller last number of 99999.
                strQry.Append("VALUES('" + strRouteId + "', 'CU', 'DORDAVO', 'Clientes ', 1, 1, 99999, 'CU-', GETDATE(), '" + strRouteId + "') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                // Each series is linked to the route by type. These nine links must match the
                // SERIE_ID values inserted above.
                strQry.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('IN', '" + strRouteId + "IN', '" + strRouteId + "', 'DORDAVO') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                strQry.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('NC', '" + strRouteId + "NC', '" + strRouteId + "', 'DORDAVO') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                strQry.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('PO', '" + strRouteId + "PO', '" + strRouteId + "', 'DORDAVO') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                strQry.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RC', '" + strRouteId + "RC', '" + strRouteId + "', 'DORDAVO') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                strQry.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RT', '" + strRouteId + "RT', '" + strRouteId + "', 'DORDAVO') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                strQry.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('DE', '" + strRouteId + "DE', '" + strRouteId + "', 'DORDAVO') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                strQry.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RL', '" + strRouteId + "RL', '" + strRouteId + "', 'DORDAVO') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                strQry.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('SU', '" + strRouteId + "SU', '" + strRouteId + "', 'DORDAVO') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                strQry.Length = 0;
                strQry.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('CU', '" + strRouteId + "', '" + strRouteId + "', 'DORDAVO') ");
                DBManager.ExecuteInsert(strQry.ToString(), transaccion);
                // Resetting to -1 after the commit keeps the catch from rolling back a committed
                // transaction if anything after it throws.
                DBManager.Transaction.Commit(transaccion);
                transaccion = -1;
            }
            catch (Exception ex)
            {
                if (transaccion != -1)
                    DBManager.Transaction.Rollback(transaccion);
                // Wraps the failure with a fixed code and step name in front of the original
                // message.
                throw new Exception("1677" + " ws_mobile:insert_route_values" + ex.Message);
            }
        }

        /// <summary>
        /// Doubles single quotes so a value can sit inside a quoted SQL literal. For example,
        /// O'Hara becomes O''Hara. A null value is returned as null and then concatenates as empty
        /// text.
        /// </summary>
        private static string EscaparSql(string strValor)
        {
            return strValor == null ? null : strValor.Replace("'", "''");
        }

    }
}
