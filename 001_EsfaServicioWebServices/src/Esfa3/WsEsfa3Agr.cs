/*
 * Builds the compressed initial data load that a handheld device downloads for its sales route.
 * ObtenerRutaInicial resolves the route from the user, seeds the route's document series and
 * checks the device licence. It then stores the route context in inherited properties and runs the
 * package steps in order, each adding tables to one shared DataSet. A second transaction binds the
 * device id to the route. The protected overrides replace base members that supply column lists
 * and tables such as products, stock, prices, invoices, returns and messages, and most of them
 * read IdRuta, IdEmpresa or IdUsuarioRuta, which are set during that load. Any failure is returned
 * to the device as a zipped one-row ERR table instead of the data.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.Services;
using System.Web.Services.Protocols;
using Cytenor.Data;
using System.Threading;
using System.Globalization;
using EsfaServicio.Criptografia;

namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// Route-download service whose overrides depend on instance state (IdRuta, IdEmpresa,
    /// IdUsuarioRuta, IdBodega and others) that ObtenerRutaInicial assigns before it calls the
    /// package steps, so those queries are only meaningful after that assignment.
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3Agr : WsEsfa3
    {
        #region Metodos
        /// <summary>
        /// Doubles every single quote so the value can sit inside a single-quoted SQL literal, for
        /// example O'Brien becomes O''Brien; null is returned as null, and concatenating null into
        /// a string adds no text.
        /// </summary>
        private static string EscaparValorSql(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }

        /// <summary>
        /// Returns zip_ds of the collected tables keyed by route and user. If a step fails, the
        /// catch at the end builds a zipped ERR result instead, so errors from the steps reach the
        /// device as data rather than as an exception from this method.
        /// </summary>
        protected override byte[] ObtenerRutaInicial(string strUserId, string strPassword, string strHhId)
        {
            try
            {
                // The culture is set on the current thread before any work, so date and number
                // formatting for the rest of this request uses es-GT; the change is thread-wide
                // and is not restored here.
                Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-GT");
                //Primero que nada iniciamos la transaccion de bd
                int transProp = this.DBManager.Transaction.Begin();
                bool transPropPendiente = true;
                this.DBManager[transProp].CreateCommand().CommandTimeout = 1200;
                // Records the moment the load began in the inherited DatFechaRuta before any
                // package is read.
                DatFechaRuta = System.DateTime.Now;
                DataSet ds = new DataSet();
                string strRouteId;
                // strSql holds the name of the current stage, not SQL text; each step sets it
                // first so the catch blocks can prefix the error with the stage that failed, for
                // example "obtenerPaqueteCliente nits".
                string strSql = "";
                try
                {
                    strSql = "get_route_values";
                    string idEmpresa, idBodega, idUsuario, idIpFactoryTalk, idPuerto, idSupervisor, idListaPrecios;
                    // Fills the route id, company, price list, warehouse, location, port and
                    // supervisor for this user; strUserId is passed by ref, so its value after
                    // this call is the one used below.
                    get_route_values(ref strUserId, out strRouteId, out idEmpresa, out idListaPrecios, out idBodega, out idIpFactoryTalk, out idPuerto, out idSupervisor);

                    strSql = "verify_route_values";
                    // Verificamos Series e Imprtes
                    VerificarRuta(strRouteId);
                    //***************************************************
                    CriptografiaServicio o_Security = new CriptografiaServicio();
                    // The device id is encrypted before the licence check, which takes it with the
                    // company and route; any exception from the check aborts the load through the
                    // catch below, which rolls back transProp.
                    string imeiEncriptado = o_Security.Encriptar(strHhId);
                    o_Security.VerificaLicencia(imeiEncriptado, idEmpresa, strRouteId);

                    StringBuilder strSqlAux = new StringBuilder();
                    strSql = "init_route_load";
                    string strDbUser = DBManager.GetUserDB(idEmpresa, -1);

                    // These assignments must come before the package calls: ObtenerNits,
                    // ObtenerObjetivos, get_invoices, ObtenerPaqueteFiltros and the other
                    // overrides read the route, company and user from these properties.
                    IdBodega = idBodega;
                    IdEmpresa = idEmpresa;
                    IdListaPrecios = idListaPrecios;
                    IdRuta = strRouteId;
                    IdUsuarioRuta = strUserId;
                    Ubicacion = idIpFactoryTalk;
                    UsuarioDb = strDbUser;
                    IdSupervisor = idSupervisor;

                    strSql = "obtenerPaqueteProducto";
                    // Each package step adds its tables to the same ds by ref; if one throws, the
                    // steps after it do not run and the stage label names the one that failed.
                    ObtenerPaqueteProducto(ref ds);

                    strSql = "obtenerPaqueteCliente";
                    // This call reaches the override below, which adds the NIT address table and
                    // the authorization query table after the base tables.
                    ObtenerPaqueteCliente(ref ds);

                    strSql = "obtenerPaquetePromo";
                    ObtenerPaquetePromo(ref ds);

                    strSql = "obtenerPaqueteEncuesta";
                    ObtenerPaqueteEncuesta(ref ds);

                    strSql = "ObtenerPaqueteSerie";
                    ObtenerPaqueteSerie(ref ds);

                    strSql = "ObtenerPaqueteFinanza";
                    ObtenerPaqueteFinanza(ref ds);

                    strSql = "ObtenerPaqueteMensaje";
                    ObtenerPaqueteMensaje(ref ds);

                    strSql = "ObtenerPaqueteGrupoProducto";
                    ObtenerPaqueteGrupoProducto(ref ds);

                    strSql = "ObtenerPaqueteListaPrecio";
                    ObtenerPaqueteListaPrecio(ref ds);

                    strSql = "obtenerPaqueteFiltros";
                    // Reaches the override below, which adds five filter and configuration tables
                    // built from the stored route and company.
                    ObtenerPaqueteFiltros(ref ds);

                    strSql = "obtenerPaquetePrivilegio";
                    ObtenerPaquetePrivilegio(ref ds);

                    strSql = "obtenerPaqueteRuta";
                    ObtenerPaqueteRuta(ref ds);

                    // The reads are committed before the device claim starts, and the flag is
                    // cleared so that a later failure does not try to roll back an already
                    // committed transaction.
                    this.DBManager.Transaction.Commit(transProp);
                    transPropPendiente = false;


                    strSql = "Me.DBManager.Transaction.Begin()";
                    // A separate transaction claims the route for this device, so the check and
                    // the update below are committed or rolled back together.
                    int transaccion = this.DBManager.Transaction.Begin();
                    try
                    {
                        //Nos Aseguramos que la ruta inicialmente no pertenece a otro dispositivo
                        //verificamos que el imei y el id de la ruta no hagan conflicto con otro dispositivo
                        strSqlAux.Append("select  1  from T_ROUTE  rut ");
                        strSqlAux.Append("where rut.ROUTE_ID ='");
                        strSqlAux.Append(EscaparValorSql(strRouteId));
                        strSqlAux.Append("' ");
                        strSqlAux.Append("and system_company_Id = '");
                        strSqlAux.Append(EscaparValorSql(idEmpresa));
                        strSqlAux.Append("' ");
                        strSqlAux.Append("and (HH_ID is null or HH_ID ='");
                        strSqlAux.Append(EscaparValorSql(strHhId));
                        strSqlAux.Append("') ");
                        if (this.DBManager.GetString(strSqlAux.ToString(), transaccion) == "1")
                        {
                            // Clears the builder so the same instance can hold the update
                            // statement.
                            strSqlAux.Length = 0;
                            strSqlAux.Append("update T_ROUTE ");
                            strSqlAux.Append("set HH_ID  =  '");
                            strSqlAux.Append(EscaparValorSql(strHhId));
                            strSqlAux.Append("'");
                            strSqlAux.Append("where ROUTE_ID ='");
                            strSqlAux.Append(EscaparValorSql(strRouteId));
                            strSqlAux.Append("' ");
                            strSqlAux.Append("and system_company_Id = '");
                            strSqlAux.Append(EscaparValorSql(idEmpresa));
                            strSqlAux.Append("' ");

                            strSql = "update T_ROUTE ";
                            // Exactly one updated row counts as success; zero or more than one row
                            // makes the claim fail with "Acceso Denegado!", which rolls back the
                            // inner transaction.
                            if (this.DBManager.ExecuteUpdate(strSqlAux.ToString(), transaccion) != 1)
                            {
                                throw new Exception("Acceso Denegado!");
                            }
                        }
                        else
                        {
                            // The route exists but is bound to a different device id, or the route
                            // is not found for this company.
                            throw new Exception("Este Dispositivo no coincide con esta Ruta");
                        }

                        this.DBManager.Transaction.Commit(transaccion);
                    }
                    catch (Exception ex)
                    {
                        // Rolls back only the device claim; the package reads stay committed. The
                        // rethrown message gains the stage label, and the outer catch adds it
                        // again, giving for example "update T_ROUTE  update T_ROUTE  Acceso
                        // Denegado!".
                        this.DBManager.Transaction.Rollback(transaccion);
                        throw new Exception(strSql + " " + ex.Message);
                    }
                }//fin try
                catch (Exception ex)
                {
                    // Reached both for failures in the reads and for rethrows from the device
                    // claim; transProp is rolled back only in the first case, because after the
                    // commit the flag is false.
                    if (transPropPendiente)
                        this.DBManager.Transaction.Rollback(transProp);
                    throw new Exception(strSql + " " + ex.Message);
                }//fin catch


                //**********************************Metodo Cuando consigo la primera respuesta*************

                GrabarBitacoraSync("ObtenerRutaInicial", "RutaInicial", "D");


                // Reached only when both transactions have committed; the sync log call just above
                // runs first, and if it throws, the outer catch returns the ERR package instead of
                // the data.
                return zip_ds(ds, strRouteId, strUserId);
            }
            catch (Exception ex)
            {
                // Builds the error reply: one row with result_type ERR, the accumulated message,
                // package_id "-1" and the current time, wrapped in a new DataSet.
                DataTable dtResult = CreateDtResult();
                DataSet dsResult = new System.Data.DataSet();
                DataRow dr = dtResult.NewRow();

                dr["result_type"] = "ERR";
                dr["description"] = ex.Message;
                dr["package_id"] = "-1";
                dr["date"] = System.DateTime.Now;

                dtResult.Rows.Add(dr);
                dsResult.Tables.Add(dtResult);

                // strRouteId is declared inside the try and is not in scope here, so the literal
                // "ERR" takes the place of the route id when zipping the error reply.
                return zip_ds(dsResult, "ERR", strUserId);
            }
        }

        /// <summary>
        /// If a series with id IN plus the route id already exists, returns without changes.
        /// Otherwise one transaction inserts nine series (IN, NC, CS, PO, RC, RT, DE, RL, SU), nine
        /// links from those series to the route and one print assignment of 'NA'. Every row uses
        /// the same fixed company id literal rather than the company resolved for the route.
        /// </summary>
        private void VerificarRuta(string strRouteId)
        {
            // -1 marks that no transaction is open yet, so the catch can tell whether a rollback
            // is needed.
            int transaccion = -1;
            try
            {
                // The id is escaped once here, so every concatenation below already uses the
                // escaped value.
                strRouteId = EscaparValorSql(strRouteId);
                // Only the IN series is checked as the marker; if it exists, the other eight
                // series and the links are not checked or recreated. This lookup runs outside any
                // transaction (-1).
                DataTable dttest = this.DBManager.GetDatatable("select * from t_serie where serie_id = 'IN" + strRouteId + "'", false, "t_route", -1);
                if (dttest.Rows.Count > 0)
                    return;
            
                StringBuilder strSqlInsert = new StringBuilder();
                transaccion = this.DBManager.Transaction.Begin();
                strSqlInsert.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                // For route R7 this inserts series INR7 of type IN, numbered from 1 with next
                // number 1 up to 99999999, prefix "IN-", dated with the database server clock; the
                // other eight follow the same pattern with their own two-letter code.
                strSqlInsert.Append("VALUES('IN" + strRouteId + "', 'IN', 'MILAVO', 'Facturas ', 1, 1, 99999999, 'IN-', GETDATE(), 'IN" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                strSqlInsert.Length = 0;
                strSqlInsert.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strSqlInsert.Append("VALUES('NC" + strRouteId + "', 'NC', 'MILAVO', 'Notas de Credito ', 1, 1, 99999999, 'NC-', GETDATE(), 'NC" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                strSqlInsert.Length = 0;
                strSqlInsert.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strSqlInsert.Append("VALUES('CS" + strRouteId + "', 'CS', 'MILAVO', 'Consignacion ', 1, 1, 99999999, 'CS-', GETDATE(), 'CS" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                strSqlInsert.Length = 0;
                strSqlInsert.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strSqlInsert.Append("VALUES('PO" + strRouteId + "', 'PO', 'MILAVO', 'Pedidos ', 1, 1, 99999999, 'PO-', GETDATE(), 'PO" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                strSqlInsert.Length = 0;
                strSqlInsert.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strSqlInsert.Append("VALUES('RC" + strRouteId + "', 'RC', 'MILAVO', 'Pagos ', 1, 1, 99999999, 'RC-', GETDATE(), 'RC" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                strSqlInsert.Length = 0;
                strSqlInsert.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strSqlInsert.Append("VALUES('RT" + strRouteId + "', 'RT', 'MILAVO', 'Devolucion ', 1, 1, 99999999, 'RT-', GETDATE(), 'RT" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                strSqlInsert.Length = 0;
                strSqlInsert.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strSqlInsert.Append("VALUES('DE" + strRouteId + "', 'DE', 'MILAVO', 'Deposito ', 1, 1, 99999999, 'DE-', GETDATE(), 'DE" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                strSqlInsert.Length = 0;
                strSqlInsert.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strSqlInsert.Append("VALUES('RL" + strRouteId + "', 'RL', 'MILAVO', 'Inventario ', 1, 1, 99999999, 'RL-', GETDATE(), 'RL" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                strSqlInsert.Length = 0;
                strSqlInsert.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strSqlInsert.Append("VALUES('SU" + strRouteId + "', 'SU', 'MILAVO', 'Encuestas ', 1, 1, 99999999, 'SU-', GETDATE(), 'SU" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);

                strSqlInsert.Length = 0;
                // Each link ties one series type and id to the route, so the route has one series
                // of each of the nine types.
                strSqlInsert.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('IN', 'IN" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                strSqlInsert.Length = 0;
                strSqlInsert.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('NC', 'NC" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                strSqlInsert.Length = 0;
                strSqlInsert.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('CS', 'CS" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                strSqlInsert.Length = 0;
                strSqlInsert.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('PO', 'PO" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                strSqlInsert.Length = 0;
                strSqlInsert.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RC', 'RC" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                strSqlInsert.Length = 0;
                strSqlInsert.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RT', 'RT" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                strSqlInsert.Length = 0;
                strSqlInsert.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('DE', 'DE" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                strSqlInsert.Length = 0;
                strSqlInsert.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RL', 'RL" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                strSqlInsert.Length = 0;
                strSqlInsert.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('SU', 'SU" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);

                strSqlInsert.Length = 0;
                // The route starts with print id 'NA' in T_PRINT_X_ROUTE.
                strSqlInsert.Append("INSERT INTO T_PRINT_X_ROUTE(SYSTEM_COMPANY_ID, ROUTE_ID, PRINT_ID) VALUES('MILAVO', '" + strRouteId + "', 'NA') ");
                this.DBManager.ExecuteInsert(strSqlInsert.ToString(), transaccion);
                this.DBManager.Transaction.Commit(transaccion);
                // Resetting to -1 after the commit keeps the catch from rolling back a transaction
                // that has already committed.
                transaccion = -1;
            }
            catch (Exception ex)
            {
                if (transaccion != -1)
                    this.DBManager.Transaction.Rollback(transaccion);
                // Wraps the failure with fixed tag text; ex.Message follows the tag directly with
                // no separator, and the caller adds the "verify_route_values" stage label in
                // front.
                throw new Exception(1677 + " ws_mobile" + ":insert_route_values" + ex.Message);
            }
        }

        /// <summary>
        /// Returns a column list with no leading "select" and no trailing comma, which get_item
        /// places between " select" and " from". It renames source columns to English aliases, such
        /// as producto_id to item_id, and the #trim# tokens are passed unchanged in the SQL handed
        /// to DBManager.
        /// </summary>
        protected override string ObtenerCamposDeProducto()
        {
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
        /// Runs the base client package first, then adds two tables. A failure in either replaces
        /// the original exception with a short label, so the final error reads like
        /// "obtenerPaqueteCliente nits" without the database message.
        /// </summary>
        protected override void ObtenerPaqueteCliente(ref DataSet ds)
        {
            base.ObtenerPaqueteCliente(ref ds);
            
            //direcciones de cada cliente
            try
            {
                this.ObtenerNits(ref ds);
            }
            catch (Exception ex)
            {
                throw new Exception("nits");
            }

            //recuperar la query del sistema para su autorización
            try
            {
                this.ObtenerQueryValidacion(ref ds);
            }
            catch (Exception ex)
            {
                throw new Exception("Query autorización pedidos");
            }
        }

        /// <summary>
        /// Builds the filter package from five tables added in this order; the first two take the
        /// company and route stored on the instance.
        /// </summary>
        protected override void ObtenerPaqueteFiltros(ref DataSet ds)
        {
            ds.Tables.Add(get_non_sale_reasons(IdEmpresa));
            ds.Tables.Add(get_print_x_route(IdRuta, IdEmpresa));
            ds.Tables.Add(this.ObtenerValidacionesFinDeDia());
            ds.Tables.Add(this.ObtenerFormatosDeImpresion());
            ds.Tables.Add(this.ObtenerConfiguraciones());
        }

        /// <summary>
        /// Loads the whole T_QUERY_MOVIL table with no filter, named t_query_movil in the package.
        /// </summary>
        private void ObtenerQueryValidacion(ref DataSet ds)
        {
            string strSQL = "SELECT * FROM T_QUERY_MOVIL";

            ds.Tables.Add(this.DBManager.GetDatatable(strSQL, false, "t_query_movil", -1));
        }

        /// <summary>
        /// Lists NIT and address data for the route's customers from the company's schema, whose
        /// name comes from GetUserDB. The WHERE on route_id drops rows that found no route link, so
        /// the LEFT JOIN returns only customers linked to this route. DISTINCT collapses repeats
        /// when the same values appear more than once.
        /// </summary>
        private void ObtenerNits(ref DataSet ds)
        {
            string strSQL = "SELECT DISTINCT"
                + " [CardCode] customer_id,"
                + " [CardName] name,"
                + " [U_NIT] group_id,"
                + " [U_Direccion] address"
                + " FROM " + this.DBManager.GetUserDB(IdEmpresa, -1) + ".HANA_NIT "
                + " LEFT JOIN t_customers_x_t_route"
                + " on [CardCode] = customer_id where route_id = '" + EscaparValorSql(IdRuta) + "' ";

            ds.Tables.Add(this.DBManager.GetDatatable(strSQL, false, "t_address_x_customer", -1));
        }

        /// <summary>
        /// Looks up the route user's vendedor_id; if the user row is missing, no goals table is
        /// added. The salesperson code is cast to nvarchar so it compares as text with the escaped
        /// id.
        /// </summary>
        private void ObtenerObjetivos(ref DataSet ds)
        {
            DataTable dtUser = this.DBManager.GetDatatable("select * from t_user where user_id = '" + EscaparValorSql(this.IdUsuarioRuta) + "'", false, "t_user", -1);

            if (dtUser.Rows.Count > 0)
            {
                string vendedor_id = dtUser.Rows[0]["vendedor_id"].ToString();
                string strSQL =
                    "SELECT [Tipo] perspective,"
                    + " [Vendedor_Codigo] route_id,"
                    + " [Meta] payment_amount,"
                    + " [Avance] day_qty"
                    + " FROM " + this.DBManager.GetUserDB(IdEmpresa, -1) + ".[HANA_TARGETS]"
                    + " where CAST([Vendedor_Codigo] AS nvarchar) = '" + EscaparValorSql(vendedor_id) + "' "
                    ;

                // The goal type, code, target and progress columns are renamed to the aliases of
                // the t_sale_goal_x_route table.
                ds.Tables.Add(this.DBManager.GetDatatable(strSQL, false, "t_sale_goal_x_route", -1));
            }

        }

        /// <summary>
        /// Loads every credit note reason with no filter, named t_reason_credit_note.
        /// </summary>
        private void ObtenerMotivosNotasCredito(ref DataSet ds)
        {
            string strSQL = "SELECT * FROM T_REASON_CREDIT_NOTE ";

            ds.Tables.Add(this.DBManager.GetDatatable(strSQL, false, "t_reason_credit_note", -1));
        }

        /// <summary>
        /// Adds the goals and credit-note reason tables, whose errors are discarded, so they are
        /// simply absent from the package on failure. It then adds open invoices with their lines
        /// and records the outcome in dr instead of throwing.
        /// </summary>
        protected override void get_invoices(string strRouteId, ref DataSet dsData, DataRow dr)
        {
            try
            {
                this.ObtenerObjetivos(ref dsData);
            }
            catch (Exception)
            {
            }

            try
            {
                this.ObtenerMotivosNotasCredito(ref dsData);
            }
            catch (Exception)
            {
            }
            
            try
            {
                // Without a user row for IdUsuarioRuta, no invoice tables are added and dr is left
                // unchanged.
                DataTable dtUser = this.DBManager.GetDatatable("select * from t_user where user_id = '" + EscaparValorSql(this.IdUsuarioRuta) + "'", false, "t_user", -1);

                if (dtUser.Rows.Count > 0)
                {
                    string vendedor_id = dtUser.Rows[0]["vendedor_id"].ToString();

                    StringBuilder strSql = new StringBuilder();

                    // Headers are open (doc_status 'O') and not canceled, belong to customers
                    // linked to the route and have a trimmed slp_code equal to the user's
                    // vendedor_id. ref2, sync and serie_type are filled with the fixed values
                    // 'ERP', 'N' and 'IN'.
                    strSql.Append(" SELECT b.doc_entry, #trim#(b.system_company_Id) system_company_Id, b.doc_num,   b.doc_type, b.canceled, ");
                    strSql.Append(" b.printed, b.object_type, b.doc_date,   b.doc_due_date, #trim#(b.card_code) card_code, b.card_name,   b.address, ");
                    strSql.Append(" b.vat_sum, b.vat_sum_fc,   b.disc_percent, b.disc_sum, b.disc_sum_fc,   #trim#(b.doc_curr) doc_curr, b.doc_rate, b.doc_total, ");
                    strSql.Append(" b.doc_total_fc, b.paid_to_date, b.paid_fc,   b.ref1, 'ERP' as ref2, b.comments,   b.doc_time, #trim#(b.slp_code) slp_code, ");
                    strSql.Append(" b.confirmed, b.create_date, #trim#(b.series) series,    b.tax_date, b.address2, b.paid_sum,   b.paid_sum_fc, ");
                    strSql.Append(" b.update_date,   b.vat_date, b.cancel_date, b.doc_status, 'N' as sync, 'IN' as serie_type ");
                    strSql.Append(" from t_invoice_erp b ");
                    strSql.Append(" where  card_code in ( ");
                    strSql.Append(" select distinct a.customer_id from t_customers_x_t_route a ");
                    strSql.Append(" where a.route_id = '" + EscaparValorSql(this.IdRuta) + "') ");
                    strSql.Append(" and   b.canceled= 'N' ");
                    strSql.Append(" and  b.doc_status ='O' ");
                    strSql.Append(" and  #trim#(b.slp_code) ='" + EscaparValorSql(vendedor_id) + "' ");

                    dsData.Tables.Add(this.DBManager.GetDatatable(strSql.ToString(), false, "t_invoice", -1));

                    strSql.Length = 0;

                    // Lines come from open, non-canceled invoices of the route's customers. This
                    // query has no salesperson filter, unlike the header query. DISTINCT collapses
                    // the duplicate rows that the join yields when a customer is linked to the
                    // route more than once.
                    strSql.Append(" SELECT DISTINCT b.line_num, #trim#(b.system_company_Id) system_company_Id, b.doc_entry,   b.target_type, b.target_entry, b.base_ref, ");
                    strSql.Append(" b.base_type, b.base_entry, b.base_line,   b.line_status,  #trim#(b.item_code)  item_code, b.description,   b.quantity, ");
                    strSql.Append(" b.ship_date, b.open_qty,   b.price, #trim#(b.currency) currency, b.rate,   b.disc_prcnt, b.line_total, b.total_frgn, ");
                    strSql.Append(" b.open_sum, b.open_sum_fc, #trim#(b.whs_code) whs_code,   #trim#(b.slp_code) slp_code, b.commission, b.tax_status,   b.vat_prcnt, ");
                    strSql.Append(" b.tax_type, #trim#(b.tax_code) tax_code, b.vat_sum, b.vat_sum_frgn, b.base_qty, b.acct_code ");
                    strSql.Append(" from t_invoice_erp_row b ");
                    strSql.Append(" INNER JOIN t_invoice_erp c on b.doc_entry = c.doc_entry inner join t_customers_x_t_route a on c.card_code = a.customer_id ");
                    strSql.Append(" where a.route_id = '" + EscaparValorSql(this.IdRuta) + "'");
                    strSql.Append(" and   c.canceled= 'N' ");
                    strSql.Append(" and  c.doc_status ='O' ");

                    dsData.Tables.Add(this.DBManager.GetDatatable(strSql.ToString(), false, "t_invoice_row", -1));

                    // dr may be null; the status row is written only when the caller passed one.
                    if (dr != null)
                    {
                        dr["result_type"] = "MSG";
                        dr["description"] = "Proceso exitoso";
                        dr["date"] = System.DateTime.Now;
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are stored in dr instead of being rethrown; any table added before the
                // failure stays in dsData.
                if (dr != null)
                {
                    dr["result_type"] = "ERR";
                    dr["description"] = ex.Message;
                    dr["date"] = System.DateTime.Now;
                }
            }

        }

        /// <summary>
        /// Reads every row of esfa_producto in the strDbUser schema with the columns from
        /// ObtenerCamposDeProducto; the query applies no filter.
        /// </summary>
        protected override DataTable get_item(string strDbUser, string strDiscountCode,
            string strLocationId, string strWarehouseId)
        {
            StringBuilder strSql = new StringBuilder();
         
            strSql.Append(" select");
            strSql.Append(ObtenerCamposDeProducto());
            strSql.Append(" from ");
            strSql.Append(strDbUser);
            strSql.Append(".esfa_producto c");
          
            return this.DBManager.GetDatatable(strSql.ToString(), false, "t_item", -1);
        }

        /// <summary>
        /// One row per product that has a location record, because of the inner join. on_hand and
        /// initial_on_hand both take the location qty, with null turned into 0. The other quantity
        /// columns are fixed at 0, and user_id is the escaped strUserId as a literal. The schema
        /// comes from strsystemCompanyId through GetUserDB.
        /// </summary>
        protected override DataTable get_item_x_warehouse(string strWarehouseId, string strLocationId,
           string strUserId, string strRouteId, string strsystemCompanyId)
        {
            StringBuilder strSql = new StringBuilder();
           
            strSql.Append(" select");
            strSql.Append(" ep.producto_id item_id,");
            strSql.Append(" epxu.warehouse_id,");
            strSql.Append(" epxu.location_id,");
            strSql.Append(" '" + EscaparValorSql(strUserId) + "' user_id,");
            strSql.Append(" isnull(epxu.qty, 0) on_hand,");
            strSql.Append(" 0 is_commited,");
            strSql.Append(" 0 counted,");
            strSql.Append(" 0 on_order,");
            strSql.Append(" 0 on_hand2,");
            strSql.Append(" 0 is_commited2,");
            strSql.Append(" isnull(epxu.qty, 0) initial_on_hand");
            strSql.Append(" from");
            strSql.Append(" " + this.DBManager.GetUserDB(strsystemCompanyId,-1) + ".esfa_producto ep INNER JOIN");
            strSql.Append(" " + this.DBManager.GetUserDB(strsystemCompanyId, -1) + ".esfa_producto_x_ubicacion epxu");
            strSql.Append(" ON ep.producto_id = epxu.part_id");
          
            return this.DBManager.GetDatatable(strSql.ToString(), false, "t_item_x_warehouse", -1);
        }

        /// <summary>
        /// Selects prices only for the price lists of customers linked to strIdRuta. The GROUP BY
        /// keeps the latest change_date for each identical set of code, part, unit, price and
        /// status: two rows for the same part and price dated D1 and D2 become one row with D2,
        /// while a different price stays a separate row.
        /// </summary>
        protected override DataTable get_discount_price_x_date(string strDbUser, string strDiscountCode, string strIdEmpresa, string strIdRuta) {
            StringBuilder strSql = new StringBuilder();

                strSql.Append(" select");
                strSql.Append(" a.discount_code, a.part_id , a.selling_um selling_um, a.default_unit_price, max(a.change_date) change_date , status");
                strSql.Append(" FROM " + this.DBManager.GetUserDB(strIdEmpresa, -1) + ".esfa_discount_price_date a where a.discount_code in");
                strSql.Append(" (SELECT DISTINCT tc.PRICE_LIST FROM T_CUSTOMERS_X_T_ROUTE tcxtr");
                strSql.Append(" JOIN T_CUSTOMER tc ON tcxtr.customer_id = tc.CUSTOMER_ID WHERE tcxtr.ROUTE_ID = '" + EscaparValorSql(strIdRuta) + "')");
                strSql.Append(" group by a.discount_code, a.part_id , a.selling_um, a.default_unit_price , status");

            return this.DBManager.GetDatatable(strSql.ToString(), false, "t_discount_price_date", -1);
        }

        /// <summary>
        /// Reads pending messages (msg_status '0') for every route of the sales employee, then
        /// marks those routes' messages as sent within a transaction. The select runs outside the
        /// transaction (-1), and the returned rows always report msg_status 0.
        /// </summary>
        protected override DataTable get_messages(string strUserId) {
            int transaccion = this.DBManager.Transaction.Begin();
            try {
                StringBuilder strSql = new StringBuilder();
                strSql.Append("  select");
                strSql.Append("  #trim#(message_id) message_id,");
                strSql.Append("  #trim#(route_id) route_id,");
                strSql.Append("  #trim#(system_company_Id) system_company_Id,");
                strSql.Append("  #trim#(customer_id) customer_id,");
                strSql.Append("  text,");
                strSql.Append("  start_date,");
                strSql.Append("  end_date,");
                strSql.Append("  message_type,");
                strSql.Append("  doc_tye doc_tye,");
                strSql.Append("  0 msg_status");
                strSql.Append("  from t_message");
                strSql.Append("  where msg_status = '0' and route_id in");
                strSql.Append("  (");
                strSql.Append("  select");
                strSql.Append("  route_id");
                strSql.Append("  from t_route");
                strSql.Append("  where sale_employee_id = '" + EscaparValorSql(strUserId) + "'");
                strSql.Append("  )");

                DataTable dtResultado = this.DBManager.GetDatatable(strSql.ToString(), false, "t_message", -1);

                //const: 1= message already sended
                strSql.Length = 0;
                // This update has no msg_status condition, so it sets '1' on every message of
                // those routes, not only on the rows just read.
                strSql.Append(" update t_message set msg_status = '1'");
                strSql.Append(" where route_id in");
                strSql.Append(" (");
                strSql.Append(" select");
                strSql.Append(" route_id");
                strSql.Append(" from t_route");
                strSql.Append(" where sale_employee_id = '" + EscaparValorSql(strUserId) + "'");
                strSql.Append(" )");
                this.DBManager.ExecuteUpdate(strSql.ToString(), transaccion);

                this.DBManager.Transaction.Commit(transaccion);

                return dtResultado;
            } catch (Exception ex) {
                // A failure rolls back the status update, so no message is marked as sent, and the
                // error is rethrown with a fixed prefix.
                this.DBManager.Transaction.Rollback(transaccion);
                throw new Exception("ERR_VPB get_messages: " + ex.Message);
            }
        }

        /// <summary>
        /// Lists family ids and descriptions from esfa_t_familia in the strDbUser schema; the query
        /// depends only on strDbUser.
        /// </summary>
        protected override DataTable get_families(string strDbUser, string strDiscountCode, string strLocationId, string strWarehouseId)
        {
            StringBuilder strSql = new StringBuilder();
           
            strSql.Append("  select ");
            strSql.Append("  #trim#(familia_id) family_id ,");
            strSql.Append("  familia_dsc description");
            strSql.Append(" from ");
            strSql.Append(strDbUser);
            strSql.Append(".esfa_t_familia");
            
            return this.DBManager.GetDatatable(strSql.ToString(), false, "t_family", -1);
        }

        /// <summary>
        /// Lists brands keyed by family and brand id from esfa_t_marca in the strDbUser schema,
        /// with the ids trimmed.
        /// </summary>
        protected override DataTable get_brands(string strDbUser, string strDiscountCode,
            string strWarehouseId, string strLocationId)
        {
            StringBuilder strSql = new StringBuilder();
          
            strSql.Append("  select  ");
            strSql.Append("  #trim#(familia_id) family_id ,");
            strSql.Append("  #trim#(marca_id) brand_id,");
            strSql.Append("  marca_dsc description");
            strSql.Append(" from ");
            strSql.Append(strDbUser);
            strSql.Append(".esfa_t_marca");
            
            return this.DBManager.GetDatatable(strSql.ToString(), false, "t_brand", -1);
        }

        /// <summary>
        /// Lists flavors keyed by family, brand and flavor id from esfa_t_sabor in the strDbUser
        /// schema.
        /// </summary>
        protected override DataTable get_flavors(string strDbUser, string strDiscountCode,
            string strWarehouseId, string strLocationId)
        {
            StringBuilder strSql = new StringBuilder();
          
            strSql.Append("  select ");
            strSql.Append("  #trim#(familia_id) family_id ,");
            strSql.Append("  #trim#(marca_id) brand_id,");
            strSql.Append("  #trim#(sabor_id) flavor_id,");
            strSql.Append("  sabor_dsc description");
            strSql.Append(" from ");
            strSql.Append(strDbUser);
            strSql.Append(".esfa_t_sabor");
            
            return this.DBManager.GetDatatable(strSql.ToString(), false, "t_flavor", -1);
        }


        /// <summary>
        /// Fills the t_return table with open (doc_status 'O') returns of customers linked to
        /// strRouteId, and records success or the error message in dr when one is given, instead of
        /// throwing.
        /// </summary>
        protected override void get_sale_orders(string strRouteId, ref DataSet dsData, DataRow dr)
        {
            try
            {
                StringBuilder strSql = new StringBuilder();

                strSql.Append(" select doc_entry, system_company_Id, doc_num, doc_date,  doc_due_date, card_code, card_name, address, ");
                strSql.Append(" doc_total, comments, series, serie_type ");
                strSql.Append(" from t_return where doc_status = 'O' and card_code in ( ");
                strSql.Append(" select distinct a.customer_id from t_customers_x_t_route a ");
                strSql.Append(" where a.route_id = '" + EscaparValorSql(strRouteId) + "') ");

                dsData.Tables.Add(this.DBManager.GetDatatable(strSql.ToString(), false, "t_return", -1));

                if (dr != null)
                {
                    dr["result_type"] = "MSG";
                    dr["description"] = "Proceso exitoso";
                    dr["date"] = System.DateTime.Now;
                }
            }
            catch (Exception ex)
            {
                if (dr != null)
                {
                    dr["result_type"] = "ERR";
                    dr["description"] = ex.Message;
                    dr["date"] = System.DateTime.Now;
                }
            }

        }

        /// <summary>
        /// Appends the customer column list to the caller's builder, keeping its existing text. It
        /// maps FatherCard to canton and OrdersBal to id_viaje, and adds the constant '0' as new
        /// and the server date as date_created. barcode has no table alias, and the last column has
        /// no trailing comma.
        /// </summary>
        protected override void ObtenerColumnasCliente(ref StringBuilder strSql) {
            
            strSql.Append("   #trim#(b.customer_id) customer_id,");
            strSql.Append("   #trim#(b.system_company_Id) system_company_Id,");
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
            strSql.Append("   b.c_status,");
            strSql.Append("   b.warehouse_id,");
            strSql.Append("   b.c_type,");
            strSql.Append("   b.show_sale_history,");
            strSql.Append("   b.price_list,");
            strSql.Append("   b.latitude,");
            strSql.Append("   b.longitude,");
            strSql.Append("   b.contact_person,");
            strSql.Append("   b.last_atention,");
            strSql.Append("   b.fax,");
            strSql.Append("   b.discount,");
            strSql.Append("   b.cellular,");
            strSql.Append("   '0' new ,");
            strSql.Append("   b.FatherCard  canton, ");
            strSql.Append("   b.OrdersBal id_viaje, ");
            strSql.Append("   b.selected , ");
            strSql.Append("   barcode, ");
            strSql.Append("   getdate() date_created ");
            
        }



        #endregion
    }

  
}
