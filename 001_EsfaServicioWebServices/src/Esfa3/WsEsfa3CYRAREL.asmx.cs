/*
 * Builds per-route data packages for a sales web service by overriding the base WsEsfa3 hooks that
 * fill a client DataSet with products, items, filters, price-list discounts, sale goals and order
 * history. Each method builds SQL, either through the DBManager QueryBuilder or by concatenating
 * text in a StringBuilder. Route and company values are passed through EscaparLiteral before being
 * placed inside quoted literals. Results come back from GetDatatable as DataTables with fixed
 * names and are returned or added to the DataSet passed by ref. Shared state comes from the base
 * instance: IdRuta, IdEmpresa, IdBodega, IdListaPrecios and the DBManager property.
 */
using System;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Services;
using System.Data;
using Cytenor.Application.eSFA.Data;
using Cytenor.Data;

namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// The service overrides only the packet builders listed below. Each table name given to
    /// GetDatatable or TableName is what identifies the table inside the returned DataSet.
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfaCYRAREL : WsEsfa3
    {

        /// <summary>
        /// Doubles every single quote so the value can sit between quotes in concatenated SQL, for
        /// example O'Brien becomes O''Brien. Null is returned as null, and StringBuilder.Append
        /// adds nothing for a null string.
        /// </summary>
        private static string EscaparLiteral(string valor)
        {
            return valor == null ? valor : valor.Replace("'", "''");
        }

        #region -- Sobrecarga Productos --

        /// <summary>
        /// Lists stock for one warehouse and location, limited to parts that belong to the current
        /// route's group and appear in the current price list. The literal columns echo the inputs
        /// and fill the remaining columns with zeros, giving the result the column set of
        /// t_item_x_warehouse.
        /// </summary>
        protected override System.Data.DataTable ObtenerProductosPorBodega(string bodega, string ubicacion, string usuario, string ruta, string empresa)
        {
            Cytenor.Application.eSFA.Data.DBManager dbmActual = new Cytenor.Application.eSFA.Data.DBManager();
            System.Data.DataTable dtResultado = null;

            try
            {
                QueryBuilder qb = dbmActual.Query;
                // DISTINCT is needed because the price-list table can hold several rows per part.
                // Without it, the joins would repeat each stock row.
                qb.Distinct();
                qb.Select("stock.part_id", "item_id");                                                                              
                qb.SelectLiteral(bodega, "warehouse_id");
                qb.SelectLiteral(ubicacion, "location_id");                                
                qb.Select("stock.qty", "on_hand");                                              
                qb.SelectLiteral(0, "is_commited"); 
                qb.SelectLiteral(0, "counted");
                qb.SelectLiteral(usuario, "user_id");
                qb.SelectLiteral(0, "on_order");   
                qb.SelectLiteral(0, "on_hand2");   
                qb.SelectLiteral(0, "is_commited2");
                // The three From calls form an implicit join that the WhereFieldsEqual conditions
                // below link together. The company-specific tables are prefixed with the database
                // returned by GetUserDB, while t_item_x_route_group is used without a prefix.
                qb.From(DBManager.GetUserDB(empresa, -1) + ".esfa_producto_x_ubicacion", "stock");
                qb.From(DBManager.GetUserDB(empresa, -1) + ".esfa_discount_price_date", "ListaDePrecios");                
                qb.From("t_item_x_route_group", "grupo");
                qb.WhereFieldsEqual("stock.part_id", "grupo.item_id");
                // The route and price-list filters come from the instance properties IdRuta and
                // IdListaPrecios, not from the method arguments.
                qb.Where("grupo.route_id", QueryBuilder.RelOps.Equals, this.IdRuta);
                qb.WhereFieldsEqual("stock.part_id", "ListaDePrecios.part_id");
                qb.Where("ListaDePrecios.discount_code", QueryBuilder.RelOps.Equals, this.IdListaPrecios);
                qb.Where("stock.location_id", QueryBuilder.RelOps.Equals, ubicacion);
                qb.Where("stock.warehouse_id", QueryBuilder.RelOps.Equals, bodega);

                // This runs the query accumulated in dbmActual.Query, so every Select, From and
                // Where call above must come before it.
                dtResultado = dbmActual.GetDatatable(-1);
                dtResultado.TableName = "t_item_x_warehouse";            

            }
            catch (Exception ex)
            {
                // The message is written to the console, and then `throw;` rethrows the same
                // exception with its original stack.
                Console.WriteLine(ex.Message);
                throw;
            }
            return dtResultado;
        }

        #endregion


        #region --sobrecarga --

        /// <summary>
        /// Selects the product fields for parts that have both a price row and stock at the trimmed
        /// location in any warehouse of the route. The derived table a holds the distinct pairs of
        /// part and discount code. The outer query keeps pairs whose part is in the route group and
        /// whose code equals strDiscountCode. A null strLocationId throws at Trim before any SQL
        /// runs.
        /// </summary>
        protected override System.Data.DataTable get_item(string strDbUser, string strDiscountCode, string strLocationId, string strWarehouseId)
        {
            System.Text.StringBuilder sbQuery = new System.Text.StringBuilder();
            sbQuery.Append("  select  ");
            sbQuery.Append(ObtenerCamposDeProducto());
            sbQuery.Append("  from (select distinct b.part_id , b.discount_code from ");
            sbQuery.Append(strDbUser);
            sbQuery.Append(".esfa_discount_price_date b,  ");
            sbQuery.Append(strDbUser);
            sbQuery.Append(".esfa_producto_x_ubicacion a where a.location_id = '");
            // Trim runs before escaping, so a location of " L1 " is matched as 'L1'.
            sbQuery.Append(EscaparLiteral(strLocationId.Trim()));
            sbQuery.Append("'     and a.warehouse_id in (");
            // The text from ObtenerBodegasDeLaRuta goes straight into IN ( ... ) without escaping.
            // It must already be a valid, quoted SQL list.
            sbQuery.Append(ObtenerBodegasDeLaRuta(IdRuta, IdBodega));
            sbQuery.Append(")     and a.part_id = b.part_id) a ,");
            sbQuery.Append("  ");
            sbQuery.Append(strDbUser);
            sbQuery.Append(".esfa_producto c, ");
            sbQuery.Append(" t_item_x_route_group d");
            sbQuery.Append("  where a.part_id = d.item_id");
            sbQuery.Append("  and d.route_id = '" );
            sbQuery.Append(EscaparLiteral(IdRuta));
            sbQuery.Append("' "); 
            sbQuery.Append("  and a.part_id = c.producto_id");
            sbQuery.Append("  and a.discount_code = '");
            sbQuery.Append(EscaparLiteral(strDiscountCode));
            sbQuery.Append("' ");

            // The query runs between Begin and Commit on the transaction handle returned here. The
            // timeout of 1000 is set on a command created from that transaction.
            int intTransacctionId = DBManager.Transaction.Begin();
            DBManager[intTransacctionId].CreateCommand().CommandTimeout = 1000;
            DataTable dataTblItem = DBManager.GetDatatable(sbQuery.ToString(), false, "t_item",-1);
            DBManager.Transaction.Commit(intTransacctionId);
            return dataTblItem;
        }

        #endregion

        #region -- Sobrecarga Filtros --

        /// <summary>
        /// Unlike the price-list override, this does not call the base version. The filter package
        /// therefore consists of exactly these eight tables, added in this order.
        /// </summary>
        protected override void ObtenerPaqueteFiltros(ref System.Data.DataSet ds)
        {
            ds.Tables.Add(this.get_non_sale_reasons(this.IdEmpresa));
            ds.Tables.Add(get_print_x_route(IdRuta, this.IdEmpresa));
            ds.Tables.Add(get_business_type(IdEmpresa));
            ds.Tables.Add(DarSincronizacionAutomatica(this.IdEmpresa));
            ds.Tables.Add(ObtenerTareas());
            ds.Tables.Add(ObtenerValidacionesFinDeDia());
            ds.Tables.Add(ObtenerFormatosDeImpresion());
            ds.Tables.Add(ObtenerConfiguraciones());
        }


        #endregion


        #region -- Sobrecarga Lista deprecios-- 

        /// <summary>
        /// The base tables are added first and the three discount tables are appended after them.
        /// DataSet.Tables.Add throws DuplicateNameException if the base has already added a table
        /// with one of these names.
        /// </summary>
        protected override void ObtenerPaqueteListaPrecio(ref System.Data.DataSet ds)
        {
            base.ObtenerPaqueteListaPrecio(ref ds);
            ds.Tables.Add(ObtenerDescXCliente());
            ds.Tables.Add(ObtenerDescXFecha());
            ds.Tables.Add(ObtenerDescXVol());

        }

        /// <summary>
        /// Returns customer-specific item prices and discounts for every distinct customer assigned
        /// to the current route.
        /// </summary>
        protected System.Data.DataTable ObtenerDescXCliente()
        {
            System.Text.StringBuilder sbQuery = new System.Text.StringBuilder();
            sbQuery.Append(" select");
            sbQuery.Append(" dxv.ITEM_CODE,");
            sbQuery.Append(" dxv.CARD_CODE,");
            sbQuery.Append(" dxv.PRICE,");
            sbQuery.Append(" dxv.DISCOUNT");
            sbQuery.Append(" FROM T_CUSTOMER_DISCOUNT dxv");
            sbQuery.Append(" where dxv.CARD_CODE in");
            sbQuery.Append(" (select");
            sbQuery.Append(" distinct(cxr.CUSTOMER_ID)");
            sbQuery.Append(" from T_CUSTOMERS_X_T_ROUTE cxr");
            sbQuery.Append(" where cxr.ROUTE_ID =");
            sbQuery.Append(" '" + EscaparLiteral(IdRuta) + "')");
            System.Data.DataTable dt = this.DBManager.GetDatatable(sbQuery.ToString(), false, "T_CUSTOMER_DISCOUNT",-1);
            return dt;

        }

        /// <summary>
        /// Returns date-bound discounts for route customers whose range includes the current date.
        /// SQL BETWEEN is inclusive, so a discount from day 1 to day 10 still applies on day 10.
        /// </summary>
        protected System.Data.DataTable ObtenerDescXFecha()
        {
            System.Text.StringBuilder sbQuery = new System.Text.StringBuilder();
            sbQuery.Append("SELECT ");
            sbQuery.Append("distinct dxv.ITEM_CODE, ");
            sbQuery.Append("dxv.CARD_CODE, ");
            sbQuery.Append("dxv.PRICE, ");
            sbQuery.Append("dxv.DISCOUNT, ");
            sbQuery.Append("dxv.FROM_DATE,");
            sbQuery.Append("dxv.TO_DATE, ");
            sbQuery.Append("dxv.LINE_NUM ");
            sbQuery.Append("FROM T_DATES_DISCOUNT dxv,");
            sbQuery.Append("T_USER v ");
            sbQuery.Append("where ");
            sbQuery.Append("dxv.CARD_CODE ");
            sbQuery.Append("in ");
            sbQuery.Append("( select distinct(cxr.CUSTOMER_ID) ");
            sbQuery.Append(" from T_CUSTOMERS_X_T_ROUTE cxr ");
            sbQuery.Append(" where ");
            sbQuery.Append(" cxr.ROUTE_ID = '" + EscaparLiteral(IdRuta) + " ') ");
            sbQuery.Append("AND ");
            // DarFechaActual is appended as raw SQL text, so it must return an expression that can
            // be compared with FROM_DATE and TO_DATE.
            sbQuery.Append( DarFechaActual() );
            sbQuery.Append("BETWEEN ");
            sbQuery.Append("dxv.FROM_DATE ");
            sbQuery.Append("AND dxv.TO_DATE ");            
            System.Data.DataTable dt = this.DBManager.GetDatatable(sbQuery.ToString(), false, "T_DATES_DISCOUNT",-1);

            return dt;
        
        }

        /// <summary>
        /// Finds the price lists used by customers on the route and returns every column of their
        /// volume rows. The rows come from T_VOLUME_x_list, but the table is named
        /// T_VOLUME_DISCOUNT in the DataSet.
        /// </summary>
        protected System.Data.DataTable ObtenerDescXVol()
        {
            System.Text.StringBuilder sbQuery = new System.Text.StringBuilder();
            sbQuery.Append("select * from T_VOLUME_x_list vxl where vxl.list_num IN ");
            sbQuery.Append("(select distinct cus.price_list from t_customer cus where cus.customer_id in ");
            sbQuery.Append("(select distinct cxr.CUSTOMER_ID from T_CUSTOMERS_X_T_ROUTE cxr ");
            sbQuery.Append("where cxr.ROUTE_ID = '" + EscaparLiteral(IdRuta) + "')) ");
            System.Data.DataTable dt = this.DBManager.GetDatatable(sbQuery.ToString(), false, "T_VOLUME_DISCOUNT",-1);
            return dt;

        }
        #endregion


        #region -- Sobrecarga Objetivos --


        /// <summary>
        /// Headers are added before details, and the sync log entry is written only after both
        /// queries succeed. An exception in either query skips the log call.
        /// </summary>
        protected override void ObtenerPaqueteObjetivo(ref DataSet ds)
        {
            ds.Tables.Add(this.get_sale_goals_x_customer(IdEmpresa, IdRuta));
            ds.Tables.Add(this.get_sale_goals_x_customer_det(IdRuta, IdEmpresa));
            this.GrabarBitacoraSync("obtenerPaqueteObjetivo", "Objetivos", "D");
        }


        /// <summary>
        /// Takes the company first and the route second, the reverse of the detail method; the
        /// calls above pass them in the matching order. Only goals whose start and end dates
        /// enclose the current date are returned.
        /// </summary>
        private DataTable get_sale_goals_x_customer(string strSystemCompanyId, string strRouteId)
        {
            StringBuilder sbQuery = new System.Text.StringBuilder();
            sbQuery.Append(" SELECT DISTINCT ");
            sbQuery.Append(" a.sale_goal_id");
            sbQuery.Append(" , #trim#(a.customer_id) customer_id");
            sbQuery.Append(" ,#trim#(a.system_company_Id) system_company_Id ");
            sbQuery.Append(" , a.start_date");
            sbQuery.Append(" , a.end_date");
            sbQuery.Append(" , a.show_global ");
            sbQuery.Append(" , a.show_by_family");
            sbQuery.Append(" , a.day_qty  ");
            sbQuery.Append(" , a.show_by_subfamily");
            sbQuery.Append(" from t_sale_goal_x_customer a , t_customers_x_t_route b ");
            sbQuery.Append(" where  ");
            sbQuery.Append(" a.customer_id = b.customer_id ");
            sbQuery.Append(" and b.route_id = '");
            sbQuery.Append(EscaparLiteral(strRouteId));
            sbQuery.Append("'");
            sbQuery.Append(" and a.system_company_Id = b.system_company_Id");
            sbQuery.Append(" and a.system_company_Id = '");
            sbQuery.Append(EscaparLiteral(strSystemCompanyId));
            sbQuery.Append("'");
            sbQuery.Append(" and " + DarFechaActual() + "  between   a.start_date  and a.end_date ");
            return this.DBManager.GetDatatable(sbQuery.ToString(), false, "t_sale_goal_x_customer",-1);
        }


        /// <summary>
        /// Returns detail lines of currently active goals for the route's customers, largest
        /// current amount first. GROUP BY lists every selected column, so it removes duplicate
        /// lines that the three-table join produces, the same way DISTINCT would.
        /// </summary>
        private DataTable get_sale_goals_x_customer_det(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder sbQuery = new StringBuilder();
            sbQuery.Append(" select ");
            sbQuery.Append(" #trim#(item_id) item_id");
            sbQuery.Append(" , #trim#(a.system_company_Id) system_company_Id");
            sbQuery.Append(" , #trim#(a.customer_id) customer_id");
            sbQuery.Append(" , a.sale_goal_id");
            sbQuery.Append(" , #trim#(a.item_description) item_description");
            sbQuery.Append(" , #trim#(a.family_id) family_id");
            sbQuery.Append(" , a.family_descripton");
            sbQuery.Append(" , #trim#(a.brand_id) brand_id");
            sbQuery.Append(" , a.brand_description");
            sbQuery.Append(" , #trim#(a.flavor_id) flavor_id");
            sbQuery.Append(" , a.flavor_description");
            sbQuery.Append(" , a.qty");
            sbQuery.Append(" , a.amount  ");
            sbQuery.Append(" , a.curr_qty ");
            sbQuery.Append(" , a.curr_amount ");
            sbQuery.Append(" from ");
            sbQuery.Append(" t_sale_goal_x_customer_detail a ");
            sbQuery.Append(" , t_sale_goal_x_customer b");
            sbQuery.Append(" , t_customers_x_t_route  c ");
            sbQuery.Append(" where ");
            sbQuery.Append(" a.system_company_Id = b.system_company_Id ");
            sbQuery.Append(" and b.system_company_Id = c.system_company_Id");
            sbQuery.Append(" and a.sale_goal_id= b.sale_goal_id");
            sbQuery.Append(" and b.customer_id = c.customer_id ");
            sbQuery.Append(" and c.route_id ='");
            sbQuery.Append(EscaparLiteral(strRouteId));
            sbQuery.Append("'");
            sbQuery.Append(" and c.system_company_Id='");
            sbQuery.Append(EscaparLiteral(strSystemCompanyId));
            sbQuery.Append("'");
            sbQuery.Append(" and " + DarFechaActual() + " between  b.start_date and b.end_date");
            sbQuery.Append(" group by a.ITEM_ID, a.SYSTEM_COMPANY_ID, a.SALE_GOAL_ID, a.ITEM_DESCRIPTION ");
            sbQuery.Append(" , a.FAMILY_ID, a.FAMILY_DESCRIPTON, a.BRAND_ID, a.BRAND_DESCRIPTION");
            sbQuery.Append(" , a.FLAVOR_ID, a.FLAVOR_DESCRIPTION, a.QTY, a.CUSTOMER_ID, a.AMOUNT, a.CURR_QTY, a.CURR_AMOUNT ");
            sbQuery.Append(" order by a.curr_amount desc");
            return this.DBManager.GetDatatable(sbQuery.ToString(), false, "t_sale_goal_x_customer_detail",-1);
        }




        #endregion


        #region -- Sobrecarga Presenta Cliente --

        /// <summary>
        /// Loads order-history headers and then their rows for the route's customers into dsData.
        /// Outcome is reported through dr: "MSG" on success, or "ERR" with the exception message on
        /// failure. The exception is not rethrown, and a table added before the failure stays in
        /// dsData.
        /// </summary>
        protected override void get_sale_orders(string strRouteId, ref DataSet dsData, DataRow dr)
        {
            try
            {
                System.Text.StringBuilder sbQuery = new System.Text.StringBuilder();
                sbQuery.Append(" select doc_entry, system_company_Id, doc_num, doc_date,  doc_due_date, card_code, card_name, address, ");
                sbQuery.Append(" doc_total, comments, series, serie_type ");
                sbQuery.Append(" from t_sale_order_history where card_code in ( ");
                sbQuery.Append(" select distinct a.customer_id from t_customers_x_t_route a ");
                sbQuery.Append(" where a.route_id = '" + EscaparLiteral(strRouteId) + "') ");
                dsData.Tables.Add(this.DBManager.GetDatatable(sbQuery.ToString(), false, "t_sale_order_history",-1));
                // Setting Length to 0 empties the builder so it can be reused for the row query.
                sbQuery.Length = 0;
                sbQuery.Append(" select system_company_Id, doc_entry, item_code, description, quantity, ");
                sbQuery.Append(" price, line_total ");
                sbQuery.Append(" from t_sale_order_history_row where card_code in ( ");
                sbQuery.Append(" select distinct a.customer_id from t_customers_x_t_route a ");
                sbQuery.Append(" where a.route_id = '" + EscaparLiteral(strRouteId) + "') ");
                dsData.Tables.Add(this.DBManager.GetDatatable(sbQuery.ToString(), false, "t_sale_order_history_row",-1));

                // A null dr means the caller wants no status, so the method returns after loading
                // the tables.
                if (dr == null) return;
                dr["result_type"] = "MSG";
                dr["description"] = "Proceso exitoso";
                dr["date"] = DateTime.Now;

            }
            catch (Exception e)
            {
                if (dr == null) return;
                dr["result_type"] = "ERR";
                dr["description"] = e.Message;
                dr["date"] = DateTime.Now;
            }
        }

        #endregion

    }
}
