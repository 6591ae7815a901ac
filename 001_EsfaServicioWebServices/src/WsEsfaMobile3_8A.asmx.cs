/*
 * Builds the SQL and query-builder reads that a mobile sales sync sends to the device: users, the
 * seller's routes, non-sale reasons, serial numbers, price lists and product fields. Each method
 * either concatenates SQL text for DBManager.GetDatatable or fills the shared DBManager.Query
 * object and then reads it with the parameterless GetDatatable. The price-list package adds its
 * tables to the caller's DataSet by reference. Everything else returns one DataTable, named to
 * match the table the device expects.
 */
using System;
using System.ComponentModel;
using System.Configuration;
using System.Data;
using Cytenor.Data;
using System.Web.Services;

using System.Text;


namespace EsfaServicio.WebServices
{

    /// <summary>
    /// Servicio Móvil eSFA
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [ToolboxItem(false)]
    public class WsEsfaMobile3_8A : WsEsfaMobile38
    {
        /// <summary>
        /// Agrega la lista de precio de para obtenerlos
        /// </summary>
        /// <param name="ds">dataset de datos de la sincronización</param>
        protected void AgregarEncabezadoListaDePrecios(ref DataSet ds)
        {            
            string query = "";

            // The returned string follows "in" directly, so it must already be a complete
            // parenthesized list.
            string strDiscountFams = DarListasDePrecio(IdListaPrecios, IdRuta, IdEmpresa);

            query += "  select  ";
            query += "  a.discount_code, a.name";
            query += "  from " + UsuarioDb + ".esfa_discount_price a";
            query += "  where ";
            query += "   a.discount_code in " + strDiscountFams;

            // A DataTable can belong to only one DataSet, so a copy is added in case the returned
            // table is already owned by another.
            ds.Tables.Add(base.DBManager.GetDatatable(query, false, "t_discount_price").Copy());
        }

        /// <summary>
        /// Obtiene el paquete de lista de precio
        /// </summary>
        /// <param name="ds">dataset de datos de la sincronización</param>
        protected override void ObtenerPaqueteListaPrecio(ref DataSet ds)
        {                     
            // The header table goes in first, then the by-date and per-customer prices. Table
            // names must be unique within the DataSet, or Add throws.
            AgregarEncabezadoListaDePrecios(ref ds);

            ds.Tables.Add(get_discount_price_x_date(UsuarioDb, IdListaPrecios, IdEmpresa, IdRuta));

            ds.Tables.Add(get_discount_customer_price(UsuarioDb, IdRuta));

            // The sync log is written only after all three tables were added, so an exception
            // earlier means no log entry.
            GrabarBitacoraSync("obtenerPaqueteListaPrecio", "ListaPrecios", "D");
        }

        protected override DataTable get_users(string strUserId)
        {
            string query = "";

            query += "  select #trim#(user_id) user_id, first_name, last_name,   #trim#(user_type) user_type, password, #trim#(locked) locked , mmt_code from t_user where ";

            query += "  user_id in  (select a.supervisor from t_route a where a.sale_employee_id ='" + EscaparSql(strUserId) + "')"; //supervisor

            // UNION also removes duplicate rows. A user who is their own route's supervisor
            // therefore comes back once.
            query += "  union ";

            query += "  select #trim#(user_id) user_id, first_name, last_name,   #trim#(user_type) user_type, password, #trim#(locked) locked , mmt_code from t_user where ";
            query += "  user_id = '" + EscaparSql(strUserId) + "'"; //propio usuario, evita en caso de cambio de supervisor que no pueda logearse


            return base.DBManager.GetDatatable(query, false, "t_user");

        }

        protected override DataTable get_routes(string strUserId)
        {
            string query = " select ";
            query += " #trim#(route_id) route_id,";
            query += " #trim#(system_company_id) system_company_id,";
            query += " #trim#(kind_id) kind_id,";
            query += " #trim#(calendar_id) calendar_id,";
            query += " level_id,";
            query += " #trim#(sale_employee_id) sale_employee_id,";
            query += " #trim#(group_id) group_id,";
            query += " #trim#(vehicle_id) vehicle_id ,";
            query += " #trim#(channel_id) channel_id,";
            query += " description,";
            query += " #trim#(supervisor) supervisor,";
            query += " #trim#(warehouse_id) warehouse_id,";
            query += " #trim#(#NVL#(location,'-')) location,";
            query += " max_new_customers,";
            query += " weeks,";
            query += " records_hisotry,";
            query += " average_kilometrage,";
            query += " last_inventory_task,";
            query += " name,";
            query += " db_weeks,";
            query += " discount_code,";
            // The "-1" is appended to the SQL expression returned by DarFechaActual, so day_ended
            // is computed by the database and not read from t_route.
            query += " " + DarFechaActual() + "-1 day_ended,";
            // These constant columns have the same value on every returned row regardless of the
            // route's stored data.
            query += " '2' status, ";
            query += " epin_id ,";
            query += " epin_telephone ,";
            query += " MAX_CASH ";
            query += ", 0 curr_week ";
            query += ", '#1024'  epin_protocol ";
            query += ", 'a' epin_status ";
            query += ", mmt_code ";
            query += ", max_cash_mmt ";
            query += ", mmt_telephone";
            query += " from t_route";
            query += " where sale_employee_id ='" + EscaparSql(strUserId) + "'";

            return base.DBManager.GetDatatable(query, false, "t_route");
        }

        protected override DataTable get_non_sale_reasons(string strSystemCompanyId)
        {
            string query = "";

            //Configuración que indica a esfa que no vendió por X razón de acuerdo al tipo de ruta
            if (ConfigurationManager.AppSettings["NonReasonWKindId"] != null && ConfigurationManager.AppSettings["NonReasonWKindId"] == "Y")
            {
                query = "";
                query += "  select";
                query += "  TR.reason_id, #trim#(TR.system_company_id) system_company_id, TR.description,#trim#(TR.locked) locked, TR.kind_id";
                query += "  from t_non_sale_reason TR ";
                // The join keeps only reasons whose kind and company match the current route
                // IdRuta. If that route doesn't exist, or belongs to another company than
                // strSystemCompanyId, the result is empty.
                query += "  INNER JOIN t_route RT on RT.KIND_ID = TR.KIND_ID and RT.SYSTEM_COMPANY_ID=TR.SYSTEM_COMPANY_ID ";
                query += "  where TR.locked ='0'";
                query += "  and TR.SYSTEM_COMPANY_ID = '" + EscaparSql(strSystemCompanyId) + "'";
                query += "  and RT.ROUTE_ID ='" + EscaparSql(IdRuta) + "'";
            }
            else
            {
                query += "  select";
                query += "  reason_id, #trim#(system_company_id) system_company_id, description,#trim#(locked) locked, kind_id";
                query += "  from t_non_sale_reason";
                // This branch ignores strSystemCompanyId and returns every unlocked reason for all
                // companies.
                query += "  where locked ='0'";
            }

            return base.DBManager.GetDatatable(query, false, "t_non_sale_reason");
        }

        protected override DataTable ObtenerSeriesPorBodega(string strIdBodega, string strIdEmpresa)
        {
            StringBuilder sbBp = new StringBuilder();
            // The schema comes from the requested company, while the company filter below can
            // cover all companies tied to the route.
            string strEsquemaBd = base.DBManager.GetUserDB(strIdEmpresa);

            //ObtenerBodegasDeLaRuta
            foreach (DataRow dr in base.DBManager.GetDatatable(ObtenerBodegasDeLaRuta(IdRuta, strIdBodega), false, "my_table").Rows)
            {
                sbBp.Append(dr["whs_code"]);
                sbBp.Append("$");
            }

            // The requested warehouse is appended last without a separator, so it is always in the
            // filter. For example, route warehouses W1 and W2 with strIdBodega W3 give "W1$W2$W3",
            // which splits into three codes.
            sbBp.Append(strIdBodega);

            StringBuilder sbEmpresas = new StringBuilder();

            foreach (DataRow dr in ObtenerEmpresasPorRuta(IdRuta, IdEmpresa).Rows)
            {
                sbEmpresas.Append(dr["SYSTEM_COMPANY_ID"]);
                sbEmpresas.Append("$");
            }

            // The shared Query object is filled step by step and only read when GetDatatable is
            // called with no arguments at the end, so all Select, Where and From calls must come
            // first.
            var q = ((DBManager)DBManager).Query;
            q.Select("sxi.item_id");
            q.Select("sxi.serie_num");
            q.Select("sxi.system_company_id");
            // Every row reports the requested warehouse, even when the series is actually stored
            // in another of the route's warehouses.
            q.SelectLiteral(strIdBodega, "warehouse_id");

            q.Select("sxi.status");

            // split de sbBp y sbEmpresas
            q.WhereIn("sxi.system_company_id", sbEmpresas.ToString().Split(Convert.ToChar("$")));
            q.WhereIn("sxi.warehouse_id", sbBp.ToString().Split(Convert.ToChar("$")));
            // Only series with status "F" are returned.
            q.Where("sxi.status", QueryBuilder.RelOps.Equals, "F");
            q.From(strEsquemaBd + ".T_SERIES_X_ITEM", "sxi");

            return ((DBManager)DBManager).GetDatatable();
        }

        protected override DataTable ObtenerSeriesPorProductoParaSolicitudDeInventario(string esquemaBd, string numeroDeRequisicion, string strIdEmpresa, 
                                                                                        string idBodega)
        {
            var q = ((DBManager)DBManager).Query;

            q.From(esquemaBd + ".gt_movbods");
            q.Where("no_doc", QueryBuilder.RelOps.Equals, numeroDeRequisicion);
            // The movement table's column names are aliased, and literal columns are added, so the
            // rows have the same columns as T_SERIES_X_ITEM.
            q.Select("part_id", "item_id" );

            q.Select("serie", "serie_num");
            q.SelectLiteral(strIdEmpresa, "system_company_id");
            q.SelectLiteral(idBodega, "warehouse_id");
            // Every series from the requisition is marked "F", the same status
            // ObtenerSeriesPorBodega filters on.
            q.SelectLiteral("F", "status");

            DataTable dtSeries = ((DBManager)DBManager).GetDatatable();
            // The name is set to match the device table that these rows are merged into.
            dtSeries.TableName = "t_series_x_item";
            return dtSeries;
        }

        protected override string ObtenerCamposDeProducto()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(base.ObtenerCamposDeProducto());
            // The extra column refers to alias c, so any query that uses this field list must join
            // the product table under that alias.
            sb.Append(" , c.bar_code bar_code ");
            return sb.ToString();
        }

    }
}
