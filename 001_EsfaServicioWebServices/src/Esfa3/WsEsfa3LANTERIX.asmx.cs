/*
 * Serves a handheld device's initial route download by overriding steps of the base web service.
 * ObtenerRutaInicial resolves the user's route, company, warehouse and price list. It may seed
 * that route's document series through VerificarRuta, checks the device licence and stores the
 * resolved values on the instance. It then calls the package methods in order, and each adds
 * tables to one shared DataSet. The overrides here read those instance fields, so they must run
 * after that assignment; once the package transaction commits, a second transaction binds the
 * device id to the route, and only when both succeed is the sync logged and the DataSet passed to
 * zip_ds.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Data;
using System.Globalization;
using System.Threading;
using Cytenor.Data;
using System.Text;


namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// Descripción breve de WsEsfa3LANTERIX
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3LANTERIX : EsfaServicio.WebServices.Esfa3.WsEsfa3
    {

        /// <summary>
        /// Obtiene la Ruta Inicial
        /// </summary>
        /// <param name="strUserId"></param>
        /// <param name="strPassword"></param>
        /// <param name="strHhId"></param>
        /// <returns></returns>
        protected override Byte[] ObtenerRutaInicial(String strUserId, String strPassword, String strHhId)
        {
            // Sets the culture on the current request thread, so culture-sensitive formatting and
            // parsing done later on this thread, such as dates and decimal numbers, follows es-GT
            // rather than the server default.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");

            // Opens the transaction the package steps are tied to; it is committed only after
            // every package step succeeds, and it is rolled back by the outer catch while
            // paqueteConfirmado is still false.
            Int32 transaccion_id = ((Cytenor.Data.DBManager)DBManager).Transaction.Begin();

            ((Cytenor.Data.DBManager)DBManager)[transaccion_id].CreateCommand().CommandTimeout = 1200;

            // Stamped once at the start of the request, before route values or packages are read.
            DatFechaRuta = System.DateTime.Now;
            // The single DataSet that every package step fills in turn and that is finally handed
            // to zip_ds.
            DataSet ds = new System.Data.DataSet();
            String str;
            // tipoProceso names the step in progress and becomes the prefix of any rethrown
            // message, so a failure inside get_route_values surfaces as "get_route_values "
            // followed by the original message.
            String tipoProceso = "";
            // Set true right after the package commit; from then on the outer catch must not roll
            // back transaccion_id, because that transaction is already committed.
            Boolean paqueteConfirmado = false;
            try
            {
                tipoProceso = "get_route_values";
                String id_empresa;
                String id_bodega;
                String strListaPrecio;
                String strUbicacion;
                String supervisor;
                // strUserId is passed by ref, so get_route_values may replace the caller's value;
                // the route id comes back in str, and the company, price list, warehouse, location
                // and supervisor come back in the other out parameters.
                get_route_values(ref strUserId, out str, out id_empresa, out strListaPrecio, out id_bodega, out strUbicacion, out supervisor);

                tipoProceso = "verify_route_values";
                // Runs before the licence check and commits its own transaction, so a route's
                // document series may already exist even if the licence check below then throws.
                VerificarRuta(str, strUserId);

                EsfaServicio.Criptografia.CriptografiaServicio cripto = new EsfaServicio.Criptografia.CriptografiaServicio();
                // The licence check receives the encrypted device id together with the company and
                // route, while the plain strHhId is what gets compared with and written to T_ROUTE
                // later.
                string strHHIDEncriptado = cripto.Encriptar(strHhId);
                cripto.VerificaLicencia(strHHIDEncriptado, id_empresa, str);

                // Reused for both device SQL statements; its Length is reset to 0 before the
                // update is built.
                StringBuilder sbSql = new StringBuilder();

                // Cleared here, so an exception from GetUserDB or from the field assignments is
                // reported with an empty step prefix.
                tipoProceso = "";

                // This value is used in the SQL of this class as the prefix of table and view
                // names, for example the value followed by ".esfa_producto".
                String cadenaConexion = DBManager.GetUserDB(id_empresa, -1);
                // These instance fields are the shared state the package overrides read instead of
                // parameters: ObtenerPaqueteProducto uses IdUsuarioRuta and IdEmpresa, and
                // ObtenerPaqueteListaPrecio uses UsuarioDb, IdListaPrecios, IdEmpresa and IdRuta.
                this.IdBodega = id_bodega;
                this.IdEmpresa = id_empresa;
                this.IdListaPrecios = strListaPrecio;
                this.IdRuta = str;
                this.IdUsuarioRuta = strUserId;
                this.Ubicacion = strUbicacion;
                this.UsuarioDb = cadenaConexion;
                this.IdSupervisor = supervisor;

                tipoProceso = "obtenerPaqueteProducto";
                // Each package step appends its tables to the same DataSet in the order below;
                // DataSet.Tables.Add throws when a table name is already present, so two steps
                // must not add tables with the same name.
                ObtenerPaqueteProducto(ref ds);

                tipoProceso = "obtenerPaqueteCliente";                    
                ObtenerPaqueteCliente(ref ds);

                tipoProceso = "ObtenerPaqueteSerie";                    
                ObtenerPaqueteSerie(ref ds);

                tipoProceso = "ObtenerPaqueteFinanza";                    
                ObtenerPaqueteFinanza(ref ds);
                
                tipoProceso = "ObtenerPaqueteGrupoProducto";
                ObtenerPaqueteGrupoProducto(ref ds);

                tipoProceso = "ObtenerPaqueteListaPrecio";                    
                ObtenerPaqueteListaPrecio(ref ds);

                tipoProceso = "obtenerPaqueteFiltros";                    
                ObtenerPaqueteFiltros(ref ds);
                
                tipoProceso = "obtenerPaquetePrivilegio";
                ObtenerPaquetePrivilegio(ref ds);

                tipoProceso = "obtenerPaqueteRuta";
                ObtenerPaqueteRuta(ref ds);
                
                ((Cytenor.Data.DBManager)DBManager).Transaction.Commit(transaccion_id);
                // From here on the package data is committed, so a device mismatch found below no
                // longer undoes it.
                paqueteConfirmado = true;

                tipoProceso = "Me.DBManager.Transaction.Begin()";
                // The device binding uses a separate transaction, so its check and update commit
                // or roll back together, independently of the already committed package
                // transaction.
                Int32 transaccion_dispositivo = ((Cytenor.Data.DBManager)DBManager).Transaction.Begin();
                try
                {
                    // The query yields 1 only when the route belongs to the company and either has
                    // no device yet or is already bound to this same device; a route bound to
                    // device A gives no row for a request from device B.
                    sbSql.Append("select  1  from T_ROUTE  rut ");
                    sbSql.Append("where rut.ROUTE_ID ='");
                    sbSql.Append(EscaparSql(str));
                    sbSql.Append("' ");
                    sbSql.Append("and system_company_Id = '");
                    sbSql.Append(EscaparSql(id_empresa));
                    sbSql.Append("' ");
                    sbSql.Append("and (HH_ID is null or HH_ID ='");
                    sbSql.Append(EscaparSql(strHhId));
                    sbSql.Append("') ");


                    // Any result other than the string "1" counts as a mismatch and leads to the
                    // else branch.
                    if (DBManager.GetString(sbSql.ToString(), transaccion_dispositivo) == "1")
                    {
                        sbSql.Length = 0;
                        // Claims the route for this device, or rewrites the same value when the
                        // route was already bound to it.
                        sbSql.Append("update T_ROUTE ");

                        sbSql.Append("set HH_ID  =  '");
                        sbSql.Append(EscaparSql(strHhId));
                        sbSql.Append("'");


                        sbSql.Append("where ROUTE_ID ='");
                        sbSql.Append(EscaparSql(str));
                        sbSql.Append("' ");
                        sbSql.Append("and system_company_Id = '");
                        sbSql.Append(EscaparSql(id_empresa));
                        sbSql.Append("' ");
                        tipoProceso = "update T_ROUTE ";
                        // Exactly one row must change; zero or several affected rows throw, and
                        // the catch below turns that into a rollback of the binding transaction.
                        if(DBManager.ExecuteUpdate(sbSql.ToString(), transaccion_dispositivo) != 1){
                            throw new Exception("Acceso Denegado!");
                        }
                    }                        
                    else
                    {
                        // Thrown when the route is bound to another device or does not match the
                        // company; at this point tipoProceso still holds the text set before
                        // Transaction.Begin, and that text becomes the prefix.
                        throw new Exception("Este Dispositivo no coincide con esta Ruta");
                    }

                    ((Cytenor.Data.DBManager)DBManager).Transaction.Commit(transaccion_dispositivo);
                }
                catch(Exception ex){
                    ((Cytenor.Data.DBManager)DBManager).Transaction.Rollback(transaccion_dispositivo);
                    // Only the binding transaction is rolled back here; the outer catch then skips
                    // its own rollback because paqueteConfirmado is already true.
                    throw new Exception(tipoProceso + " " + ex.Message);
                }
                
            }
            catch (Exception ex)
            {
                // Rolls back the package transaction only when the failure came before its commit.
                if (!paqueteConfirmado)
                    ((Cytenor.Data.DBManager)DBManager).Transaction.Rollback(transaccion_id);
                throw new Exception(tipoProceso + " " + ex.Message);
            }
            
            // Reached only when both transactions committed; the sync entry is written before the
            // DataSet is compressed and returned.
            GrabarBitacoraSync("ObtenerRutaInicial", "RutaInicial", "D");
            // zip_ds receives the whole DataSet along with the route and user id, and its byte
            // array is this method's result.
            return zip_ds(ds, str, strUserId);
        }

        /// <summary>
        /// Picks the product source by warehouse and discount code: warehouse "EVENTOS" or discount
        /// code "1" reads esfa_producto_ventas, and anything else reads esfa_producto, both under
        /// the strDbUser prefix; with strDbUser "db1" and warehouse "W1" the FROM clause is " from
        /// db1.esfa_producto c". The result table is named t_item in both cases.
        /// </summary>
        protected override System.Data.DataTable get_item(String strDbUser, String strDiscountCode, String strLocationId, String strWarehouseId)
        {
            // Both comparisons are ordinal and case-sensitive, so "eventos" in lower case takes
            // the else branch.
            if (strWarehouseId == "EVENTOS" || strDiscountCode == "1")
            {
                StringBuilder sb = new StringBuilder();
                sb.Append(" select");
                sb.Append(ObtenerCamposDeProducto());
                sb.Append(" from ");
                sb.Append(strDbUser);
                sb.Append(".esfa_producto_ventas c");
                return DBManager.GetDatatable(sb.ToString(), false, "t_item", -1);
            }
            else
            {
                StringBuilder sb = new StringBuilder();
                sb.Append(" select");
                sb.Append(ObtenerCamposDeProducto());
                sb.Append(" from ");
                sb.Append(strDbUser);
                sb.Append(".esfa_producto c");
                return DBManager.GetDatatable(sb.ToString(), false, "t_item", -1);
            }
        }

        /// <summary>
        /// Builds the column list used by both branches of get_item and aliases most columns to the
        /// English names t_item carries, while stock_um and bar_code keep their own names. The list
        /// starts with spaces and ends without a comma, so it fits directly between "select" and "
        /// from ".
        /// </summary>
        protected override String ObtenerCamposDeProducto()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("  c.producto_id item_id,");
            sb.Append("  c.producto_dsc description,");
            sb.Append("  c.producto_ldsc large_description,");
            sb.Append("  c.familia_id family_id ,");
            sb.Append("  c.familia_dsc family_dsc,");
            sb.Append("  c.familia_ldsc family_ldsc,");
            sb.Append("  c.marca_id brand_id,");
            sb.Append("  c.marca_dsc brand_dsc,");
            sb.Append("  c.sabor_id flavor_id,");
            sb.Append("  c.sabor_dsc flavor_dsc,");
            sb.Append("  c.std2_familia_id std2_family_id,");
            sb.Append("  c.std2_familia_dsc std2_family_dsc,");
            sb.Append("  c.std2_familia_ldsc std2_family_ldsc,");
            sb.Append("  c.std2_marca_id std2_brand_id,");
            sb.Append("  c.std2_marca_dsc std2_brand_dsc,");
            sb.Append("  c.pro_total_id pro_total_id,");
            sb.Append("  c.pro_total_dsc pro_total_dsc,");
            sb.Append("  c.stock_um, ");
            sb.Append("  c.bar_code ");
            
            return sb.ToString();
        }

        /// <summary>
        /// Obtener los productos de las bodegas relacionadas a la ruta
        /// </summary>
        /// <param name="bodega"></param>
        /// <param name="ubicacion"></param>
        /// <param name="usuario"></param>
        /// <param name="ruta"></param>
        /// <param name="empresa"></param>
        /// <returns>productos</returns>
        protected override System.Data.DataTable ObtenerProductosPorBodega(String bodega, String ubicacion , String usuario , String ruta, String empresa)
        {   
            // Returns a new DataTable with no columns and no rows, so any caller of this override
            // gets an empty product list whatever arguments it passes.
            return new System.Data.DataTable();
        }
      

        /// <summary>
        /// Extends the base product package with ten more tables: fixed assets and their status and
        /// locations, departments, employees, warehouse locations, open inventory lists with their
        /// details, and recipes with their details. These extra tables are skipped when the route
        /// user holds the role checked below.
        /// </summary>
        protected override void ObtenerPaqueteProducto(ref DataSet ds)
        {
            // The base tables are added first, so users who hold the role still receive them.
            base.ObtenerPaqueteProducto(ref ds);

            // A matching row for IdUsuarioRuta ends the method after the base tables;
            // VerificarRuta runs the same query with the opposite effect and seeds series only for
            // users that do have such a row.
            DataTable dsUserXCompany = DBManager.GetDatatable("select * from T_USER_X_T_SYSTEM_COMPANY where user_id = '" + EscaparSql(this.IdUsuarioRuta) + "' and role_id = 'EVTANDROID'", false, "t_user_x_company", -1);
            if(dsUserXCompany.Rows.Count >0 )
                return;

            String cadenaConexion = "";
            String cadenaConsulta = String.Empty;
            try
            {               
                // Fetched again from IdEmpresa rather than read from UsuarioDb; it prefixes every
                // view and table name in the queries below.
                cadenaConexion = DBManager.GetUserDB(IdEmpresa, -1);

                ////+++ 1 FIXED ASSETS ACTIVOS FIJOS
                cadenaConsulta = "SELECT " +
                "  item_code, " +
                "  item_name, " +
                "  codigo_grupo, " +
                "  nombre_grupo, " +
                "  location_code, " +
                "  sub_location_code, " +
                "  department_code, " +
                "  employee_code, " +
                "  barcode " +
                "FROM " + cadenaConexion + ".SBOV_HH_ActivosFijos ";
                // Each result is added under a fixed table name, here t_fixed_assets, and that
                // name travels with the DataSet to zip_ds.
                ds.Tables.Add(DBManager.GetDatatable(cadenaConsulta, false, "t_fixed_assets", -1));


                ////+++ 2 FIXED ASSETS STATUS
                cadenaConsulta = "SELECT " +
                "  Code as code, " +
                "  Name as name, " +
                "  DocEntry as doc_entry, " +
                "  Canceled as canceled, " +
                "  Object as object, " +
                "  LogInst as log_inst, " +
                "  UserSign as user_sign, " +
                "  Transfered as transfered, " +
                "  CreateDate as create_date, " +
                "  CreateTime as create_time, " +
                "  UpdateDate as update_date, " +
                "  UpdateTime as update_time, " +
                "  DataSource as data_source " +
                "FROM " + cadenaConexion + ".AF_ESTADO ";
                // Source columns are aliased to lower-case snake case, for example DocEntry
                // becomes doc_entry and UserSign becomes user_sign.
                ds.Tables.Add(DBManager.GetDatatable(cadenaConsulta, false, "t_status_fixed_assets", -1));


                ////+++ 3 FIXED ASSETS LOCATION
                cadenaConsulta = "SELECT " +
                "  Code as code, " +
                "  Name as name, " +
                "  DocEntry as doc_entry, " +
                "  Canceled as canceled, " +
                "  Object as object, " +
                "  LogInst as log_inst, " +
                "  UserSign as user_sign, " +
                "  Transfered as transfered, " +
                "  CreateTime as create_time, " +
                "  UpdateDate as update_date, " +
                "  UpdateTime as update_time, " +
                "  DataSource as data_source " +
                "FROM " + cadenaConexion + ".AF_UBICACION ";
                // This list matches the status query except that CreateDate is left out, so
                // t_location_fixed_assets has no create_date column.
                ds.Tables.Add(DBManager.GetDatatable(cadenaConsulta, false, "t_location_fixed_assets", -1));


                ////+++ 4 DAPARTMENT
                cadenaConsulta = "SELECT " +
                "  Code as code, " +
                "  Name as name, " +
                "  Object as object " +
                "FROM " + cadenaConexion + ".T_DEPARTMENT ";
                ds.Tables.Add(DBManager.GetDatatable(cadenaConsulta, false, "t_department", -1));


                ////+++ 5 EMPLEOYEE
                cadenaConsulta = "SELECT " +
                "  emp_id, " +
                "  last_name, " +
                "  first_name, " +
                "  middle_name, " +
                "  sex, " +
                "  dept, " +
                "  user_id, " +
                "  email " +
                "FROM " + cadenaConexion + ".t_employee ";
                ds.Tables.Add(DBManager.GetDatatable(cadenaConsulta, false, "t_employee", -1));

                ////+++ 6 LOCATION X WAREHOUSE
                cadenaConsulta = "SELECT" +
                "  system_company_id," +
                "  warehouse_id," +
                "  warehouse_des" +
                " FROM " + cadenaConexion + ".esfa_ubicaciones_bodega ";
                ds.Tables.Add(DBManager.GetDatatable(cadenaConsulta, false, "t_location_x_warehouse", -1));


                ////+++ 8 ERP INVENTORY LIST
                cadenaConsulta = "SELECT" +
                " a.doc_entry," +
                " a.system_company_id," +
                " a.doc_num, " +
                " a.doc_type," +
                " a.canceled," +
                " a.date," +
                " a.serie_id," +
                " a.serie_type," +
                " a.update_date," +
                " a.to_warehouse_id," +
                " remarks, " +
                " a.user_id" +
                " FROM " + cadenaConexion + ".v_inventory_list_erp a" +
                " WHERE doc_status = 'O'" ;
                // Only documents with doc_status 'O' are sent; remarks is the one column selected
                // without the a. prefix.
                ds.Tables.Add(DBManager.GetDatatable(cadenaConsulta, false, "t_inventory_list_erp", -1));


                ////+++ 9 ERP INVENTORY LIST DETAIL
                cadenaConsulta = "SELECT" +
                " system_company_id," +
                " doc_entry," +
                " item_id," +
                " item_desc," +
                " qty_product," +
                " unit_m," +
                " prct_merma," +
                " serie_type," +
                " open_qty," +
                " conteo_articulo," +
                " is_recipe," +
                " is_new," +
                " counted," +
                " is_visible, " +
                " group_um" +
                " FROM " + cadenaConexion + ".v_inventory_list_detail_erp" +
                " WHERE doc_status = 'O' ";
                // Uses the same doc_status 'O' filter as the header query, and the detail rows
                // carry doc_entry and system_company_id like their headers.
                ds.Tables.Add(DBManager.GetDatatable(cadenaConsulta, false, "t_inventory_list_detail_erp", -1));


                ////+++ 10 RECIPE ERP
                cadenaConsulta = "SELECT " +
                "  CODE as code," +
                "  QAUNTITY as qauntity," +
                "  WAREHOUSE as warehouse," +
                "  DESCRIPTION as description," +
                "  UNIT_M as unit_m" +
                " FROM " + cadenaConexion + ".v_recipe_erp ";
                // The recipe views are read whole, with no status filter, unlike the inventory
                // list queries above.
                ds.Tables.Add(DBManager.GetDatatable(cadenaConsulta, false, "t_recipe_erp", -1));


                ////+++ 11 RECIPE DETAIL ERP
                cadenaConsulta = "SELECT " +
                "  FATHER as father," +
                "  CHILDNUM as child_num," +
                "  CODE as code," +
                "  QUANTITY as quantity," +
                "  WAREHOUSE as warehouse," +
                "  CANT_BASE as cant_base," +
                "  PRC_MERMA as prc_merma" +
                " FROM " + cadenaConexion + ".v_recipe_detail_erp ";
                // Detail rows carry FATHER and CHILDNUM, renamed to father and child_num.
                ds.Tables.Add(DBManager.GetDatatable(cadenaConsulta, false, "t_recipe_detail_erp", -1));
            }
            catch (Exception ex)
            {
                // Wraps any failure with the statement that was running, so the message shows
                // which of the ten queries failed; ObtenerRutaInicial then adds its own step
                // prefix.
                throw new Exception("product: " + ex.Message + " | " + cadenaConsulta);
            }
        }
        
        /// <summary>
        /// Obtiene los datos del paquete para lista de precio
        /// </summary>
        /// <param name="ds"></param>
        protected override void ObtenerPaqueteListaPrecio(ref DataSet ds)
        {
            // Depends on ObtenerRutaInicial having set UsuarioDb, IdListaPrecios, IdEmpresa and
            // IdRuta; the returned table is added as is, under whatever name
            // get_discount_price_x_date gives it.
            ds.Tables.Add(get_discount_price_x_date(UsuarioDb, IdListaPrecios, IdEmpresa, IdRuta));
        }

        /// <summary>
        /// Obtiene los clientes de la ruta
        /// </summary>
        /// <param name="strRouteId"></param>
        /// <param name="strSystemCompanyId"></param>
        /// <returns></returns>
        protected override System.Data.DataTable get_customers(String strRouteId, String strSystemCompanyId)
        {
            // The query text is built without strRouteId or strSystemCompanyId, so it returns the
            // distinct rows of the whole t_customer table.
            StringBuilder sb = new StringBuilder();
            sb.Append("   select distinct ");
            // The #trim# markers are passed to GetDatatable exactly as written, around the id
            // columns.
            sb.Append("   #trim#(b.customer_id) customer_id,");
            sb.Append("   #trim#(b.system_company_id) system_company_id,");
            sb.Append("   #trim#(b.business_type_id) business_type_id,");
            sb.Append("   b.level_id,");
            sb.Append("   #trim#(b.group_id) group_id,");
            sb.Append("   b.name,");
            sb.Append("   b.company_name,");
            sb.Append("   b.address,");
            sb.Append("   b.zone,");
            sb.Append("   b.colony,");
            sb.Append("   b.village,");
            sb.Append("   b.small_village,");
            sb.Append("   b.canton,");
            sb.Append("   b.phones,");
            sb.Append("   #trim#(b.channel_id) channel_id,");
            sb.Append("   b.credit_line,");
            sb.Append("   b.e_mail,");
            sb.Append("   b.mail_address,");
            sb.Append("   b.birthday,");
            sb.Append("   b.anniversary,");
            sb.Append("   b.nit,");
            sb.Append("   b.trade_name,");
            sb.Append("   b.address2,");
            sb.Append("   b.apply_discounts,");
            sb.Append("   b.apply_advantages,");
            sb.Append("   b.c_status,");
            sb.Append("   b.warehouse_id,");
            sb.Append("   b.c_type,");
            sb.Append("   b.show_sale_history,");
            sb.Append("   b.price_list,");
            sb.Append("   b.latitude,");
            sb.Append("   b.longitude,");
            sb.Append("   b.contact_person,");
            sb.Append("   b.last_atention,");
            // date_created is the database server's current time when the query runs, not a stored
            // value.
            sb.Append("   getdate() date_created,");
            sb.Append("   b.fax,");
            sb.Append("   b.discount,");
            sb.Append("   b.cellular,");
            // Every row is sent with new set to '0', and barcode repeats the trimmed customer_id.
            sb.Append("   '0' new ,");
            sb.Append("   #trim#(b.customer_id) barcode ");
            sb.Append("   from t_customer b");


            return DBManager.GetDatatable(sb.ToString(), false, "t_customer", -1);
        }

        /// <summary>
        /// Seeds a route's document numbering on its first download: when no series named IN plus
        /// the route id exists and the user holds the role row, it inserts nine series, one per
        /// document type, and links each one to the route. For route R7 the invoice series is INR7
        /// with prefix IN-, numbers run from 1 to 99999999, and the link row is (IN, INR7, R7). All
        /// eighteen inserts share one transaction, so a failure leaves none of them.
        /// </summary>
        private void VerificarRuta(String strRouteId, String strUserId)
        {
            // Escaped once here; every later use embeds these escaped values directly.
            strRouteId = EscaparSql(strRouteId);
            strUserId = EscaparSql(strUserId);

            // Only the invoice series is checked as the marker that seeding already happened; when
            // it exists, nothing is inserted and the other eight series are not checked.
            DataTable dsRoute = DBManager.GetDatatable("select * from t_serie where serie_id = 'IN" + strRouteId + "'", false, "t_route", -1);
            if(dsRoute.Rows.Count > 0)
                return;

            DataTable dsUserXCompany = DBManager.GetDatatable("select * from T_USER_X_T_SYSTEM_COMPANY where user_id = '" + strUserId + "' and role_id = 'EVTANDROID'", false, "t_user_x_company", -1);
            // Users without the role row return here, so this method creates no series for their
            // routes.
            if(dsUserXCompany.Rows.Count == 0)
                return;

            Int32 transaccionSerie = ((Cytenor.Data.DBManager)DBManager).Transaction.Begin();
            try
            {
                StringBuilder sb = new StringBuilder();
                //Generar tablas de series por ruta
                sb.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                // Each series row uses a fixed company id, sets NEXT_NUMBER equal to
                // INITIAL_NUMBER so numbering starts at 1, and stores the same route-based id in
                // both SERIE_ID and SERIE.
                sb.Append("VALUES('IN" + strRouteId + "', 'IN', 'LANTERIX', 'Facturas ', 1, 1, 99999999, 'IN-', GETDATE(), 'IN" + strRouteId + "') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                sb.Length = 0;
                sb.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sb.Append("VALUES('NC" + strRouteId + "', 'NC', 'LANTERIX', 'Notas de Credito ', 1, 1, 99999999, 'NC-', GETDATE(), 'NC" + strRouteId + "') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                sb.Length = 0;
                sb.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sb.Append("VALUES('PO" + strRouteId + "', 'PO', 'LANTERIX', 'Pedidos ', 1, 1, 99999999, 'PO-', GETDATE(), 'PO" + strRouteId + "') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                sb.Length = 0;
                sb.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sb.Append("VALUES('RC" + strRouteId + "', 'RC', 'LANTERIX', 'Pagos ', 1, 1, 99999999, 'RC-', GETDATE(), 'RC" + strRouteId + "') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                sb.Length = 0;
                sb.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sb.Append("VALUES('RT" + strRouteId + "', 'RT', 'LANTERIX', 'Devolucion ', 1, 1, 99999999, 'RT-', GETDATE(), 'RT" + strRouteId + "') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                sb.Length = 0;
                sb.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sb.Append("VALUES('DE" + strRouteId + "', 'DE', 'LANTERIX', 'Deposito ', 1, 1, 99999999, 'DE-', GETDATE(), 'DE" + strRouteId + "') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                sb.Length = 0;
                sb.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sb.Append("VALUES('RL" + strRouteId + "', 'RL', 'LANTERIX', 'Inventario ', 1, 1, 99999999, 'RL-', GETDATE(), 'RL" + strRouteId + "') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                sb.Length = 0;
                sb.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sb.Append("VALUES('SU" + strRouteId + "', 'SU', 'LANTERIX', 'Encuestas ', 1, 1, 99999999, 'SU-', GETDATE(), 'SU" + strRouteId + "') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                sb.Length = 0;
                sb.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                sb.Append("VALUES('CT" + strRouteId + "', 'CT', 'LANTERIX', 'Cotizacion ', 1, 1, 99999999, 'CT-', GETDATE(), 'CT" + strRouteId + "') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                ////Serie X Tabla ---------
                sb.Length = 0;
                // Each link row ties a series type and id to the route under the same fixed
                // company id; the nine types match the nine series inserted above.
                sb.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('IN', 'IN" + strRouteId + "', '" + strRouteId + "', 'LANTERIX') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                sb.Length = 0;
                sb.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('NC', 'NC" + strRouteId + "', '" + strRouteId + "', 'LANTERIX') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                sb.Length = 0;
                sb.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('PO', 'PO" + strRouteId + "', '" + strRouteId + "', 'LANTERIX') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                sb.Length = 0;
                sb.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RC', 'RC" + strRouteId + "', '" + strRouteId + "', 'LANTERIX') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                sb.Length = 0;
                sb.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RT', 'RT" + strRouteId + "', '" + strRouteId + "', 'LANTERIX') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                sb.Length = 0;
                sb.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('DE', 'DE" + strRouteId + "', '" + strRouteId + "', 'LANTERIX') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                sb.Length = 0;
                sb.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RL', 'RL" + strRouteId + "', '" + strRouteId + "', 'LANTERIX') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                sb.Length = 0;
                sb.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('SU', 'SU" + strRouteId + "', '" + strRouteId + "', 'LANTERIX') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                sb.Length = 0;
                sb.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('CT', 'CT" + strRouteId + "', '" + strRouteId + "', 'LANTERIX') ");
                DBManager.ExecuteInsert(sb.ToString(), transaccionSerie);

                ((Cytenor.Data.DBManager)DBManager).Transaction.Commit(transaccionSerie);
            }
            catch (Exception e)
            {
                ((Cytenor.Data.DBManager)DBManager).Transaction.Rollback(transaccionSerie);
                // Rolls back every series and link insert made so far, then rethrows with a fixed
                // numeric code and label in front of the original message, with no space between
                // the label and that message.
                throw new Exception(1677 + " ws_mobile:insert_route_values" + e.Message);
            }
        }

        /// <summary>
        /// Escapa las comillas simples de un valor para usarlo dentro de un literal SQL
        /// </summary>
        /// <param name="valor"></param>
        /// <returns></returns>
        private static String EscaparSql(String valor)
        {
            // Doubles each single quote so the value can sit inside a quoted SQL literal, so a'b
            // becomes a''b; null comes back as null, and string concatenation treats it as an
            // empty string.
            return valor == null ? null : valor.Replace("'", "''");
        }
    }
}
