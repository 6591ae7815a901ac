/*
 * Builds the initial data package a handheld downloads for a route, through two SOAP web methods:
 * one for the meter-reading (counter) route and one for the general route. Each resolves the route
 * context for the user, stores it on the instance, then fills one DataSet by calling a fixed
 * sequence of package steps inside a first transaction. A second transaction binds the device id
 * to the route row, and the result comes from zip_ds. The counter variant first runs a remote
 * calculation for the route's condominium; the general variant first checks a licence and writes a
 * sync log at the end. The private helpers read the rows for each table, either through
 * DBManager's query builder or through SQL text built with quotes doubled by EscaparSql.
 */
#region Using Directives

using System;
using System.ComponentModel;
using System.Data;
using System.Text;
using System.Web.Services;
using System.Web.UI.WebControls;
using System.Web.UI;
using System.Globalization;
using System.Threading;
using Cytenor;
using Cytenor.Application;
using Cytenor.Data;
using C1.C1Zip;

using EsfaServicio;


#endregion

namespace EsfaServicio.WebServices
{
	#region WsEsfaMobile38
	// <summary>
	/// Summary description for WsEsfaMobile38
	/// </summary>
	public partial class WsEsfaMobile38 : WsCommonService
	{

        #region Privados

        /// <summary>
        /// Doubles every single quote so the value can sit inside a '...' SQL literal, e.g. O'Brien
        /// becomes O''Brien. A null input returns null, and StringBuilder.Append of a null string
        /// adds nothing, so the callers then produce an empty literal ''.
        /// </summary>
        private static string EscaparSql(string strValor)
        {
            return strValor == null ? null : strValor.Replace("'", "''");
        }

        /// <summary>
        /// Returns the meters of the route's properties, with install date, initial and correction
        /// readings and state, as a table named T_PROPERTY_METER.
        /// </summary>
        private DataTable DarContadorInmueble(string strIdRuta, string strIdEmpresa)
        {
            // The selects, FROM tables and filters go onto DBManager.Query and must all be added
            // before the parameterless GetDatatable call below that produces the rows.
            QueryBuilder objQuery = DBManager.Query;
            objQuery.Select("tpm.property_id");
            objQuery.Select("tpm.meter_id");
            objQuery.Select("tpm.install_date");
            objQuery.Select("tpm.initial_measurement");
            objQuery.Select("tpm.correction_measurement");
            objQuery.Select("tpm.state_id");
            objQuery.From("T_PROPERTY_METER", "tpm");
            objQuery.From("T_PROPERTY_X_T_ROUTE", "prt");
            objQuery.From("T_CONDOMINIUM", "cdm");
            objQuery.From("T_ROUTE", "rte");
            // Join chain meter → property/route link → condominium → route. The route filters only
            // through its condominium; prt.route_id is never compared, so a property linked to
            // that condominium by several link rows returns its meters once per link row.
            objQuery.WhereFieldsEqual("tpm.property_id", "prt.property_id");
            objQuery.WhereFieldsEqual("prt.condo_id", "cdm.condo_id");
            objQuery.WhereFieldsEqual("cdm.condo_id", "rte.condominium_id");
            objQuery.Where("rte.ROUTE_ID", QueryBuilder.RelOps.Equals, strIdRuta);
            objQuery.Where("rte.SYSTEM_COMPANY_ID", QueryBuilder.RelOps.Equals, strIdEmpresa);

            DataTable dtbTablaTemp = DBManager.GetDatatable();
            // The table name is what identifies the table inside a DataSet and in its serialized
            // form, so it has to stay stable for whatever reads the package.
            dtbTablaTemp.TableName = "T_PROPERTY_METER";


            return dtbTablaTemp;


        }

        

        /// <summary>
        /// Returns the billing header per property and customer (allocation, billing data, balance,
        /// debt, consumption average, meter code and initial reading) for the route's condominium,
        /// as T_PROPERTY_X_CUSTOMER.
        /// </summary>
        private DataTable DarRubrosEncabezado(string strIdRuta, string strIdEmpresa)
        {
         

            QueryBuilder objQuery = DBManager.Query;
            objQuery.Select("tpc.allocation_id");
            objQuery.Select("tpc.customer_id");
            objQuery.Select("tpc.property_id");
            objQuery.Select("tpc.U_Fechaini");
            objQuery.Select("tpc.U_FechaFin");
            objQuery.Select("tpc.U_Activo");
            objQuery.Select("tpc.billing_number");
            objQuery.Select("tpc.billing_name");
            objQuery.Select("tpc.billing_address");
            objQuery.Select("tpc.bill");            
            objQuery.Select("tpc.consumption_avg");
            objQuery.Select("tpc.common_area_cubic_meters");
            objQuery.Select("tpc.previous_balance");
            objQuery.Select("tpc.debt");
            objQuery.Select("tpc.card_name");
            objQuery.Select("tpc.property_type");
            objQuery.Select("tpc.condominium");
            objQuery.Select("tpc.counter_code");
            objQuery.Select("tpc.counter_installation_date");
            objQuery.Select("tpc.initial_lecture");
            objQuery.From("T_PROPERTY_X_CUSTOMER", "tpc");     
            objQuery.From("T_PROPERTY_X_T_ROUTE", "prt");
            objQuery.From("T_CONDOMINIUM", "cdm");
            objQuery.From("T_ROUTE", "rte");
            // Same property → condominium → route chain as the meter query, so the same
            // per-link-row repetition applies here.
            objQuery.WhereFieldsEqual("tpc.property_id", "prt.property_id");
            objQuery.WhereFieldsEqual("prt.condo_id", "cdm.condo_id");
            objQuery.WhereFieldsEqual("cdm.condo_id", "rte.condominium_id");
            objQuery.Where("rte.ROUTE_ID", QueryBuilder.RelOps.Equals, strIdRuta);
            objQuery.Where("rte.SYSTEM_COMPANY_ID", QueryBuilder.RelOps.Equals, strIdEmpresa);

            DataTable dtbTablaTemp = DBManager.GetDatatable();
            dtbTablaTemp.TableName = "T_PROPERTY_X_CUSTOMER";


            return dtbTablaTemp;
        }



        /// <summary>
        /// Returns the item lines of each allocation (type, code, state, validity range, special
        /// price) for the route's condominium, as T_PROPERTY_ITEM.
        /// </summary>
        private DataTable DarRubrosDetalle(string strIdRuta, string strIdEmpresa)
        {

            QueryBuilder objQuery = DBManager.Query;
            objQuery.Select("tpi.allocation_id");
            objQuery.Select("tpi.item_type");
            objQuery.Select("tpi.item_code");
            objQuery.Select("tpi.state");
            objQuery.Select("tpi.valid_from");
            objQuery.Select("tpi.valid_to");
            objQuery.Select("tpi.special_price");
            objQuery.From("T_PROPERTY_ITEM", "tpi");
            objQuery.From("T_PROPERTY_X_CUSTOMER", "tpc");            
            objQuery.From("T_PROPERTY_X_T_ROUTE", "prt");
            objQuery.From("T_CONDOMINIUM", "cdm");
            objQuery.From("T_ROUTE", "rte");
            // Items reach the route through their allocation's property, so an item appears once
            // for each matching allocation row and property link row.
            objQuery.WhereFieldsEqual("tpi.allocation_id", "tpc.allocation_id");
            objQuery.WhereFieldsEqual("tpc.property_id", "prt.property_id");
            objQuery.WhereFieldsEqual("prt.condo_id", "cdm.condo_id");
            objQuery.WhereFieldsEqual("cdm.condo_id", "rte.condominium_id");
            objQuery.Where("rte.ROUTE_ID", QueryBuilder.RelOps.Equals, strIdRuta);
            objQuery.Where("rte.SYSTEM_COMPANY_ID", QueryBuilder.RelOps.Equals, strIdEmpresa);

            DataTable dtbTablaTemp = DBManager.GetDatatable();
            dtbTablaTemp.TableName = "T_PROPERTY_ITEM";

            // Ejecuta la consulta y devuelve los resultados
            return dtbTablaTemp;
        }

        /// <summary>
        /// Returns at most the three latest historical readings per property on the route, as
        /// T_HISTORICAL_MEASUREMENT, using raw SQL because of the window function.
        /// </summary>
        private DataTable DarRubrosHitorsialLecturas(string strIdRuta, string strIdEmpresa)
        {

            System.Text.StringBuilder strBulilder = new System.Text.StringBuilder();
            strBulilder.Append(" SELECT property_id, year, month, measurement_type, meter_id, initial_measurement, final_measurement, consumption, invoiced, doc_num FROM ( ");
            strBulilder.Append(" SELECT a.property_id, year, month, measurement_type, meter_id, initial_measurement, final_measurement, consumption, invoiced, doc_num, ");
            // Numbers each property's rows from newest to oldest by year then month; rows with the
            // same year and month get an arbitrary relative order.
            strBulilder.Append(" ROW_NUMBER() OVER (PARTITION BY a.property_id ORDER BY a.property_id, year desc, month desc) AS rownum ");
            // The inner select keeps only properties linked to the route id; the company argument
            // is not part of this query.
            strBulilder.Append(" FROM T_HISTORICAL_MEASUREMENT a join(select property_id from T_PROPERTY_X_T_ROUTE where ROUTE_ID = '" + EscaparSql(strIdRuta) + "') b ");
            strBulilder.Append(" on a.property_id = b.property_id) g ");
            // Keeps rownum 1 to 3. Example: a property with readings for months 1 to 5 of one year
            // keeps months 5, 4 and 3.
            strBulilder.Append(" WHERE g.rownum < 4 ");

         
            return base.DBManager.GetDatatable(strBulilder.ToString(), false, "T_HISTORICAL_MEASUREMENT");


        }

        /// <summary>
        /// Returns the property/route link rows themselves (scheduling day and week, priority,
        /// deactivation data, condominium), filtered directly on the link table's own route and
        /// company columns.
        /// </summary>
        private DataTable DarPropiedadesPorRuta(string strIdRuta, string strIdEmpresa)
        {
            QueryBuilder objQuery = DBManager.Query;
            objQuery.Select("tpr.property_id");
            objQuery.Select("tpr.route_id");
            objQuery.Select("tpr.system_company_id");
            objQuery.Select("tpr.sync");
            objQuery.Select("tpr.day_");
            objQuery.Select("tpr.week_");
            objQuery.Select("tpr.priority");
            objQuery.Select("tpr.date_created");
            objQuery.Select("tpr.deactivate");
            objQuery.Select("tpr.deactivate_comment");
            objQuery.Select("tpr.condo_id");
            objQuery.From("T_PROPERTY_X_T_ROUTE", "tpr");            
            objQuery.Where("tpr.ROUTE_ID", QueryBuilder.RelOps.Equals, strIdRuta);
            // The GetDatatable call shares this line with the last filter, so the query is
            // complete before it runs.
            objQuery.Where("tpr.SYSTEM_COMPANY_ID", QueryBuilder.RelOps.Equals, strIdEmpresa); DataTable dtbTablaTemp = DBManager.GetDatatable();
            dtbTablaTemp.TableName = "T_PROPERTY_X_T_ROUTE";


            return dtbTablaTemp;
        }

        /// <summary>
        /// Returns the meter states of the whole company; the route does not narrow this list.
        /// </summary>
        private DataTable DarEstadoContador(string strIdRuta, string strIdEmpresa)
        {
            QueryBuilder objQuery = DBManager.Query;
            objQuery.Select("tms.state_id");
            objQuery.Select("tms.description");
            objQuery.Select("tms.system_company_id");
            objQuery.From("T_METER_STATE", "tms");
            objQuery.Where("tms.SYSTEM_COMPANY_ID", QueryBuilder.RelOps.Equals, strIdEmpresa); 
            DataTable dtbTablaTemp = DBManager.GetDatatable();
            dtbTablaTemp.TableName = "T_METER_STATE";


            return dtbTablaTemp;
        }

        /// <summary>
        /// Returns the text lines attached to the route's condominium. The table is named
        /// t_observation, not after its source table T_CONDO_TEXT.
        /// </summary>
        private DataTable DarObservacionCondominio(string strIdRuta, string strIdEmpresa)
        {
            QueryBuilder objQuery = DBManager.Query;
            objQuery.Select("tct.condo_id");
            objQuery.Select("tct.line_id");
            objQuery.Select("tct.text");
            objQuery.Select("tct.system_company_id");
            objQuery.From("T_CONDO_TEXT", "tct");
            objQuery.From("T_CONDOMINIUM", "cdm");
            objQuery.From("T_ROUTE", "rte");            
            objQuery.WhereFieldsEqual("tct.condo_id", "cdm.condo_id");
            objQuery.WhereFieldsEqual("cdm.condo_id", "rte.condominium_id");
            objQuery.Where("rte.ROUTE_ID", QueryBuilder.RelOps.Equals, strIdRuta);
            objQuery.Where("rte.SYSTEM_COMPANY_ID", QueryBuilder.RelOps.Equals, strIdEmpresa);
            DataTable dtbTablaTemp = DBManager.GetDatatable();
            dtbTablaTemp.TableName = "t_observation";


            return dtbTablaTemp;
        }

        /// <summary>
        /// Returns the item rules (type, name, water pipe, percentage) of the company as
        /// t_item_rule. Here the filter is added before the FROM table, which the builder accepts
        /// in either order.
        /// </summary>
        private DataTable DarReglasParaProductos(string strIdEmpresa)
        {
            QueryBuilder objQuery = DBManager.Query;
            objQuery.Select("r.TYPE_ID");
            objQuery.Select("r.NAME");
            objQuery.Select("r.WATER_PIPE");
            objQuery.Select("r.PERCENTAGE");
            objQuery.Select("r.SYSTEM_COMPANY_ID");
            objQuery.Where("r.SYSTEM_COMPANY_ID", QueryBuilder.RelOps.Equals, strIdEmpresa); 
            objQuery.From("T_ITEM_RULE", "r");

            DataTable dtbTablaTemp = DBManager.GetDatatable();
            dtbTablaTemp.TableName = "t_item_rule";


            return dtbTablaTemp;
        }

        /// <summary>
        /// Builds the SQL text for authorization codes of the route and company whose STATUS_2 is 0
        /// or 1. Both ids are passed through EscaparSql because they are placed inside quotes.
        /// </summary>
        private string DarSelectCodigosDeAutorizacion(string strIdRuta, string strIdEmpresa)
        {
            System.Text.StringBuilder cadenaSql = new StringBuilder();
            cadenaSql.Append("Select  * from T_AUTHORIZATION_CODES  where  STATUS_2 in (0,1) and  ");
            cadenaSql.Append(" route_id = '");
            cadenaSql.Append(EscaparSql(strIdRuta));
            cadenaSql.Append("' and system_company_Id ='");
            cadenaSql.Append(EscaparSql(strIdEmpresa));
            cadenaSql.Append("'");
            return cadenaSql.ToString();
        }


        /// <summary>
        /// Runs the text from DarSelectCodigosDeAutorizacion and names the resulting table
        /// T_AUTHORIZATION_CODES.
        /// </summary>
        private DataTable DarCodigoDeAutorizacion(string strIdRuta, string strIdEmpresa)
        {
           return  base.DBManager.GetDatatable(DarSelectCodigosDeAutorizacion(strIdRuta, strIdEmpresa), false, "T_AUTHORIZATION_CODES");
        }


        /// <summary>
        /// Runs the text from DarSelectConfiguraciones and names the resulting table T_CONFIG.
        /// </summary>
        private DataTable DarConfiguraciones(string strIdRuta, string strIdEmpresa)
        {
           return  base.DBManager.GetDatatable(DarSelectConfiguraciones(strIdRuta, strIdEmpresa), false, "T_CONFIG");
        }

        /// <summary>
        /// Builds the SQL text for every T_CONFIG row of the company; the route id is not part of
        /// the filter.
        /// </summary>
        private string DarSelectConfiguraciones(string strIdRuta, string strIdEmpresa)
        {
            System.Text.StringBuilder cadenaSql = new StringBuilder();           
            cadenaSql.Append("Select  * from T_CONFIG where");            
            cadenaSql.Append(" system_company_Id ='");
            cadenaSql.Append(EscaparSql(strIdEmpresa));
            cadenaSql.Append("'");
            return cadenaSql.ToString();
        }
            

        #endregion


      

        /// <summary>
        /// No existe documentación de método en la base de datos.
        /// </summary>
       protected virtual byte[] ObtenerRutaInicialParaContadores(string strUserId, string strPassword, string strHhId)
       {
            // Switches this request thread to the es-GT culture, so any number and date formatting
            // done later on this thread follows it.
            Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("es-GT");
            // The first transaction covers route lookup and every package step; its id is needed
            // for the commit and for the rollback in the outer catch.
            int intTransactionId = base.DBManager.Transaction.Begin();

            // This variant asks for a 10000 timeout, where ObtenerRutaInicial uses 1200.
            base.DBManager[intTransactionId].CreateCommand().CommandTimeout = 10000;
            // The route date is fixed once per request; DarObjetivosXfAmilia filters goals by it,
            // so every step sees the same moment.
            DatFechaRuta = DateTime.Now;

            DataSet objDataset = new DataSet();
            string strIdRuta;
            string strUnicode = "";
            // Set only after the first commit succeeds, so the outer catch does not roll back a
            // transaction that is already committed.
            bool blnPaqueteConfirmado = false;

            try
            {

                // Holds the name of the step in progress; every error thrown from here is
                // rewrapped as "<step> <message>". Example: a failure inside ObtenerInmueble
                // surfaces as "ObtenerInmueble " plus the original message.
                strUnicode = "get_route_values";
                string strCompanyId;
                string strPriceListsId;
                string strWarehouseId;
                string strUbicacion;
                String strSupervisorId;

                // strUserId is passed by ref, so the value used afterwards, including for the
                // instance and zip_ds, is whatever get_route_values leaves in it. The remote
                // calculation below still runs under the label get_route_values.
                get_route_values(
                                          ref strUserId
                                          , out strIdRuta
                                          , out strCompanyId
                                          , out strPriceListsId
                                          , out strWarehouseId
                                          , out strUbicacion
                                          , out strSupervisorId
                                      );
               

                //aqui RealizarCalculosSPCondominio
                RealizarCalculosSpCondominio(strIdRuta, strCompanyId);


                var objSb = new StringBuilder();
                strUnicode = "";

                // Looks up the company's database user before the package steps run.
                string strUserDb = this.DBManager.GetUserDB(strCompanyId);

                // The route context is stored on the instance before the package steps, which take
                // only the DataSet; instance helpers such as DarCuentasXRuta and
                // ObtenerSeriesPorBodega read IdRuta, IdEmpresa and IdBodega from here.
                this.IdBodega = strWarehouseId;
                this.IdEmpresa = strCompanyId;
                this.IdListaPrecios = strPriceListsId;
                this.IdRuta = strIdRuta;
                this.IdUsuarioRuta = strUserId;
                this.Ubicacion = strUbicacion;
                this.UsuarioDb = strUserDb;
                this.IdSupervisor = strSupervisorId;


                
               
                // Each step receives the same DataSet by ref, and the label is set before each
                // call so a failure names the step that threw.
                strUnicode = "obtenerPaqueteProducto";
                ObtenerPaqueteProducto( ref objDataset);

                strUnicode = "obtenerPaqueteCliente";
                ObtenerPaqueteCliente( ref objDataset);

                strUnicode = "obtenerPaqueteEncuesta";
                ObtenerPaqueteEncuesta( ref objDataset);

                strUnicode = "ObtenerPaqueteSerie";
                ObtenerPaqueteSerie( ref objDataset);

                strUnicode = "ObtenerPaqueteFinanza";
                ObtenerPaqueteFinanza( ref objDataset);

                strUnicode = "ObtenerPaqueteGrupoProducto";
                ObtenerPaqueteGrupoProducto( ref objDataset);

                strUnicode = "ObtenerPaqueteListaPrecio";
                ObtenerPaqueteListaPrecio( ref objDataset);

                strUnicode = "ObtenerCondominio";
                ObtenerCondominio( ref objDataset);
                
                strUnicode = "ObtenerContadorCondominio";
                ObtenerContadorCondominio( ref objDataset);

                strUnicode = "ObtenerLecturasContadorCondominio";
                ObtenerLecturasContadorCondominio(ref objDataset);

                strUnicode = "ObtenerInmueble";
                ObtenerInmueble(ref objDataset);

                strUnicode = "ObtenerTipoInmueble";
                ObtenerTipoInmueble(ref objDataset);

                strUnicode = "ObtenerContadorInmueble";
                ObtenerContadorInmueble(ref objDataset);
                
                strUnicode = "ObtenerRubrosEncabezado";
                ObtenerRubrosEncabezado(ref objDataset);

                strUnicode = "ObtenerRubrosDetalle";
                ObtenerRubrosDetalle(ref objDataset);

                strUnicode = "ObtenerRubrosHistorialLecturas";
                ObtenerRubrosHistorialLecturas(ref objDataset);

                strUnicode = "ObtenerPropiedadesPorRuta";
                ObtenerPropiedadesPorRuta(ref objDataset);

                strUnicode = "ObtenerEstadoContador";
                ObtenerEstadoContador(ref objDataset);

                strUnicode = "ObtenerObservacionCondominio";
                ObtenerObservacionCondominio(ref objDataset);

                strUnicode = "ObtenerReglasParaProecutos";
                ObtenerReglasParaProductos(ref objDataset);

                strUnicode = "Me.DBManager.Transaction.Begin()";
                // Commits the read transaction before the device binding starts. The label set
                // just above is the one any later failure carries.
                base.DBManager.Transaction.Commit(intTransactionId);
                blnPaqueteConfirmado = true;






                // Separate transaction for binding the device id to the route, so a mismatch does
                // not undo the committed package reads.
                int intTransactionId2 = base.DBManager.Transaction.Begin();

                try
                {
                    // Yields 1 only if the route exists for this company and is either unassigned
                    // (HH_ID null) or already assigned to this same device.
                    objSb.Append("select  1  from T_ROUTE  rut ");
                    objSb.Append("where rut.ROUTE_ID ='");
                    objSb.Append(EscaparSql(strIdRuta));
                    objSb.Append("' ");
                    objSb.Append("and system_company_Id = '");
                    objSb.Append(EscaparSql(strCompanyId));
                    objSb.Append("' ");
                    objSb.Append("and (HH_ID is null or HH_ID ='");
                    objSb.Append(EscaparSql(strHhId));
                    objSb.Append("') ");

                    // Example: the route holds device A and the request sends B. No row comes
                    // back, the else branch throws, the inner catch adds the step label, and the
                    // outer catch adds it again.
                    if (base.DBManager.GetString(objSb.ToString(), intTransactionId2) == "1")
                    {
                        // Clears the builder so the update reuses it without the select text.
                        objSb.Length = 0;
                        objSb.Append("update T_ROUTE ");
                        objSb.Append("set HH_ID  =  '");
                        objSb.Append(EscaparSql(strHhId));
                        objSb.Append("'");
                        objSb.Append("where ROUTE_ID ='");
                        objSb.Append(EscaparSql(strIdRuta));
                        objSb.Append("' ");
                        objSb.Append("and system_company_Id = '");
                        objSb.Append(EscaparSql(strCompanyId));
                        objSb.Append("' ");									// Ejecuta la Sentencia SQL						
                        strUnicode = "update T_ROUTE ";

                        // The update must touch exactly one row; zero, or more than one for
                        // duplicate route/company rows, raises Acceso Denegado! and rolls back the
                        // binding.
                        if (base.DBManager.ExecuteUpdate(objSb.ToString(), intTransactionId2) != 1)
                        {
                            throw new Exception("Acceso Denegado!");
                        }
                    }
                    else
                    {
                        // Reached when the route is missing or already bound to a different
                        // device.
                        throw new Exception("Este Dispositivo no coincide con esta Ruta");
                    }

                    base.DBManager.Transaction.Commit(intTransactionId2);
                }
                catch (Exception eGrabar)
                {
                    // Undoes the device binding, then rethrows with the step label so the outer
                    // catch can report it.
                    base.DBManager.Transaction.Rollback(intTransactionId2);
                    throw new Exception(strUnicode + " " + eGrabar.Message);
                }


            }
            catch (Exception e)
            {
                // After the first commit only the second transaction is rolled back (in the inner
                // catch); before it, the first transaction is rolled back here.
                if (!blnPaqueteConfirmado)
                    base.DBManager.Transaction.Rollback(intTransactionId);
                throw new Exception(strUnicode + " " + e.Message);
            }

            // Reached only when both transactions succeed; any failure above ends in a rethrow.
            return zip_ds(objDataset, strIdRuta, strUserId);
        }

        /// <summary>
        /// Reads the route's condominium, year and month, then asks the remote ERP service to run
        /// its calculation for that condominium and period. A failure in any step is rethrown with
        /// a fixed prefix naming the stored procedure.
        /// </summary>
        private void RealizarCalculosSpCondominio(string strIdRuta, string strIdEmpresa)
        {

            try
            {
                QueryBuilder objQuery = DBManager.Query;
                objQuery.Select("rte.condominium_id");
                objQuery.Select("rte.year");
                objQuery.Select("rte.month");
                objQuery.From("T_ROUTE", "rte");
                objQuery.Where("rte.ROUTE_ID", QueryBuilder.RelOps.Equals, strIdRuta);
                objQuery.Where("rte.SYSTEM_COMPANY_ID", QueryBuilder.RelOps.Equals, strIdEmpresa);
                DataTable dtbTablaTemp = DBManager.GetDatatable();
                dtbTablaTemp.TableName = "T_ROUTE";              
                // Rows[0] throws when the route or company has no T_ROUTE row; the catch below
                // turns that into the prefixed error.
                string strCondominioId = dtbTablaTemp.Rows[0]["condominium_id"].ToString();
                string year = dtbTablaTemp.Rows[0]["year"].ToString();
                // Normalises the month to two digits through a short integer, e.g. "3" becomes
                // "03" and "12" stays "12". A non-numeric month throws.
                string strMes = System.Convert.ToInt16(dtbTablaTemp.Rows[0]["month"].ToString()).ToString("00");


                System.ServiceModel.WSHttpBinding binding = new System.ServiceModel.WSHttpBinding();
                binding.OpenTimeout = new System.TimeSpan(0, 10, 0);
                binding.CloseTimeout = new System.TimeSpan(0, 10, 0);
                binding.SendTimeout = new System.TimeSpan(0, 10, 0);
                binding.ReceiveTimeout = new System.TimeSpan(0, 10, 0);

                EsfaServicio.eSFAtoERPService2.eSFAtoERPService objservice = new EsfaServicio.eSFAtoERPService2.eSFAtoERPService();
                // 20 minutes expressed in milliseconds: 20 × 60 × 1000 = 1,200,000.
                objservice.Timeout = Convert.ToInt32(TimeSpan.FromMinutes(20).TotalMilliseconds);
             

                // Passes condominium id, two-digit month, year as a short, and true.
                string result = objservice.RunSP(strCondominioId, strMes, Convert.ToInt16(year), true);
                // The reply is split on '|': a first part of "0" is treated as failure and the
                // second part supplies the error text. Example: "0|no data" throws with "no data".
                string[] results = result.Split('|');

                if (results[0].Equals("0"))
                {
                    throw new Exception("Error Al ejecutar Procedimiento Almacenado _SBO_SP_CalculosAsignacionesRubros: " + results[1]);
                }




            }
            catch (Exception e)
            {

                // Also wraps the exception thrown above, so that message carries the prefix twice.
                throw new Exception("Error Al ejecutar Procedimiento Almacenado _SBO_SP_CalculosAsignacionesRubros: " + e.Message);
            }

        }

        /// <summary>
        /// No existe documentación de método en la base de datos.
        /// </summary>
        /// <param name = "strUserId"></param>
        /// <param name = "strPassword"></param>
        /// <param name = "strHhId"></param>
        [WebMethod(EnableSession = false)]
        [System.Web.Services.Protocols.SoapDocumentMethod( "http://tempuri.org/get_initial_route_counter" , RequestNamespace = "http://tempuri.org/" , ResponseNamespace = "http://tempuri.org/" , Use = System.Web.Services.Description.SoapBindingUse.Literal , ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped )]
        public byte[] get_initial_route_counter( string strUserId , string strPassword , string strHhId )
        {
            // The SOAP entry point only forwards to the virtual method, so a derived class can
            // change the behaviour without changing the exposed operation.
            return ObtenerRutaInicialParaContadores(strUserId , strPassword , strHhId );
        }

        /// <summary>
        /// No existe documentación de método en la base de datos.
        /// </summary>
       protected virtual byte[] ObtenerRutaInicial( string strUserId , string strPassword , string strHhId )
       {
            Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("es-GT");
            int intTransactionId = base.DBManager.Transaction.Begin();

            // Same flow as the counter variant but with a 1200 timeout and a different set of
            // package steps, without the remote calculation.
            base.DBManager[intTransactionId].CreateCommand().CommandTimeout = 1200;
            DatFechaRuta = DateTime.Now;

            DataSet objDataset = new DataSet();
            string strIdRuta;
            string strUnicode = "";
            bool blnPaqueteConfirmado = false;

            try
            {

                strUnicode = "get_route_values";
                string strCompanyId;
                string strPriceListsId;
                string strWarehouseId;
                string strUbicacion;
                String strSupervisorId;


             
    
                  get_route_values(
                                          ref strUserId
                                          , out strIdRuta
                                          , out strCompanyId
                                          , out strPriceListsId
                                          , out strWarehouseId
                                          , out strUbicacion
                                          , out strSupervisorId
                                      );
            

                //Valida la Licencia
                EsfaServicio.Criptografia.CriptografiaServicio objServicioCriptografia = new EsfaServicio.Criptografia.CriptografiaServicio();
                // The device id is encrypted and checked with company and route before any package
                // data is read; a failed check leaves through the outer catch with the
                // get_route_values label.
                String _keyEncriptado = objServicioCriptografia.Encriptar(strHhId);

                // This check runs inside the first transaction, so a failure here rolls that
                // transaction back.
                objServicioCriptografia.VerificaLicencia(_keyEncriptado, strCompanyId, strIdRuta);
            

                var objSb = new StringBuilder();
                strUnicode = "";

                string strUserDb = this.DBManager.GetUserDB(strCompanyId);

                this.IdBodega = strWarehouseId;
                this.IdEmpresa = strCompanyId;
                this.IdListaPrecios = strPriceListsId;
                this.IdRuta = strIdRuta;
                this.IdUsuarioRuta = strUserId;
                this.Ubicacion = strUbicacion;
                this.UsuarioDb = strUserDb;
                this.IdSupervisor = strSupervisorId;


                strUnicode = "obtenerPaqueteProducto";
                ObtenerPaqueteProducto( ref objDataset);

                strUnicode = "obtenerPaqueteCliente";
                ObtenerPaqueteCliente( ref objDataset);

                strUnicode = "obtenerPaquetePromo";
                ObtenerPaquetePromo( ref objDataset);

                strUnicode = "obtenerPaqueteEncuesta";
                ObtenerPaqueteEncuesta( ref objDataset);

                strUnicode = "ObtenerPaqueteSerie";
                ObtenerPaqueteSerie( ref objDataset);

                strUnicode = "ObtenerPaqueteFinanza";
                ObtenerPaqueteFinanza( ref objDataset);

                strUnicode = "ObtenerPaqueteMensaje";
                ObtenerPaqueteMensaje( ref objDataset);

                strUnicode = "ObtenerPaqueteObjetivo";
                ObtenerPaqueteObjetivo( ref objDataset);

                strUnicode = "ObtenerPaqueteGrupoProducto";
                ObtenerPaqueteGrupoProducto( ref objDataset);

                strUnicode = "ObtenerPaqueteListaPrecio";
                ObtenerPaqueteListaPrecio( ref objDataset);

                strUnicode = "obtenerPaqueteFiltros";
                ObtenerPaqueteFiltros( ref objDataset);

                strUnicode = "obtenerPaquetePrivilegio";
                ObtenerPaquetePrivilegio( ref objDataset);

                strUnicode = "obtenerPaqueteRuta";
                ObtenerPaqueteRuta( ref objDataset);
				
				strUnicode = "obtenerPaqueteCodigoAutorizacion";
                ObtenerPaqueteCodigoAutorizacion( ref objDataset);
                // If this commit throws, the error still carries the
                // obtenerPaqueteCodigoAutorizacion label and blnPaqueteConfirmado is still false.
                base.DBManager.Transaction.Commit(intTransactionId);
                blnPaqueteConfirmado = true;

                // Unlike the counter variant, this label is set only after the first commit.
                strUnicode = "Me.DBManager.Transaction.Begin()";
                int intTransactionId2 = base.DBManager.Transaction.Begin();

                try
                {
                    objSb.Append("select  1  from T_ROUTE  rut ");
                    objSb.Append("where rut.ROUTE_ID ='");
                    objSb.Append(EscaparSql(strIdRuta));
                    objSb.Append("' ");
                    objSb.Append("and system_company_Id = '");
                    objSb.Append(EscaparSql(strCompanyId));
                    objSb.Append("' ");
                    objSb.Append("and (HH_ID is null or HH_ID ='");
                    objSb.Append(EscaparSql(strHhId));
                    objSb.Append("') ");

                    if (base.DBManager.GetString(objSb.ToString(), intTransactionId2) == "1")
                    {
                        objSb.Length = 0;
                        objSb.Append("update T_ROUTE ");
                        objSb.Append("set HH_ID  =  '");
                        objSb.Append(EscaparSql(strHhId));
                        objSb.Append("'");
                        objSb.Append("where ROUTE_ID ='");
                        objSb.Append(EscaparSql(strIdRuta));
                        objSb.Append("' ");
                        objSb.Append("and system_company_Id = '");
                        objSb.Append(EscaparSql(strCompanyId));
                        objSb.Append("' ");									// Ejecuta la Sentencia SQL						
                        strUnicode = "update T_ROUTE ";

                        if (base.DBManager.ExecuteUpdate(objSb.ToString(), intTransactionId2) != 1)
                        {
                            throw new Exception("Acceso Denegado!");
                        }
                    }
                    else
                    {
                        throw new Exception("Este Dispositivo no coincide con esta Ruta");
                    }

                    base.DBManager.Transaction.Commit(intTransactionId2);
                }
                catch (Exception eGrabar)
                {
                    base.DBManager.Transaction.Rollback(intTransactionId2);
                    throw new Exception(strUnicode + " " + eGrabar.Message);
                }


            }
            catch (Exception e)
            {
                if (!blnPaqueteConfirmado)
                    base.DBManager.Transaction.Rollback(intTransactionId);
                throw new Exception(strUnicode + " " + e.Message);
            }
            // The sync log entry is written only after both transactions succeed, just before the
            // package is built.
            GrabarBitacoraSync("ObtenerRutaInicial", "RutaInicial", "D");
            return zip_ds(objDataset, strIdRuta, strUserId);
        }

        /// <summary>
        /// No existe documentación de método en la base de datos.
        /// </summary>
        [WebMethod(EnableSession = false)]
        [System.Web.Services.Protocols.SoapDocumentMethod( "http://tempuri.org/get_initial_route" , RequestNamespace = "http://tempuri.org/" , ResponseNamespace = "http://tempuri.org/" , Use = System.Web.Services.Description.SoapBindingUse.Literal , ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped )]
        public byte[] get_initial_route( string strUserId , string strPassword , string strHhId )
        {
            // SOAP entry point for the general initial route; it forwards to the virtual method.
            return ObtenerRutaInicial(strUserId , strPassword , strHhId );
        }

        /// <summary>
        /// No existe documentación de método en la base de datos.
        /// </summary>
        /// <returns></returns>
        protected DataTable DarSincronizacionAutomatica(string strIdEmpresa)
        {
            // Returns the company's automatic-sync option ids as a standalone table.
            QueryBuilder objQuery = DBManager.Query;
            objQuery.Select("a.option_id");
            objQuery.Select("a.system_company_Id");
            objQuery.From("t_automatic_sync", "a");
            objQuery.Where("a.system_company_Id", QueryBuilder.RelOps.Equals, strIdEmpresa);

            string strTableName = "ds_tmp";
            // The query is run through GetDataset with a fixed database user string and the target
            // table name, all passed by ref.
            string strUserDb = "esfaZendenor";
            string strMyTableName = "t_automatic_sync";
            // Copy gives a table detached from the temporary DataSet, so the caller can add it to
            // another DataSet, which a DataTable still owned by one DataSet cannot join.
            return this.DBManager.GetDataset(ref strTableName, ref strUserDb, ref strMyTableName).Tables[0].Copy();
        }

        /// <summary>
        /// No existe documentación de método en la base de datos.
        /// </summary>
        /// <returns></returns>
        protected DataTable DarCuentasXRuta( )
        {
            // Returns the distinct accounts linked to the current route from the instance IdRuta
            // and IdEmpresa, so it depends on those being set first. The #trim# tokens are left in
            // the text for GetDatatable to handle.
            string strSql = "";
            strSql += "  select distinct";
            strSql += "  #trim#(a.account_id) account_id, #trim#(a.bank_id) bank_id, a.type type, a.description description,a.wildcard wildcard";
            strSql += "  from t_account a, t_account_x_t_route axr";
            strSql += "  where a.account_id = axr.account_id ";
            strSql += "  and a.system_company_Id = axr.system_company_Id ";
            strSql += "  and a.type = axr.type ";
            strSql += "  and a.bank_id = axr.bank_id ";
            strSql += "  and axr.route_id = '" + EscaparSql(IdRuta) + "' ";
            // The text from DarEmpresasXRuta is placed right after the column name, so it has to
            // supply the whole comparison for the company column.
            strSql += "  and axr.system_company_Id " + DarEmpresasXRuta(IdRuta , IdEmpresa );

            return base.DBManager.GetDatatable(strSql, false, "t_account");
        }

        /// <summary>
        /// No existe documentación de método en la base de datos.
        /// </summary>
        /// <returns></returns>
        protected DataTable DarTiposDePagoPorCliente(string strIdRuta , string strIdEmpresa )
        {
            var sb = new StringBuilder();
            // Collects the route's related companies into a '$'-separated list, then adds the
            // caller's own company last.
            foreach(DataRow dr in DBManager.GetDatatable(this.ObtenerEmpresasXRuta(strIdRuta, strIdEmpresa)).Rows)
            {
                sb.Append(dr["system_company_Id"]);
                sb.Append("$");
            }

            // Example: related companies 01 and 02 plus own 03 give "01$02$03", split below into
            // three values. With no related rows only the own company remains.
            sb.Append(strIdEmpresa);

            QueryBuilder objQuery = DBManager.Query;
            objQuery.Distinct();
            objQuery.Select("pxc.system_company_Id");
            objQuery.Select("pxc.CUSTOMER_ID");
            objQuery.Select("pxc.TYPE_PAYMENT_ID");
            objQuery.From("T_TYPE_PYMT_X_CUST", "pxc");
            objQuery.From("T_CUSTOMERS_X_T_ROUTE", "cxr");
            objQuery.WhereFieldsEqual("pxc.CUSTOMER_ID", "cxr.customer_id");
            objQuery.WhereFieldsEqual("pxc.system_company_Id", "cxr.system_company_Id");
            objQuery.Where("cxr.ROUTE_ID", QueryBuilder.RelOps.Equals, strIdRuta);
            // Restricts payment types to customers on the route in any of the listed companies,
            // joined on customer and company.
            objQuery.WhereIn("cxr.system_company_Id", sb.ToString().Split(Convert.ToChar("$")));

            string strTableName = "ds_tmp";
            string strUserDb = "esfaZendenor";
            string strMyTableName = "T_TYPE_PYMT_X_CUST";
            return this.DBManager.GetDataset(ref strTableName, ref strUserDb, ref strMyTableName).Tables[0].Copy();
        }

        /// <summary>
        /// No existe documentación de método en la base de datos.
        /// </summary>
        /// <returns></returns>
        protected DataTable DarContactos(string strIdRuta , string strIdEmpresa )
        {
            // Returns the distinct contacts of the route's customers in one company, renamed to
            // the columns the T_CONTACT table uses.
            QueryBuilder objQuery = DBManager.Query;
            objQuery.Distinct();
            objQuery.Select("cnt.CONTACT_ID");
            objQuery.Select("cnt.customer_id");
            objQuery.Select("cxr.system_company_Id");
            // Constant columns: NEW is always "N" and SYNC always "Y" for downloaded contacts.
            objQuery.SelectLiteral("N", "NEW");
            objQuery.Select("cnt.contact_dsc", "NAME");
            objQuery.Select("cnt.contact_address", "ADDRESS");
            objQuery.Select("cnt.tel1", "TELEPHONE");
            objQuery.Select("cnt.cel1", "CELLPHONE");
            objQuery.SelectLiteral("Y", "SYNC");
            objQuery.From("v_contactos", "cnt");
            objQuery.From("T_CUSTOMERS_X_T_ROUTE", "cxr");
            objQuery.WhereFieldsEqual("cnt.system_company_Id", "cxr.system_company_Id");
            objQuery.WhereFieldsEqual("cnt.customer_id", "cxr.customer_id");
            objQuery.Where("cxr.ROUTE_ID", QueryBuilder.RelOps.Equals, strIdRuta);
            objQuery.Where("cxr.system_company_Id", QueryBuilder.RelOps.Equals, strIdEmpresa);

            string strTableName = "ds_tmp";
            string strUserDb = "esfaZendenor";
            string strMyTableName = "T_CONTACT";
            return this.DBManager.GetDataset(ref strTableName, ref strUserDb, ref strMyTableName).Tables[0].Copy();
        }
		
        /// <summary>
        /// Returns per-family sale goals for the route whose goal header period contains
        /// DatFechaRuta, joined on route, company and goal id.
        /// </summary>
        private DataTable DarObjetivosXfAmilia(string strIdRuta , string strIdEmpresa )
        {
            QueryBuilder objQuery = DBManager.Query;
            objQuery.Select("f.SALE_GOAL_ID");
            objQuery.Select("f.ROUTE_ID");
            objQuery.Select("f.system_company_Id");
            objQuery.Select("f.FAMILY_ID");
            objQuery.Select("f.FAMILY_DESCRIPTION");
            objQuery.Select("f.AMOUNT");
            objQuery.Select("f.QTY");
            objQuery.Select("f.CURR_QTY");
            objQuery.Select("f.CURR_AMOUNT");
            objQuery.From("T_SALE_GOAL_X_FAMILY", "f");
            objQuery.From("T_SALE_GOAL_X_ROUTE", "r");
            objQuery.WhereFieldsEqual("f.ROUTE_ID", "r.ROUTE_ID");
            objQuery.WhereFieldsEqual("f.system_company_Id", "r.system_company_Id");
            objQuery.WhereFieldsEqual("f.SALE_GOAL_ID", "r.SALE_GOAL_ID");
            // Uses the date fixed at the start of the request, so the goals match that moment.
            objQuery.WhereBetween(this.DatFechaRuta, "r.START_DATE", "r.END_DATE ");
            objQuery.Where("f.ROUTE_ID", QueryBuilder.RelOps.Equals, strIdRuta);
            objQuery.Where("f.system_company_Id", QueryBuilder.RelOps.Equals, strIdEmpresa);

            string strTableName = "ds_tmp";
            string strUserDb = "esfaZendenor";
            string strMyTableName = "T_SALE_GOAL_X_FAMILY";
            return this.DBManager.GetDataset(ref strTableName, ref strUserDb, ref strMyTableName).Tables[0].Copy();
        }

        /// <summary>
        /// No existe documentación de método en la base de datos.
        /// </summary>
        /// <returns></returns>
        protected virtual DataTable ObtenerSeriesPorBodega( string strIdBodega , string strIdEmpresa )
        {
            // Returns serial numbers with status F for the route's warehouses in the route's
            // companies, read from the company database user's T_SERIES_X_ITEM table.
            var sb = new StringBuilder();
            string strUserDb = this.DBManager.GetUserDB(strIdEmpresa);

            // Builds a '$'-separated warehouse list from the route's warehouses, then appends the
            // given warehouse, so the split has no empty entry at the end.
            foreach(DataRow dr in DBManager.GetDatatable(this.ObtenerBodegasDeLaRuta(this.IdRuta , strIdBodega)).Rows)
            {
                sb.Append(dr["whs_code"]);
                sb.Append("$");
            }

            sb.Append(strIdBodega);

            var sbEmpresas = new StringBuilder();
            // Company ids are each followed by '$' and nothing is appended after the last one, so
            // the split ends with an empty entry: "01$02$" becomes 01, 02 and an empty string.
            foreach(DataRow dr2 in this.ObtenerEmpresasPorRuta(this.IdRuta , this.IdEmpresa).Rows)
            {
                sbEmpresas.Append(dr2["system_company_Id"]);
                sbEmpresas.Append("$");
            }
			
            QueryBuilder objQuery = DBManager.Query;
            objQuery.Select("sxi.item_id");
            objQuery.Select("sxi.serie_num");
            objQuery.Select("sxi.system_company_Id");
            objQuery.Select("sxi.status");
            objQuery.WhereIn("sxi.system_company_Id", sbEmpresas.ToString().Split(System.Convert.ToChar("$")));
            objQuery.WhereIn("sxi.warehouse_id", sb.ToString().Split(System.Convert.ToChar("$")));
            objQuery.Where("sxi.status", QueryBuilder.RelOps.Equals, "F");
            // The table is qualified with the database user from GetUserDB, so the serials are
            // read under that company's database user.
            objQuery.From(strUserDb + ".T_SERIES_X_ITEM", "sxi");
            return DBManager.GetDatatable();
        }
       
    }
	#endregion
}
