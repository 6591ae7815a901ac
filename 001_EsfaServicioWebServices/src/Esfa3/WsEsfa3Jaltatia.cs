/*
 * Builds the initial data load that a handheld device downloads for a sales route, plus the
 * per-route queries behind it, by overriding hooks of WsEsfa3. ObtenerRutaInicial resolves the
 * route from the user and makes sure the route has its document series. It then checks the device
 * license, stores the route context in instance properties and calls the package loaders, which
 * read those properties and add named tables to one shared DataSet. After the tables are loaded,
 * the device id is bound to the route in a second transaction and the DataSet is zipped for the
 * device. A failure comes back as a zipped one-row ERR table instead of an exception.
 */
namespace EsfaServicio.WebServices.Esfa3
{
    using System;
    using System.Data;
    using System.Text;
    using System.Threading;
    using System.Globalization;
    public class WsEsfa3Jaltatia : WsEsfa3
    {
        /// <summary>
        /// Doubles each single quote so a value can sit inside a quoted SQL literal; for example
        /// O'Neil becomes O''Neil. Null stays null, and a null adds nothing when concatenated.
        /// Applying it twice doubles the quotes again, so a value that was already escaped must not
        /// pass through it a second time.
        /// </summary>
        private static string EscaparSql(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }

        protected override byte[] ObtenerRutaInicial(string strUserId, string strPassword, string strHhId)
        {
            // The outer try turns every failure, including those raised while loading packages,
            // into a result package rather than an exception for the caller.
            try
            {
                // Formatting and parsing on this thread use the es-GT culture from here on, and
                // the method does not restore the previous culture.
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
                int intTransactionId = this.DBManager.Transaction.Begin();
                bool blnDatosConfirmados = false;
                this.DBManager[intTransactionId].CreateCommand().CommandTimeout = 1200;
                this.DatFechaRuta = DateTime.Now;
                DataSet dsData = new DataSet();
                string strRouteId;
                // strUserDB holds the name of the current step and prefixes every error message,
                // so it is updated before each call to show where a failure happened.
                string strUserDB = "";
                string strSystemCompanyId;
                string strPriceList;
                string strWarehouseId;
                string strUbicacion;
                string strSupervisor;

                #region Inicio de Ruta
                try
                {
                    strUserDB = "get_route_values";
                    // strUserId is passed by ref, so the value later stored in IdUsuarioRuta and
                    // passed to zip_ds is whatever this call leaves in it.
                    get_route_values(ref strUserId, out strRouteId, out strSystemCompanyId, out strPriceList,
                                     out strWarehouseId,
                                     out strUbicacion, out strSupervisor);
                    strUserDB = "verify_route_values";
                    // Runs before any package is loaded, so a route without series gets them
                    // created and committed in their own transaction before the data is read.
                    VerificarRuta(strRouteId, strUserId, strSystemCompanyId);

                    //VALIDAR LICENCIA
                    Criptografia.CriptografiaServicio vcripto = new EsfaServicio.Criptografia.CriptografiaServicio();
                    string mhhid = strHhId;
                    // The license check receives the encrypted device id, while the T_ROUTE check
                    // below compares the plain strHhId. Since strUserDB still reads
                    // verify_route_values here, a failing license check is reported under that
                    // step name.
                    string hhId = vcripto.Encriptar(mhhid);
                    vcripto.VerificaLicencia(hhId, strSystemCompanyId, strRouteId);
                    //LLENAR TABLAS

                    StringBuilder strSqlbac = new StringBuilder();
                    strUserDB = "init_route_load";

                    string sqluserdb = DBManager.GetUserDB(strSystemCompanyId);
                    // The package loaders read these properties instead of taking parameters, so
                    // all of them must be set before the first ObtenerPaquete call.
                    this.IdBodega = strWarehouseId;
                    this.IdEmpresa = strSystemCompanyId;
                    this.IdListaPrecios = strPriceList;
                    this.IdRuta = strRouteId;
                    this.IdUsuarioRuta = strUserId;
                    this.Ubicacion = strUbicacion;
                    this.UsuarioDb = sqluserdb;
                    this.IdSupervisor = strSupervisor;

                    // Each loader adds tables with fixed names to dsData. A DataSet rejects a
                    // second table with the same name, so a loader that repeats a table already
                    // added by another fails the whole load.
                    strUserDB = "obtenerPaqueteProducto";
                    ObtenerPaqueteProducto(ref dsData);
                    strUserDB = "obtenerPaqueteCliente";
                    ObtenerPaqueteCliente(ref dsData);
                    strUserDB = "obtenerPaquetePromo";
                    ObtenerPaquetePromo(ref dsData);
                    strUserDB = "obtenerPaqueteEncuesta";
                    ObtenerPaqueteEncuesta(ref dsData);
                    strUserDB = "ObtenerPaqueteSerie";
                    ObtenerPaqueteSerie(ref dsData);
                    strUserDB = "ObtenerPaqueteFinanza";
                    ObtenerPaqueteFinanza(ref dsData);
                    strUserDB = "ObtenerPaqueteMensaje";
                    ObtenerPaqueteMensaje(ref dsData);
                    //INICIO CAMBIO #001
                    strUserDB = "ObtenerPaqueteObjetivo";
                    ObtenerPaqueteObjetivo(ref dsData);
                    //FIN CAMBIO #001

                    //INICIO CAMBIO #002
                    strUserDB = "ObtenerPaqueteGrupoProducto";
                    ObtenerPaqueteGrupoProducto(ref dsData);
                    //FIN CAMBIO #002

                    strUserDB = "ObtenerPaqueteListaPrecio";
                    ObtenerPaqueteListaPrecio(ref dsData);
                    strUserDB = "obtenerPaqueteFacturas";
                    ObtenerPaqueteFacturas(ref dsData);
                    strUserDB = "obtenerPaqueteFiltros";
                    ObtenerPaqueteFiltros(ref dsData);
                    strUserDB = "obtenerPaquetePrivilegio";
                    ObtenerPaquetePrivilegio(ref dsData);
                    strUserDB = "obtenerPaqueteRuta";
                    ObtenerPaqueteRuta(ref dsData);
                    strUserDB = "obtenerPaqueteCodigoAutorizacion";
                    ObtenerPaqueteCodigoAutorizacion(ref dsData);

                    // The load transaction is committed before the device binding. The flag tells
                    // the outer catch not to roll back this committed transaction if the binding
                    // below fails.
                    this.DBManager.Transaction.Commit(intTransactionId);
                    blnDatosConfirmados = true;
                    strUserDB = "Me.DBManager.Transaction.Begin()";
                    // The binding runs in its own transaction, so rolling it back cannot undo the
                    // package data already committed.
                    int intTransactionIdUpdate = this.DBManager.Transaction.Begin();
                    try
                    {
                        #region Validar y Actualizar HH
                        //Verificar que el movil tenga el id que ya posee
                        strSqlbac.Append("select  1  from T_ROUTE  rut ");
                        // The check passes when the route row has no device yet or already has
                        // this device, so a route stays tied to the first device that loads it. It
                        // runs after the full data load, so a mismatched device still waits for
                        // the whole load and then gets an error.
                        strSqlbac.Append("where rut.ROUTE_ID ='");
                        strSqlbac.Append(EscaparSql(strRouteId));
                        strSqlbac.Append("' ");
                        strSqlbac.Append("and system_company_Id = '");
                        strSqlbac.Append(EscaparSql(strSystemCompanyId));
                        strSqlbac.Append("' ");
                        strSqlbac.Append("and (HH_ID is null or HH_ID ='");
                        strSqlbac.Append(EscaparSql(strHhId));
                        strSqlbac.Append("') ");
                        // Only the text "1" counts as a match; any other result, including no row,
                        // goes to the mismatch error.
                        if (DBManager.GetString(strSqlbac.ToString(), intTransactionIdUpdate) == "1")
                        {
                            // Setting Length to 0 clears the builder, so the update text does not
                            // follow the select text.
                            strSqlbac.Length = 0;
                            strSqlbac.Append("update T_ROUTE ");
                            strSqlbac.Append("set HH_ID  =  '");
                            strSqlbac.Append(EscaparSql(strHhId));
                            strSqlbac.Append("'");
                            strSqlbac.Append("where ROUTE_ID ='");
                            strSqlbac.Append(EscaparSql(strRouteId));
                            strSqlbac.Append("' ");
                            strSqlbac.Append("and system_company_Id = '");
                            strSqlbac.Append(EscaparSql(strSystemCompanyId));
                            strSqlbac.Append("' ");
                            strUserDB = "update T_ROUTE ";
                            // Exactly one updated row is required; zero rows, or several rows for
                            // the route and company, are treated as denied access.
                            if (DBManager.ExecuteUpdate(strSqlbac.ToString(), intTransactionIdUpdate) != 1)
                            {
                                throw new Exception("Acceso Denegado!");
                            }
                        }
                        else
                        {
                            throw new Exception("Este Dispositivo no coincide con esta Ruta");
                        }

                        this.DBManager.Transaction.Commit(intTransactionIdUpdate);
                        #endregion
                    }
                    catch (Exception ex)
                    {
                        // The message is rethrown with its step name and caught again by the outer
                        // catch, which adds the step prefix a second time. For example, a mismatch
                        // reads Me.DBManager.Transaction.Begin() Me.DBManager.Transaction.Begin()
                        // Este Dispositivo no coincide con esta Ruta.
                        this.DBManager.Transaction.Rollback(intTransactionIdUpdate);
                        throw new Exception(strUserDB + " " + ex.Message);
                    }
                }
                catch (Exception ex)
                {
                    // Rolls back only when the load transaction has not been committed yet.
                    if (!blnDatosConfirmados) this.DBManager.Transaction.Rollback(intTransactionId);
                    throw new Exception(strUserDB + " " + ex.Message);
                }
                #endregion

                // The sync log entry is written only on success; error packages skip it.
                GrabarBitacoraSync("ObtenerRutaInicial", "RutaInicial", "D");
                return this.zip_ds(dsData, strRouteId, strUserId);
            }
            catch (Exception ex)
            {
                // Builds the error package: one row with result_type ERR, the message, package_id
                // -1 and the current time. It is zipped with ERR in place of the route id, since
                // strRouteId is out of scope here.
                DataTable dtResult = CreateDtResult();
                DataSet dsData = new DataSet();
                DataRow dr = dtResult.NewRow();
                dr["result_type"] = "ERR";
                dr["description"] = ex.Message;
                dr["package_id"] = "-1";
                dr["date"] = DateTime.Now;
                dtResult.Rows.Add(dr);
                dsData.Tables.Add(dtResult);
                return this.zip_ds(dsData, "ERR", strUserId);
            }
        }

        /// <summary>
        /// Adds the product tables in a fixed order, each inside its own try, so the rethrown
        /// message starts with the name of the failing query, for example get_units: followed by
        /// the original message. A failure stops at that table, and the tables added before it stay
        /// in ds.
        /// </summary>
        protected override void ObtenerPaqueteProducto(ref DataSet ds)
        {
            //Array Productos por Bodega
            try
            {
                // Reads IdBodega, Ubicacion, IdUsuarioRuta, IdRuta and IdEmpresa, which
                // ObtenerRutaInicial sets before calling.
                ds.Tables.Add(get_item_x_warehouse(this.IdBodega, this.Ubicacion, this.IdUsuarioRuta, this.IdRuta,
                                               this.IdEmpresa));
            }
            catch (Exception ex)
            {
                throw new Exception("get_item_x_warehouse:" + ex.Message);
            }
            //Array Productos
            try
            {
                ds.Tables.Add(get_item(this.UsuarioDb, this.IdListaPrecios, this.Ubicacion, this.IdBodega));
            }
            catch (Exception ex)
            {
                throw new Exception("get_item:" + ex.Message);
            }

            try
            {
                ds.Tables.Add(get_units(this.UsuarioDb));
            }
            catch (Exception ex)
            {
                throw new Exception("get_units:" + ex.Message);
            }

            try
            {
                ds.Tables.Add(get_part_unit_conv(this.UsuarioDb));
            }
            catch (Exception ex)
            {
                throw new Exception("get_part_unit_conv:" + ex.Message);
            }

            try
            {
                string sql = "select item_id, priority from t_item_priority";
                ds.Tables.Add(this.DBManager.GetDatatable(sql, false, "t_item_priority"));
            }
            catch (Exception ex)
            {
                throw new Exception("get_t_item_priority:" + ex.Message);
            }

            try
            {
                // V_CUSTOMER_POP is read without a route or customer filter, and a constant LOCAL
                // column of N is added to every row.
                string sql = "SELECT OPERATION_ID, CUSTOMER_ID, USER_ID, SYSTEM_COMPANY_ID, ITEM_ID, DESCRIPTION, " +
                             "WAREHOUSE_ID, LOT_ID, STATUS, ON_HAND, INITIAL_ON_HAND, INITIAL_DATE, LAST_DATE, 'N' LOCAL " +
                             "FROM V_CUSTOMER_POP";
                ds.Tables.Add(this.DBManager.GetDatatable(sql, false, "t_customer_pop"));
            }
            catch (Exception ex)
            {
                throw new Exception("get_T_CUSTOMER_POP:" + ex.Message);
            }
            try
            {
                // Consignment stock is limited to customers linked to the current route and is
                // read from the company schema returned by GetUserDB.
                string sql = "SELECT customer_id, system_company_id, item_id,  warehouse_id, lot_id,  on_hand, initial_on_hand " +
                             "FROM " + this.DBManager.GetUserDB(this.IdEmpresa) + ".v_consignment_stock where customer_id in " +
                             "(select distinct a.customer_id from t_customers_x_t_route a where a.route_id = '" + EscaparSql(this.IdRuta) + "') ";
                ds.Tables.Add(this.DBManager.GetDatatable(sql, false, "t_consignment_stock"));
            }
            catch (Exception ex)
            {
                throw new Exception("get_t_consignment_stock:" + ex.Message);
            }
            try
            {
                string sql = "SELECT item_id, price, warranty_months, month_apportionment, waste_amount from vw_warranty ";
                ds.Tables.Add(this.DBManager.GetDatatable(sql, false, "t_warranty"));
            }
            catch (Exception ex)
            {
                throw new Exception("get_t_warranty:" + ex.Message);
            }

            try
            {
                // Both group tables share one try, so a failure in either is reported as
                // get_t_item_group.
                string sql = "select * from t_item_group";
                ds.Tables.Add(this.DBManager.GetDatatable(sql, false, "t_item_group"));
                sql = "select * from t_item_group_detail";
                ds.Tables.Add(this.DBManager.GetDatatable(sql, false, "t_item_group_detail"));
            }
            catch (Exception ex)
            {
                throw new Exception("get_t_item_group:" + ex.Message);
            }
        }

        /// <summary>
        /// Same as ObtenerPaqueteProducto but without the warehouse stock, unit and unit conversion
        /// tables. Here the priority query reports under get_item_priority instead of
        /// get_t_item_priority.
        /// </summary>
        protected override void ObtenerPaqueteSoloProductos(ref DataSet ds)
        {
            //Array Productos
            try
            {
                ds.Tables.Add(get_item(this.UsuarioDb, this.IdListaPrecios, this.Ubicacion, this.IdBodega));
            }
            catch (Exception ex)
            {
                throw new Exception("get_item:" + ex.Message);
            }

            try
            {
                string sql = "select item_id, priority from t_item_priority";
                ds.Tables.Add(this.DBManager.GetDatatable(sql, false, "t_item_priority"));
            }
            catch (Exception ex)
            {
                throw new Exception("get_item_priority:" + ex.Message);
            }

            try
            {
                string sql = "SELECT OPERATION_ID, CUSTOMER_ID, USER_ID, SYSTEM_COMPANY_ID, ITEM_ID, DESCRIPTION, " +
                             "WAREHOUSE_ID, LOT_ID, STATUS, ON_HAND, INITIAL_ON_HAND, INITIAL_DATE, LAST_DATE, 'N' LOCAL " +
                             "FROM V_CUSTOMER_POP";
                ds.Tables.Add(this.DBManager.GetDatatable(sql, false, "t_customer_pop"));
            }
            catch (Exception ex)
            {
                throw new Exception("get_T_CUSTOMER_POP:" + ex.Message);
            }
            try
            {
                string sql =
                    "SELECT customer_id, system_company_id, item_id,  warehouse_id, lot_id,  on_hand, initial_on_hand " +
                    "FROM " + this.DBManager.GetUserDB(this.IdEmpresa) + ".v_consignment_stock where customer_id in " +
                    "(select distinct a.customer_id from t_customers_x_t_route a where a.route_id = '" + EscaparSql(this.IdRuta) +
                    "') ";
                ds.Tables.Add(this.DBManager.GetDatatable(sql, false, "t_consignment_stock"));
            }
            catch (Exception ex)
            {
                throw new Exception("get_t_consignment_stock:" + ex.Message);
            }
            try
            {
                string sql =
                    "SELECT item_id, price, warranty_months, month_apportionment, waste_amount from vw_warranty ";
                ds.Tables.Add(this.DBManager.GetDatatable(sql, false, "t_warranty"));
            }
            catch (Exception ex)
            {
                throw new Exception("get_t_warranty:" + ex.Message);
            }

            try
            {
                string sql = "select * from t_item_group";
                ds.Tables.Add(this.DBManager.GetDatatable(sql, false, "t_item_group"));
                sql = "select * from t_item_group_detail";
                ds.Tables.Add(this.DBManager.GetDatatable(sql, false, "t_item_group_detail"));
            }
            catch (Exception ex)
            {
                throw new Exception("get_t_item_group:" + ex.Message);
            }
        }

        /// <summary>
        /// Returns only the column list, with no select or from, for get_item to wrap. Every column
        /// is read through the alias c, so the query using it must name its product source c. The
        /// #trim# marker stays in the text as is, and the list ends without a trailing comma so the
        /// caller can append from directly.
        /// </summary>
        protected override string ObtenerCamposDeProducto()
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("  #trim#(c.producto_id) item_id,");
            sql.Append("  c.producto_dsc description,");
            sql.Append("  c.producto_ldsc large_description,");
            sql.Append("  #trim#(c.familia_id) family_id ,");
            sql.Append("  #trim#(c.familia_dsc) family_dsc,");
            sql.Append("  c.familia_ldsc family_ldsc,");
            sql.Append("  #trim#(c.marca_id) brand_id,");
            sql.Append("  #trim#(c.marca_dsc) brand_dsc,");
            sql.Append("  #trim#(c.sabor_id) flavor_id,");
            sql.Append("  #trim#(c.sabor_dsc) flavor_dsc,");
            sql.Append("  c.std2_familia_id std2_family_id,");
            sql.Append("  c.std2_familia_dsc std2_family_dsc,");
            sql.Append("  c.std2_familia_ldsc std2_family_ldsc,");
            sql.Append("  c.std2_marca_id std2_brand_id,");
            sql.Append("  c.std2_marca_dsc std2_brand_dsc,");
            sql.Append("  c.pro_total_id pro_total_id,");
            sql.Append("  c.pro_total_dsc pro_total_dsc,");
            sql.Append("  c.serial serial,");
            sql.Append("  #trim#(c.stock_um) stock_um ");
            return sql.ToString();
        }

        /// <summary>
        /// Keeps the base price list tables and adds the range discount table after them.
        /// </summary>
        protected override void ObtenerPaqueteListaPrecio(ref DataSet ds)
        {
            base.ObtenerPaqueteListaPrecio(ref ds);

            ds.Tables.Add(ObtenerDescXRango());
        }

        /// <summary>
        /// Returns the customer's credit_line as text, or a string starting with ERR: on any
        /// failure, including an unknown customer. Callers must check that prefix instead of
        /// catching an exception. Only the first matching row is read.
        /// </summary>
        protected override string ObtenerCredito(string routeId, string customerId)
        {
            try
            {
                DataTable sql = this.DBManager.GetDatatable(
                    "select * from t_customer where customer_id = '" + EscaparSql(customerId) + "'", false,
                    "t_customer");
                if (sql.Rows.Count == 0) throw new Exception("No se puede obtener dato de credito del cliente " + customerId);
                return sql.Rows[0]["credit_line"].ToString();
            }
            catch (Exception ex)
            {
                return "ERR: " + ex.Message;
            }
        }
        /// <summary>
        /// The salesman code comes from the route user's vendedor_id. When the user row is missing,
        /// the placeholder - is used as the filter value in the temporary-customer branch.
        /// </summary>
        protected override DataTable get_customers(string strRouteId, string strSystemCompanyId)
        {
            string sSlpCode;
            DataTable dtUser = DBManager.GetDatatable("select * from t_user where user_id = '" + EscaparSql(this.IdUsuarioRuta) + "'",
                                                      false, "t_user");

            if (dtUser.Rows.Count == 0)
            {
                sSlpCode = "-";
            }
            else
            {
                sSlpCode = dtUser.Rows[0]["vendedor_id"].ToString();
            }

            StringBuilder sbQry = new StringBuilder();

            //cliente por ruta
            sbQry.Append(" select distinct * from ( ");

            // Three selects are joined by union: customers assigned to the route, customers named
            // in requests for the salesman, and the self-consumption customer set in t_config.
            // ObtenerColumnasCliente appends the same column list to each branch, which the union
            // needs, and the outer distinct wraps the combined rows.
            sbQry.Append(" select ");
            ObtenerColumnasCliente(ref sbQry);
            sbQry.Append(" from t_customers_x_t_route a, t_customer b ");
            sbQry.Append(" where a.customer_id = b.customer_id and a.route_id = '" + EscaparSql(strRouteId) + "' ");
            //Clientes temporales
            sbQry.Append(" union ");
            sbQry.Append(" select ");
            ObtenerColumnasCliente(ref sbQry);
            sbQry.Append(" from " + DBManager.GetUserDB(IdEmpresa) + ".D_SOLICITUD_E a ");
            sbQry.Append(" join " + DBManager.GetUserDB(IdEmpresa) + ".D_SOLICITUD_D c on a.DocEntry = c.DocEntry ");
            sbQry.Append(" join t_customer b on c.U_CardCode = b.CUSTOMER_ID ");
            sbQry.Append(" where a.U_Cod_Empleado = '" + EscaparSql(sSlpCode) + "' ");
            //Cliente de Consumo Propio
            sbQry.Append(" union ");
            sbQry.Append(" select ");
            ObtenerColumnasCliente(ref sbQry);
            // The subquery must yield at most one row; SQL Server raises an error if t_config
            // holds several IdClienteAutoconsumo rows.
            sbQry.Append(" from t_customer b where b.CUSTOMER_ID = (select value from t_config where item_id = 'IdClienteAutoconsumo') ");

            sbQry.Append(" ) a ");

            return this.DBManager.GetDatatable(sbQry.ToString(), false, "t_customer");
        }
        /// <summary>
        /// Returns the route's customer schedule with a constant attended value of N in every row.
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
            // The text ends at the column name, so DarEmpresasXRuta must return the rest of the
            // condition, starting with its comparison operator.
            strSql.Append(" and system_company_Id ");
            //añadido para filtrar correctamente por empresas en el caso que una ruta pertenezca a muchas empresas
            strSql.Append(DarEmpresasXRuta(strRouteId, strSystemCompanyId));

            return this.DBManager.GetDatatable(strSql.ToString(), false, "t_customers_x_t_route");
        }
        /// <summary>
        /// Reads every range discount row without a filter and names the table T_RANGE_DISCOUNT in
        /// the package.
        /// </summary>
        protected DataTable ObtenerDescXRango()
        {
            StringBuilder strSql = new StringBuilder();
            strSql.Append("SELECT [ITEM_ID], [RANGE_MIN], [RANGE_MAX], [DISCOUNT], [DISCOUNT2], [SLP_CODE]");
            strSql.Append(" FROM T_RANGE_DISCOUNT");

            DataTable dtTemporal = this.DBManager.GetDatatable(strSql.ToString(), false, "T_RANGE_DISCOUNT");

            return dtTemporal;
        }
        //Se agrega la creación automática de las series en las rutas nuevas
        private void VerificarRuta(string strRouteId, string strUserId, string strSystemCompanyId)
        {
            // Checks that the route user has a salesman with both an invoice series and a credit
            // note series. It then creates the route's series and links when the route has no
            // invoice series link yet. A missing lookup throws, and the catch rethrows with the
            // prefix 1677 ws_mobile:insert_route_values joined directly to the message, for
            // example 1677 ws_mobile:insert_route_valuesWS_OLW_ERR: No hay datos de SLP_CODE [u1].
            int intTransactionIdSerie = 0;
            bool blnSerieIniciada = false;
            try
            {
                // strRouteId is escaped once here and then concatenated directly into the later
                // statements, so it must not be escaped again.
                strRouteId = EscaparSql(strRouteId);
                DataTable dt = DBManager.GetDatatable("select * from t_user where user_id = '" + EscaparSql(strUserId) + "'", false, "t_user");

                if (dt.Rows.Count == 0)
                {
                    throw new Exception("WS_OLW_ERR: No hay datos de SLP_CODE [" + strUserId + "]");
                }

                // When several rows match, only the first user row and the first series row of
                // each type are used.
                string strVendorId = dt.Rows[0]["vendedor_id"].ToString();
                dt = DBManager.GetDatatable("select * from " + DBManager.GetUserDB(strSystemCompanyId) + ".v_serie where vendor_id = '" + EscaparSql(strVendorId) + "' and serie_type = 'IN'", false, "v_serie_inv");

                if (dt.Rows.Count == 0)
                {
                    throw new Exception("WS_OLW_ERR: No hay datos de RESOLUCION PARA FACTURAS [" + strVendorId + "]");
                }

                string strSerieInvoice = EscaparSql(dt.Rows[0]["serie_id"].ToString());

                dt = DBManager.GetDatatable("select * from " + DBManager.GetUserDB(strSystemCompanyId) + ".v_serie where vendor_id = '" + EscaparSql(strVendorId) + "' and serie_type = 'NC'", false, "v_serie_ncr");

                if (dt.Rows.Count == 0)
                {
                    throw new Exception("WS_OLW_ERR: No hay datos de RESOLUCION PARA NOTAS DE CREDITO [" + strVendorId + "]");
                }
                string strSerieNcr = EscaparSql(dt.Rows[0]["serie_id"].ToString());
                //VALIDACIONES PARA QUE NO SE DUPLIQUEN LAS SERIES
                //VALIDA SERIE DE FACTURAS
                dt = DBManager.GetDatatable("select * from t_serie_x_t_route where route_id = '" + strRouteId + "' and serie_type = 'IN' and system_company_id = 'JALTATIA'", false, "t_route");
                // Only the route's invoice series link is tested. The salesman's invoice and credit
                // note series may exist already from another route: they are inserted only when
                // missing. If a route series is missing but any of the others exists, the inserts
                // below fail on the duplicate, and the catch reports the failure.
                if (dt.Rows.Count <= 0)
                {
                    // The route link check and every inserted row use the fixed company id
                    // literal, not strSystemCompanyId, which only chooses the schema for v_serie.
                    // The flag lets the catch roll back only a transaction that was begun and not
                    // yet committed.
                    intTransactionIdSerie = DBManager.Transaction.Begin();
                    blnSerieIniciada = true;
                    StringBuilder strSql = new StringBuilder();
                    // The two salesman series are inserted only when absent. The route series
                    // below are named by their type code followed by the route id; for example,
                    // route R7 gets CSR7 with prefix CS- and numbers 1 to 99999999.
                    strSql.Append("IF NOT EXISTS (select 1 from T_SERIE where SERIE_ID = '" + strSerieInvoice + "' and SERIE_TYPE = 'IN' and SYSTEM_COMPANY_ID = 'JALTATIA') ");
                    strSql.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                    strSql.Append("VALUES('" + strSerieInvoice + "', 'IN', 'JALTATIA', 'Facturas ', 1, 1, 99999999, 'IN-', GETDATE(), '" + strSerieInvoice + "') ");
                    // The inserts share one transaction. If one insert fails, the rows already
                    // inserted are rolled back.
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("IF NOT EXISTS (select 1 from T_SERIE where SERIE_ID = '" + strSerieNcr + "' and SERIE_TYPE = 'NC' and SYSTEM_COMPANY_ID = 'JALTATIA') ");
                    strSql.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                    strSql.Append("VALUES('" + strSerieNcr + "', 'NC', 'JALTATIA', 'Notas de Credito ', 1, 1, 99999999, 'NC-', GETDATE(), '" + strSerieNcr + "') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                    strSql.Append("VALUES('CS" + strRouteId + "', 'CS', 'JALTATIA', 'Consignacion ', 1, 1, 99999999, 'CS-', GETDATE(), 'CS" + strRouteId + "') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                    strSql.Append("VALUES('PO" + strRouteId + "', 'PO', 'JALTATIA', 'Pedidos ', 1, 1, 99999999, 'PO-', GETDATE(), 'PO" + strRouteId + "') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                    strSql.Append("VALUES('RC" + strRouteId + "', 'RC', 'JALTATIA', 'Pagos ', 1, 1, 99999999, 'RC-', GETDATE(), 'RC" + strRouteId + "') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                    strSql.Append("VALUES('RT" + strRouteId + "', 'RT', 'JALTATIA', 'Devolucion ', 1, 1, 99999999, 'RT-', GETDATE(), 'RT" + strRouteId + "') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                    strSql.Append("VALUES('DE" + strRouteId + "', 'DE', 'JALTATIA', 'Deposito ', 1, 1, 99999999, 'DE-', GETDATE(), 'DE" + strRouteId + "') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                    strSql.Append("VALUES('RL" + strRouteId + "', 'RL', 'JALTATIA', 'Inventario ', 1, 1, 99999999, 'RL-', GETDATE(), 'RL" + strRouteId + "') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                    strSql.Append("VALUES('SU" + strRouteId + "', 'SU', 'JALTATIA', 'Encuestas ', 1, 1, 99999999, 'SU-', GETDATE(), 'SU" + strRouteId + "') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;

                    // Links all nine series to the route and then adds a print setting of NA for
                    // it, all before the single commit.
                    strSql.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('IN', '" + strSerieInvoice + "', '" + strRouteId + "', 'JALTATIA') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('NC', '" + strSerieNcr + "', '" + strRouteId + "', 'JALTATIA') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('CS', 'CS" + strRouteId + "', '" + strRouteId + "', 'JALTATIA') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('PO', 'PO" + strRouteId + "', '" + strRouteId + "', 'JALTATIA') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RC', 'RC" + strRouteId + "', '" + strRouteId + "', 'JALTATIA') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RT', 'RT" + strRouteId + "', '" + strRouteId + "', 'JALTATIA') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('DE', 'DE" + strRouteId + "', '" + strRouteId + "', 'JALTATIA') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RL', 'RL" + strRouteId + "', '" + strRouteId + "', 'JALTATIA') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('SU', 'SU" + strRouteId + "', '" + strRouteId + "', 'JALTATIA') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    strSql.Length = 0;
                    strSql.Append("INSERT INTO T_PRINT_X_ROUTE(SYSTEM_COMPANY_ID, ROUTE_ID, PRINT_ID) VALUES('JALTATIA', '" + strRouteId + "', 'NA') ");
                    DBManager.ExecuteInsert(strSql.ToString(), intTransactionIdSerie);
                    DBManager.Transaction.Commit(intTransactionIdSerie);
                    blnSerieIniciada = false;
                }
            }
            catch (Exception ex)
            {
                if (blnSerieIniciada) DBManager.Transaction.Rollback(intTransactionIdSerie);
                throw new Exception("1677" + " ws_mobile:insert_route_values" + ex.Message);
            }
            //proceso completo
        }

        /// <summary>
        /// Reads the product catalog from esfa_producto in the strDbUser schema with alias c, which
        /// the column list from ObtenerCamposDeProducto depends on. The other parameters do not
        /// enter the query.
        /// </summary>
        protected override DataTable get_item(string strDbUser, string strDiscountCode, string strLocationId,
                                              string strWarehouseId)
        {
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" select");
            strSql.Append(this.ObtenerCamposDeProducto());
            strSql.Append(" from ");
            strSql.Append(strDbUser);
            strSql.Append(".esfa_producto c");
            
            return this.DBManager.GetDatatable(strSql.ToString(), false, "t_item");
        }

        /// <summary>
        /// The inner join returns only products that have a location row for the given warehouse.
        /// The qty column gives both on_hand and initial_on_hand, with null read as 0. The user id
        /// is written into every row as a literal, and the committed, counted and order columns
        /// start at 0.
        /// </summary>
        protected override DataTable get_item_x_warehouse(string strWarehouseId, string strLocationId,
                                                          string strUserId, string strRouteId, 
                                                          string strsystemCompanyId)
        {
            StringBuilder strSql = new StringBuilder();

            strSql.Append(" select");
            strSql.Append(
                " ep.producto_id item_id,");
            strSql.Append(
                " epxu.warehouse_id,");
            strSql.Append(
                " epxu.location_id,");
            strSql.Append(" '" + EscaparSql(strUserId) + "' user_id,");
            strSql.Append(
                " isnull(epxu.qty, 0) on_hand,");
            strSql.Append(
                " 0 is_commited,");
            strSql.Append(" 0 counted,");
            strSql.Append(" 0 on_order,");
            strSql.Append(" 0 on_hand2,");
            strSql.Append(" 0 is_commited2,");
            strSql.Append(
                " isnull(epxu.qty, 0) initial_on_hand");
            strSql.Append(
                " from");
            strSql.Append(
                " " + DBManager.GetUserDB(strsystemCompanyId) + ".esfa_producto ep INNER JOIN");
            strSql.Append(
                " (select * from " + DBManager.GetUserDB(strsystemCompanyId) + ".esfa_producto_x_ubicacion");
            strSql.Append(" WHERE warehouse_id = '" + EscaparSql(strWarehouseId) + "' ) epxu");
            strSql.Append(" ON ep.producto_id = epxu.part_id");

            return this.DBManager.GetDatatable(strSql.ToString(), false, "t_item_x_warehouse");
        }
        
        /// <summary>
        /// Returns prices for the price lists of the route's customers plus the default discount
        /// code 0. Grouping by every other column keeps one row per code, part, unit, price and
        /// status with the latest change_date. Two dates with the same price give one row, while a
        /// price change gives two rows.
        /// </summary>
        protected override DataTable get_discount_price_x_date(string strDbUser, string strDiscountCode, string strIdEmpresa, string strIdRuta)
        {
            strIdRuta = EscaparSql(strIdRuta);
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" select");
            strSql.Append(" a.discount_code, a.part_id , a.selling_um selling_um, a.default_unit_price, max(a.change_date) change_date , status");
            strSql.Append(" FROM " + DBManager.GetUserDB(strIdEmpresa) + ".esfa_discount_price_date a where a.discount_code in");
            strSql.Append(" (SELECT DISTINCT tc.PRICE_LIST FROM T_CUSTOMERS_X_T_ROUTE tcxtr");
            strSql.Append(" JOIN T_CUSTOMER tc ON tcxtr.customer_id = tc.CUSTOMER_ID WHERE tcxtr.ROUTE_ID = '" + strIdRuta + "')");            
            strSql.Append(" or a.discount_code = 0");
            strSql.Append(" group by a.discount_code, a.part_id , a.selling_um, a.default_unit_price , status");
            
            return this.DBManager.GetDatatable(strSql.ToString(), false, "t_discount_price_date");
        }

        /// <summary>
        /// Adds open returns for the route's customers, then the ERP sale orders and their rows for
        /// the route user's salesman, and reports the outcome in dr.
        /// </summary>
        protected override void get_sale_orders(string strRouteId, ref DataSet dsData, DataRow dr)
        {
            try
            {
            #region Devoluciones

                StringBuilder strSql = new StringBuilder();

                strSql.Append(" select doc_entry, doc_status, system_company_Id, doc_num, doc_date,  doc_due_date, card_code, card_name, address, ");
                // Returns are sent with fixed values of CREDITO_BO for comments, N for sync and
                // ERP for ref1, in place of stored values.
                strSql.Append(" doc_total, series, serie_type, 'CREDITO_BO' comments, 'N' sync, 'ERP' ref1 ");
                strSql.Append(" from t_return where doc_status = 'O' and card_code in ( ");
                strSql.Append(" select distinct a.customer_id from t_customers_x_t_route a ");
                strSql.Append(" where a.route_id = '" + EscaparSql(strRouteId) + "') ");
                dsData.Tables.Add(this.DBManager.GetDatatable(strSql.ToString(), false, "t_return"));

            #endregion

            #region Sale Order

                DataTable dtUser = DBManager.GetDatatable("select * from t_user where user_id = '" + EscaparSql(this.IdUsuarioRuta) + "'", false, "t_user");
                // Without a user row, the method returns after adding only t_return, and dr is
                // left as the caller passed it.
                if (dtUser.Rows.Count == 0) return;
                string strSlpCode = EscaparSql(dtUser.Rows[0]["vendedor_id"].ToString());

                strSql = new StringBuilder();
                strSql.Append(" select [doc_entry],[doc_entry_bo],[doc_num],[series],[doc_date],[card_code],[card_name],[address],[ref1],[ref2],[id_viaje],[comments],[reason_id],[doc_rate], ");
                strSql.Append(" 'L' as esfa_status, 'O' as doc_status, 'Y' as sync, 'N' canceled ");
                // slp_code is trimmed on both sides before the comparison, so padded codes still
                // match. The order rows use the same salesman filter, so rows follow their headers
                // by salesman rather than through a join.
                strSql.Append(" from " + DBManager.GetUserDB(IdEmpresa) + ".t_sale_order_erp where RTRIM(LTRIM(slp_code)) = '" + strSlpCode + "' ");
                dsData.Tables.Add(this.DBManager.GetDatatable(strSql.ToString(), false, "t_sale_order"));

                strSql.Length = 0;
                strSql.Append(" select [doc_entry],[system_company_Id],[item_code],[quantity],[description],[base_line] ");
                strSql.Append(" from " + DBManager.GetUserDB(IdEmpresa) + ".t_sale_order_row_erp where RTRIM(LTRIM(slp_code)) = '" + strSlpCode + "' ");
                dsData.Tables.Add(this.DBManager.GetDatatable(strSql.ToString(), false, "t_sale_order_row"));

            #endregion

                // dr may be null; then both success and failure return without a status, and any
                // tables added before an error stay in dsData.
                if (dr == null) return;
                dr["result_type"] = "MSG";
                dr["description"] = "Proceso exitoso";
                dr["date"] = DateTime.Now;
            }
            catch (Exception ex)
            {
                if (dr == null) return;
                dr["result_type"] = "ERR";
                dr["description"] = ex.Message;
                dr["date"] = DateTime.Now;
            }
        }
    }
}
