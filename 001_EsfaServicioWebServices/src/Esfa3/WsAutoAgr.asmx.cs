/*
 * Serves a mobile sales route's data sync as a web service class deriving from WsEsfa3, overriding
 * several of its package builders. ObtenerRutaInicial makes sure the route exists, creating it
 * from a matching customer if needed (VerificarRuta), and loads its settings (ObtenerRouteValues)
 * into instance fields such as IdRuta, IdEmpresa and UsuarioDb. It then fills one DataSet with
 * every package and binds the device id to the route before returning the zipped set.
 * ObtenerPaquete unzips an uploaded DataSet instead, and for each row of its t_presets table
 * builds only the named set, collecting one result row per set. The get_* and ObtenerPaquete*
 * overrides read those instance fields, so the fields must be assigned before any package is
 * built, and all SQL is assembled as text with EscaparSql doubling single quotes in the values it
 * wraps.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Text;
using System.Globalization;
using System.Web.Services;
using Cytenor;


using System.Threading;

namespace EsfaServicio.WebServices.Esfa3
{/// <summary>
    /// Summary description for WsAutoAgr
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [ToolboxItem(false)]
    public class WsAutoAgr : WsEsfa3
    {
        /// <summary>
        /// Builds the full first download for a route and device. Two transactions run in sequence:
        /// iTransaction covers route checks and package building and is committed before
        /// iTransaction5 starts for the device binding. blnRutaConfirmada tells the outer catch
        /// whether the first one is still open. Any failure is rethrown as a new Exception whose
        /// message starts with strSqlActual, the name of the step that was running when it failed.
        /// </summary>
        protected override Byte[] ObtenerRutaInicial(String strRouteId, String strPassword, string strHhId)
        {
            //problemas de formato
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            // The returned index identifies this transaction in later DBManager calls. The timeout
            // of 1200 is set on a command created from it; ADO.NET CommandTimeout counts seconds.
            Int32 iTransaction = ((Cytenor.Data.DBManager)this.DBManager).Transaction.Begin();
            ((Cytenor.Data.DBManager)this.DBManager)[iTransaction].CreateCommand().CommandTimeout = 1200;
            // Here the route date is the server's current time, whereas ObtenerPaquete takes it
            // from the caller.
            this.DatFechaRuta = DateTime.Now;

            DataSet ds = new DataSet();
            // Overwritten before each step so an error message names where it failed, for example
            // "obtenerPaqueteCliente " followed by the underlying message.
            String strSqlActual = "";
            // Becomes true only after the first commit, so the outer catch skips the rollback of a
            // transaction that is already closed.
            Boolean blnRutaConfirmada = false;
            try
            {

                //obtener el nombre de base de datos y empresa segun la ruta.
                strSqlActual = "validate_route";

                strSqlActual = "get_route_values";
                string strSystemCompanyId;
                string strDiscountCode;
                string strWarehouseId;
                string strLocationId;
                string strSupervisor, roleRoute;
                // The role is resolved first; ObtenerRolRuta as shown always yields VENTASHH,
                // which is stored in IdRol and later used by get_priv_role.
                ObtenerRolRuta(out roleRoute, strRouteId);
                // Must run before ObtenerRouteValues: when no T_ROUTE row exists but a customer
                // with the same id does, it inserts the route row that the next lookup needs;
                // without it that lookup throws.
                VerificarRuta(strRouteId);
                // Fills the company, price list, warehouse, location and supervisor from the route
                // row; null columns come back as empty strings.
                ObtenerRouteValues(strRouteId, out strSystemCompanyId, out strDiscountCode, out strWarehouseId, out strLocationId, out strSupervisor);


                StringBuilder sqlCmd = new StringBuilder();

                strSqlActual = "";
                // The result is the qualifier written before company tables such as esfa_producto
                // in the queries below.
                string strDbUser = this.DBManager.GetUserDB(strSystemCompanyId, -1);


                // These fields are the shared state that every package builder reads, for example
                // ObtenerNits uses IdEmpresa and IdRuta and ObtenerPaqueteRuta uses IdUsuarioRuta,
                // so they must all be set before the first package call. On this path
                // IdUsuarioRuta is the route id itself.
                this.IdBodega = strWarehouseId;
                this.IdEmpresa = strSystemCompanyId;
                this.IdListaPrecios = strDiscountCode;
                this.IdRuta = strRouteId;
                this.IdUsuarioRuta = strRouteId;
                this.Ubicacion = strLocationId;
                this.UsuarioDb = strDbUser;
                this.IdSupervisor = strSupervisor;
                this.IdRol = roleRoute;

                /* 3er buble - Paquete de productos */
                strSqlActual = "obtenerPaqueteProducto";
                // Every package is added to the same DataSet, and DataSet.Tables.Add throws on a
                // second table with a name already present, so the builders must produce
                // distinctly named tables. The call order fixes the table order in the zip.
                ObtenerPaqueteProducto(ref ds);

                /* 4to buble - Empaque de Clientes */
                strSqlActual = "obtenerPaqueteCliente";
                ObtenerPaqueteCliente(ref ds);

                /* 5to buble - Paquete de Promos */
                strSqlActual = "obtenerPaquetePromo";
                ObtenerPaquetePromo(ref ds);

                /* 5to buble - Paquete de Encuestas */
                strSqlActual = "obtenerPaqueteEncuesta";
                ObtenerPaqueteEncuesta(ref ds);

                /* 5to buble - Paquete de Series */
                strSqlActual = "ObtenerPaqueteSerie";
                ObtenerPaqueteSerie(ref ds);

                /* 5to buble - Paquete finanzas */
                strSqlActual = "ObtenerPaqueteFinanza";
                ObtenerPaqueteFinanza(ref ds);

                /* 5to buble - Paquete de Mensajes */
                strSqlActual = "ObtenerPaqueteMensaje";
                ObtenerPaqueteMensaje(ref ds);

                /* 5to buble - Paquete de Grupos de Productos */
                strSqlActual = "ObtenerPaqueteGrupoProducto";
                ObtenerPaqueteGrupoProducto(ref ds);

                /* 5to buble - Paquete de Lista de Precios */
                strSqlActual = "ObtenerPaqueteListaPrecio";
                ObtenerPaqueteListaPrecio(ref ds);

                /* 5to buble - Paquete de Filtros */
                strSqlActual = "obtenerPaqueteFiltros";
                ObtenerPaqueteFiltros(ref ds);

                /* 5to buble - Paquete de Privilegio */
                strSqlActual = "obtenerPaquetePrivilegio";
                ObtenerPaquetePrivilegio(ref ds);

                /* 5to buble - Paquete de Ruta */
                strSqlActual = "obtenerPaqueteRuta";
                ObtenerPaqueteRuta(ref ds);

                ((Cytenor.Data.DBManager)this.DBManager).Transaction.Commit(iTransaction);
                // From this point the first transaction is committed, so a failure in the device
                // binding below must not roll it back.
                blnRutaConfirmada = true;

                strSqlActual = "Me.DBManager.Transaction.Begin()";
                // A separate transaction covers only the device binding, so a device mismatch
                // rolls back just this step and leaves the committed work above as it is.
                int iTransaction5 = ((Cytenor.Data.DBManager)this.DBManager).Transaction.Begin();

                try
                {
                    // Yields 1 when the route belongs to the company and either has no device yet
                    // or is already bound to strHhId. A route bound to a different device yields
                    // no row.
                    sqlCmd.Append("select  1  from T_ROUTE  rut ");
                    sqlCmd.Append("where rut.ROUTE_ID ='");
                    sqlCmd.Append(EscaparSql(strRouteId));
                    sqlCmd.Append("' ");
                    sqlCmd.Append("and system_company_Id = '");
                    sqlCmd.Append(strSystemCompanyId);
                    sqlCmd.Append("' ");
                    sqlCmd.Append("and (HH_ID is null or HH_ID ='");
                    sqlCmd.Append(EscaparSql(strHhId));
                    sqlCmd.Append("') ");

                    // Any result other than "1", including no row at all, falls to the mismatch
                    // branch and aborts the download.
                    if (this.DBManager.GetString(sqlCmd.ToString(), iTransaction5) == "1")
                    {
                        sqlCmd.Length = 0;
                        // Binds or rebinds the route to this device. Example: HH_ID is null and
                        // strHhId is "H1"; the select matches, and this update sets HH_ID to "H1"
                        // and must affect exactly one row.
                        sqlCmd.Append("update T_ROUTE ");
                        sqlCmd.Append("set HH_ID  =  '");
                        sqlCmd.Append(EscaparSql(strHhId));
                        sqlCmd.Append("'");
                        sqlCmd.Append("where ROUTE_ID ='");
                        sqlCmd.Append(EscaparSql(strRouteId));
                        sqlCmd.Append("' ");
                        sqlCmd.Append("and system_company_Id = '");
                        sqlCmd.Append(strSystemCompanyId);
                        sqlCmd.Append("' ");
                        strSqlActual = "update T_ROUTE ";

                        // Exactly one updated row is required; zero or several rows abort with
                        // "Acceso Denegado!", which the catch below rolls back.
                        if (this.DBManager.ExecuteUpdate(sqlCmd.ToString(), iTransaction5) != 1)
                        {
                            throw new Exception("Acceso Denegado!");
                        }
                    }
                    else
                    {
                        throw new Exception("Este Dispositivo no coincide con esta Ruta");
                    }
                    ((Cytenor.Data.DBManager)this.DBManager).Transaction.Commit(iTransaction5);
                    // The sync log entry is written only after the binding commits. The whole
                    // DataSet is then zipped with the route id passed as both route and user.
                    GrabarBitacoraSync("ObtenerRutaInicial", "RutaInicial", "D");

                    return zip_ds(ds, strRouteId, this.IdUsuarioRuta);
                }
                catch (Exception ex)
                {
                    ((Cytenor.Data.DBManager)this.DBManager).Transaction.Rollback(iTransaction5);
                    // Rolls back only the binding transaction and rethrows with the step name. The
                    // outer catch prepends strSqlActual again, so a zero-row update surfaces as
                    // "update T_ROUTE  update T_ROUTE  Acceso Denegado!".
                    throw new Exception(strSqlActual + " " + ex.Message);
                }
            }
            catch (Exception ex)
            {
                // Rollback is attempted only while the first transaction is still open, that is,
                // when the failure happened before its commit.
                if (!blnRutaConfirmada)
                    ((Cytenor.Data.DBManager)this.DBManager).Transaction.Rollback(iTransaction);
                throw new Exception(strSqlActual + " " + ex.Message);
            }
        }

        /// <summary>
        /// Ensures a T_ROUTE row exists for strRouteId. An existing route returns at once.
        /// Otherwise the id must match a T_CUSTOMER row; if it does, one transaction inserts a
        /// route with fixed defaults, nine document series, their route links and a print setting.
        /// If neither row exists it throws with the 1678 prefix and writes nothing.
        /// </summary>
        private void VerificarRuta(string strRouteId)
        {
            // The id is escaped once here, so every query and insert below uses the escaped form.
            // Example: a'b becomes 'a''b' in the SQL, which the database reads back and stores as
            // a'b.
            strRouteId = EscaparSql(strRouteId);
            // The select only counts rows, so any existing route with this id ends the method
            // without touching its columns.
            DataTable dt = this.DBManager.GetDatatable("select * from t_route where route_id = '" + strRouteId + "'", false, "t_route", -1);
            if (dt.Rows.Count > 0) return;

            dt = this.DBManager.GetDatatable("select * from t_customer where customer_id = '" + strRouteId + "'", false, "t_customer", -1);
            if (dt.Rows.Count <= 0) throw new Exception(1678.ToString() + " ws_mobile:" + "validate_route" + "acceso denegado!");
            // -1 means no open transaction. It stays -1 if Begin fails and is reset after Commit,
            // so the catch rolls back only a transaction that is still open.
            int transaccion = -1;
            try
            {
                StringBuilder sqlCmd = new StringBuilder();
                transaccion = ((Cytenor.Data.DBManager)this.DBManager).Transaction.Begin();
                // The new route reuses the id for ROUTE_ID, SALE_EMPLOYEE_ID, SUPERVISOR,
                // WAREHOUSE_ID, LOCATION and NAME, and takes fixed company, kind, calendar, group
                // and channel values. DISCOUNT_CODE is '0' and HH_ID is null, so the device check
                // in ObtenerRutaInicial accepts the first device that asks. The 23 values must
                // stay in the same order as the 23 columns listed.
                sqlCmd.Append("INSERT INTO dbo.T_ROUTE(ROUTE_ID, SYSTEM_COMPANY_ID, KIND_ID, CALENDAR_ID, LEVEL_ID, SALE_EMPLOYEE_ID, GROUP_ID, CHANNEL_ID, DESCRIPTION, SUPERVISOR, WAREHOUSE_ID ");
                sqlCmd.Append(", LOCATION, MAX_NEW_CUSTOMERS, WEEKS, RECORDS_HISOTRY, AVERAGE_KILOMETRAGE, LAST_INVENTORY_TASK, NAME, DB_WEEKS, DISCOUNT_CODE, HH_ID, VERSION, MAX_CASH) ");
                sqlCmd.Append("VALUES( ");
                sqlCmd.Append("'" + strRouteId + "' ");
                sqlCmd.Append(", 'MILAVO' ");
                sqlCmd.Append(", 'CL001' ");
                sqlCmd.Append(", '2017' ");
                sqlCmd.Append(", 0 ");
                sqlCmd.Append(", '" + strRouteId + "' ");
                sqlCmd.Append(", '1' ");
                sqlCmd.Append(", 'CH001' ");
                sqlCmd.Append(", 'Ruta eSFA " + strRouteId + "' ");
                sqlCmd.Append(", '" + strRouteId + "' ");
                sqlCmd.Append(", '" + strRouteId + "' ");
                sqlCmd.Append(", '" + strRouteId + "' ");
                sqlCmd.Append(", 0 ");
                sqlCmd.Append(", 0 ");
                sqlCmd.Append(", 0 ");
                sqlCmd.Append(", 0 ");
                sqlCmd.Append(", GETDATE() ");
                sqlCmd.Append(", '" + strRouteId + "' ");
                sqlCmd.Append(", 0 ");
                sqlCmd.Append(", '0' ");
                sqlCmd.Append(", null ");
                sqlCmd.Append(", '' ");
                sqlCmd.Append(", 0 ) ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                //Series
                sqlCmd.Length = 0;
                // Each series id is its two-letter type followed by the route id; route R7 gets
                // INR7 with prefix IN-, numbered from 1 and capped at 99999999. The same pattern
                // repeats for NC, CS, PO, RC, RT, DE, RL and SU.
                sqlCmd.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sqlCmd.Append("VALUES('IN" + strRouteId + "', 'IN', 'MILAVO', 'Facturas ', 1, 1, 99999999, 'IN-', GETDATE(), 'IN" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                sqlCmd.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sqlCmd.Append("VALUES('NC" + strRouteId + "', 'NC', 'MILAVO', 'Notas de Credito ', 1, 1, 99999999, 'NC-', GETDATE(), 'NC" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                sqlCmd.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sqlCmd.Append("VALUES('CS" + strRouteId + "', 'CS', 'MILAVO', 'Consignacion ', 1, 1, 99999999, 'CS-', GETDATE(), 'CS" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                sqlCmd.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sqlCmd.Append("VALUES('PO" + strRouteId + "', 'PO', 'MILAVO', 'Pedidos ', 1, 1, 99999999, 'PO-', GETDATE(), 'PO" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                sqlCmd.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sqlCmd.Append("VALUES('RC" + strRouteId + "', 'RC', 'MILAVO', 'Pagos ', 1, 1, 99999999, 'RC-', GETDATE(), 'RC" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                sqlCmd.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sqlCmd.Append("VALUES('RT" + strRouteId + "', 'RT', 'MILAVO', 'Devolucion ', 1, 1, 99999999, 'RT-', GETDATE(), 'RT" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                sqlCmd.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sqlCmd.Append("VALUES('DE" + strRouteId + "', 'DE', 'MILAVO', 'Deposito ', 1, 1, 99999999, 'DE-', GETDATE(), 'DE" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                sqlCmd.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sqlCmd.Append("VALUES('RL" + strRouteId + "', 'RL', 'MILAVO', 'Inventario ', 1, 1, 99999999, 'RL-', GETDATE(), 'RL" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                sqlCmd.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sqlCmd.Append("VALUES('SU" + strRouteId + "', 'SU', 'MILAVO', 'Encuestas ', 1, 1, 99999999, 'SU-', GETDATE(), 'SU" + strRouteId + "') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                // Links each of the nine series to the route by type. Each SERIE_ID here must
                // equal one inserted above, so a new type needs both a T_SERIE insert and a link
                // insert.
                sqlCmd.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('IN', 'IN" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                sqlCmd.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('NC', 'NC" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                sqlCmd.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('CS', 'CS" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                sqlCmd.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('PO', 'PO" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                sqlCmd.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RC', 'RC" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                sqlCmd.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RT', 'RT" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                sqlCmd.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('DE', 'DE" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                sqlCmd.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RL', 'RL" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                sqlCmd.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('SU', 'SU" + strRouteId + "', '" + strRouteId + "', 'MILAVO') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                sqlCmd.Length = 0;
                // Gives the new route a print setting of 'NA' in T_PRINT_X_ROUTE.
                sqlCmd.Append("INSERT INTO T_PRINT_X_ROUTE(SYSTEM_COMPANY_ID, ROUTE_ID, PRINT_ID) VALUES('MILAVO', '" + strRouteId + "', 'NA') ");
                this.DBManager.ExecuteInsert(sqlCmd.ToString(), transaccion);
                ((Cytenor.Data.DBManager)this.DBManager).Transaction.Commit(transaccion);
                // Cleared after the commit so a later exception in this block does not try to roll
                // back a finished transaction.
                transaccion = -1;
            }
            catch (Exception ex)
            {
                if (transaccion != -1)
                    ((Cytenor.Data.DBManager)this.DBManager).Transaction.Rollback(transaccion);
                // Any failure in creating the route is rethrown with the 1677 prefix and the step
                // name insert_route_values, after the open transaction is rolled back.
                throw new Exception(1677.ToString() + " ws_mobile:" + "insert_route_values" + ex.Message);
            }
        }

        /// <summary>
        /// Reads a route's settings by case-insensitive id: both sides are upper-cased, so r7 finds
        /// R7. Only the first returned row is used. Nullable columns go through check_db_null with
        /// an empty-string default, and system_company_Id is read directly, where DBNull.ToString()
        /// also gives an empty string. No matching row throws with the 1676 prefix.
        /// </summary>
        private void ObtenerRouteValues(string strRouteId, out string strSystemCompanyId, out string strDiscountCode, out string strWarehouseId, out string strLocationId, out string strSupervisor)
        {
            string sql = " select route_id, system_company_Id, discount_code,warehouse_id,location, supervisor ,sale_employee_id from t_route where upper(route_id) = '" + EscaparSql(strRouteId.ToUpper()) + "'";
            DataTable dt = this.DBManager.GetDatatable(sql, false, "t_route", -1);
            if (dt.Rows.Count <= 0)
            {
                throw new Exception(1676.ToString() + "ws_mobile:" + "get_route_values" + "acceso denegado!");
            }
            strRouteId = dt.Rows[0]["route_id"].ToString();
            strSystemCompanyId = dt.Rows[0]["system_company_Id"].ToString();
            strDiscountCode = check_db_null(dt.Rows[0]["discount_code"], "").ToString();
            strWarehouseId = check_db_null(dt.Rows[0]["warehouse_id"], "").ToString();
            strLocationId = check_db_null(dt.Rows[0]["location"], "").ToString();
            strSupervisor = check_db_null(dt.Rows[0]["supervisor"], "").ToString();
        }

        /// <summary>
        /// Returns the select list used by get_item: product, family, brand, flavor, std2 and total
        /// columns, aliased to the names the device tables use. The #trim# markers are kept in the
        /// text as they are. The last column has no trailing comma, so a FROM clause can follow it
        /// directly.
        /// </summary>
        protected override String ObtenerCamposDeProducto() {
            StringBuilder sqlCmd = new StringBuilder();
            sqlCmd.Append("  #trim#(c.producto_id) item_id,");
            sqlCmd.Append("  c.producto_dsc description,");
            sqlCmd.Append("  c.producto_ldsc large_description,");
            sqlCmd.Append("  #trim#(c.familia_id) family_id ,");
            sqlCmd.Append("  #trim#(c.familia_dsc) family_dsc,");
            sqlCmd.Append("  c.familia_ldsc family_ldsc,");
            sqlCmd.Append("  #trim#(c.marca_id) brand_id,");
            sqlCmd.Append("  #trim#(c.marca_dsc) brand_dsc,");
            sqlCmd.Append("  #trim#(c.sabor_id) flavor_id,");
            sqlCmd.Append("  #trim#(c.sabor_dsc) flavor_dsc,");
            sqlCmd.Append("  c.std2_familia_id std2_family_id,");
            sqlCmd.Append("  c.std2_familia_dsc std2_family_dsc,");
            sqlCmd.Append("  c.std2_familia_ldsc std2_family_ldsc,");
            sqlCmd.Append("  c.std2_marca_id std2_brand_id,");
            sqlCmd.Append("  c.std2_marca_dsc std2_brand_dsc,");
            sqlCmd.Append("  c.pro_total_id pro_total_id,");
            sqlCmd.Append("  c.pro_total_dsc pro_total_dsc,");
            sqlCmd.Append("  #trim#(c.stock_um) stock_um ");
            return sqlCmd.ToString();
        }
        /// <summary>
        /// Adds the base customer tables first and then t_address_x_customer. If ObtenerNits fails,
        /// the base tables are already in ds and the original error is replaced by the bare message
        /// "nits".
        /// </summary>
        protected override void ObtenerPaqueteCliente(ref DataSet ds)
        {
            base.ObtenerPaqueteCliente(ref ds);
            try
            {
                ObtenerNits(ref ds);
            }
            catch (Exception)
            {
                throw new Exception("nits");
            }
        }

        /// <summary>
        /// Returns distinct rows of customer code, name, NIT and address from the company's
        /// HANA_NIT object, with the NIT delivered in the group_id column. The route_id condition
        /// in WHERE also drops codes that have no link row, so only customers linked to IdRuta
        /// remain.
        /// </summary>
        private void ObtenerNits(ref DataSet ds)
        {
            String sqlCmd = "SELECT DISTINCT [CardCode] customer_id, [CardName] name, [U_NIT] group_id, [U_Direccion] address FROM " + this.DBManager.GetUserDB(this.IdEmpresa, -1) + ".HANA_NIT " +
            " LEFT JOIN t_customers_x_t_route on [CardCode] = customer_id where route_id = '"+ EscaparSql(IdRuta) + "' ";
            ds.Tables.Add(this.DBManager.GetDatatable(sqlCmd, false, "t_address_x_customer", -1));
        }

        /// <summary>
        /// Adds five tables in a fixed order: non-sale reasons for the company, the route's print
        /// settings, end-of-day validations, print formats and configuration. Each one depends on
        /// IdEmpresa or IdRuta having been set beforehand.
        /// </summary>
        protected override void ObtenerPaqueteFiltros(ref DataSet ds)
        {
            ds.Tables.Add(get_non_sale_reasons(IdEmpresa));
            ds.Tables.Add(get_print_x_route(IdRuta, IdEmpresa));
            ds.Tables.Add(ObtenerValidacionesFinDeDia());
            ds.Tables.Add(ObtenerFormatosDeImpresion());
            ds.Tables.Add(ObtenerConfiguraciones());
        }

        /// <summary>
        /// Selects the shared product field list from the company's esfa_producto without a WHERE
        /// clause, so the device receives the whole product catalogue into t_item.
        /// </summary>
        protected override DataTable get_item(string strDbUser, string strDiscountCode, string strLocationId, string strWarehouseId) {

            StringBuilder sqlCmd = new StringBuilder();
            sqlCmd.Append(" select");
            sqlCmd.Append(ObtenerCamposDeProducto());
            sqlCmd.Append(" from ");
            sqlCmd.Append(strDbUser);
            sqlCmd.Append(".esfa_producto c");
            return this.DBManager.GetDatatable(sqlCmd.ToString(), false, "t_item", -1);
        }

        /// <summary>
        /// Returns stock per product and location by inner-joining esfa_producto with
        /// esfa_producto_x_ubicacion on part_id, so products without a location row are left out. A
        /// null qty becomes 0 and is copied to both on_hand and initial_on_hand, the committed,
        /// counted and order counters start at 0, and strUserId is stamped into every row as a
        /// constant user_id.
        /// </summary>
        protected override DataTable get_item_x_warehouse(string strWarehouseId, string strLocationId, string strUserId, string strRouteId, string strsystemCompanyId)
        {
            StringBuilder sqlCmd = new StringBuilder();
            sqlCmd.Append(" select");
            sqlCmd.Append(" ep.producto_id item_id,");
            sqlCmd.Append(" epxu.warehouse_id,");
            sqlCmd.Append(" epxu.location_id,");
            sqlCmd.Append(" '" + EscaparSql(strUserId) + "' user_id,");
            sqlCmd.Append(" isnull(epxu.qty, 0) on_hand,");
            sqlCmd.Append(" 0 is_commited,");
            sqlCmd.Append(" 0 counted,");
            sqlCmd.Append(" 0 on_order,");
            sqlCmd.Append(" 0 on_hand2,");
            sqlCmd.Append(" 0 is_commited2,");
            sqlCmd.Append(" isnull(epxu.qty, 0) initial_on_hand");
            sqlCmd.Append(" from");
            sqlCmd.Append(" " + this.DBManager.GetUserDB(strsystemCompanyId, -1) + ".esfa_producto ep INNER JOIN");
            sqlCmd.Append(" " + this.DBManager.GetUserDB(strsystemCompanyId, -1) + ".esfa_producto_x_ubicacion epxu");
            sqlCmd.Append(" ON ep.producto_id = epxu.part_id");
            return this.DBManager.GetDatatable(sqlCmd.ToString(), false, "t_item_x_warehouse", -1);
        }

        /// <summary>
        /// Takes the price lists of the T_CUSTOMER row whose id equals the route id and returns
        /// their entries from esfa_discount_price_date. Grouping on list, part, unit, price and
        /// status with MAX(change_date) collapses repeats. Example: two rows for part P in list L
        /// at price 10 on different days give one row with the later date, while a row at price 12
        /// stays separate.
        /// </summary>
        protected override DataTable get_discount_price_x_date(string strDbUser, string strDiscountCode, string strIdEmpresa, string strIdRuta)
        {
            StringBuilder sqlCmd = new StringBuilder();
            sqlCmd.Append(" select");
            sqlCmd.Append(" a.discount_code, a.part_id , a.selling_um selling_um, a.default_unit_price, max(a.change_date) change_date , status");
            sqlCmd.Append(" FROM " + this.DBManager.GetUserDB(strIdEmpresa, -1) + ".esfa_discount_price_date a where a.discount_code in");
            sqlCmd.Append(" (SELECT DISTINCT tc.PRICE_LIST FROM T_CUSTOMER tc WHERE tc.CUSTOMER_ID = '" + EscaparSql(strIdRuta) + "')");
            sqlCmd.Append(" group by a.discount_code, a.part_id , a.selling_um, a.default_unit_price , status");
            return this.DBManager.GetDatatable(sqlCmd.ToString(), false, "t_discount_price_date", -1);
        }

        /// <summary>
        /// Returns every family from the schema named by strDbUser, with the id trimmed and the
        /// name exposed as description, into t_family.
        /// </summary>
        protected override DataTable get_families(string strDbUser, string strDiscountCode, string strLocationId, string strWarehouseId) {
            

			StringBuilder sqlCmd = new StringBuilder();
			sqlCmd.Append("  select ");
            sqlCmd.Append("  #trim#(familia_id) family_id ,");
			sqlCmd.Append("  familia_dsc description");
			sqlCmd.Append(" from ");
			sqlCmd.Append(strDbUser);
			sqlCmd.Append(".esfa_t_familia");
			return this.DBManager.GetDatatable(sqlCmd.ToString(), false, "t_family", -1);
        }

        /// <summary>
        /// Each brand keeps its family_id so the device can place it under its family; all rows of
        /// esfa_t_marca are returned.
        /// </summary>
        protected override DataTable get_brands(string strDbUser, string strDiscountCode, string strWarehouseId, string strLocationId) {
			
			StringBuilder sqlCmd = new StringBuilder();
			sqlCmd.Append("  select  ");
            sqlCmd.Append("  #trim#(familia_id) family_id ,");
            sqlCmd.Append("  #trim#(marca_id) brand_id,");
			sqlCmd.Append("  marca_dsc description");
			sqlCmd.Append(" from ");
			sqlCmd.Append(strDbUser);
			sqlCmd.Append(".esfa_t_marca");
			return this.DBManager.GetDatatable(sqlCmd.ToString(), false, "t_brand", -1);
        }

        /// <summary>
        /// Each flavor keeps both family_id and brand_id so it can be placed under its family and
        /// brand; all rows of esfa_t_sabor are returned.
        /// </summary>
        protected override DataTable get_flavors(string strDbUser, string strDiscountCode, string strWarehouseId, string strLocationId) {

			
			StringBuilder sqlCmd = new StringBuilder();
			sqlCmd.Append("  select ");
            sqlCmd.Append("  #trim#(familia_id) family_id ,");
            sqlCmd.Append("  #trim#(marca_id) brand_id,");
            sqlCmd.Append("  #trim#(sabor_id) flavor_id,");
			sqlCmd.Append("  sabor_dsc description");
			sqlCmd.Append(" from ");
			sqlCmd.Append(strDbUser);
			sqlCmd.Append(".esfa_t_sabor");
			return this.DBManager.GetDatatable(sqlCmd.ToString(), false, "t_flavor", -1);
        }

        /// <summary>
        /// Reads open documents (doc_status 'O') from t_return for every customer linked to the
        /// route and adds them as table t_return. Errors are not thrown; the outcome is written
        /// into dr as MSG or ERR with the message and time, and ObtenerPaquete checks it. When dr
        /// is null a failure leaves no trace and no table is added.
        /// </summary>
        protected override void get_sale_orders(string strRouteId, ref DataSet dsData, DataRow dr) {

            try
            {
                StringBuilder sqlCmd = new StringBuilder();
                sqlCmd.Append(" select doc_entry, system_company_Id, doc_num, doc_date,  doc_due_date, card_code, card_name, address, ");
                sqlCmd.Append(" doc_total, comments, series, serie_type ");
                sqlCmd.Append(" from t_return where doc_status = 'O' and card_code in ( ");
                sqlCmd.Append(" select distinct a.customer_id from t_customers_x_t_route a ");
                sqlCmd.Append(" where a.route_id = '" + EscaparSql(strRouteId) + "') ");
                dsData.Tables.Add(this.DBManager.GetDatatable(sqlCmd.ToString(), false, "t_return", -1));
                if (dr != null)
                {
                    dr["result_type"] = "MSG";
                    dr["description"] = "Proceso exitoso";
                    dr["date"] = DateTime.Now;
                }
            }
            catch (Exception ex)
            {
                if (dr != null)
                {
                    dr["result_type"] = "ERR";
                    dr["description"] = ex.Message;
                    dr["date"] = DateTime.Now;
                }
            }
        }

        /// <summary>
        /// Handles an incremental sync. It binds and checks the device, unpacks the upload into
        /// DsData, reloads the route settings into the instance fields, then walks t_presets and
        /// builds each named set into ds while recording outcomes in dtResult. Each set has its own
        /// try/catch, so one failure adds an error row and the rest continue, and unknown set names
        /// are ignored. A failure outside the loop still returns a zip holding a single ERR row.
        /// </summary>
        protected override Byte[] ObtenerPaquete(byte[] zipppedFile, string strDsId, string strUserId, string strPassword, string strHhId, String strRouteId, string strSystemCompanyId, DateTime dtFechaRuta)
        {
            
            try
            {
                //problemas de formato
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
                this.DatFechaRuta = dtFechaRuta;
                // The binding is written before validate_curr_hh runs, so the check sees it; a
                // mismatch throws and ends in the ERR package built in the catch at the end.
                update_hh_id(strSystemCompanyId, strRouteId, strHhId);
                if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId)) throw new Exception("Este Dispositivo no coincide con esta Ruta");

                DataTable dtResult = CreateDtResult();
                DataSet ds = new DataSet();
                this.DsData = get_dataset_from_zip(zipppedFile, strRouteId, strUserId);
                String strDbName;
                string strDiscountCode, strWarehouseId, strLocationId, strSupervisor;
                // The company read from the route row goes into strDbName and then IdEmpresa,
                // while GetUserDB below uses the caller's strSystemCompanyId.
                this.ObtenerRouteValues(strRouteId, out strDbName, out strDiscountCode, out strWarehouseId, out strLocationId, out strSupervisor);
                string strDbUser = this.DBManager.GetUserDB(strSystemCompanyId, -1);

                this.IdBodega = strWarehouseId;
                this.IdEmpresa = strDbName;
                this.IdListaPrecios = strDiscountCode;
                this.IdRuta = strRouteId;
                // Unlike ObtenerRutaInicial, IdUsuarioRuta is the caller's user id here, and IdRol
                // is not assigned, so get_priv_role sees whatever value the instance already
                // holds.
                this.IdUsuarioRuta = strUserId;
                this.Ubicacion = strLocationId;
                this.UsuarioDb = strDbUser;
                this.IdSupervisor = strSupervisor;
                // Rows are handled in upload order. Each case builds into its own fresh ds_aux,
                // which AgregarResultadoDePaquetes merges into ds and dtResult.
                foreach (DataRow dr in DsData.Tables["t_presets"].Rows) {
                    switch (dr["set_name"].ToString()) {
                        case "MovimientoDeInventario":
                            try
                            {
                                // references is a "|"-separated list that needs at least five
                                // parts. For "a|b|c|d|e", the parts go to the 1st, 3rd, 5th, 9th
                                // and 10th arguments. Fewer parts raise IndexOutOfRangeException,
                                // which is recorded as this set's error. This is the only case
                                // that passes true as the last argument.
                                var request = dr["references"].ToString().Split(Convert.ToChar("|"));
                                AgregarResultadoDePaquetes(DsData, this.ObtenerRequisicionDeInventario(request[0], this.Ubicacion, request[1], this.IdRuta, request[2], strUserId, this.IdEmpresa, this.IdBodega, request[3], request[4]), ref dtResult, strDsId, ref ds, true);
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "CodigosDeAutorizacion":
                            try
                            {
                                DataSet ds_aux = new DataSet();
                                ObtenerPaqueteCodigoAutorizacion(ref ds_aux);
                                AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "items":
                            try
                            {
                                DataSet ds_aux = new DataSet();
                                ObtenerPaqueteProducto(ref ds_aux);
                                AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "onlyitems":
                            try
                            {
                                DataSet ds_aux = new DataSet();
                                ObtenerPaqueteSoloProductos(ref ds_aux);
                                AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "customers":
                            try
                            {
                                DataSet ds_aux = new DataSet();
                                ObtenerPaqueteCliente(ref ds_aux);
                                AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "promos":
                            try
                            {
                                DataSet ds_aux = new DataSet();
                                ObtenerPaquetePromo(ref ds_aux);
                                AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "surveys":
                            try
                            {
                                DataSet ds_aux = new DataSet();
                                ObtenerPaqueteEncuesta(ref ds_aux);
                                AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "finantials":
                            try
                            {
                                // dr_aux is a detached row that only carries update_series'
                                // outcome. The series package is rebuilt only when that outcome is
                                // MSG, but the finance package is always built. The uploaded
                                // t_serie table is then removed from DsData before merging. If
                                // DsData has no t_serie, CanRemove receives null and returns
                                // false, so the set is reported as failed.
                                DataRow dr_aux = dtResult.NewRow();
                                DataSet ds_aux = new DataSet();
                                this.update_series(this.DsData, dr_aux);
                                if (dr_aux["result_type"].ToString() == "MSG") ObtenerPaqueteSerie(ref ds_aux);
                                ObtenerPaqueteFinanza(ref ds_aux);
                                if (this.DsData.Tables.CanRemove(this.DsData.Tables["t_serie"]))
                                {
                                    this.DsData.Tables.Remove(this.DsData.Tables["t_serie"]);
                                }
                                else throw new Exception("Error al sobreescribir tabal de series (ws)");
                                AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "messages":
                            try
                            {
                                DataSet ds_aux = new DataSet();
                                ObtenerPaqueteMensaje(ref ds_aux);
                                AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "sale_goals":
                            try
                            {
                                DataSet ds_aux = new DataSet();
                                ObtenerPaqueteObjetivo(ref ds_aux);
                                AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "invoices":
                            try
                            {
                                // get_invoices reports failure through dr_aux instead of throwing,
                                // so its description is wrapped in an exception to record the same
                                // kind of error row as the catch does.
                                DataRow dr_aux = dtResult.NewRow();
                                DataSet ds_aux = new DataSet();
                                this.get_invoices(strRouteId, ref ds_aux, dr_aux);
                                if (dr_aux["result_type"].ToString().Equals("MSG"))
                                {
                                    AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                                }
                                else
                                {
                                    AgregarResultadoDeErrorEnPaquete(new Exception(dr_aux["description"].ToString()), dr["set_name"].ToString(), strDsId, ref dtResult);
                                }
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "sale_orders":
                            try
                            {
                                // Same pattern as invoices: get_sale_orders never throws, so its
                                // ERR outcome in dr_aux is converted into an error row here.
                                DataRow dr_aux = dtResult.NewRow();
                                DataSet ds_aux = new DataSet();
                                this.get_sale_orders(strRouteId, ref ds_aux, dr_aux);
                                if (dr_aux["result_type"].ToString().Equals("MSG"))
                                {
                                    AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                                }
                                else
                                {
                                    AgregarResultadoDeErrorEnPaquete(new Exception(dr_aux["description"].ToString()), dr["set_name"].ToString(), strDsId, ref dtResult);
                                }
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "item_group":
                            try
                            {
                                DataSet ds_aux = new DataSet();
                                ObtenerPaqueteGrupoProducto(ref ds_aux);
                                AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "price_list":
                            try
                            {
                                DataSet ds_aux = new DataSet();
                                ObtenerPaqueteListaPrecio(ref ds_aux);
                                AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "filters":
                            try
                            {
                                DataSet ds_aux = new DataSet();
                                ObtenerPaqueteFiltros(ref ds_aux);
                                AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "privileges":
                            try
                            {
                                DataSet ds_aux = new DataSet();
                                ObtenerPaquetePrivilegio(ref ds_aux);
                                AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "route":
                            try
                            {
                                DataSet ds_aux = new DataSet();
                                // curr_date, curr_week and id_viaje are read from the first
                                // uploaded t_route row before update_route and update_vehicle run.
                                // The cast requires curr_date to hold a DateTime, and a missing
                                // table or row fails only this set.
                                DateTime curr_date = (DateTime)DsData.Tables["t_route"].Rows[0]["curr_date"];
                                Object curr_week = DsData.Tables["t_route"].Rows[0]["curr_week"];
                                Object id_viaje = DsData.Tables["t_route"].Rows[0]["id_viaje"];
                                this.update_route(DsData);
                                this.update_vehicle(DsData);
                                ObtenerPaqueteRuta(ref ds_aux);
                                // curr_date and id_viaje are added as new columns, but curr_week
                                // is written without being added, so the route table from
                                // ObtenerPaqueteRuta must already have that column. The values are
                                // copied onto its first row with status "1".
                                ds_aux.Tables["t_route"].Columns.Add("curr_date", typeof(DateTime));
                                ds_aux.Tables["t_route"].Columns.Add("id_viaje");
                                ds_aux.Tables["t_route"].Rows[0]["curr_date"] = curr_date;
                                ds_aux.Tables["t_route"].Rows[0]["curr_week"] = curr_week;
                                ds_aux.Tables["t_route"].Rows[0]["id_viaje"] = id_viaje;
                                ds_aux.Tables["t_route"].Rows[0]["status"] = "1";
                                // The uploaded t_route is dropped from DsData before merging; if
                                // it cannot be removed, a bare exception marks the set as failed.
                                if (this.DsData.Tables.CanRemove(this.DsData.Tables["t_route"]))
                                {
                                    this.DsData.Tables.Remove(this.DsData.Tables["t_route"]);
                                }
                                else throw new Exception();
                                AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        case "verificarEstadoFactura":
                            try
                            {
                                DataSet ds_aux = new DataSet();
                                ObtenerPaqueteEstadoFactura(DsData, ref ds_aux);
                                AgregarResultadoDePaquetes(DsData, ds_aux, ref dtResult, strDsId, ref ds, false);
                            }
                            catch (Exception ex) { this.AgregarResultadoDeErrorEnPaquete(ex, dr["set_name"].ToString(), strDsId, ref dtResult); }
                            break;
                        default:
                            break;
                    }
                }
                // The result table is added after all set tables, and the DataSet is zipped under
                // the route id and the caller's user id.
                ds.Tables.Add(dtResult);
                Byte[] zippedResult = zip_ds(ds, strRouteId, strUserId);
                return zippedResult;
            }
            catch (Exception ex)
            {
                // The error reply has the same shape as the normal result table: one ERR row named
                // "error", status P, the package id and the message, so the caller always receives
                // a zipped result.
                DataTable dtResult = CreateDtResult();
                DataRow drResult = dtResult.NewRow();
                drResult["result_type"] = "ERR";
                drResult["set_name"] = "error";
                drResult["description"] = ex.Message;
                drResult["package_id"] = strDsId;
                drResult["status"] = "P";
                drResult["date"] = DateTime.Now;
                dtResult.Rows.Add(drResult);
                DataSet ds = new DataSet();
                ds.Tables.Add(dtResult);
                Byte[] zippedResult = zip_ds(ds, strRouteId, strUserId);
                return zippedResult;
            }
        }
        /// <summary>
        /// Adds six tables: the daily cash limit for IdRuta and IdEmpresa, groups, routes, start
        /// point, company and vehicles. Routes and vehicles are keyed by IdUsuarioRuta, which is
        /// the route id on the first download and the caller's user id in ObtenerPaquete. The sync
        /// log entry is written after all six tables are added.
        /// </summary>
        protected override void ObtenerPaqueteRuta(ref DataSet ds)
        {
            ds.Tables.Add(this.DarMaxEfectivoXDia(this.IdRuta, this.IdEmpresa));
            ds.Tables.Add(get_groups());
            ds.Tables.Add(get_routes(this.IdUsuarioRuta));
            ds.Tables.Add(get_start_point());
            ds.Tables.Add(get_system_company(IdEmpresa));
            ds.Tables.Add(get_vehicles(IdUsuarioRuta));

            GrabarBitacoraSync("obtenerPaqueteRuta", "Ruta", "D");

        }
        /// <summary>
        /// Yields VENTASHH for any route id passed in.
        /// </summary>
        private void ObtenerRolRuta(out string strRoleId, string strRouteId)
        {
            strRoleId = "VENTASHH";
        }
        /// <summary>
        /// Filters privileges by IdRol rather than by any argument, so IdRol must already hold the
        /// role; ObtenerRutaInicial sets it from ObtenerRolRuta.
        /// </summary>
        protected override DataTable get_priv_role(string strUserId, string strSupervisorId, string strSystemCompanyId) {
			
			return this.DBManager.GetDatatable("SELECT PRIVILEGE_ID, ROLE_ID, SYSTEM_COMPANY_ID, ROLE_TYPE FROM dbo.T_PRIV_X_ROLE WHERE ROLE_ID = '" + this.IdRol + "'", false, "t_priv_x_role", -1);

        }
        /// <summary>
        /// Matches t_customers_x_t_route rows whose CUSTOMER_ID equals the route id.
        /// DarEmpresasXRuta supplies the rest of the company condition after "system_company_Id ",
        /// so its text must begin with an operator. Every row is marked not attended and stamped
        /// with today's date as yyyy-MM-dd.
        /// </summary>
        protected override DataTable get_customers_x_route(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder sqlCmd = new StringBuilder();
            sqlCmd.Append(" select");
            sqlCmd.Append(" #trim#(customer_id) customer_id");
            sqlCmd.Append(" , #trim#(route_id) route_id");
            sqlCmd.Append(" , #trim#(system_company_Id) system_company_Id");
            sqlCmd.Append(" , sync");
            sqlCmd.Append(" , day_");
            sqlCmd.Append(" , #trim#(week_) week_");
            sqlCmd.Append(" , priority");
            sqlCmd.Append(" , deactivate");
            sqlCmd.Append(" , deactivate_comment");
            sqlCmd.Append(",'N' attended  ");
            // InvariantCulture keeps this date literal as yyyy-MM-dd even though the thread
            // culture is es-GT.
            sqlCmd.Append(" , '" + DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) + "'  date_created ");
            sqlCmd.Append(" from t_customers_x_t_route");
            sqlCmd.Append(" where CUSTOMER_ID ='");
            sqlCmd.Append(EscaparSql(strRouteId));
            sqlCmd.Append("'");
            sqlCmd.Append(" and system_company_Id ");
            sqlCmd.Append(this.DarEmpresasXRuta(strRouteId,strSystemCompanyId));
            return this.DBManager.GetDatatable(sqlCmd.ToString(), false, "t_customers_x_t_route", -1);
        }
        /// <summary>
        /// Joins each link row to its T_CUSTOMER row by customer id and company, again for the
        /// customer whose id equals the route id. DISTINCT collapses duplicates when several link
        /// rows exist for the same customer and company. new='0' and selected=0 are constant flags
        /// for the device, and date_created is today's invariant date.
        /// </summary>
        protected override DataTable get_customers(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder sqlCmd = new StringBuilder();
            sqlCmd.Append("   select distinct ");
            sqlCmd.Append("   #trim#(b.customer_id) customer_id,");
            sqlCmd.Append("   #trim#(b.system_company_Id) system_company_Id,");
            sqlCmd.Append("   #trim#(b.business_type_id) business_type_id,");
            sqlCmd.Append("   b.level_id,");
            sqlCmd.Append("   #trim#(b.group_id) group_id,");
            sqlCmd.Append("   b.name,");
            sqlCmd.Append("   b.company_name,");
            sqlCmd.Append("   b.address,");
            sqlCmd.Append("   b.zone,");
            sqlCmd.Append("   b.colony,");
            sqlCmd.Append("   b.village,");
            sqlCmd.Append("   b.small_village,");
            sqlCmd.Append("   b.canton,");
            sqlCmd.Append("   b.phones,");
            sqlCmd.Append("   #trim#(b.channel_id) channel_id,");
            sqlCmd.Append("   b.credit_line,");
            sqlCmd.Append("   b.e_mail,");
            sqlCmd.Append("   b.mail_address,");
            sqlCmd.Append("   b.birthday,");
            sqlCmd.Append("   b.anniversary,");
            sqlCmd.Append("   b.nit,");
            sqlCmd.Append("   b.trade_name,");
            sqlCmd.Append("   b.address2,");
            sqlCmd.Append("   b.apply_discounts,");
            sqlCmd.Append("   b.apply_advantages,");
            sqlCmd.Append("   b.c_status,");
            sqlCmd.Append("   b.warehouse_id,");
            sqlCmd.Append("   b.c_type,");
            sqlCmd.Append("   b.show_sale_history,");
            sqlCmd.Append("   b.price_list,");
            sqlCmd.Append("   b.latitude,");
            sqlCmd.Append("   b.longitude,");
            sqlCmd.Append("   b.contact_person,");
            sqlCmd.Append("   b.last_atention,");
            sqlCmd.Append("   b.fax,");
            sqlCmd.Append("   b.discount,");
            sqlCmd.Append("   b.cellular,");
            sqlCmd.Append("   '0' new ,");
            sqlCmd.Append("   0 selected , ");
            sqlCmd.Append("   barcode, ");
            sqlCmd.Append("'" + DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) + "' date_created ");
            sqlCmd.Append("   from  t_customers_x_t_route a, t_customer b");
            sqlCmd.Append("   where a.customer_id = b.customer_id and a.customer_id = '" + EscaparSql(strRouteId) + "'");
            sqlCmd.Append("   and a.system_company_Id ");
            sqlCmd.Append(this.DarEmpresasXRuta(strRouteId,strSystemCompanyId));
            sqlCmd.Append("  and b.system_company_Id = a.system_company_Id ");
            return this.DBManager.GetDatatable(sqlCmd.ToString(), false, "t_customer", -1);
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a quoted SQL literal; a'b becomes
        /// a''b. Null is returned as null, and appending it between the quotes produces the empty
        /// literal ''.
        /// </summary>
        private static string EscaparSql(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }
    }
}
