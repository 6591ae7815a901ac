/*
 * Overrides three data-loading steps of the WsEsfa3 web service for one client schema, building
 * SQL text by hand and running it through DBManager. get_item and ObtenerProductosPorBodega both
 * link products to the discount price list and to stock at a location, so each returns only items
 * that have a price in the list and a stock row at that location. ObtenerPaqueteProducto lets the
 * base class fill the DataSet first, then appends fixed-asset, employee and open
 * physical-inventory tables. Every text value spliced into SQL or into a DataTable filter goes
 * through EscaparSql first.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Text;
using Cytenor.Data;
using System.IO.Compression;

namespace EsfaServicio.WebServices.Esfa3
{
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [ToolboxItem(false)]
    public class WsEsfa3MELLALIO : WsEsfa3
    {
        /// <summary>
        /// Returns product columns from esfa_producto for items that have stock at the trimmed
        /// location and a price under the discount code, minus items already present in DsData's
        /// t_item table. The query runs between Begin and Commit on one transaction handle. A null
        /// strLocationId throws at Trim before any query runs.
        /// </summary>
        protected override DataTable get_item(string strDbUser, string strDiscountCode, string strLocationId, string strWarehouseId)
        {
            StringBuilder strBuilder = new StringBuilder();

            strBuilder.Append("  select");
            strBuilder.Append(ObtenerCamposDeProducto());
            strBuilder.Append(" from ");
            strBuilder.Append(strDbUser);
            strBuilder.Append(".esfa_producto c");
            strBuilder.Append("  where c.producto_id in ");
            strBuilder.Append(" (select distinct b.part_id  from ");
            strBuilder.Append(strDbUser);
            strBuilder.Append(
                ".esfa_discount_price_date b,  ");
            strBuilder.Append(strDbUser);
            strBuilder.Append(
                ".esfa_producto_x_ubicacion a where a.location_id = '");
            strBuilder.Append(EscaparSql(strLocationId.Trim()));
            strBuilder.Append("' and a.part_id = b.part_id ");
            strBuilder.Append("  and b.discount_code = '");
            strBuilder.Append(EscaparSql(strDiscountCode));
            strBuilder.Append("')");

            int trans;
            trans = DBManager.Transaction.Begin();
            // Sets a 1000-second timeout on a command created from this transaction's entry.
            DBManager[trans].CreateCommand().CommandTimeout = 1000;
            DataTable dtTablaDevuelta = DBManager.GetDatatable(strBuilder.ToString(), false, "t_item", -1);

            // Rows already in DsData.t_item are dropped so the caller receives only new items. For
            // example, if the query yields A, B and C and DsData already holds B, the result is A
            // and C.
            if (DsData != null && DsData.Tables.Count > 0)
            {
                if (DsData.Tables.Contains("t_item"))
                {
                    foreach (DataRow it in DsData.Tables["t_item"].Rows)
                    {
                        // The filter is a DataTable expression, not SQL, but it uses the same
                        // quote doubling, so an id such as X'1 still matches. Only the first
                        // matching row is removed, so a duplicate item_id in the query result
                        // would leave one copy.
                        DataRow[] rows = dtTablaDevuelta.Select(" item_id = '" + EscaparSql(Convert.ToString(it["item_id"])) + "'");
                        if (rows.Length > 0)
                        {
                            dtTablaDevuelta.Rows.Remove(rows[0]);
                        }
                    }
                }
            }

            DBManager.Transaction.Commit(trans);
            return dtTablaDevuelta;
        }

        /// <summary>
        /// Builds one stock row per item at the given location from esfa_producto_x_ubicacion. The
        /// location and user columns are filled with the passed values, and the commit, order and
        /// second-unit columns are set to the constant '0'. The price-list join uses IdListaPrecios
        /// rather than a parameter.
        /// </summary>
        protected override DataTable ObtenerProductosPorBodega(string bodega, string ubicacion, string usuario, string ruta, string empresa)
        {
            DataTable dtTablaDevuelta = null;
            try
            {
                StringBuilder strStrBuilder = new StringBuilder();

                strStrBuilder.Append(" SELECT DISTINCT stock.part_id AS 'item_id', stock.warehouse_id AS 'warehouse_id', '" + EscaparSql(ubicacion) + "' AS 'location_id',");
                strStrBuilder.Append(" stock.qty AS 'on_hand', '0' AS 'is_commited', '0' AS 'counted', '" + EscaparSql(usuario) + "' AS 'user_id', ");
                // initial_on_hand repeats qty, so both start out equal.
                strStrBuilder.Append(" '0' AS 'on_order', '0' AS 'on_hand2', '0' AS 'is_commited2', stock.qty AS 'initial_on_hand'");
                strStrBuilder.Append(" FROM " + DBManager.GetUserDB(empresa) + ".esfa_producto_x_ubicacion stock,");
                strStrBuilder.Append(" " + DBManager.GetUserDB(empresa) + ".esfa_discount_price_date ListaDePrecios ");
                strStrBuilder.Append(" WHERE  (stock.part_id = ListaDePrecios.part_id)");
                strStrBuilder.Append(" AND  (ListaDePrecios.discount_code = '" + EscaparSql(IdListaPrecios) + "')");
                strStrBuilder.Append(" AND  (stock.location_id = '" + EscaparSql(ubicacion) + "')");
                dtTablaDevuelta = DBManager.GetDatatable(strStrBuilder.ToString(), false, "t_item_x_warehouse");
            }
            catch (Exception exc)
            {
                // Errors only reach the console, and the method then returns null, so callers must
                // check for a null table.
                System.Console.WriteLine(exc.Message);
            }
            return dtTablaDevuelta;
        }

        /// <summary>
        /// The base tables are loaded first, and the six extra tables are then appended in a fixed
        /// order.
        /// </summary>
        protected override void ObtenerPaqueteProducto(ref DataSet ds)
        {
            base.ObtenerPaqueteProducto(ref ds);
            try
            {
                //Informacion de Activos Fijos
                string strConsulta = "SELECT ItemCode as item_code, ItemName as item_name, CodigoGrupo as codigo_grupo, NombreGrupo as nombre_grupo FROM " + DBManager.GetUserDB(IdEmpresa) + ".HANA_SBOV_HH_ActivosFijos ";
                // DataSet.Tables.Add throws if ds already holds a table with the same name, and
                // that error is turned into the generic exception below.
                ds.Tables.Add(DBManager.GetDatatable(strConsulta, false, "t_fixed_assets"));

                strConsulta = "SELECT Code as code, Name as name, DocEntry as doc_entry, Canceled as canceled, Object as object, LogInst as log_inst, UserSign as user_sign, Transfered as transfered, CreateDate as create_date, CreateTime as create_time, UpdateDate as update_date, UpdateTime as update_time, DataSource as data_source FROM " + DBManager.GetUserDB(IdEmpresa) + ".HANA_AF_ESTADO ";
                ds.Tables.Add(DBManager.GetDatatable(strConsulta, false, "t_status_fixed_assets"));

                strConsulta = "SELECT Code as code, Name as name, DocEntry as doc_entry, Canceled as canceled, Object as object, LogInst as log_inst, UserSign as user_sign, Transfered as transfered, CreateTime as create_time, UpdateDate as update_date, UpdateTime as update_time, DataSource as data_source FROM " + DBManager.GetUserDB(IdEmpresa) + ".HANA_AF_UBICACION ";
                ds.Tables.Add(DBManager.GetDatatable(strConsulta, false, "t_location_fixed_assets"));

                strConsulta = "SELECT empID as emp_id, lastName as last_name, firstName as first_name, middleName as middle_name, sex, dept, userId as user_id, email FROM " + DBManager.GetUserDB(IdEmpresa) + ".HANA_OHEM ";
                ds.Tables.Add(DBManager.GetDatatable(strConsulta, false, "t_employee"));

                //inventario fisico
                strConsulta = "SELECT a.doc_entry, a.system_company_id, a.doc_num,  a.doc_type, a.canceled, a.date, a.serie_id, a.serie_type, a.update_date, a.to_warehouse_id, a.user_id FROM " + DBManager.GetUserDB(IdEmpresa) + ".v_inventory_list_erp a WHERE (doc_status = 'O' ) AND Status = 'P' ";
                // Only documents with doc_status 'O' and Status 'P' are sent; the detail query
                // below applies the same filter so headers and lines stay consistent.
                ds.Tables.Add(DBManager.GetDatatable(strConsulta, false, "t_inventory_list_erp"));

                strConsulta = "SELECT system_company_id, doc_entry, item_id, item_desc, qty_product, open_qty FROM " + DBManager.GetUserDB(IdEmpresa) + ".v_inventory_list_detail_erp WHERE doc_status = 'O' AND Status = 'P' ";
                ds.Tables.Add(DBManager.GetDatatable(strConsulta, false, "t_inventory_list_detail_erp"));
            }
            catch (Exception)
            {
                // Any failure, including one from a query or a duplicate table name, is replaced
                // by an exception whose message is "client", and the original error is lost.
                // Tables added before the failure remain in ds.
                throw new Exception("client");
            }

        }

        /// <summary>
        /// Doubles each single quote so a value stays inside its SQL literal; for example, O'Neil
        /// becomes O''Neil. A null input returns null, which Append and string concatenation add as
        /// empty text.
        /// </summary>
        private static string EscaparSql(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }
    }
}
