/*
 * Supplies route-specific package hooks for the download pipeline inherited from WsEsfa3:
 * price-list discounts, the product catalogue, per-warehouse stock, extra inventory and
 * service-call tables, and open invoices. The item and stock queries read the route's kind_id. For
 * kinds CL004 and CL005 they drop the warehouse restriction and cover every warehouse at the
 * location. Route, company, user and price-list values come from instance state (IdRuta,
 * IdEmpresa, IdUsuarioRuta, IdListaPrecios, IdBodega, UsuarioDb) that the caller sets before
 * invoking the hooks. The SQL is built as text, with variable quoted literals passed through
 * EscaparSql.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.Web.Services; 
using System.DirectoryServices.AccountManagement;

namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// Route-download variant that keeps the base pipeline and replaces the price-list, item,
    /// stock, product and invoice hooks.
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3Zenvono : WsEsfa3
    {
        /// <summary>
        /// The price-list package holds volume discounts for the route's customers plus dated
        /// discount prices for the route's price list, user database and company.
        /// </summary>
        protected override void ObtenerPaqueteListaPrecio(ref DataSet ds)
        {
            ds.Tables.Add(this.get_volume_discount(IdRuta));
            ds.Tables.Add(this.get_discount_price_x_date(UsuarioDb, IdListaPrecios, IdEmpresa, IdRuta));
        }

        private DataTable get_volume_discount(String strRouteId)
        {
            DataTable dtResult;

            System.Text.StringBuilder sbSql = new System.Text.StringBuilder();
            sbSql.Append("select ItemId as item_id, FromDate as from_date,");
            sbSql.Append(" ToDate as to_date, ListNum as list_num, LineNum as line_num, ");
            sbSql.Append(" Amount, Price, ");
            sbSql.Append(" Discount, CardCode as card_code,  Department, ");
            sbSql.Append(" SlpCode as slp_code ");
            // Walks from the route to its customers and then to their price lists. Only
            // volume-discount rows whose listnum is held by at least one customer on the route are
            // returned, with columns renamed to snake_case, in table t_volume_discount.
            sbSql.Append(" from t_volume_discount vxl where vxl.listnum IN");
            sbSql.Append("(select distinct cus.price_list from t_customer cus where cus.customer_id in ");
            sbSql.Append("(select distinct cxr.CUSTOMER_ID from T_CUSTOMERS_X_T_ROUTE cxr ");
            sbSql.Append("where cxr.ROUTE_ID = '");
            sbSql.Append(EscaparSql(strRouteId));
            sbSql.Append("')) ");

            dtResult = this.DBManager.GetDatatable(sbSql.ToString(), false, "t_volume_discount");

            return dtResult;
        }


        /// <summary>
        /// Returns products that have a dated price under strDiscountCode and an entry at
        /// strLocationId; strLocationId must not be null because it is trimmed. Items already
        /// present in DsData's t_item table are removed from the result.
        /// </summary>
        protected override DataTable get_item(string strDbUser, String strDiscountCode, String strLocationId,String strWarehouseId)
        {
            System.Text.StringBuilder sbSql = new System.Text.StringBuilder();

            
            String strSql = "select kind_id from t_route where Route_id = '" + EscaparSql(IdRuta) + "'";
            String strTipoRuta = this.DBManager.GetString(strSql);
            

            // Routes of kind CL004 or CL005 see every warehouse at the location. Any other kind is
            // limited to the warehouse list from ObtenerBodegasDeLaRuta, which is placed verbatim
            // inside IN (...) and so must already be a SQL list.
            if (strTipoRuta.Equals("CL004") || strTipoRuta.Equals("CL005"))
            {
                sbSql.Append("  select");
                sbSql.Append(this.ObtenerCamposDeProducto());
                sbSql.Append(" from ");
                sbSql.Append(strDbUser);
                sbSql.Append(".esfa_producto c");
                sbSql.Append("  where c.producto_id in ");
                sbSql.Append(" (select distinct b.part_id  from ");
                sbSql.Append(strDbUser);
                sbSql.Append(".esfa_discount_price_date b,  ");
                sbSql.Append(strDbUser);
                sbSql.Append(".esfa_producto_x_ubicacion a where a.location_id = '");
                sbSql.Append(EscaparSql(strLocationId.Trim()));
                sbSql.Append("' and a.part_id = b.part_id ");
                sbSql.Append("  and b.discount_code = '");
                sbSql.Append(EscaparSql(strDiscountCode));
                sbSql.Append("')");
            }
            else
            {
                sbSql.Append("  select");
                sbSql.Append(this.ObtenerCamposDeProducto());
                sbSql.Append(" from ");
                sbSql.Append(strDbUser);
                sbSql.Append(".esfa_producto c");
                sbSql.Append("  where c.producto_id in ");
                sbSql.Append(" (select distinct b.part_id  from ");
                sbSql.Append(strDbUser);
                sbSql.Append(".esfa_discount_price_date b,  ");
                sbSql.Append(strDbUser);
                sbSql.Append(".esfa_producto_x_ubicacion a where a.location_id = '");
                sbSql.Append(EscaparSql(strLocationId.Trim()));
                sbSql.Append("'     and a.warehouse_id in (");
                sbSql.Append(this.ObtenerBodegasDeLaRuta(IdRuta,IdBodega));
                sbSql.Append(")     and a.part_id = b.part_id ");
                sbSql.Append("  and b.discount_code = '");
                sbSql.Append(EscaparSql(strDiscountCode));
                sbSql.Append("')");
            }

            // A transaction is opened around the item query and is committed once the filtering
            // below is done.
            int iTransactionKardex = this.DBManager.Transaction.Begin();
            this.DBManager[iTransactionKardex].CreateCommand().CommandTimeout = 1000;
            DataTable dttItem = this.DBManager.GetDatatable(sbSql.ToString(), false, "t_item");

            if (DsData != null)
            {
                if (DsData.Tables.Count > 0)
                {
                    if (DsData.Tables.Contains("t_item"))
                    {
                        // For each item already in DsData, the first matching row in the fresh
                        // result is removed. Example: DsData holds A and the query returns A and
                        // B, so only B is returned. A null item_id turns into an empty id in the
                        // filter.
                        foreach (DataRow drItem in DsData.Tables["t_item"].Rows)
                        {
                            DataRow[] drProduct = dttItem.Select(" item_id = '" + drItem["item_id"]?.ToString() + "'");

                            if (drProduct.Length > 0)
                            {
                                dttItem.Rows.Remove(drProduct[0]);

                            }
                        }
                    }
                }
            }
            this.DBManager.Transaction.Commit(iTransactionKardex);

            return dttItem;
        }

        /// <summary>
        /// Builds t_item_x_warehouse stock rows. on_hand and initial_on_hand both come from
        /// stock.qty, the commitment and count columns are the literal '0', and user and location
        /// are echoed from the arguments. The route kind is read from IdRuta, not from the ruta
        /// argument that the second query filters on.
        /// </summary>
        protected override DataTable ObtenerProductosPorBodega(string bodega, string ubicacion, string usuario, string ruta, string empresa)
        {
            System.Data.DataTable data = null;

            try
            {


                String strSql = "select kind_id from t_route where Route_id = '" + EscaparSql(IdRuta) + "'";
                String strTipoRuta = this.DBManager.GetString(strSql);

                // CL004 and CL005 routes report each stock row's own warehouse, across all
                // warehouses at the location. Other routes are limited to the given warehouse and
                // route, with the bodega argument echoed as warehouse_id.
                if (strTipoRuta.Equals("CL004") || strTipoRuta.Equals("CL005"))
                {
                    System.Text.StringBuilder strBuilder = new System.Text.StringBuilder();
                    strBuilder.Append(" SELECT DISTINCT stock.part_id AS 'item_id',  stock.warehouse_id AS 'warehouse_id', '" + EscaparSql(ubicacion) + "' AS 'location_id',");
                    strBuilder.Append(" stock.qty AS 'on_hand', '0' AS 'is_commited', '0' AS 'counted', '" + EscaparSql(usuario) + "' AS 'user_id', ");
                    strBuilder.Append(" '0' AS 'on_order', '0' AS 'on_hand2', '0' AS 'is_commited2', stock.qty AS 'initial_on_hand'");
                    strBuilder.Append(" FROM " + this.DBManager.GetUserDB(empresa) + ".esfa_producto_x_ubicacion stock,");
                    strBuilder.Append(" " + this.DBManager.GetUserDB(empresa) + ".esfa_discount_price_date ListaDePrecios ");
                    // Joining to the price-date table keeps only parts priced under
                    // IdListaPrecios; DISTINCT merges the identical rows that appear when a part
                    // has several price-date rows.
                    strBuilder.Append(" WHERE  (stock.part_id = ListaDePrecios.part_id)");
                    strBuilder.Append(" AND  (ListaDePrecios.discount_code = '" + EscaparSql(IdListaPrecios) + "')");
                    strBuilder.Append(" AND  (stock.location_id = '" + EscaparSql(ubicacion) + "')");

                    data = this.DBManager.GetDatatable(strBuilder.ToString(), false, "t_item_x_warehouse");
                }
                else
                {
                    System.Text.StringBuilder strBuilder = new System.Text.StringBuilder();
                    strBuilder.Append(" SELECT DISTINCT stock.part_id AS 'item_id', '" + EscaparSql(bodega) + "' AS 'warehouse_id', '" + EscaparSql(ubicacion) + "' AS 'location_id',");
                    strBuilder.Append(" stock.qty AS 'on_hand', '0' AS 'is_commited', '0' AS 'counted', '" + EscaparSql(usuario) + "' AS 'user_id', ");
                    strBuilder.Append(" '0' AS 'on_order', '0' AS 'on_hand2', '0' AS 'is_commited2', stock.qty AS 'initial_on_hand'");
                    strBuilder.Append(" FROM " + this.DBManager.GetUserDB(empresa) + ".esfa_producto_x_ubicacion stock,");
                    strBuilder.Append(" " + this.DBManager.GetUserDB(empresa) + ".esfa_discount_price_date ListaDePrecios ");
                    strBuilder.Append(" WHERE  (stock.part_id = ListaDePrecios.part_id)");
                    strBuilder.Append(" AND  (ListaDePrecios.discount_code = '" + EscaparSql(IdListaPrecios) + "')");
                    strBuilder.Append(" AND  (stock.location_id = '" + EscaparSql(ubicacion) + "')");
                    strBuilder.Append(" AND  (stock.warehouse_id = '" + EscaparSql(bodega) + "')");
                    strBuilder.Append(" AND  (stock.route_id= '" + EscaparSql(ruta) + "')");
                    data = this.DBManager.GetDatatable(strBuilder.ToString(), false, "t_item_x_warehouse");

                }
            }
            catch (Exception e)
            {
                // The message is written to the console, then the bare throw rethrows the same
                // exception with its stack intact.
                System.Console.WriteLine(e.Message);
                throw;
            }

            return data;
        }



        protected override void ObtenerPaqueteProducto(ref DataSet ds)
        {

        
            // The base product package runs first and outside the try, so its errors reach the
            // caller unchanged. Failures in the four extra tables are replaced by an exception
            // whose only text is 'client'.
            base.ObtenerPaqueteProducto(ref ds);
            try
            {
                String strSql;

                // Obtenemos liquidaciones de inventario
                strSql = "SELECT a.doc_entry, a.system_company_id, a.doc_num,  a.doc_type, a.canceled, a.printed,  a.date, a.user_id, a.serie_id, a.serie_type, a.update_date, a.cancel_date, a.from_warehouse_id, a.to_warehouse_id, a.warehouse_user, a.card_name FROM " + this.DBManager.GetUserDB(IdEmpresa) + ".v_inventory_list_erp a, t_user b WHERE (doc_status = 'O' OR doc_status = 'R') AND a.warehouse_user = b.vendedor_id  AND b.user_id = '" + EscaparSql(IdUsuarioRuta) + "' ";
                ds.Tables.Add(this.DBManager.GetDatatable(strSql, false, "t_inventory_list_erp"));

                // Detail lines take every document in status O or R. They lack the user filter
                // applied to the headers above, which keep only lists whose warehouse_user is the
                // route user's vendedor_id.
                strSql = "SELECT system_company_id, doc_entry, item_id, item_desc, qty_product, open_qty, serie_type FROM " + this.DBManager.GetUserDB(IdEmpresa) + ".v_inventory_list_detail_erp WHERE doc_status = 'O' OR doc_status = 'R'";
                ds.Tables.Add(this.DBManager.GetDatatable(strSql, false, "t_inventory_list_detail_erp"));

                // Warehouse list for the company, unfiltered, returned as t_location_x_warehouse.
                strSql = "SELECT system_company_id, warehouse_id, warehouse_des FROM " + this.DBManager.GetUserDB(IdEmpresa) + ".esfa_ubicaciones_bodega ";
                ds.Tables.Add(this.DBManager.GetDatatable(strSql, false, "t_location_x_warehouse"));

                // Servicios asignados
                strSql = "SELECT call_id as doc_entry, system_company_id, object_type, subject, item_code, item_name, customer, customer_name, description, assignee, 'Y' as sync, status FROM " + this.DBManager.GetUserDB(IdEmpresa) + ".v_order_service_call WHERE status = '-3' ";
                // Only service calls with status '-3' are sent; each is flagged sync 'Y', with
                // call_id exposed as doc_entry.
                ds.Tables.Add(this.DBManager.GetDatatable(strSql, false, "t_service_call"));
            }
            catch (Exception)
            {
                throw new Exception("client");
            }
        }

        /// <summary>
        /// Adds open, uncancelled ERP invoices to dsData as t_invoice and reports the outcome in dr
        /// instead of throwing. Success writes MSG with 'Proceso exitoso', failure writes ERR with
        /// the exception text, and each is stamped with the current time. When dr is null, errors
        /// are swallowed and nothing is reported.
        /// </summary>
        protected override void get_invoices(String strRouteId, ref DataSet dsData, DataRow dr)
        {  try
            {
                System.Text.StringBuilder sbSql = new System.Text.StringBuilder();
                sbSql.Append(" select b.doc_entry, "
                    + "#trim#(b.system_company_Id) system_company_Id, b.doc_num,  "
                    + " b.doc_type, b.canceled, ");
                sbSql.Append(" b.printed, b.object_type, b.doc_date,  "
                    + " b.doc_due_date, #trim#(b.card_code) card_code, b.card_name,  "
                    + " b.address, ");
                sbSql.Append(" b.vat_sum, b.vat_sum_fc,  "
                    + " b.disc_percent, b.disc_sum, b.disc_sum_fc,  "
                    + " #trim#(b.doc_curr) doc_curr, b.doc_rate, b.doc_total, ");
                // Fixed columns mark every row with ref2 'ERP', and the closing columns add sync
                // 'Y' and serie_type 'IN'.
                sbSql.Append(" b.doc_total_fc, b.paid_to_date, b.paid_fc,  "
                    + " b.ref1, 'ERP' as ref2, b.comments,  "
                    + " b.doc_time, #trim#(b.slp_code) slp_code, ");
                sbSql.Append(" b.confirmed, b.create_date, #trim#(b.series) series,   "
                    + " b.tax_date, b.address2, b.paid_sum,  "
                    + " b.paid_sum_fc, ");
                sbSql.Append(" b.update_date,  "
                    + " b.vat_date, b.cancel_date, b.doc_status, 'Y' as sync,"
                    + " 'IN' as serie_type ");
                sbSql.Append(" from t_invoice_erp b ");
                // Invoices must belong to a customer on the route and carry a slp_code that
                // matches some user's vendedor_id, compared as nvarchar; that user need not be the
                // route user.
                sbSql.Append(" where  card_code in ( ");
                sbSql.Append(" select distinct a.customer_id from t_customers_x_t_route a ");
                sbSql.Append(" where a.route_id = '" + EscaparSql(this.IdRuta) + "') ");
                sbSql.Append(" and  cast(b.slp_code as nvarchar) in ( ");
                sbSql.Append(" select  c.vendedor_id from t_user c ");
                sbSql.Append(" where c.vendedor_id = cast(b.slp_code as nvarchar)) ");
                sbSql.Append(" and   b.canceled= 'N' ");
                sbSql.Append(" and  b.doc_status ='O' ");

                dsData.Tables.Add(this.DBManager.GetDatatable(sbSql.ToString(), false, "t_invoice"));

                // When dr is null, a successful load still leaves the table in dsData.
                if (dr == null) return;
                dr["result_type"] = "MSG";
                dr["description"] = "Proceso exitoso";
                dr["date"] = DateTime.Now;
            }
            catch (Exception oException)
            {
                if (dr == null) return;
                dr["result_type"] = "ERR";
                dr["description"] = oException.Message;
                dr["date"] = DateTime.Now;
            }
        }

    }
}
