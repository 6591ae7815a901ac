/*
 * Serves three mobile synchronisation calls for a sales route: the first full download, a download
 * of the packages the device asks for, and the upload of the device's work; on success each
 * replies with a DataSet zipped by zip_ds. Each call resolves the route's row in t_route and
 * copies its values into inherited fields such as IdRuta, IdEmpresa and IdUsuarioRuta before any
 * package builder runs, because the builders read those fields rather than parameters. The device
 * that owns a route is tracked in T_ROUTE.HH_ID: the first download claims it, and later calls
 * update and check it before touching data. Values from parameters or fields that are concatenated
 * into SQL text here go through EscaparTexto first, and ObtenerPaquete and EnviarPaquete report
 * failures as an ERR row inside the zipped reply instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Text;
using System.Data;
using System.Web.Services;
using Cytenor.Data;

namespace EsfaServicio.WebServices.Esfa3
{
    //clase para sobreescribir metodos en web service EEPDV.
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3EEPDV : WsEsfa3
    {   

        #region Valores de ruta
        /// <summary>
        /// Looks the route up without regard to case and fills the out values from the first
        /// matching t_route row. strUserId is replaced with the row's sale_employee_id, so callers
        /// continue with the employee stored on the route, not the one the client sent. strRouteId
        /// receives route_id as stored, which may differ in case from the route argument. Nullable
        /// columns go through check_db_null with an empty-string default, while route_id and
        /// system_company_Id are read with ToString directly.
        /// </summary>
        protected void get_route_values2(ref string strUserId, string route, out string strRouteId, out string strSystemCompanyId, out string strDiscountCode, out string strWarehouseId,out string strLocationId, out string strSupervisor)
        {
            // Both sides are upper-cased, so 'ruta01' matches a stored 'RUTA01'; route must not be
            // null, because ToUpper is called on it before escaping.
            string strSQLQuery = " select route_id, system_company_Id, discount_code," +
                "warehouse_id,location, supervisor ,sale_employee_id from t_route" +
            " where upper(route_id) = '" +  EscaparTexto(route.ToUpper()) + "'" ;

            DataTable dt = DBManager.GetDatatable(strSQLQuery, false, "t_route");
            // Only the first row is read if several stored routes differ only in case.
            if (dt.Rows.Count > 0)
            {
                strRouteId = dt.Rows[0]["route_id"].ToString();
                strSystemCompanyId = dt.Rows[0]["system_company_Id"].ToString();
                strDiscountCode = check_db_null(dt.Rows[0]["discount_code"], "").ToString();
                strWarehouseId = check_db_null(dt.Rows[0]["warehouse_id"], "").ToString();
                strLocationId = check_db_null(dt.Rows[0]["location"], "").ToString();
                strSupervisor = check_db_null(dt.Rows[0]["supervisor"], "").ToString();
                strUserId = check_db_null(dt.Rows[0]["sale_employee_id"], "").ToString();

            }
            else
            {
                // An unknown route stops the caller with an exception; the number and the method
                // name are simply concatenated in front of the text.
                throw new Exception(1676 + "ws_mobile:get_route_values" + "acceso denegado!");
            }
        }

        //Duplica las comillas simples de un valor de texto para incluirlo en una consulta
        private static string EscaparTexto(string valor)
        {
            // Doubling each single quote keeps it inside the SQL string literal, e.g. ab'c becomes
            // ab''c; null comes back as null, which string concatenation then renders as nothing.
            return valor == null ? null : valor.Replace("'", "''");
        }

        #endregion

        #region Web Services

        /// <summary>
        /// Builds the complete first download for a device: resolves the route, checks the license,
        /// fills one DataSet with every package, then claims the route for the device in a second
        /// transaction and returns the zipped result. Unlike the other two calls, a failure here is
        /// rethrown, prefixed with the step name held in currentMethodName, so the message says
        /// where it stopped.
        /// </summary>
        protected override byte[] ObtenerRutaInicial(string strUserId, string strPassword, string strHhId)
        {
            // Culture is set on the request thread before any package is built, so dates and
            // numbers formatted while building follow es-GT conventions.
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-GT");

            // This first transaction covers the package reads and is committed before the device
            // claim opens its own.
            int txId = DBManager.Transaction.Begin();
            // Tracks whether txId still needs a rollback; it is cleared right after the commit so
            // the outer catch never rolls back a transaction that is already committed.
            bool txAbierta = true;
            DBManager[txId].CreateCommand().CommandTimeout = 1200;
            // DatFechaRuta is the route date for the whole call; here it is the server clock,
            // whereas ObtenerPaquete takes it from the client.
            DatFechaRuta = DateTime.Now;

            DataSet dsResult = new DataSet();

            string strRouteId;
            string currentMethodName = "";

            StringBuilder sbSQL = new StringBuilder();

            try
            {
                // currentMethodName is updated before each step so a failure message names the
                // step that was running.
                currentMethodName = "get_route_values";

                //Obtiene los valores de la ruta

                string strSystemCompanyId;
                string strSupervisor;
                string strDiscountCode;

                string strWarehouseId;
                string strLocationId;

                // Base lookup with the same out values as get_route_values2 but no route argument;
                // strUserId may be rewritten through ref, and that value is what zip_ds receives
                // at the end.
                get_route_values(ref strUserId, out strRouteId, out strSystemCompanyId, out strDiscountCode, out strWarehouseId, out strLocationId, out strSupervisor);

                //Valida acceso
                EsfaServicio.Criptografia.CriptografiaServicio cp = new EsfaServicio.Criptografia.CriptografiaServicio();
                // The device id is encrypted before the license check, which receives it together
                // with the resolved company and route.
                string encryptedHhId = cp.Encriptar(strHhId);
                cp.VerificaLicencia(encryptedHhId, strSystemCompanyId, strRouteId);
                
                currentMethodName = "";
                // The database user is looked up for the route's company and kept in UsuarioDb.
                string UsuarioDB = DBManager.GetUserDB(strSystemCompanyId);
                // From here the inherited fields hold the route context; the package builders
                // below read them, so they must be assigned before the first Obtener call.
                IdBodega = strWarehouseId;
                IdEmpresa = strSystemCompanyId;
                IdListaPrecios = strDiscountCode;
                IdRuta = strRouteId;
                IdUsuarioRuta = strUserId;
                this.Ubicacion = strLocationId;
                this.UsuarioDb = UsuarioDB;

                IdSupervisor = strSupervisor;
                // Every package adds its tables to the same dsResult, so table names must be
                // distinct across packages; a DataSet refuses a second table with a name already
                // present.
                currentMethodName = "obtenerPaqueteProducto";
                //Obtiene los productos
                ObtenerPaqueteProducto(ref dsResult);

                currentMethodName = "obtenerPaqueteCliente";
                //Obtiene Paquete cliente
                ObtenerPaqueteCliente(ref dsResult);

                currentMethodName = "obtenerPaqueteEncuesta";
                //Obtiene Paquete encuesta
                ObtenerPaqueteEncuesta(ref dsResult);

                //Obtiene Paquete series
                currentMethodName = "ObtenerPaqueteSerie";
                // Series are loaded before finances, the same order the finantials case in
                // ObtenerPaquete uses.
                ObtenerPaqueteSerie(ref dsResult);

                currentMethodName = "ObtenerPaqueteFinanza";
                //Obtiene Paquete Financiero
                ObtenerPaqueteFinanza(ref dsResult);

                //Obtiene Paquete Filtros
                currentMethodName = "obtenerPaqueteFiltros";
                ObtenerPaqueteFiltros(ref dsResult);

                //Obtiene Paquete Privilegios
                currentMethodName = "obtenerPaquetePrivilegio";
                ObtenerPaquetePrivilegio(ref dsResult);

                //Obtiene Paquete Ruta
                currentMethodName = "obtenerPaqueteRuta";
                // ObtenerPaqueteRuta calls get_routes with IdUsuarioRuta, so its t_route table
                // lists every route whose sale_employee_id equals that user.
                ObtenerPaqueteRuta(ref dsResult);

                //Obtiene paquete parametros
                currentMethodName = "obtenerPaqueteConfiguraciones";
                ObtenerPaqueteConfiguraciones(ref dsResult);

                // Package reads are committed before the claim, so a rejected device does not undo
                // them; clearing the flag keeps the outer catch from rolling back txId a second
                // time.
                DBManager.Transaction.Commit(txId);
                txAbierta = false;

                // A failure in the claim that happens before another step name is set reports this
                // text as its step.
                currentMethodName = "Me.DBManager.Transaction.Begin()";

                //inicia transaccion
                int intTransactionId = DBManager.Transaction.Begin();

                //Actualiza el campo del dispositivo
                try
                {
                    // Accepts the route only for this company when HH_ID is null (unclaimed) or
                    // equals strHhId; e.g. HH_ID null or equal to the sent id yields '1' and the
                    // claim proceeds, while a different stored HH_ID yields no row and the device
                    // is refused.
                    sbSQL.Append("select  1  from T_ROUTE  rut ");
                    sbSQL.Append("where rut.ROUTE_ID ='");
                    sbSQL.Append(EscaparTexto(strRouteId));
                    
                    sbSQL.Append("' ");
                    sbSQL.Append("and system_company_Id = '");
                    sbSQL.Append(EscaparTexto(strSystemCompanyId));
                    sbSQL.Append("' ");
                    sbSQL.Append("and (HH_ID is null or HH_ID ='");

                    sbSQL.Append(EscaparTexto(strHhId));
                    sbSQL.Append("') ");

                    if (DBManager.GetString(sbSQL.ToString(), intTransactionId) == "1")
                    {
                        // Clearing the builder keeps the update text from being appended after the
                        // select.
                        sbSQL.Length = 0;
                        sbSQL.Append("update T_ROUTE ");
                        sbSQL.Append("set HH_ID  =  '");
                        sbSQL.Append(EscaparTexto(strHhId));
                        sbSQL.Append("'");
                        sbSQL.Append("where ROUTE_ID ='");
                        sbSQL.Append(EscaparTexto(strRouteId));
                        sbSQL.Append("' ");
                        sbSQL.Append("and system_company_Id = '");
                        sbSQL.Append(EscaparTexto(strSystemCompanyId)) ;
                        sbSQL.Append("' ");

                        currentMethodName = "update T_ROUTE ";
                        // Exactly one row must change; zero or several updated rows end in 'Acceso
                        // Denegado!' and a rollback.
                        if (DBManager.ExecuteUpdate(sbSQL.ToString(), intTransactionId) != 1)
                        {
                            throw new Exception("Acceso Denegado!");
                        }
                    }
                    else
                    {
                        throw new Exception("Este Dispositivo no coincide con esta Ruta");
                    }
                    // The claim is committed only after the update succeeded; any exception in
                    // this block rolls intTransactionId back instead.
                    DBManager.Transaction.Commit(intTransactionId);
                }
                catch (Exception ex)
                {
                    DBManager.Transaction.Rollback(intTransactionId);
                    // The step name is prefixed here and the outer catch prefixes it again, so it
                    // appears twice in the final message.
                    throw new Exception(currentMethodName + " " + ex.Message);
                }




            }
            catch (Exception ex)
            {
                // Rolls back only while the first transaction is still open; after its commit,
                // only the prefix is added.
                if (txAbierta)
                    DBManager.Transaction.Rollback(txId);
                throw new Exception(currentMethodName + " " + ex.Message);
            }

            //GRABAR BITACORA.
            GrabarBitacoraSync("ObtenerRutaInicial", "RutaInicial", "D");

            //Retorna el dataset en formato binario
            return zip_ds(dsResult, strRouteId, strUserId);
        }

        /// <summary>
        /// Answers an on-demand request: the client sends a zipped DataSet whose t_presets rows
        /// name the packages it wants, and the reply holds those packages plus the result rows
        /// gathered in dtResult. Each package is built inside its own try, so one failing set only
        /// adds an error row and the loop goes on; anything failing outside the loop yields a reply
        /// with a single ERR row instead of an exception.
        /// </summary>
        protected override byte[] ObtenerPaquete(byte[] zipppedFile, string strDsId, string strUserId,

            string strPassword, string strHhId, string strRouteId, string strSystemCompanyId,
                DateTime dtFechaRuta)
        {
            // One transaction spans the whole request; it is committed only after the reply has
            // been zipped, and rolled back on any exception that reaches the outer catch.
            int intTransactionId = DBManager.Transaction.Begin();
            DBManager[intTransactionId].CreateCommand().CommandTimeout = 1200;  
            try
            {
                // HH_ID is updated first and validate_curr_hh checks it afterwards; a mismatch
                // ends the call before the client's data is unpacked.
                update_hh_id(strSystemCompanyId, strRouteId, strHhId);
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-GT");
                // The route date comes from the client, unlike ObtenerRutaInicial, which uses the
                // server clock.
                DatFechaRuta = dtFechaRuta;

                if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                {
                    throw new Exception("Este Dispositivo no coincide con esta Ruta");
                }

                //Obtiene el dataset enviado en formato binario
                DsData = get_dataset_from_zip(zipppedFile, strRouteId, strUserId);

                //Crea tabla del resultado
                DataTable dtResult;
                DataSet dsPackage;

                // These receive the route values from get_route_values2; strRouteName holds the
                // stored route_id, which becomes IdRuta.
                string strCompanyId;
                string strRouteName;
                string strWarehouseId;
                string strSupervisor;
                string strUserDB;
                string strLocationId;
                string strDiscountCode;

                //LICENCIAS
                //VALIDAR
                if (DsData.Tables.Contains("t_esfa_licenses"))
                {
                    EsfaServicio.Criptografia.CriptografiaServicio cp = new EsfaServicio.Criptografia.CriptografiaServicio();
                    // Licenses are checked only when the client included t_esfa_licenses; without
                    // that table this step is skipped.
                    cp.VerificarLicenciaSincronizacion(DsData.Tables["t_esfa_licenses"], strSystemCompanyId, strRouteId);
                }

                // dsPackage collects the tables of every requested package, and dtResult the
                // result rows that are appended to it after the loop.
                dtResult = CreateDtResult();
                dsPackage = new DataSet(); 

                // strUserId is overwritten here with the route's sale employee, and that value is
                // used for the inventory request and for zipping the reply.
                get_route_values2(ref strUserId, strRouteId, out strRouteName, out strCompanyId, out strDiscountCode,
                    out strWarehouseId, out strLocationId, out strSupervisor);
                // The database user is looked up with the company the client sent, while IdEmpresa
                // receives the company stored on the route.
                strUserDB = DBManager.GetUserDB(strSystemCompanyId);
                IdBodega = strWarehouseId;
                IdEmpresa = strCompanyId;
                IdListaPrecios = strDiscountCode;
                IdRuta = strRouteName;
                IdUsuarioRuta = strUserId;
                this.Ubicacion = strLocationId;
                this.UsuarioDb = strUserDB;
                IdSupervisor = strSupervisor;
                // t_presets must exist in the client's DataSet, otherwise the loop throws and the
                // outer catch returns the error reply; set names not listed in the switch are
                // skipped without any result row.
                foreach (DataRow row in DsData.Tables["t_presets"]. Rows)
                {
                    
                    switch (row["set_name"].ToString())
                    {
                        case "MovimientoDeInventario":
                            try
                            {
                                // references must hold at least five '|'-separated parts:
                                // 'a|b|c|d|e' sends a as the first argument, b as the third, c as
                                // the fifth, and d and e as the last two; with fewer parts the
                                // indexing throws and this set gets an error row.
                                string[] strListaGuias = row["references"].ToString().Split(Convert.ToChar("|"));
                                // This is the only set merged with true as the last argument of
                                // AgregarResultadoDePaquetes; every other case passes false.
                                AgregarResultadoDePaquetes(DsData, ObtenerRequisicionDeInventario( 
                                    strListaGuias[0], Ubicacion, strListaGuias[1], IdRuta,
                                    strListaGuias[2], strUserId, IdEmpresa, this.IdBodega, 
                                    strListaGuias[3], strListaGuias[4]), 
                                    ref dtResult, strDsId, ref dsPackage, true);
                            }
                            catch (Exception ex)
                            {
                                // The error row carries the set name and package id, so a failure
                                // is reported per requested set.
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                                 ref dtResult);
                            }
                            break;

                        case "CodigosDeAutorizacion":
                            try
                            {
                                DataSet dsPaqueteAutorizacion = new DataSet();
                                ObtenerPaqueteCodigoAutorizacion(ref dsPaqueteAutorizacion);
                                AgregarResultadoDePaquetes(DsData, dsPaqueteAutorizacion, ref dtResult, strDsId, ref dsPackage, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                                 ref dtResult);
                            }
                            break;
                          
                        case "items":

                            try
                            {
                                // Each package is built into a new DataSet and merged into
                                // dsPackage only after its builder returns, so a builder that
                                // throws leaves no partial tables in the reply.
                                DataSet dsPaqueteProducto = new DataSet();
                                ObtenerPaqueteProducto(ref dsPaqueteProducto);
                                AgregarResultadoDePaquetes(DsData, dsPaqueteProducto ,ref dtResult, strDsId, ref dsPackage, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId, 
                                                                ref dtResult);
                            }
                           
                            break;
                        case "onlyitems":
                            try
                            {
                                DataSet dsPaqueteSoloProducto = new DataSet();
                                // 'onlyitems' builds with ObtenerPaqueteSoloProductos, while
                                // 'items' uses ObtenerPaqueteProducto.
                                ObtenerPaqueteSoloProductos(ref dsPaqueteSoloProducto);
                                AgregarResultadoDePaquetes(DsData, dsPaqueteSoloProducto, ref dtResult, strDsId, ref dsPackage, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                                ref dtResult);
                            }

                            break;
                        case "customers":
                            
                            try
                            {
                                DataSet dsPaqueteCliente = new DataSet();
                                ObtenerPaqueteCliente(ref dsPaqueteCliente);
                                AgregarResultadoDePaquetes(DsData, dsPaqueteCliente, ref dtResult, strDsId, ref dsPackage, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                              ref dtResult);
                            }
                            
                            break;
                        case "promos":
                            try
                            {
                                DataSet dsPaquetePromocion = new DataSet();
                                // Promotions, messages, sale goals, item groups and price lists
                                // are built only in this method; ObtenerRutaInicial does not
                                // include them.
                                ObtenerPaquetePromo(ref dsPaquetePromocion);
                                AgregarResultadoDePaquetes(DsData, dsPaquetePromocion, ref dtResult,
                                                            strDsId, ref dsPackage, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                              ref dtResult);
                            }
                            
                            break;
                        case "surveys":
                            try
                            {
                                DataSet dsPaqueteEncuesta = new DataSet();
                                ObtenerPaqueteEncuesta(ref dsPaqueteEncuesta);
                                AgregarResultadoDePaquetes(DsData, dsPaqueteEncuesta, ref dtResult, strDsId, ref dsPackage, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                              ref dtResult);
                            }
                            break;
                        case "finantials":
                            try
                            {
                                // drResult is a scratch row: update_series writes into it, only
                                // its result_type is read, and it is never added to dtResult.
                                DataRow drResult = dtResult.NewRow();
                                DataSet dsPaqueteFinanza = new DataSet();
                                // update_series processes the series the client sent in DsData,
                                // before that table is removed below.
                                update_series(DsData, drResult);

                                // The series package is sent again only when update_series
                                // reported MSG; the finance package is built either way.
                                if (drResult["result_type"].ToString() == "MSG")
                                    ObtenerPaqueteSerie(ref dsPaqueteFinanza);
                                ObtenerPaqueteFinanza(ref dsPaqueteFinanza);

                                // The client's t_serie is removed from DsData before DsData is
                                // passed on; if the client sent no t_serie, CanRemove receives
                                // null, returns false, and the set fails with this message.
                                if (DsData.Tables.CanRemove(DsData.Tables["t_serie"]))
                                    DsData.Tables.Remove(DsData.Tables["t_serie"]);
                                else
                                    throw new Exception("Error al sobreescribir tabal de series (ws)");

                                AgregarResultadoDePaquetes(DsData, dsPaqueteFinanza, ref dtResult,strDsId, ref dsPackage, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                              ref dtResult);
                            }
                            break;
                        case "messages":
                            try
                            {
                                DataSet dsPaqueteMensaje = new DataSet();
                                ObtenerPaqueteMensaje(ref dsPaqueteMensaje);
                                AgregarResultadoDePaquetes(DsData, dsPaqueteMensaje, ref dtResult, strDsId, ref dsPackage, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                              ref dtResult);
                            }
                            break;
                        case "sale_goals":
                            try
                            {
                                DataSet dsPaqueteObjetivo = new DataSet();
                                ObtenerPaqueteObjetivo(ref dsPaqueteObjetivo);

                                AgregarResultadoDePaquetes(DsData, dsPaqueteObjetivo, ref dtResult, strDsId, ref dsPackage, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                              ref dtResult);
                            }
                            break;
                        case "invoices":
                            try
                            {
                                // As in finantials, drResult only carries the status written by
                                // get_invoices; MSG sends the invoices to void, and any other type
                                // turns its description into this set's error row.
                                DataRow drResult = dtResult.NewRow();
                                DataSet ds_invoices_to_void = new DataSet();

                                // The route id passed is the one the client sent, not the stored
                                // IdRuta.
                                get_invoices(strRouteId, ref ds_invoices_to_void, drResult);

                                if (drResult["result_type"].ToString().Equals("MSG"))
                                {
                                    AgregarResultadoDePaquetes(DsData, ds_invoices_to_void, ref dtResult, strDsId,
                                                               ref dsPackage, false);
                                }
                                else
                                {
                                    AgregarResultadoDeErrorEnPaquete(new Exception(drResult["description"].ToString()),
                                                                     row["set_name"].ToString(), strDsId, ref dtResult);
                                }
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                              ref dtResult);
                            }
                            break;

                        case "sale_orders":
                            try
                            {
                                DataRow drResult = dtResult.NewRow();
                                DataSet ds_sale_orders_to_void = new DataSet();

                                // Same status handling as the invoices case, applied to sale
                                // orders to void.
                                get_sale_orders(strRouteId, ref ds_sale_orders_to_void, drResult);

                                if (drResult["result_type"].ToString().Equals("MSG"))
                                {
                                    AgregarResultadoDePaquetes(DsData, ds_sale_orders_to_void, ref dtResult, strDsId, 
                                                               ref dsPackage, false);
                                }
                                else
                                {
                                    AgregarResultadoDeErrorEnPaquete(new Exception(drResult["description"].ToString()), 
                                                                     row["set_name"].ToString(), strDsId, ref dtResult);
                                }
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                              ref dtResult);
                            }
                            break;

                        case "item_group":
                            try
                            {
                                DataSet dsPaqueteGrupoProducto = new DataSet();
                                ObtenerPaqueteGrupoProducto(ref dsPaqueteGrupoProducto);
                                AgregarResultadoDePaquetes(DsData, dsPaqueteGrupoProducto, ref dtResult, strDsId, ref dsPackage, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                              ref dtResult);
                            }
                            break;
                        case "price_list":
                            try
                            {
                                DataSet dsPaqueteListaPrecio = new DataSet();
                                ObtenerPaqueteListaPrecio(ref dsPaqueteListaPrecio);
                                AgregarResultadoDePaquetes(DsData, dsPaqueteListaPrecio, ref dtResult, strDsId, ref dsPackage, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                              ref dtResult);
                            }
                            break;
                        case "filters":
                            try
                            {
                                DataSet dsPaqueteFiltro = new DataSet();
                                ObtenerPaqueteFiltros(ref dsPaqueteFiltro);
                                AgregarResultadoDePaquetes(DsData, dsPaqueteFiltro, ref dtResult, strDsId, ref dsPackage, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                              ref dtResult);
                            }
                            break;
                        case "privileges":
                            try
                            {
                                DataSet dsPaquetePrivilegio = new DataSet();
                                ObtenerPaquetePrivilegio(ref dsPaquetePrivilegio);
                                AgregarResultadoDePaquetes(DsData, dsPaquetePrivilegio, ref dtResult, strDsId, ref dsPackage, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                              ref dtResult);
                            }
                            break;
                        case "route":
                            try
                            {
                                DataSet dsPaqueteRuta = new DataSet();
                                // Client values are read before update_route and update_vehicle
                                // run; the client's t_route needs at least one row, and a DBNull
                                // curr_date makes the cast throw, ending this set with an error
                                // row.
                                DateTime fecha_fin_dia = (DateTime)DsData.Tables["t_route"].Rows[0]["curr_date"];
                                object curr_week = DsData.Tables["t_route"].Rows[0]["curr_week"];
                                object id_viaje = DsData.Tables["t_route"].Rows[0]["id_viaje"];

                                // The uploaded route and vehicle data in DsData are applied before
                                // the fresh route package is read back.
                                update_route(DsData);
                                update_vehicle(DsData);

                                // get_routes already returns curr_week (0) and status ('2')
                                // columns, so only curr_date and id_viaje must be added before the
                                // assignments below.
                                ObtenerPaqueteRuta(ref dsPaqueteRuta);
                                dsPaqueteRuta.Tables["t_route"].Columns.Add("curr_date", typeof(DateTime));
                                dsPaqueteRuta.Tables["t_route"].Columns.Add("id_viaje");
                                // Row 0 gets the client's day, week and trip back, and status '1'
                                // replaces the '2' from get_routes; this needs get_routes to have
                                // returned a row for IdUsuarioRuta.
                                dsPaqueteRuta.Tables["t_route"].Rows[0]["curr_date"] = fecha_fin_dia;
                                dsPaqueteRuta.Tables["t_route"].Rows[0]["curr_week"] = curr_week;
                                dsPaqueteRuta.Tables["t_route"].Rows[0]["id_viaje"] = id_viaje;
                                dsPaqueteRuta.Tables["t_route"].Rows[0]["status"] = "1";


                                // The client's t_route is dropped from DsData before DsData is
                                // handed on; if that is not possible, a parameterless exception
                                // ends this set with an error row.
                                if (DsData.Tables.CanRemove(DsData.Tables["t_route"]))
                                    DsData.Tables.Remove(DsData.Tables["t_route"]);
                                else
                                    throw new Exception();
                                AgregarResultadoDePaquetes(DsData, dsPaqueteRuta, ref dtResult, strDsId, ref dsPackage, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                              ref dtResult);
                            }
                            break;
                        case "verificarEstadoFactura":
                            try
                            {
                                DataSet ds_result = new DataSet();
                                // This builder takes the client's DsData as input, unlike the
                                // others in the switch.
                                ObtenerPaqueteEstadoFactura(DsData, ref ds_result);
                                AgregarResultadoDePaquetes(DsData, ds_result, ref dtResult, strDsId, ref dsPackage, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, row["set_name"].ToString(), strDsId,
                                                              ref dtResult);
                            }
                            break;
                    }                  
                }

                // dtResult is added last, after every set has contributed its result or error row.
                dsPackage.Tables.Add(dtResult); 
                byte[] resultado = zip_ds(dsPackage, strRouteId, strUserId);
                // The commit follows zip_ds, so a failure while zipping still rolls the
                // transaction back.
                DBManager.Transaction.Commit(intTransactionId);
                return resultado;
            }            
            catch (Exception ex)
            {
                // Any failure that reaches here is rolled back and turned into a one-row ERR
                // reply, so the client receives a package rather than an exception.
                DBManager.Transaction.Rollback(intTransactionId);
                DataTable dtResultado = CreateDtResult();

                DataRow row = dtResultado.NewRow();
                row["result_type"] = "ERR";
                row["set_name"] = "error";
                row["description"] = ex.Message;
                // strDsId echoes the client's package id so the reply can be matched to the
                // request.
                row["package_id"] = strDsId;
                row["status"] = "P";
                row["date"] = DateTime.Now;
                dtResultado.Rows.Add(row);

                DataSet dsResultado = new DataSet();
                dsResultado.Tables.Add(dtResultado);
                // strUserId may already hold the route's sale employee, if get_route_values2 ran
                // before the failure.
                return zip_ds(dsResultado, strRouteId, strUserId);    
            }
        }

        /// <summary>
        /// Receives the device's uploaded work: stores the zipped file through
        /// put_file_to_incoming, checks licenses, applies validation results, stamps the route with
        /// the app version and day end, and replies with result rows for series, route and the
        /// stored file name. No transaction is opened here; any failure becomes a single ERR row
        /// whose description also carries the SQL text built so far.
        /// </summary>
        protected override byte[] EnviarPaquete(byte[] zipppedFile, string strDsId, string strUserId,
            string strRouteId, string strPassword, string strSystemCompanyId, ref string strHhId, byte[] zippedFileHeader,  string strVersionActual)
        {
            // Declared outside the try so the catch can append it; it stays empty until the
            // t_route update text has been built.
            string sql = string.Empty;
            try
            {
                string strCompanyId; string strRouteName; string strWarehouseId; string strSupervisor;
                string strLocationId; string strDiscountCode;

                // Throws for an unknown route and replaces strUserId with the route's sale
                // employee; the context fields below take the company and route the client sent,
                // not the looked-up ones.
                get_route_values2(ref strUserId, strRouteId, out strRouteName, out strCompanyId, out strDiscountCode,
                    out strWarehouseId, out strLocationId, out strSupervisor);

                IdEmpresa = strSystemCompanyId;
                IdRuta = strRouteId;
                IdUsuarioRuta = strUserId;

                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-GT");
                DatFechaRuta = DateTime.Now;
                //Actualiza el HH_ID dd la tabla t_route
                update_hh_id(strSystemCompanyId, strRouteId, strHhId);
                // The device must match the route after update_hh_id has run; otherwise nothing
                // from the upload is processed.
                if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                    throw new Exception("Este Dispositivo no coincide con esta Ruta");

                string filename;
                // Returns the uploaded DataSet and, through filename, the name that is echoed back
                // in the 'filename' result row.
                DataSet dsSalidaRutina = put_file_to_incoming(zipppedFile, strRouteId, strUserId,out filename, zippedFileHeader);

                if (dsSalidaRutina.Tables.Contains("t_esfa_licenses"))
                {
                    EsfaServicio.Criptografia.CriptografiaServicio cp = new EsfaServicio.Criptografia.CriptografiaServicio();
                    cp.VerificarLicenciaSincronizacion(dsSalidaRutina.Tables["t_esfa_licenses"], strSystemCompanyId, strRouteId);
                }

                // Starts as an empty table so the final Copy works even when no validation
                // documents were uploaded.
                DataTable dtValidationsResult = new DataTable();
                if (dsSalidaRutina.Tables.Contains("t_validation_document"))
                {
                    dtValidationsResult = ActualizarResultadosDeValidacion(dsSalidaRutina.Tables["t_validation_document"]);
                    dtValidationsResult.TableName = "t_validation_document";
                }

                //UPDATE T_ROUTE.
                QueryBuilder _query = DBManager.Query;
                // Collects the version and, when the upload contains t_route, the day_ended of its
                // first row as complete_day, limited to this route and company.
                _query.From("t_route ");
                _query.Update("version", strVersionActual);
                if (dsSalidaRutina.Tables.Contains("t_route"))
                {
                    // A DBNull day_ended makes Convert.ToDateTime throw, which sends the whole
                    // call to the ERR reply.
                    _query.Update("complete_day", Convert.ToDateTime(dsSalidaRutina.Tables["t_route"].Rows[0]["day_ended"]));
                }
                _query.Where("route_id", QueryBuilder.RelOps.Equals, strRouteId);
                _query.Where("system_company_Id", QueryBuilder.RelOps.Equals, strSystemCompanyId);
                
                sql = DBManager.Query.GetQueryString();
                // No transaction id is passed here, unlike the database calls in the other two
                // methods.
                DBManager.ExecuteNonQuery(sql);

                DataTable dtResult = CreateDtResult();
                DataRow _row = dtResult.NewRow();

                // Each result row gets set name, package id and status 'P' before its helper fills
                // in the outcome; update_series receives the row directly, send_route by ref.
                _row["set_name"] = "series";
                _row["package_id"] = strDsId;
                _row["status"] = "P";
                update_series(dsSalidaRutina, _row);
                dtResult.Rows.Add(_row);

                _row = dtResult.NewRow();
                _row["set_name"] = "route";
                _row["package_id"] = strDsId;
                _row["status"] = "P";
                send_route(dsSalidaRutina, ref _row);
                dtResult.Rows.Add(_row);

                _row = dtResult.NewRow();
                _row["set_name"] = "filename";
                _row["description"] = filename;
                _row["package_id"] = strDsId;
                _row["status"] = "P";
                _row["result_type"] = "MSG";
                _row["date"] = DateTime.Now;
                // Only the filename row gets its type and date set here.
                dtResult.Rows.Add(_row);

                DataSet dsResult = new DataSet();
                dsResult.Tables.Add(dtResult);
                // Copy gives dsResult its own table, since a DataTable can belong to only one
                // DataSet at a time.
                dsResult.Tables.Add(dtValidationsResult.Copy());

                return zip_ds(dsResult, strRouteId, strUserId);
            }
            catch (Exception ex)
            {
                DataTable dtResult = CreateDtResult();
                DataRow _row = dtResult.NewRow();

                _row["set_name"] = "error";
                _row["result_type"] = "ERR";
                // Example: if send_route throws after the update was built, the description is the
                // exception message immediately followed by the UPDATE text, with no separator.
                _row["description"] = ex.Message + sql;
                _row["package_id"] = strDsId;
                _row["status"] = "P";
                _row["date"] = DateTime.Now;
                dtResult.Rows.Add(_row);

                DataSet dsResult = new DataSet();
                dsResult.Tables.Add(dtResult);

                return zip_ds(dsResult, strRouteId, strUserId);
            }
        }
       
        #endregion WebServices

        #region Métodos de acceso a datos para los WebServices.

        /// <summary>
        /// Adds six tables built from IdRuta, IdEmpresa and IdUsuarioRuta, so those fields must be
        /// assigned first; the route rows come from the get_routes override below.
        /// </summary>
        protected override void ObtenerPaqueteRuta(ref DataSet ds)
        {
            ds.Tables.Add(this.DarMaxEfectivoXDia(IdRuta, IdEmpresa));
            ds.Tables.Add(get_groups());
            ds.Tables.Add(get_routes(IdUsuarioRuta));
            ds.Tables.Add(get_start_point());
            ds.Tables.Add(get_system_company(IdEmpresa));
            ds.Tables.Add(get_vehicles(IdUsuarioRuta));

            // The route download is logged only after all six tables have been added.
            GrabarBitacoraSync("obtenerPaqueteRuta", "Ruta", "D");
        }
             
        /// <summary>
        /// The first two tables depend on IdEmpresa and IdRuta; the remaining four take no
        /// arguments.
        /// </summary>
        protected override void ObtenerPaqueteFiltros(ref DataSet ds)
        {
            ds.Tables.Add(get_non_sale_reasons(IdEmpresa));
            ds.Tables.Add(get_print_x_route(IdRuta, IdEmpresa));
            ds.Tables.Add(ObtenerValidacionesFinDeDia());
            ds.Tables.Add(ObtenerFormatosDeImpresion());
            ds.Tables.Add(ObtenerConfiguraciones());

            //Método especial porque debe conseguir los filtros de Usuario.
            ds.Tables.Add(get_files_to_view());
        }

        /// <summary>
        /// Metodo que contiene los datos de las encuestas  --para el web Service EEPDV--
        /// </summary>
        /// <param name="ds"></param>
        protected override void ObtenerPaqueteEncuesta(ref DataSet ds)
        {
            // Base survey tables come first, then the answer exceptions for every survey linked to
            // IdRuta through T_SURVEY_X_T_ROUTE, added under the name
            // T_QUESTION_X_ANSWER_EXCEPTION.
            base.ObtenerPaqueteEncuesta(ref ds);

            ds.Tables.Add(DBManager.GetDatatable("SELECT SURVEY_ID, SYSTEM_COMPANY_ID, " +
            "ANSWER_ID, QUESTION_ID " +
            "FROM T_QUESTION_X_ANSWER_EXCEPTION " +
            "WHERE survey_id IN (SELECT survey_id " +
            "FROM T_SURVEY_X_T_ROUTE tsxtr " +
            "WHERE tsxtr.ROUTE_ID = '" + EscaparTexto(IdRuta) + "')", false, "T_QUESTION_X_ANSWER_EXCEPTION"));

            // Logged only after both queries succeed; a failing query propagates before the log
            // entry is written.
            GrabarBitacoraSync("obtenerPaqueteEncuesta", "Encuesta", "D");
        }

        /// <summary>
        /// Con este no se usa el curr_week
        /// </summary>
        /// <param name="strUserId"></param>
        /// <returns></returns>
        protected override DataTable get_routes(string strUserId)
        {
            //7 los catalogos, historicos, informacion de ubicacion, excluyendo los filtros (id_viaje,curr_week,curr_day) y los financieros vienen en la ruta...
            string strSQLQuery = " select ";
            // #trim# and #NVL# are tokens inside the text handed to DBManager.GetDatatable;
            // location falls back to '-' when null. day_ended is the expression from
            // DarFechaActual minus one, status is the constant '2' and curr_week the constant 0,
            // values that the route case in ObtenerPaquete overwrites.
            strSQLQuery += " #trim#(route_id) route_id,"
            + " #trim#(system_company_Id) system_company_Id," 
            + " #trim#(kind_id) kind_id,"
            + " #trim#(calendar_id) calendar_id,"
            + " level_id,"
            + " #trim#(sale_employee_id) sale_employee_id,"
            + " #trim#(group_id) group_id,"
            + " #trim#(vehicle_id) vehicle_id ,"
            + " #trim#(channel_id) channel_id,"
            + " description,"
            + " #trim#(supervisor) supervisor,"
            + " #trim#(warehouse_id) warehouse_id,"
            + " #trim#(#NVL#(location,'-')) location,"
            + " max_new_customers,"
            + " weeks,"
            + " records_hisotry,"
            + " average_kilometrage,"
            + " last_inventory_task,"
            + " name,"
            + " db_weeks,"
            + " discount_code,"
            + " " + DarFechaActual() + "-1 day_ended,"
            + " '2' status, " 
            + " MAX_CASH "
            + ", 0 curr_week "
            + " from t_route";

             // Filters by sale employee, so a user with several routes gets several rows, and code
             // that reads Rows[0] sees only the first.
             strSQLQuery += " where sale_employee_id ='" + EscaparTexto(strUserId) + "'";


             return DBManager.GetDatatable(strSQLQuery, false, "t_route");
        }
        
        /// <summary>
        /// Este método no se implementó en Esfa3 anteriormente, ahora se implementa para la seguridad del sistema.
        /// Pero no se está usando por las modificaciones en seguridad provocadas por el cambio de ambiente Esfa3.5.
        /// </summary>
        /// <param name="strUserId"></param>
        /// <returns></returns>
        protected override DataTable get_users(string strUserId)
        {
            // strUserId plays no part in the query: every user whose user_type is 'H' is returned.
            String strSQLQuery = "select #trim#(user_id) user_id, first_name, last_name, #trim#(user_type) user_type, password, #trim#(locked) locked " +
                " from t_user where user_type = 'H'";
            return DBManager.GetDatatable(strSQLQuery, false, "t_user");
        } 
        #endregion Métodos de acceso a datos para los WebServices.
    }
}
