/*
 * Builds the data packages a mobile route device downloads when it syncs, and stores the stock
 * requisitions it sends, by extending WsEsfa3. Each Obtener* override appends DataTables to the
 * caller's DataSet, using SQL text built from the current route and company values and run through
 * DBManager; several of them also write a sync log entry. Promotions come from one of two query
 * families: view-based vw_* builders for routes listed in t_old_promo_route, and table-based
 * overrides for every other route. Every dependent promotion query nests the promotion list as a
 * derived table, so conditions and actions stay tied to the same promotions. The send_stock_req
 * web method unpacks a zipped DataSet and writes a requisition header and its lines inside one
 * transaction.
 */
using Cytenor.Application.eSFA.Bizz;
using Cytenor.Application.eSFA.Data;
using System;
using System.Linq;
using System.Web;
using System.Web.Services;
using Cytenor;
using System.Data;
using System.Text;
using System.Data.SqlClient;
using System.Globalization;
using System.Threading;
using System.Configuration;
using mdl_invoicing_bo;
using System.Web.Configuration;
using System.DirectoryServices.AccountManagement;

namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// Route, company, warehouse and user ids (IdRuta, IdEmpresa, IdBodega, IdUsuarioRuta,
    /// UsuarioDb) are inherited members that the package builders read directly instead of taking
    /// as arguments, so every table reflects the values those members hold at call time.
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3Ixdenex : WsEsfa3
    {
        /// <summary>
        /// Appends the filter package tables in a fixed order. The sync log entry is written after
        /// the first six tables, so a failure in one of the last four still leaves a logged sync.
        /// DataSet.Tables.Add throws if ds already holds a table with the same name, so each
        /// builder here has to return a table with its own name.
        /// </summary>
        protected override void ObtenerPaqueteFiltros(ref DataSet ds)
        {
            ds.Tables.Add(get_non_sale_reasons(IdEmpresa));         // Obtengo motivos NO venta de la empresa en cuestion.
            ds.Tables.Add(get_print_x_route(IdRuta, IdEmpresa));    // Obtengo configuración de impresion x ruta..
            ds.Tables.Add(get_business_type(IdEmpresa));            // Obtener TIPOs de NEGOCIO
            ds.Tables.Add(DarSincronizacionAutomatica(IdEmpresa));
            ds.Tables.Add(ObtenerListaDeTareas());
            ds.Tables.Add(ObtenerTareas());
            // Logging sits between the two groups of tables, so the entry records that the first
            // group was built, not the whole package.
            GrabarBitacoraSync("obtenerPaqueteFiltros", "Filtros", "D");

            ds.Tables.Add(ObtenerValidacionesFinDeDia());
            ds.Tables.Add(ObtenerFormatosDeImpresion());
            ds.Tables.Add(ObtenerConfiguracionesXRuta());

            ds.Tables.Add(get_files_to_view());
        }

        /// <summary>
        /// Returns the configuration that applies to the route: t_config rows whose item_id has no
        /// route override, unioned with the route's own T_CONFIG_X_ROUTE rows, so a route value
        /// replaces the company value item by item. Example: t_config holds A=1 and B=2 and the
        /// route holds B=5, so the result is A=1 and B=5. The result table is named t_config, and
        /// the log entry is written before the query runs.
        /// </summary>
        protected DataTable ObtenerConfiguracionesXRuta()
        {
            StringBuilder SQL = new StringBuilder();
            SQL.Append("SELECT TC.system_company_id, TC.item_id, ");
            //Si el campo item_id es GF se deberá validar la serie y obtener el REMARK
            //en vez de obtener el valor de la Config de la empresa
            //Si el remark es null entonces se deberá enviar un 1
            SQL.Append("CASE WHEN TC.item_id = 'GF_Establecimiento' Then ");
            // Only for GF_Establecimiento, the value is the REMARK of the route's serie of type
            // 'IN', or '1' when that REMARK is null. Being a scalar subquery, it yields NULL when
            // the route has no such serie, and SQL Server raises an error if it returns more than
            // one row. This swap applies only in the t_config branch, so a route-level
            // GF_Establecimiento row wins over it.
            SQL.Append("(select isnull(ts.REMARK, '1') from ");
            SQL.Append("T_SERIE_X_T_ROUTE tsr ");
            SQL.Append("inner join T_SERIE ts on tsr.SERIE_ID = ts.SERIE_ID and tsr.SERIE_TYPE = ts.SERIE_TYPE ");
            SQL.Append("where  tsr.ROUTE_ID = '" + IdRuta + "' and tsr.SERIE_TYPE = 'IN') ");
            SQL.Append("else TC.value end AS[value] ");
            SQL.Append("FROM t_config TC ");
            SQL.Append("WHERE item_id NOT IN ");
            SQL.Append("(SELECT ITEM_ID FROM T_CONFIG_X_ROUTE WHERE ROUTE_ID = '" + IdRuta + "') ");
            // UNION also drops rows that are exact duplicates. The output column names come from
            // the first select, which is why that select carries the [value] alias.
            SQL.Append("UNION ");
            SQL.Append("SELECT SYSTEM_COMPANY_ID, ITEM_ID, [VALUE] ");
            SQL.Append("FROM T_CONFIG_X_ROUTE ");
            SQL.Append("WHERE ROUTE_ID = '" + IdRuta + "' ");
            GrabarBitacoraSync("obtenerConfigXRuta", "Configuraciones", "D");
            return DBManager.GetDatatable(SQL.ToString(), false, "t_config", -1);
        }

        /// <summary>
        /// Keeps everything the base route package adds and appends the latest password-change
        /// record for the route's user after it.
        /// </summary>
        protected override void ObtenerPaqueteRuta(ref DataSet ds)
        {
            base.ObtenerPaqueteRuta(ref ds);
            ds.Tables.Add(get_password_log(IdUsuarioRuta));
        }

        /// <summary>
        /// Returns at most one row: the newest t_password_log entry owned by the user, because of
        /// TOP 1 with date_time descending. Each returned row gets a constant 'Y' sync column. A
        /// user with no entries yields an empty table named t_password_log.
        /// </summary>
        private DataTable get_password_log(string idUsuarioRuta)
        {
            StringBuilder SQL = new StringBuilder();
            SQL.Append("select top 1 ");
            SQL.Append("doc_entry, ");
            SQL.Append("system_company_id, ");
            SQL.Append("login_user_id, ");
            SQL.Append("owner_user_id, ");
            SQL.Append("date_time, ");
            SQL.Append("old_password, ");
            SQL.Append("new_password, ");
            SQL.Append("'Y' as sync ");
            SQL.Append("from t_password_log where owner_user_id = '" + idUsuarioRuta + "' ");
            SQL.Append("order by date_time desc ");
            return DBManager.GetDatatable(SQL.ToString(), false, "t_password_log", -1);
        }

        /// <summary>
        /// Lists the companies linked to the current route. The string that ObtenerEmpresasXRuta
        /// builds from IdRuta and the given company id is pasted between the IN parentheses as is,
        /// so it has to already be a valid SQL list of ids. The #trim# token is passed through to
        /// DBManager untouched.
        /// </summary>
        protected override DataTable get_system_company(string strSystemCompanyId)
        {
            string sql = "";

            sql += "  select ";
            sql += "  #trim#(system_company_Id) system_company_Id, level_id, group_id, ";
            sql += "  description, expiration_day, password_length";
            sql += "  from t_system_company";
            sql += " where system_company_Id in (" + ObtenerEmpresasXRuta(IdRuta, strSystemCompanyId) + ")";

            return DBManager.GetDatatable(sql, false, "t_system_company", -1);
        }

        /// <summary>
        /// Fills the product package step by step. Each step's exception is rethrown as a new
        /// Exception whose message starts with the step name, so the caller can tell which query
        /// failed. The first failure stops the method and leaves in ds the tables added before it.
        /// The sync log entry is written only when every step succeeded.
        /// </summary>
        protected override void ObtenerPaqueteSoloProductos(ref DataSet ds)
        {
            try
            {
                // Products are read for the user database, price list, location and warehouse held
                // in the inherited members.
                ds.Tables.Add(get_item(UsuarioDb, IdListaPrecios, Ubicacion, IdBodega)); //Obtengo los productos
            }
            catch (Exception ex)
            {
                throw new Exception("get_item:" + ex.Message);
            }

            try
            {
                ds.Tables.Add(get_units(UsuarioDb));        // Obtengo los diferentes tipos de unidades.
            }
            catch (Exception ex)
            {
                throw new Exception("get_units:" + ex.Message);
            }

            try
            {
                ds.Tables.Add(get_part_unit_conv(UsuarioDb)); // Obtengo las conversiones entre unidades x producto.
            }
            catch (Exception ex)
            {
                throw new Exception("get_part_unit_conv:" + ex.Message);
            }

            try
            {
                ds.Tables.Add(get_min_stock(IdRuta, IdEmpresa));    // Obtengo las cantidades mínimas que se deben llevar x ruta.
            }
            catch (Exception)
            {
                throw new Exception("get_min_stock");
            }

            try
            {
                // Series are read for the warehouse and company, not for the route.
                ds.Tables.Add(DarSeriesXBodega(IdBodega, IdEmpresa));
            }
            catch (Exception ex)
            {
                throw new Exception("DarSeriesXBodega:" + ex.Message);
            }


            try
            {
                // Item priorities come from an inline query with no route or company filter, so
                // every row of t_item_priority is sent.
                string sql = "select item_id, priority from t_item_priority";
                ds.Tables.Add(DBManager.GetDatatable(sql, false, "t_item_priority", -1));
            }
            catch (Exception ex)
            {
                throw new Exception("get_item_priority:" + ex.Message);
            }

            GrabarBitacoraSync("obtenerPaqueteProducto", "Productos", "D");

        }

        /// <summary>
        /// Picks the promotion source per route. A route with a row in t_old_promo_route gets the
        /// view-based vw_* tables. Any other route gets the table-based set plus combos, date
        /// discounts and the tables from ObtenerNuevoSetPromos. Both branches name their main
        /// tables the same way (t_promo, t_condition_group, t_action_group and so on), so the
        /// device receives the same table names either way.
        /// </summary>
        protected override void ObtenerPaquetePromo(ref DataSet ds)
        {
            // GetString returns the matching route_id. A null or empty result means the route is
            // not listed, and control falls to the table-based branch.
            string idRutaViejasPromos = DBManager.GetString("select route_id from t_old_promo_route where route_id = '" + IdRuta + "'", -1);
            if (!string.IsNullOrEmpty(idRutaViejasPromos))
            {
                // Each vw_* call rebuilds the nested promotion list itself, so these seven tables
                // all describe the same set of promotions active today.
                ds.Tables.Add(vw_get_promo(IdRuta, IdEmpresa));
                ds.Tables.Add(vw_get_conditions(IdRuta, IdEmpresa));
                ds.Tables.Add(vw_get_condition_group_det(IdRuta, IdEmpresa));
                ds.Tables.Add(vw_get_actions(IdRuta, IdEmpresa));
                ds.Tables.Add(vw_get_actions_group_det(IdRuta, IdEmpresa));
                ds.Tables.Add(vw_get_promo_x_customer(IdRuta, IdEmpresa));
                ds.Tables.Add(vw_get_promo_x_route(IdRuta, IdEmpresa));
                GrabarBitacoraSync("obtenerPaquetePromo", "Promociones", "D");
            }
            else
            {
                // Table-based counterparts of the vw_* calls above, in the same order and with the
                // same table names.
                ds.Tables.Add(get_promo(IdRuta, IdEmpresa));
                ds.Tables.Add(get_conditions(IdRuta, IdEmpresa));
                ds.Tables.Add(get_condition_group_det(IdRuta, IdEmpresa));
                ds.Tables.Add(get_actions(IdRuta, IdEmpresa));
                ds.Tables.Add(get_actions_group_det(IdRuta, IdEmpresa));
                ds.Tables.Add(get_promo_x_customer(IdRuta, IdEmpresa));
                ds.Tables.Add(get_promo_x_route(IdRuta, IdEmpresa));
                //Combos
                try
                {
                    StringBuilder SQL = new StringBuilder();
                    SQL.Append(" SELECT SYSTEM_COMPANY_ID, COMBO_ID, INCLUSIVE, TYPE, QUANTITY, AMOUNT FROM T_PROMO_COMBO");
                    ds.Tables.Add(DBManager.GetDatatable(SQL.ToString(), false, "t_promo_combo", -1));
                    // Setting Length to zero empties the builder, so the next statement does not
                    // carry the previous text.
                    SQL.Length = 0;
                    SQL.Append("SELECT COMBO_ID, ITEM_ID, QUANTITY, AMOUNT, TYPE FROM T_PROMO_COMBO_DETAIL");
                    ds.Tables.Add(DBManager.GetDatatable(SQL.ToString(), false, "t_promo_combo_detail", -1));

                    //Descuentos por fecha
                    string serpro = DBManager.GetUserDB(IdEmpresa, -1);
                    SQL.Length = 0;

                    // T_DATES_DISCOUNT is read under the prefix that GetUserDB returns for the
                    // company. A row applies either to a customer served by the route or to the
                    // route id itself used as CARD_CODE. It is kept when today falls inside its
                    // range or when the range starts later. Example: on day 10 a 5–8 range is
                    // dropped, while 8–12 and 15–20 are kept.
                    SQL.Append("SELECT [ITEM_CODE] ,[CARD_CODE] ,[PRICE] ");
                    SQL.Append("      ,[DISCOUNT] ,[DISC_TYPE] ,[FROM_DATE] ");
                    SQL.Append("      ,[TO_DATE] ,[LINE_NUM] ");
                    SQL.Append("  FROM " + serpro + ".[T_DATES_DISCOUNT] ");
                    SQL.Append("  WHERE ( CARD_CODE IN ");
                    SQL.Append("  (select distinct CUSTOMER_ID from T_CUSTOMERS_X_T_ROUTE where ROUTE_ID='" + IdRuta + "' ) ");
                    SQL.Append("  OR CARD_CODE = '" + IdRuta + "' ) ");
                    SQL.Append("  AND ( CAST(GETDATE() AS DATE) BETWEEN FROM_DATE AND TO_DATE ");
                    SQL.Append("  OR FROM_DATE> CAST(GETDATE() AS DATE) ) ");
                    ds.Tables.Add(DBManager.GetDatatable(SQL.ToString(), false, "T_DATES_DISCOUNT", -1));
                }
                catch (Exception)
                {
                }

                // The log entry is written before ObtenerNuevoSetPromos adds its tables, so a
                // failure there happens after the sync is already logged.
                GrabarBitacoraSync("obtenerPaquetePromo", "Promociones", "D");
                ObtenerNuevoSetPromos(ref ds);
            }
        }

        /// <summary>
        /// Obtiene la sintaxis en SQL para poder tener una busqueda de Promociones con clientes
        /// </summary>
        /// <param name="strRouteId">Id de la ruta</param>
        /// <param name="strsystemCompanyId">empresa</param>
        /// <param name="blnIncludCustomers">Desea incluir los clientes</param>
        /// <returns>Retorna la sintaxis</returns>
        private string vw_get_sql_promo_select(string strRouteId, string strsystemCompanyId, bool blnIncludCustomers = false)
        {
            // Builds the promotion list that every vw_* query uses. Three UNION branches pick
            // promotions active today that are assigned to the route's channel, to the route's
            // group and level, or directly to the route. With blnIncludCustomers, a fourth branch
            // adds promotions assigned to the route's customers. UNION removes duplicates, so a
            // promotion matched by both channel and route appears once.
            StringBuilder SQL = new StringBuilder();

            SQL.Append(" select #trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.radom,   a.description, a.name, a.start_date,   a.end_date, a.show_reminder, a.message,   a.type_2, a.exclusive  from vw_t_promo a, vw_t_promo_x_t_channel  b, t_route c");

            SQL.Append(" where ");
            SQL.Append(" a.system_company_Id = b.system_company_Id");
            SQL.Append(" and a.promo_id = b.promo_id");
            SQL.Append(" and b.channel_id = c.channel_id");
            SQL.Append(" and b.system_company_Id = c.system_company_Id");
            // DarFechaActual's text is pasted into the query, and each branch repeats it so every
            // source is limited to promotions whose start and end dates enclose it.
            SQL.Append(" and  " + DarFechaActual() + " between a.start_date and a.end_date");
            SQL.Append(" and c.route_id='");
            SQL.Append(strRouteId);
            SQL.Append("'");
            SQL.Append(" and c.system_company_Id ='");
            SQL.Append(strsystemCompanyId);
            SQL.Append("'");

            SQL.Append(" union  ");

            SQL.Append(" select #trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.radom,   a.description, a.name, a.start_date,   a.end_date, a.show_reminder, a.message,   a.type_2, a.exclusive from vw_t_promo a, vw_t_promo_x_t_group  b, t_route c");

            SQL.Append(" where ");
            SQL.Append(" a.system_company_Id = b.system_company_Id");
            SQL.Append(" and a.promo_id = b.promo_id");
            SQL.Append(" and b.group_id = c.group_id");
            SQL.Append(" and b.level_id = c.level_id");
            SQL.Append(" and b.system_company_Id = c.system_company_Id");
            SQL.Append(" and  " + DarFechaActual() + " between a.start_date and a.end_date");
            SQL.Append(" and c.route_id ='");
            SQL.Append(strRouteId);
            SQL.Append("'");
            SQL.Append(" and c.system_company_Id ='");
            SQL.Append(strsystemCompanyId);
            SQL.Append("'");

            SQL.Append(" union ");

            SQL.Append(" select #trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.radom,   a.description, a.name, a.start_date,   a.end_date, a.show_reminder, a.message,   a.type_2, a.exclusive from vw_t_promo a, vw_t_promo_x_t_route  b");

            SQL.Append(" where ");
            SQL.Append(" a.system_company_Id = b.system_company_Id");
            SQL.Append(" and a.promo_id = b.promo_id");
            SQL.Append(" and  " + DarFechaActual() + " between a.start_date and a.end_date");
            SQL.Append(" and b.route_id ='");
            SQL.Append(strRouteId);
            SQL.Append("'");
            SQL.Append(" and b.system_company_Id ='");
            SQL.Append(strsystemCompanyId);
            SQL.Append("'");

            // The customer branch is given the same column list as the other three branches,
            // because UNION needs matching columns in every branch.
            if (blnIncludCustomers)
            {

                SQL.Append(" union ");

                SQL.Append(vw_get_sql_promo_x_cust_select(strRouteId, strsystemCompanyId, "#trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.radom,   a.description, a.name, a.start_date,   a.end_date, a.show_reminder, a.message,   a.type_2, a.exclusive  "));
            }


            return SQL.ToString();
        }

        /// <summary>
        /// Metodo que genera las promociones suscritas por la empresa, con los filtros aplicados
        /// </summary>
        /// <param name="strRouteId">Id de la ruta</param>
        /// <param name="strsystemCompanyId">id de la empresa</param>
        /// <returns>Retorna una tabla generada exclusivamente para traer dicho requerimiento</returns>
        private DataTable vw_get_promo(string strRouteId, string strsystemCompanyId)
        {
            // Returns the promotion list with the customer branch included, named t_promo like the
            // table-based version.
            return DBManager.GetDatatable(vw_get_sql_promo_select(strRouteId, strsystemCompanyId, true), false, "t_promo", -1);
        }

        /// <summary>
        /// Lists only direct route assignments of promotions active today. Unlike
        /// get_promo_x_route, it has no branch for groups.
        /// </summary>
        private DataTable vw_get_promo_x_route(string strRouteId, string strsystemCompanyId)
        {
            StringBuilder SQL = new StringBuilder();

            SQL.Append(" SELECT  A.system_company_Id, A.PROMO_ID, A.ROUTE_ID FROM vw_T_PROMO_X_T_ROUTE A , vw_T_PROMO  B  ");
            SQL.Append(" where a.system_company_Id ='");
            SQL.Append(strsystemCompanyId);
            SQL.Append("'");
            SQL.Append(" and  a.ROUTE_ID = '");
            SQL.Append(strRouteId);
            SQL.Append("'");
            SQL.Append(" and a.system_company_Id = b.system_company_Id and a.promo_id = b.promo_id ");
            SQL.Append("  and " + DarFechaActual() + " between B.start_date and B.end_date ");

            return DBManager.GetDatatable(SQL.ToString(), false, "t_promo_x_t_route", -1);

        }

        private string vw_get_sql_conditions_select(string strRouteId, string strSystemCompanyId)
        {
            // Returns, as text, the condition groups of the promotions picked by
            // vw_get_sql_promo_select, which is nested as derived table b. The view-side ids are
            // trimmed so that padded values still equal the ids that b already trimmed.
            StringBuilder SQL = new StringBuilder();

            SQL.Append("  select");
            SQL.Append("  a.condition_group_id, #trim#(a.system_company_Id) system_company_Id, #trim#(a.promo_id) promo_id, a.description, a.group_type");
            SQL.Append("  from vw_t_condition_group a , (");
            SQL.Append(vw_get_sql_promo_select(strRouteId, strSystemCompanyId, true));
            SQL.Append(") b ");
            SQL.Append("  where #trim#(a.system_company_Id) = b.system_company_Id ");
            SQL.Append("  and  #trim#(a.promo_id) = b.promo_id ");
            SQL.Append("  and " + DarFechaActual() + " between start_date and end_date ");

            return SQL.ToString();


        }

        private DataTable vw_get_conditions(string strRouteId, string strSystemCompanyId)
        {
            return DBManager.GetDatatable(vw_get_sql_conditions_select(strRouteId, strSystemCompanyId), false, "t_condition_group", -1);
        }

        private DataTable vw_get_condition_group_det(string strRouteId, string strSystemCompanyId)
        {
            // Uses the same derived-table join as the conditions query and returns every condition
            // line of the listed promotions. The full promotion list is rebuilt inside this
            // statement rather than shared with the other calls.
            StringBuilder SQL = new StringBuilder();

            SQL.Append(" select ");
            SQL.Append(" #trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.condition_group_id, ");
            SQL.Append(" a.line_number, #trim#(a.condition_type_id) condition_type_id, #trim#(a.item_id) item_id, ");
            SQL.Append(" a.item_type, a.value, a.min_value, ");
            SQL.Append(" a.max_value, a.item_level, #trim#(a.item_description) item_description, ");
            SQL.Append(" #trim#(a.family_id) family_id, a.flovor_id, #trim#(a.brand_id) brand_id, ");
            SQL.Append(" a.family_description, a.flavor_description, a.brand_description");
            SQL.Append(" from vw_t_condition_group_detail a , (");
            SQL.Append(vw_get_sql_promo_select(strRouteId, strSystemCompanyId, true));
            SQL.Append(") b ");
            SQL.Append("  where #trim#(a.system_company_Id) = b.system_company_Id ");
            SQL.Append("  and  #trim#(a.promo_id) = b.promo_id ");
            SQL.Append("  and " + DarFechaActual() + " between start_date and end_date ");

            return DBManager.GetDatatable(SQL.ToString(), false, "t_condition_group_detail", -1);

        }

        private DataTable vw_get_actions(string strRouteId, string strSystemComapanyId)
        {
            // Action groups of the listed promotions. The condition_group_id column is kept so
            // each action can be tied to the condition group that triggers it.
            StringBuilder SQL = new StringBuilder();

            SQL.Append("  select");
            SQL.Append("  #trim#(a.system_company_Id) system_company_Id, #trim#(a.promo_id) promo_id, a.action_group_id, a.condition_group_id, a.description");
            SQL.Append("  from vw_t_action_group a ,(");
            SQL.Append(vw_get_sql_promo_select(strRouteId, strSystemComapanyId, true));
            SQL.Append(") b ");
            SQL.Append("  where #trim#(a.system_company_Id) = b.system_company_Id ");
            SQL.Append("  and  #trim#(a.promo_id) = b.promo_id ");
            SQL.Append("  and " + DarFechaActual() + " between start_date and end_date ");

            return DBManager.GetDatatable(SQL.ToString(), false, "t_action_group", -1); ;

        }

        private DataTable vw_get_actions_group_det(string strRouteId, string strSystemCompanyId)
        {
            // Action lines of the listed promotions, with the same descriptive columns as the
            // condition lines plus plus_value.
            StringBuilder SQL = new StringBuilder();

            SQL.Append("  select");
            SQL.Append("  #trim#(a.promo_id) promo_id,");
            SQL.Append("  #trim#(a.system_company_Id) system_company_Id,");
            SQL.Append("  a.action_group_id,");
            SQL.Append("  a.line_number,");
            SQL.Append("  #trim#(a.action_type_id) action_type_id,");
            SQL.Append("  #trim#(a.item_id) item_id,");
            SQL.Append("  a.item_type,");
            SQL.Append("  a.value,");
            SQL.Append("  a.min_value,");
            SQL.Append("  a.max_value,");
            SQL.Append("  a.item_level,");
            SQL.Append("  #trim#(a.item_description) item_description,");
            SQL.Append("  #trim#(a.family_id) family_id,");
            SQL.Append("  #trim#(a.flavor_id) flavor_id,");
            SQL.Append("  #trim#(a.brand_id) brand_id,");
            SQL.Append("  a.family_description,");
            SQL.Append("  a.flavor_description,");
            SQL.Append("  a.brand_description,");
            SQL.Append("  a.plus_value");
            SQL.Append("  from vw_t_action_group_detail a ,( ");
            SQL.Append(vw_get_sql_promo_select(strRouteId, strSystemCompanyId, true));
            SQL.Append(" ) b ");
            SQL.Append("  where #trim#(a.system_company_Id) = b.system_company_Id ");
            SQL.Append("  and  #trim#(a.promo_id) = b.promo_id ");
            SQL.Append("  and " + DarFechaActual() + " between start_date and end_date ");

            return DBManager.GetDatatable(SQL.ToString(), false, "t_action_group_detail", -1);

        }

        /// <summary>
        /// Metodo que retorna una sintaxis SQL para obtener la agrupación de promociones simples para clientes
        /// </summary>
        /// <param name="strRouteId">Id de la ruta</param>
        /// <param name="strSystemCompanyId">Id de la empresa</param>
        /// <param name="strTable">Tabla temporal de la promo</param>
        /// <returns>Retorna sintaxis SQL</returns>
        private string vw_get_sql_promo_x_cust_select(string strRouteId, string strSystemCompanyId, string strTable)
        {
            // strTable is the select column list, not a table name. vw_get_sql_promo_select passes
            // the promotion columns, while vw_get_promo_x_customer passes company, promotion and
            // customer ids. DISTINCT turns a promotion shared by several of the route's customers
            // into a single row. The company filter is an IN over ObtenerEmpresasXRuta, so
            // customer links from any company tied to the route count.
            StringBuilder strSQL = new StringBuilder();

            strSQL.Append(" select distinct ");
            strSQL.Append(strTable);
            strSQL.Append(" from vw_t_promo a, vw_t_promo_x_t_customer b, t_customers_x_t_route c");
            strSQL.Append(" where a.promo_id = b.promo_id");
            strSQL.Append(" and a.system_company_Id = b.system_company_Id");
            strSQL.Append(" and b.system_company_Id2 = c.system_company_Id");
            strSQL.Append(" and b.customer_id = c.customer_id");
            strSQL.Append(" and c.route_id = '");
            strSQL.Append(strRouteId);
            strSQL.Append("'");
            strSQL.Append(string.Format(" and c.system_company_Id IN ({0}) ", ObtenerEmpresasXRuta(strRouteId, strSystemCompanyId)));

            return strSQL.ToString();
        }

        /// <summary>
        /// Retorna tabla DT promo_By cliente
        /// </summary>
        /// <param name="strRouteId"></param>
        /// <param name="strSystemCompanyId"></param>
        /// <returns></returns>
        private DataTable vw_get_promo_x_customer(string strRouteId, string strSystemCompanyId)
        {
            // Returns one row per promotion and customer pair for the route's customers, named
            // t_promo_x_t_customer.
            return DBManager.GetDatatable(vw_get_sql_promo_x_cust_select(strRouteId, strSystemCompanyId, "#trim#(b.system_company_Id) system_company_Id, #trim#(b.promo_id) promo_id, #trim#(b.customer_id) customer_id"), false, "t_promo_x_t_customer", -1);
        }

        protected override string get_sql_promo_x_cust_select(string strRouteId, string strSystemCompanyId, string strTable)
        {
            // Table-based counterpart of the customer select, limited to one company and to
            // promotions active today. $1 and $2 are markers for an optional approval join. When
            // the ApprovedPromosOnly app setting is exactly "Y", they become a join to
            // T_PROMO_APPROVE_STATUS and a filter on APPROVED = 1; otherwise they are removed.
            StringBuilder strSQL = new StringBuilder();

            strSQL.AppendLine(" select distinct ");
            strSQL.AppendLine(strTable);
            strSQL.AppendLine(" from t_promo a, t_promo_x_t_customer b, t_customers_x_t_route c $1");
            strSQL.AppendLine(" where a.promo_id = b.promo_id");
            strSQL.AppendLine(" and a.system_company_Id = b.system_company_Id");
            strSQL.AppendLine(" and b.system_company_Id2 = c.system_company_Id");
            strSQL.AppendLine(" and b.customer_id = c.customer_id");
            strSQL.AppendLine(" and  " + DarFechaActual() + " between a.start_date and a.end_date");
            strSQL.AppendLine(" and c.route_id = '" + strRouteId + "'");
            strSQL.AppendLine(" and c.system_company_Id = '" + strSystemCompanyId + "' $2");

            // The comparison is exact and case-sensitive, so "y", "Yes" or a missing key all leave
            // the approval filter off.
            if ((ConfigurationManager.AppSettings["ApprovedPromosOnly"] != null) && (ConfigurationManager.AppSettings["ApprovedPromosOnly"] == "Y"))
            {
                return strSQL.ToString().Replace("$1", " , T_PROMO_APPROVE_STATUS d ").Replace("$2", " and a.promo_id = d.promo_id and d.APPROVED = 1 ");
            }
            else
            {
                return strSQL.ToString().Replace("$1", "").Replace("$2", "");
            }
        }

        /// <summary>
        /// Metodo que arma la base del SQL para obtener las promociones con los filtros de siempre
        /// </summary>
        /// <param name="strRouteId">Id de la ruta</param>
        /// <param name="strsystemCompanyId">Id de la empresa</param>
        /// <returns>Retorna un Such SQL</returns>
        protected override string get_sql_promo_select(string strRouteId, string strsystemCompanyId, bool blnIncludCustomers = false)
        {
            // Builds the promotion list for the table-based queries with the same three UNION
            // branches as the view version. The group branch, however, goes through
            // T_ROUTE_GROUP_ROW, so a route in several groups gets the promotions of each group,
            // and it matches no level. Each branch carries its own $1 and $2 markers.
            StringBuilder strSQL = new StringBuilder();

            strSQL.AppendLine(" select #trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.radom,   a.description, a.name, a.start_date,   a.end_date, a.show_reminder, a.message,   a.type_2, a.exclusive  from t_promo a, t_promo_x_t_channel  b, t_route c $1");
            strSQL.AppendLine(" where ");
            strSQL.AppendLine(" a.system_company_Id = b.system_company_Id");
            strSQL.AppendLine(" and a.promo_id = b.promo_id");
            strSQL.AppendLine(" and b.channel_id = c.channel_id");
            strSQL.AppendLine(" and b.system_company_Id = c.system_company_Id");
            strSQL.AppendLine(" and  " + DarFechaActual() + " between a.start_date and a.end_date");
            strSQL.AppendLine(" and c.route_id='" + strRouteId + "'");
            strSQL.AppendLine(" and c.system_company_Id ='" + strsystemCompanyId + "' $2");
            strSQL.AppendLine(" union  ");
            strSQL.AppendLine(" select #trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.radom,   a.description, a.name, a.start_date,   a.end_date, a.show_reminder, a.message,   a.type_2, a.exclusive from t_promo a, t_promo_x_t_group  b, T_ROUTE_GROUP_ROW c $1");

            strSQL.AppendLine(" where ");
            strSQL.AppendLine(" a.system_company_Id = b.system_company_Id");
            strSQL.AppendLine(" and a.promo_id = b.promo_id");
            strSQL.AppendLine(" and b.group_id = c.group_id");
            strSQL.AppendLine(" and  " + DarFechaActual() + " between a.start_date and a.end_date");
            strSQL.AppendLine(" and c.route_id ='" + strRouteId + "'");
            strSQL.AppendLine(" and b.system_company_Id ='" + strsystemCompanyId + "' $2");

            strSQL.AppendLine(" union ");

            strSQL.AppendLine(" select #trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.radom,   a.description, a.name, a.start_date,   a.end_date, a.show_reminder, a.message,   a.type_2, a.exclusive from t_promo a, t_promo_x_t_route  b $1");

            strSQL.AppendLine(" where ");
            strSQL.AppendLine(" a.system_company_Id = b.system_company_Id");
            strSQL.AppendLine(" and a.promo_id = b.promo_id");
            strSQL.AppendLine(" and  " + DarFechaActual() + " between a.start_date and a.end_date");
            strSQL.AppendLine(" and b.route_id ='" + strRouteId + "'");
            strSQL.AppendLine(" and b.system_company_Id ='" + strsystemCompanyId + "' $2");

            if (blnIncludCustomers)
            {
                // The customer branch arrives already resolved, because
                // get_sql_promo_x_cust_select replaces its own markers before returning, so the
                // Replace calls below find none in it.
                strSQL.AppendLine(" union ");
                strSQL.AppendLine(get_sql_promo_x_cust_select(strRouteId, strsystemCompanyId, "#trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.radom,   a.description, a.name, a.start_date,   a.end_date, a.show_reminder, a.message,   a.type_2, a.exclusive  "));

            }
            if ((ConfigurationManager.AppSettings["ApprovedPromosOnly"] != null) && (ConfigurationManager.AppSettings["ApprovedPromosOnly"] == "Y"))
            {
                // String.Replace swaps every occurrence at once, so each of the three branches
                // gets its own join. Example: with the setting on, the text holds three ",
                // T_PROMO_APPROVE_STATUS d" joins and three APPROVED = 1 filters.
                return strSQL.ToString().Replace("$1", " , T_PROMO_APPROVE_STATUS d ").Replace("$2", " and a.promo_id = d.promo_id and d.APPROVED = 1 ");
            }
            else
            {
                return strSQL.ToString().Replace("$1", "").Replace("$2", "");
            }

        }

        /// <summary>
        /// Obtiene las promociones retornando una tabla Temporal
        /// </summary>
        /// <param name="strRouteId">Id de la Ruta</param>
        /// <param name="strsystemCompanyId">Id de la empresa</param>
        /// <returns>Tabla Temporal con las promociones obtenidas</returns>
        protected override DataTable get_promo(string strRouteId, string strsystemCompanyId)
        {
            // Runs the table-based promotion list with the customer branch included and names the
            // result t_promo.
            return DBManager.GetDatatable(get_sql_promo_select(strRouteId, strsystemCompanyId, true), false, "t_promo", -1);
        }

        protected override DataTable get_promo_x_route(string strRouteId, string strsystemCompanyId)
        {
            // Returns route assignments of promotions active today from two sources: direct rows
            // in T_PROMO_X_T_ROUTE, and promotions of any group the route belongs to in
            // T_ROUTE_GROUP_ROW. The second branch reports the route id taken from the group row,
            // so a group promotion reaches the device as if it were assigned to the route. No
            // approval filter is applied here.
            StringBuilder strSQL = new StringBuilder();

            strSQL.AppendLine(" SELECT  A.system_company_Id, A.PROMO_ID, A.ROUTE_ID FROM T_PROMO_X_T_ROUTE A , T_PROMO  B  ");
            strSQL.AppendLine(" where a.system_company_Id ='" + strsystemCompanyId + "'");
            strSQL.AppendLine(" and  a.ROUTE_ID = '" + strRouteId + "'");
            strSQL.AppendLine(" and a.system_company_Id = b.system_company_Id and a.promo_id = b.promo_id ");
            strSQL.AppendLine("  and " + DarFechaActual() + " between B.start_date and B.end_date ");

            strSQL.AppendLine(" union ");

            strSQL.AppendLine(" SELECT  B.system_company_Id, C.PROMO_ID, A.ROUTE_ID FROM T_ROUTE_GROUP_ROW A , T_PROMO  B, T_PROMO_X_T_GROUP C ");
            strSQL.AppendLine(" where b.system_company_Id ='" + strsystemCompanyId + "'");
            strSQL.AppendLine(" and  a.ROUTE_ID = '" + strRouteId + "'");
            strSQL.AppendLine(" and b.system_company_Id = c.system_company_Id and b.promo_id = c.promo_id ");
            strSQL.AppendLine(" and a.GROUP_ID = c.GROUP_ID ");

            strSQL.AppendLine("  and " + DarFechaActual() + " between B.start_date and B.end_date ");

            return DBManager.GetDatatable(strSQL.ToString(), false, "t_promo_x_t_route", -1);
        }

        private string get_sql_conditions_select(string strRouteId, string strSystemCompanyId)
        {
            // Returns, as text, the condition groups of the promotions from get_sql_promo_select,
            // nested as derived table b and matched on trimmed company and promotion ids.
            StringBuilder strSQL = new StringBuilder();

            strSQL.AppendLine("  select");
            strSQL.AppendLine("  a.condition_group_id, #trim#(a.system_company_Id) system_company_Id, #trim#(a.promo_id) promo_id, a.description, a.group_type");
            strSQL.AppendLine("  from t_condition_group a , (");
            strSQL.AppendLine(get_sql_promo_select(strRouteId, strSystemCompanyId, true));
            strSQL.AppendLine(") b ");
            strSQL.AppendLine("  where #trim#(a.system_company_Id) = b.system_company_Id ");
            strSQL.AppendLine("  and  #trim#(a.promo_id) = b.promo_id ");
            strSQL.AppendLine("  and " + DarFechaActual() + " between start_date and end_date ");

            return strSQL.ToString();

        }

        /// <summary>
        /// Runs the conditions text and names the result t_condition_group, so it matches the
        /// view-based table.
        /// </summary>
        protected override DataTable get_conditions(string strRouteId, string strSystemCompanyId)
        {
            return DBManager.GetDatatable(get_sql_conditions_select(strRouteId, strSystemCompanyId), false, "t_condition_group", -1);
        }

        protected override DataTable get_condition_group_det(string strRouteId, string strSystemCompanyId)
        {
            // Condition lines of the listed promotions. The approval markers in the nested list
            // are already resolved, so this text needs no further Replace.
            StringBuilder strSQL = new StringBuilder();

            strSQL.AppendLine(" select ");
            strSQL.AppendLine(" #trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.condition_group_id, ");
            strSQL.AppendLine(" a.line_number, #trim#(a.condition_type_id) condition_type_id, #trim#(a.item_id) item_id, ");
            strSQL.AppendLine(" a.item_type, a.value, a.min_value, ");
            strSQL.AppendLine(" a.max_value, a.item_level, #trim#(a.item_description) item_description, ");
            strSQL.AppendLine(" #trim#(a.family_id) family_id, a.flovor_id, #trim#(a.brand_id) brand_id, ");
            strSQL.AppendLine(" a.family_description, a.flavor_description, a.brand_description");
            strSQL.AppendLine(" from t_condition_group_detail a , (");
            strSQL.AppendLine(get_sql_promo_select(strRouteId, strSystemCompanyId, true));
            strSQL.AppendLine(") b ");
            strSQL.AppendLine("  where #trim#(a.system_company_Id) = b.system_company_Id ");
            strSQL.AppendLine("  and  #trim#(a.promo_id) = b.promo_id ");
            strSQL.AppendLine("  and " + DarFechaActual() + " between start_date and end_date ");

            return DBManager.GetDatatable(strSQL.ToString(), false, "t_condition_group_detail", -1);

        }

        protected override DataTable get_actions(string strRouteId, string strSystemComapanyId)
        {
            // Action groups of the listed promotions, each carrying the condition_group_id it
            // belongs to.
            StringBuilder strSQL = new StringBuilder();

            strSQL.AppendLine("  select");
            strSQL.AppendLine("  #trim#(a.system_company_Id) system_company_Id, #trim#(a.promo_id) promo_id, a.action_group_id, a.condition_group_id, a.description");
            strSQL.AppendLine("  from t_action_group a ,(");
            strSQL.AppendLine(get_sql_promo_select(strRouteId, strSystemComapanyId, true));
            strSQL.AppendLine(") b ");
            strSQL.AppendLine("  where #trim#(a.system_company_Id) = b.system_company_Id ");
            strSQL.AppendLine("  and  #trim#(a.promo_id) = b.promo_id ");
            strSQL.AppendLine("  and " + DarFechaActual() + " between start_date and end_date ");

            return DBManager.GetDatatable(strSQL.ToString(), false, "t_action_group", -1);

        }

        protected override DataTable get_actions_group_det(string strRouteId, string strSystemCompanyId)
        {

            // Action lines of the listed promotions, including plus_value, named
            // t_action_group_detail.
            StringBuilder strSQL = new StringBuilder();

            strSQL.AppendLine("  select");
            strSQL.AppendLine("  #trim#(a.promo_id) promo_id,");
            strSQL.AppendLine("  #trim#(a.system_company_Id) system_company_Id,");
            strSQL.AppendLine("  a.action_group_id,");
            strSQL.AppendLine("  a.line_number,");
            strSQL.AppendLine("  #trim#(a.action_type_id) action_type_id,");
            strSQL.AppendLine("  #trim#(a.item_id) item_id,");
            strSQL.AppendLine("  a.item_type,");
            strSQL.AppendLine("  a.value,");
            strSQL.AppendLine("  a.min_value,");
            strSQL.AppendLine("  a.max_value,");
            strSQL.AppendLine("  a.item_level,");
            strSQL.AppendLine("  #trim#(a.item_description) item_description,");
            strSQL.AppendLine("  #trim#(a.family_id) family_id,");
            strSQL.AppendLine("  #trim#(a.flavor_id) flavor_id,");
            strSQL.AppendLine("  #trim#(a.brand_id) brand_id,");
            strSQL.AppendLine("  a.family_description,");
            strSQL.AppendLine("  a.flavor_description,");
            strSQL.AppendLine("  a.brand_description,");
            strSQL.AppendLine("  a.plus_value");
            strSQL.AppendLine("  from t_action_group_detail a ,( ");
            strSQL.AppendLine(get_sql_promo_select(strRouteId, strSystemCompanyId, true));
            strSQL.AppendLine(" ) b ");
            strSQL.AppendLine("  where #trim#(a.system_company_Id) = b.system_company_Id ");
            strSQL.AppendLine("  and  #trim#(a.promo_id) = b.promo_id ");
            strSQL.AppendLine("  and " + DarFechaActual() + " between start_date and end_date ");

            return DBManager.GetDatatable(strSQL.ToString(), false, "t_action_group_detail", -1);

        }


        /// <summary>
        /// Receives a stock requisition from a handheld device and stores it as one t_movbode
        /// header plus one t_movbodd line per row of the zipped t_movbodd table, all in a single
        /// transaction. The returned string starts with "MSG|" on success and "ERR|" otherwise.
        /// Nothing is committed unless at least one detail line was inserted.
        /// </summary>
        [WebMethod(EnableSession = false)]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/send_stock_req", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public override string send_stock_req(byte[] zippedfile, string strDsId, string strUserId, string strRouteId, string strPassword, string strWarehouseId, string strSystemCompany, string strUserName, string strLocationId, string strHhId)
        {
            // Sets the thread culture before any work. The quantities below go through SqlNumber
            // with the invariant culture, so the decimal separator in the SQL stays '.' whatever
            // the thread culture is.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            // The device check runs before any transaction is opened, so a mismatch returns
            // without touching the database.
            if (!_objInv.validate_curr_hh(strHhId, strSystemCompany, strRouteId))
            {
                return "ERR|Este Dispositivo no coincide con esta Ruta";
            }

            string m_strReturn;

            //tran 1
            int lngConnidmovbode = DBManager.Transaction.Begin();
            //transaccion 2
            try
            {
                // The document number comes from the s_stock_req sequence. It is written unquoted
                // into both the header and the lines, so both share it as no_doc.
                string strDocNo = DBManager.GetSequenceValue("s_stock_req");

                StringBuilder SQL = new StringBuilder();
                // Unzipping happens inside the try, so an unreadable payload is caught below,
                // rolled back and reported as ERR with the exception message.
                DataSet dsZipfile = get_dataset_from_zip(zippedfile, strRouteId, strUserId);

                #region buildsql movbode

                // The header gets type 'I', status 'P', generado 'H' and req_status '0'. Its fecha
                // is one day after #SYSDATE#, while req_date is #SYSDATE# itself. customer_id
                // holds the trimmed route id and route_id the untrimmed one. Text values go
                // through SqlText, which doubles single quotes.
                SQL.Append(" insert into ");
                SQL.Append("t_movbode (");
                SQL.Append("system_company_Id ,");
                SQL.Append(" sede");
                SQL.Append(" , tipo_doc");
                SQL.Append(" , no_doc");
                SQL.Append(" , fecha");
                SQL.Append(" , status");
                SQL.Append(" , customer_id");
                SQL.Append(" , invoice_id");
                SQL.Append(" , account_id");
                SQL.Append(" , autorizado");
                SQL.Append(" , descripcion");
                SQL.Append(" , generado");
                SQL.Append(" , req_date");
                SQL.Append(" , user_id");
                SQL.Append(" , user_name");
                SQL.Append(" , req_status");
                SQL.Append(" , route_id ");
                SQL.Append(" ) ");
                SQL.Append(" values (   '");
                SQL.Append(SqlText(strSystemCompany));
                SQL.Append("','");
                SQL.Append(SqlText(strWarehouseId));
                SQL.Append("' , ");

                //tipo doc
                SQL.Append("'I'");
                SQL.Append(" , ");

                //numdoc
                SQL.Append(strDocNo);
                SQL.Append(" , ");

                //fecha
                SQL.Append(" #SYSDATE# +1");
                SQL.Append(" , ");

                //status  -- V validada - N Normal - C cancelada - I eliminacion marca
                SQL.Append("'P'");
                SQL.Append(" , '");

                //customer id
                SQL.Append(SqlText(strRouteId.Trim()));
                SQL.Append("' , ");

                //invoice id
                SQL.Append("null");
                SQL.Append(" , ");

                //account_id
                SQL.Append(" null");
                SQL.Append(" , ");

                //autorizado
                SQL.Append(" null");
                SQL.Append(" , ");

                //descripcion
                SQL.Append(" 'requerimiento de movimiento #: ");
                SQL.Append(strDocNo);
                SQL.Append(" enviado desde modulo movil '");
                SQL.Append(" , ");

                //fuente
                SQL.Append(" 'H'");
                SQL.Append(" , ");

                //req_date
                SQL.Append(" #SYSDATE# ");
                SQL.Append(" , '");

                //user_id
                SQL.Append(SqlText(strUserId.Trim()));
                SQL.Append("' , '");

                //username
                SQL.Append(SqlText(strUserName.Trim()));
                SQL.Append("' , ");

                //req_status
                SQL.Append(" '0'");
                SQL.Append(",'");
                SQL.Append(SqlText(strRouteId));
                SQL.Append("'");
                SQL.Append(" )");

                #endregion

                // The header is inserted first on the transaction's connection. If no detail rows
                // follow, the rollback below removes it as well.
                DBManager.ExecuteInsert(SQL.ToString(), lngConnidmovbode);

                // Three checks (table present, not null, at least one row) each end in the same
                // rollback and error message, so a requisition with no lines is never stored.
                if (dsZipfile.Tables.Contains("t_movbodd"))
                {

                    if (dsZipfile.Tables["t_movbodd"] != null)

                        if (dsZipfile.Tables["t_movbodd"].Rows.Count > 0)
                        {

                            #region buildsql detalle

                            // Line numbers start at 1 and go up by one per inserted row, following
                            // the row order of the unzipped table.
                            int lineNumber = 1;

                            foreach (DataRow row in dsZipfile.Tables["t_movbodd"].Rows)
                            {
                                // The builder is emptied for each row. Every line gets selling_um
                                // 'EA' and status 'N', copies the warehouse and location from the
                                // request, and takes part_id, req_qty and us_qty from the row.
                                // part_id is formatted by the base FormatD with "NULL" as its
                                // fallback argument. SqlNumber throws for DBNull, which sends
                                // control to the catch.
                                SQL.Length = 0;
                                SQL.Append(" insert into ");
                                SQL.Append("t_movbodd (");
                                SQL.Append(" system_company_Id,");
                                SQL.Append(" sede");
                                SQL.Append(" , tipo_doc");
                                SQL.Append(" , no_doc");
                                SQL.Append(" , linea");
                                SQL.Append(" , generado");
                                SQL.Append(" , warehouse_d");
                                SQL.Append(" , location_d");
                                SQL.Append(" , part_id");
                                SQL.Append(" , selling_um");
                                SQL.Append(" , status");
                                SQL.Append(" , req_qty");
                                SQL.Append(" , us_qty");
                                SQL.Append(" ) ");
                                SQL.Append(" values ( ");

                                // empresa
                                SQL.Append(" '" + SqlText(strSystemCompany) + "' , ");

                                //bodega
                                SQL.Append(" '" + SqlText(strWarehouseId) + "' , ");

                                //tipo doc
                                SQL.Append(" 'I' , ");

                                //no doc
                                SQL.Append(" " + strDocNo + " , ");

                                //line number
                                SQL.Append(string.Format(" {0} , ", lineNumber));

                                //generado
                                SQL.Append(" 'H' , ");


                                //warehouse d
                                SQL.Append(" '" + SqlText(strWarehouseId.Trim()) + "' , ");

                                //location d
                                SQL.Append(" '" + SqlText(strLocationId.Trim()) + "' , ");

                                //part_id
                                SQL.Append(" " + base.FormatD(row["part_id"], BizzBase.enu_format.fmtSTRING, "NULL") + " , ");

                                //selling_um
                                SQL.Append(" 'EA' , ");

                                //status
                                SQL.Append(" 'N' , ");

                                //req qty
                                SQL.Append(SqlNumber(row["req_qty"]));

                                //us_qty
                                SQL.Append(string.Format(" , {0}", SqlNumber(row["us_qty"])));

                                SQL.Append(" )");

                                DBManager.ExecuteInsert(SQL.ToString(), lngConnidmovbode);
                                lineNumber += 1;
                            }

                            #endregion

                            // Commits only after every line was inserted. Any failed insert jumps
                            // to the catch, which also rolls back the header.
                            DBManager.Transaction.Commit(lngConnidmovbode);

                            m_strReturn = "MSG|se envio la requisicion # :" + strDocNo;
                        }
                        else
                        {
                            DBManager.Transaction.Rollback(lngConnidmovbode);

                            m_strReturn = "ERR|Error obteniendo detalle de carga";
                        }
                    else
                    {
                        DBManager.Transaction.Rollback(lngConnidmovbode);

                        m_strReturn = "ERR|Error obteniendo detalle de carga";
                    }
                }
                else
                {
                    DBManager.Transaction.Rollback(lngConnidmovbode);

                    m_strReturn = "ERR|Error obteniendo detalle de carga";
                }
            }
            catch (Exception exc)
            {
                // Any exception, including one from Trim on a null id or from a failed insert,
                // rolls back the transaction and returns the exception message after "ERR|".
                DBManager.Transaction.Rollback(lngConnidmovbode);

                m_strReturn = "ERR|" + exc.Message;
            }

            return m_strReturn;
        }

        /// <summary>
        /// Doubles single quotes so that a value can sit inside a '...' literal: it's becomes
        /// it''s. Null stays null, and StringBuilder.Append adds nothing for a null string, so the
        /// literal ends up as ''.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Converts through decimal with the invariant culture, so the output never depends on the
        /// thread culture: 2 becomes "2", 1.50m keeps its scale as "1.50", and the double 1.5
        /// becomes "1.5". A null reference gives "0", while DBNull or non-numeric text throws.
        /// </summary>
        private static string SqlNumber(object value)
        {
            return Convert.ToDecimal(value, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
        }
    }
}
