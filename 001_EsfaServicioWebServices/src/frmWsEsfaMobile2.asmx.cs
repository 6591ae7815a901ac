/*
 * Serves handheld route devices through web methods. Each method checks the device against its
 * route, reads inventory and sale orders, and writes route, vehicle and sync flags back through
 * DBManager. Most methods set the thread culture to es-GT and stamp the shared DatFechaRuta field
 * with the current time before querying. get_sale_orders uses DatFechaRuta as the lower bound on
 * dispatch dates, so it depends on the field having been set first. Pre-sale inventory is built as
 * raw SQL from overridable field and grouping fragments, then compressed by zip_ds. Results come
 * back as DataSets, as "MSG|"/"ERR|" strings, or as result_type, description and date written into
 * a caller-supplied DataRow.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Data;
using System.Data.Sql;
using Cytenor.Data;
using mdl_invoicing_bo;
using C1.C1Zip;
using System.Globalization;
using Cytenor;
using System.Data.SqlClient;
using System.Xml.Linq;
using System.Text;
using System.Threading;

namespace EsfaServicio.WebServices
{
    public partial class WsEsfaMobile38 : WsCommonService
    {
        #region Métodos de clase
        /// <summary>
        /// Loads the series for a warehouse and drops those already listed in the T_SERIES_X_ITEM
        /// table of DsData, so the result holds only series the caller does not have yet. When
        /// DsData is null, has no tables or lacks that table, the full server table is returned
        /// unchanged.
        /// </summary>
        protected DataTable DarSeriesXBodega(string strIdBodega, string strIdEmpresa)
        {
            DataTable tbl = ObtenerSeriesPorBodega(strIdBodega, strIdEmpresa);
            // Renamed to T_SERIES_X_ITEM, the same name as the DsData table it is compared with
            // below.
            tbl.TableName = "T_SERIES_X_ITEM";
            if (DsData != null)
            {
                if (DsData.Tables.Count > 0)
                {
                    if (DsData.Tables.Contains("T_SERIES_X_ITEM"))
                    {
                        // warehouse_id joins the match only when the DsData table carries that
                        // column; without it, a series matches on item, number and company in any
                        // warehouse.
                        Boolean blTieneWarehouseId = DsData.Tables["T_SERIES_X_ITEM"].Columns.Contains("warehouse_id");
                        foreach (DataRow dr in DsData.Tables["T_SERIES_X_ITEM"].Rows)
                        {
                            // Builds a DataTable.Select filter from the values of the DsData row,
                            // each written as a quoted literal.
                            string strFiltro = " item_id = '" + dr["item_id"].ToString() + "' and "
                                + " serie_num = '" + dr["serie_num"].ToString() + "'"
                                + "and "
                                + " system_company_Id = '" + dr["system_company_Id"].ToString() + "'";
                            if (blTieneWarehouseId)
                            {
                                strFiltro += " and warehouse_id ='" + dr["warehouse_id"].ToString() + "'";
                            }
                            DataRow[] drsRow = tbl.Select(strFiltro);
                            // Only the first match is removed per DsData row. For example, if tbl
                            // has two rows for item 5 and serie_num A and DsData holds one such
                            // row, one of the two is still returned.
                            if (drsRow.Length > 0) tbl.Rows.Remove(drsRow[0]);
                        }
                    }
                }
            }
            return tbl;
        }

        /// <summary>
        /// Applies every row of the t_route and t_vehicle tables of dsExpenses as updates inside
        /// one DBManager transaction, routes first, then vehicles. The SQL for each row comes from
        /// get_sql_route_update and get_sql_vehicle_update. The outcome goes into drResult, which
        /// must already have result_type, description and date columns.
        /// </summary>
        protected void send_route(DataSet dsExpenses, ref DataRow drResult)
        {
            // Sets the es-GT culture on the current thread, which governs culture-sensitive
            // formatting and parsing for the rest of this call.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");

            int transactionId = DBManager.Transaction.Begin();

            try
            {
                // Both tables must exist in dsExpenses: a missing name makes the
                // DataTableCollection indexer return null, the Rows access then throws, and the
                // catch rolls back and reports the error.
                if (dsExpenses.Tables["t_route"].Rows.Count > 0)
                {
                    foreach (DataRow drExpense in dsExpenses.Tables["t_route"].Rows)
                    {
                        DBManager.ExecuteUpdate(get_sql_route_update(drExpense), transactionId);
                    }
                }
                if (dsExpenses.Tables["t_vehicle"].Rows.Count > 0)
                {
                    foreach (DataRow drExpense in dsExpenses.Tables["t_vehicle"].Rows)
                    {
                        DBManager.ExecuteUpdate(get_sql_vehicle_update(drExpense), transactionId);
                    }
                }

                // The commit is reached only after every route and vehicle update has succeeded;
                // one failing update rolls back all earlier ones in the same call.
                DBManager.Transaction.Commit(transactionId);
                drResult["result_type"] = "MSG";
                drResult["description"] = "Proceso exitoso";
                drResult["date"] = DateTime.Now;
            }
            catch (Exception exc)
            {
                // After a failure nothing from this call remains in the database, and the
                // exception message becomes the description. The exception is not rethrown, so the
                // caller must read result_type to learn that the call failed.
                DBManager.Transaction.Rollback(transactionId);
                drResult["result_type"] = "ERR";
                drResult["description"] = exc.Message;
                drResult["date"] = DateTime.Now;
            }
        }

        /// <summary>
        /// Once the device passes the route check, returns all rows of item_x_warehouse, with no
        /// filter in the SQL, as dataset ds_item_x_warehouse holding table t_item_x_warehouse.
        /// </summary>
        [WebMethod(EnableSession = false)]
        public DataSet get_item_x_warehou(string strHhId, string strRouteId, string strSystemCompanyId)
        {
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            DatFechaRuta = DateTime.Now;
            // validate_curr_hh gates the call: a device that does not match the route gets an
            // exception, which ASMX returns to the client as a SOAP fault.
            if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                throw new Exception("Este Dispositivo no coincide con esta Ruta");
            string strDataSetName = "ds_item_x_warehouse";
            string strSchemaName = "esfa";
            string strTableName = "t_item_x_warehouse";
            // The dataset, schema and table names are passed by ref. This call passes -1 where the
            // transactional methods pass the id returned by DBManager.Transaction.Begin.
            return DBManager.GetDataset(@"select *  from item_x_warehouse ", ref strDataSetName, ref strSchemaName, ref strTableName, -1);
        }

        /// <summary>
        /// The body is empty, so a call returns at once without touching any data.
        /// </summary>
        [WebMethod(EnableSession = false)]
        public void Test()
        {
        }

        /// <summary>
        /// Select list for the pre-sale inventory query, summing b.qty per product and warehouse.
        /// literales is appended after warehouse_id with no separator, so any extra columns must
        /// begin with a comma; ObtenerInventarioPreventa passes an empty string.
        /// </summary>
        protected virtual string ObtenerCamposParaInventarioPreVenta(string literales)
        {
            StringBuilder sbSql = new StringBuilder();
            sbSql.Append(" a.producto_id,");
            sbSql.Append(" sum(b.qty) cantidad, ");
            sbSql.Append(" a.producto_dsc,");
            sbSql.Append(" a.familia_dsc,");
            sbSql.Append(" a.marca_dsc,");
            sbSql.Append(" a.sabor_dsc, ");
            sbSql.Append(" #trim#(a.stock_um) stock_um,");
            sbSql.Append(" #trim#(b.warehouse_id) warehouse_id ");
            sbSql.Append(literales);
            return sbSql.ToString();
        }

        /// <summary>
        /// GROUP BY list paired with ObtenerCamposParaInventarioPreVenta: every non-aggregated
        /// column of that list appears here, without the #trim# wrapper. An override of either
        /// method must keep the two lists in step, and columns added through literales must also be
        /// grouped or aggregated, or the query is not valid SQL.
        /// </summary>
        protected virtual string ObtenerAgrupadoresParaInventarioPreVenta()
        {
            StringBuilder sbSql = new StringBuilder();
            sbSql.Append(" a.producto_id,");
            sbSql.Append(" a.producto_dsc,");
            sbSql.Append(" a.familia_dsc,");
            sbSql.Append(" a.marca_dsc,");
            sbSql.Append(" a.sabor_dsc,");
            sbSql.Append(" a.stock_um,");
            sbSql.Append(" b.warehouse_id ");
            return sbSql.ToString();
        }

        /// <summary>
        /// Builds and runs the pre-sale stock query for the route's warehouses after checking the
        /// device against the route. Each filter argument becomes either a LIKE pattern or a
        /// comparison of the column with itself. Rows of esfa_producto joined to
        /// esfa_producto_x_ubicacion are grouped, and only products with positive total stock are
        /// kept. The result is a new DataSet with one table, t_item_x_warehouse.
        /// </summary>
        protected virtual DataSet ObtenerInventarioPreventa(string systemCompanyId,
                string warehouse, string strProductId, string strFamilyId, string strBrandId,
                string strFlavorId, string strProductDsc, string strRouteId, string strUserId,
                string strPassword, string strHhId, string strSystemCompanyId)
        {
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");

            DatFechaRuta = DateTime.Now;
            if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                throw new Exception("Este Dispositivo no coincide con esta Ruta");

            // Dollar signs are stripped from family, brand and flavor before use. These three are
            // used without a null check, so callers must send at least an empty string.
            strFamilyId = strFamilyId.Replace("$", "");
            strBrandId = strBrandId.Replace("$", "");
            strFlavorId = strFlavorId.Replace("$", "");
            // An empty filter becomes a self comparison such as "a.producto_id =a.producto_id",
            // which keeps every row whose column is not NULL. A non-empty filter becomes a LIKE
            // with quotes doubled: "O'K" turns into " like '%O''K%'" and matches any product id
            // containing O'K.
            if (strProductId == null || strProductId.Trim().Equals(""))
                strProductId = "=a.producto_id";
            else
                strProductId = " like '%" + strProductId.Replace("'", "''") + "%'";
            if (strFamilyId.Trim().Equals(""))
                strFamilyId = "=a.familia_id";
            else
                strFamilyId = " like '%" + strFamilyId.Replace("'", "''") + "%'";
            if (strBrandId.Trim().Equals(""))
                strBrandId = "=a.marca_id";
            else
                strBrandId = " like '%" + strBrandId.Replace("'", "''") + "%'";
            if (strFlavorId.Trim().Equals(""))
                strFlavorId = "=a.sabor_id";
            else
                strFlavorId = " like '%" + strFlavorId.Replace("'", "''") + "%'";
            if (strProductDsc == null || strProductDsc.Trim().Equals(""))
                strProductDsc = "=a.producto_dsc";
            else
                strProductDsc = " like '%" + strProductDsc.Replace("'", "''") + "%'";

            // Tables are qualified with the database name that DBManager.GetUserDB returns for
            // systemCompanyId plus a dot, so a result X yields "X.esfa_producto".
            string strSystem = DBManager.GetUserDB(systemCompanyId) + ".";

            StringBuilder strSql = new StringBuilder();
            //el distinct esta por si acaso los datos en la festa o en cualquier otro lado estan mal
            strSql.Append("select distinct ");
            strSql.Append(ObtenerCamposParaInventarioPreVenta(""));
            strSql.Append(" from " + strSystem + "esfa_producto a, ");
            strSql.Append(strSystem);
            strSql.Append("esfa_producto_x_ubicacion b ");
            strSql.Append(" where a.producto_id ");
            strSql.Append(strProductId);
            strSql.Append(" and a.producto_id = b.part_id and a.familia_id ");
            strSql.Append(strFamilyId);
            strSql.Append(" and a.marca_id ");
            strSql.Append(strBrandId);
            strSql.Append(" and a.sabor_id ");
            strSql.Append(strFlavorId);
            strSql.Append(" and a.producto_dsc ");
            strSql.Append(strProductDsc);
            strSql.Append(" and b.warehouse_id in ( ");
            // The warehouse ids inside the IN clause come from ObtenerBodegasDeLaRuta, given the
            // route and the warehouse argument.
            strSql.Append(ObtenerBodegasDeLaRuta(strRouteId, warehouse));
            strSql.Append(")");
            strSql.Append(" group by");
            strSql.Append(ObtenerAgrupadoresParaInventarioPreVenta());
            // HAVING drops every product and warehouse pair whose summed quantity is zero or
            // negative.
            strSql.Append(" having sum(b.qty) > 0 ");

            DataSet ds = new DataSet();
            // The table is named t_item_x_warehouse, the same table name get_item_x_warehou
            // returns.
            ds.Tables.Add(DBManager.GetDatatable(strSql.ToString(), false, "t_item_x_warehouse"));



            return ds;
        }

        /// <summary>
        /// Web entry for pre-sale inventory: the DataSet from ObtenerInventarioPreventa goes to
        /// zip_ds with the route and user ids, and the resulting bytes are returned. Exceptions
        /// from the route check or the query are not caught here.
        /// </summary>
        [WebMethod(EnableSession = false)]
        public byte[] get_inventory_pre_sale(string systemCompanyId, string warehouse, string strProductId, string strFamilyId,
                string strBrandId, string strFlavorId, string strProductDsc, string strRouteId, string strUserId,
                string strPassword, string strHhId, string strSystemCompanyId)
        {
            return zip_ds(ObtenerInventarioPreventa(systemCompanyId, warehouse, strProductId, strFamilyId,
                        strBrandId, strFlavorId, strProductDsc, strRouteId, strUserId,
                        strPassword, strHhId, strSystemCompanyId), strRouteId, strUserId);
        }

        /// <summary>
        /// Accepts only digits, commas, single quotes and white space, because both mark_as_send
        /// methods splice the list as text into an IN clause. "12, 15, '20'" passes, while "12;5"
        /// fails on the semicolon. An empty string passes, but both callers return earlier for a
        /// blank list.
        /// </summary>
        private static bool EsListaDeDocumentosValida(string strLista)
        {
            foreach (char c in strLista)
            {
                if ((c < '0' || c > '9') && c != ',' && c != '\'' && !char.IsWhiteSpace(c))
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Marks the listed sale orders as synced with esfa_status 6, which removes them from the
        /// set get_sale_orders downloads (sync N, esfa_status 5). strArrSaleOrders is a
        /// comma-separated list of doc_entry values. Failures come back as "ERR|" strings rather
        /// than exceptions.
        /// </summary>
        [WebMethod(EnableSession = false)]
        public string mark_as_send_sale_orders(string strArrSaleOrders, string strUserId, string strPassword, string strRouteId, string strHhId, string strSystemCompanyId)
        {
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            DatFechaRuta = DateTime.Now;
            // Unlike the inventory methods, a failed route check is reported as an "ERR|" string
            // instead of a thrown exception.
            if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                return "ERR|Este Dispositivo no coincide con esta Ruta";
            StringBuilder sbSql = new StringBuilder();
            // A blank list counts as success and makes no database call; a null list throws from
            // Trim before any check.
            if (strArrSaleOrders.Trim().Equals("")) return "MSG|Proceso exitoso!";
            if (!EsListaDeDocumentosValida(strArrSaleOrders)) return "ERR|Lista de documentos no valida";
            string strDocStatus;
            string esfa_status;
            string strRefNotClosed;
            string strLastUpdateDate;
            string strFinalStatus;
            string strSession;
            // Runs only after the list has passed validation and before the transaction begins;
            // strUserId is passed by ref, so the call can change it.
            get_route_values(ref strUserId, out strDocStatus, out esfa_status,
                                out strRefNotClosed, out strLastUpdateDate, out strFinalStatus, out strSession);
            int transactionId = DBManager.Transaction.Begin();
            try
            {
                // The update and the commit share one transaction, so on failure the rollback
                // leaves every listed order as it was.
                sbSql.Append(" update t_sale_order set sync='Y', esfa_status = '6'  where doc_entry in (");
                sbSql.Append(strArrSaleOrders);
                sbSql.Append(")");
                DBManager.ExecuteUpdate(sbSql.ToString(), transactionId);
                DBManager.Transaction.Commit(transactionId);
                return "MSG|Proceso exitoso!";
            }
            catch (Exception exc)
            {
                DBManager.Transaction.Rollback(transactionId);
                return "ERR|" + exc.Message;
            }
        }

        /// <summary>
        /// Sets sync to Y on the listed invoices in t_invoice and changes no other column. The
        /// parameters put strSystemCompanyId before strHhId, the reverse of
        /// mark_as_send_sale_orders, which matters to callers that pass arguments by position.
        /// </summary>
        [WebMethod(EnableSession = false)]
        public string mark_as_send_invoices(string strArrSaleOrders, string strUserId, string strPassword, string strRouteId, string strSystemCompanyId, string strHhId)
        {
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                return "ERR|Este Dispositivo no coincide con esta Ruta";
            if (strArrSaleOrders.Trim().Equals("")) return "MSG|Proceso exitoso!";
            if (!EsListaDeDocumentosValida(strArrSaleOrders)) return "ERR|Lista de documentos no valida";
            StringBuilder sbSql = new StringBuilder();
            // The table name is written here as a literal, so an override of DarNombreTablaFactura
            // does not change the table this statement updates.
            sbSql.Append(" update t_invoice set sync='Y' where doc_entry in (");
            sbSql.Append(strArrSaleOrders);
            sbSql.Append(")");
            try
            {
                // The update runs with transaction id -1 instead of an id from
                // DBManager.Transaction.Begin, and the catch has no rollback step.
                DBManager.ExecuteUpdate(sbSql.ToString(), -1);
                return "MSG|Proceso exitoso!";
            }
            catch (Exception exc)
            {
                return "ERR|" + exc.Message;
            }
        }

        /// <summary>
        /// Runs the same three sale-order queries as get_sale_orders, without the payment_method_id
        /// column, after setting DatFechaRuta to a fixed moment rather than the current time. Each
        /// result table is loaded into dtSaleOrder in turn and renamed.
        /// </summary>
        [WebMethod]
        public void get_sale_orderstest(string strRouteId)
        {
            // Assigns the shared DatFechaRuta field of the instance, not a local value.
            DatFechaRuta = new DateTime(2011, 6, 27, 0, 0, 5);

            try
            {
                QueryBuilder query = DBManager.Query;
                query.Select("p.doc_entry")
                .Select("p.system_company_Id")
                .Select("p.doc_num")
                .Select("p.doc_type")
                .Select("p.canceled")
                .Select("p.hand_written")
                .Select("p.printed")
                .Select("p.object_type")
                .Select("p.doc_date")
                .Select("p.doc_due_date")
                .Select("p.card_code")
                .Select("p.card_name")
                .Select("p.address")
                .Select("p.vat_sum")
                .Select("p.vat_sum_fc")
                .Select("p.disc_percent")
                .Select("p.disc_sum")
                .Select("p.disc_sum_fc")
                .Select("p.doc_curr")
                .Select("p.doc_rate")
                .Select("p.doc_total")
                .Select("p.doc_total_fc")
                .Select("p.paid_to_date")
                .Select("p.paid_fc")
                .Select("p.ref1")
                .Select("p.ref2")
                .Select("p.comments")
                .Select("p.doc_time")
                .Select("p.slp_code")
                .Select("p.confirmed")
                .Select("p.create_date")
                .Select("p.series")
                .Select("p.serie_type")
                .Select("p.tax_date")
                .Select("p.address2")
                .Select("p.paid_sum")
                .Select("p.paid_sum_fc")
                .Select("p.update_date")
                .Select("p.closing_date")
                .Select("p.vat_date")
                .Select("p.cancel_date")
                .Select("p.doc_status")
                .Select("p.sync")
                .Select("p.esfa_status")
                .Select("p.error_code")
                .Select("p.error_description")
                .Select("p.vm_reference")
                .Select("p.route_id")
                .Select("p.doc_entry_hh")
                ;
                query.From("t_sale_order", "p");
                query.From("t_dispatch_x_route", "dxr");
                query.WhereFieldsEqual("dxr.doc_num", "p.doc_num");
                query.WhereFieldsEqual("dxr.system_company_Id", "p.system_company_Id");
                query.WhereFieldsEqual("dxr.series", "p.series");
                query.Where("dxr.route_id", QueryBuilder.RelOps.Equals, strRouteId);
                query.Where("dxr.date", QueryBuilder.RelOps.GreaterThanEqual, DatFechaRuta);
                query.Where("p.sync", QueryBuilder.RelOps.Equals, "N");
                query.Where("p.canceled", QueryBuilder.RelOps.Equals, "N");
                query.Where("p.doc_status", QueryBuilder.RelOps.Equals, "O");
                query.Where("p.esfa_status", QueryBuilder.RelOps.Equals, "5");
                string strSql = DBManager.Query.GetQueryString();
                DataTable dtSaleOrder = DBManager.GetDatatable(strSql, true);
                dtSaleOrder.TableName = "t_sale_order";
                QueryBuilder query2 = DBManager.Query;
                query2.Select("pd.line_num")
                .Select("pd.system_company_Id")
                .Select("pd.doc_entry")
                .Select("pd.target_type")
                .Select("pd.target_entry")
                .Select("pd.base_ref")
                .Select("pd.base_type")
                .Select("pd.base_entry")
                .Select("pd.base_line")
                .Select("pd.line_status")
                .Select("pd.item_code")
                .Select("pd.description")
                .Select("pd.quantity")
                .Select("pd.ship_date")
                .Select("pd.open_qty")
                .Select("pd.price")
                .Select("pd.currency")
                .Select("pd.rate")
                .Select("pd.disc_prcnt")
                .Select("pd.line_total")
                .Select("pd.total_frgn")
                .Select("pd.open_sum")
                .Select("pd.open_sum_fc")
                .Select("pd.whs_code")
                .Select("pd.slp_code")
                .Select("pd.commission")
                .Select("pd.tax_status")
                .Select("pd.vat_prcnt")
                .Select("pd.tax_type")
                .Select("pd.tax_code")
                .Select("pd.vat_sum")
                .Select("pd.vat_sum_frgn")
                .Select("pd.base_qty")
                .Select("pd.base_open_qty")
                .Select("pd.family_id")
                .Select("pd.family_dsc")
                .Select("pd.brand_id")
                .Select("pd.brand_dsc")
                .Select("pd.flavor_id")
                .Select("pd.flavor_dsc")
                .Select("pd.promotional")
                .Select("pd.selling_um")
                .Select("pd.acct_code")
                .Select("pd.stock_um")
                .Select("pd.selling_qty")
                ;
                query2.From("v_sale_order_row", "pd");
                query2.From("t_sale_order", "p");
                query2.From("t_dispatch_x_route", "dxr");
                query2.WhereFieldsEqual("dxr.doc_num", "p.doc_num");
                query2.WhereFieldsEqual("dxr.system_company_Id", "p.system_company_Id");
                query2.WhereFieldsEqual("dxr.series", "p.series");
                query2.WhereFieldsEqual("pd.doc_entry", "p.doc_entry");
                query2.WhereFieldsEqual("pd.system_company_Id", "p.system_company_Id");
                query2.Where("dxr.route_id", QueryBuilder.RelOps.Equals, strRouteId);
                query2.Where("dxr.date", QueryBuilder.RelOps.GreaterThanEqual, DatFechaRuta);
                query2.Where("p.sync", QueryBuilder.RelOps.Equals, "N");
                query2.Where("p.canceled", QueryBuilder.RelOps.Equals, "N");
                query2.Where("p.doc_status", QueryBuilder.RelOps.Equals, "O");
                query2.Where("p.esfa_status", QueryBuilder.RelOps.Equals, "5");
                strSql = DBManager.Query.GetQueryString();
                dtSaleOrder = DBManager.GetDatatable(strSql, true);
                dtSaleOrder.TableName = "t_sale_order_row";
                QueryBuilder query3 = DBManager.Query;
                query3.Select("pp.id")
                .Select("pp.doc_entry")
                .Select("pp.system_company_Id")
                .Select("pp.line_num")
                .Select("pp.promo_id")
                .Select("pp.condition_group_id")
                .Select("pp.prcnt_appl")
                .Select("pp.amount")
                .Select("pp.qty")
                .Select("pp.item_code")
                .Select("pp.family_id")
                .Select("pp.brand_id")
                .Select("pp.flavor_id")
                .Select("pp.cond_qty")
                .Select("pp.cond_amount")
                ;
                query3.From("t_sale_ord_x_cond_group", "pp");
                query3.From("t_dispatch_x_route", "dxr");
                query3.From("t_sale_order", "p");
                query3.WhereFieldsEqual("dxr.doc_num", "p.doc_num");
                query3.WhereFieldsEqual("dxr.system_company_Id", "p.system_company_Id");
                query3.WhereFieldsEqual("dxr.series", "p.series");
                query3.WhereFieldsEqual("pp.doc_entry", "p.doc_entry");
                query3.WhereFieldsEqual("pp.system_company_Id", "p.system_company_Id");
                query3.Where("dxr.route_id", QueryBuilder.RelOps.Equals, strRouteId);
                query3.Where("dxr.date", QueryBuilder.RelOps.GreaterThanEqual, DatFechaRuta);
                query3.Where("p.sync", QueryBuilder.RelOps.Equals, "N");
                query3.Where("p.canceled", QueryBuilder.RelOps.Equals, "N");
                query3.Where("p.doc_status", QueryBuilder.RelOps.Equals, "O");
                query3.Where("p.esfa_status", QueryBuilder.RelOps.Equals, "5");
                strSql = DBManager.Query.GetQueryString();
                dtSaleOrder = DBManager.GetDatatable(strSql, true);
                dtSaleOrder.TableName = "t_sale_order_row_x_t_condition_group";
            }
            catch (Exception exc)
            {
                // A failure is written to the console only; the caller receives no error.
                Console.WriteLine(exc.Message);
            }
        }

        /// <summary>
        /// Fills dsData with three tables for the route: t_sale_order headers, t_sale_order_row
        /// lines read from v_sale_order_row, and t_sale_order_row_x_t_condition_group promotion
        /// rows. All three queries repeat one header filter, so the lines and condition groups
        /// belong to the selected headers. A header is selected when it was dispatched on
        /// strRouteId on or after DatFechaRuta and is not synced, not canceled, open and at
        /// esfa_status 5. The outcome is written to dr.
        /// </summary>
        protected virtual void get_sale_orders(string strRouteId, ref DataSet dsData, DataRow dr)
        {
            try
            {
                #region Getting rows for table t_sale_order
                QueryBuilder query = DBManager.Query;
                // The last column reads p.payment_method_id through an IsNull expression with
                // MP002 as its second value and is exposed under the name payment_method_id.
                query.Select("p.doc_entry")
                    .Select("p.system_company_Id")
                    .Select("p.doc_num")
                    .Select("p.doc_type")
                    .Select("p.canceled")
                    .Select("p.hand_written")
                    .Select("p.printed")
                    .Select("p.object_type")
                    .Select("p.doc_date")
                    .Select("p.doc_due_date")
                    .Select("p.card_code")
                    .Select("p.card_name")
                    .Select("p.address")
                    .Select("p.vat_sum")
                    .Select("p.vat_sum_fc")
                    .Select("p.disc_percent")
                    .Select("p.disc_sum")
                    .Select("p.disc_sum_fc")
                    .Select("p.doc_curr")
                    .Select("p.doc_rate")
                    .Select("p.doc_total")
                    .Select("p.doc_total_fc")
                    .Select("p.paid_to_date")
                    .Select("p.paid_fc")
                    .Select("p.ref1")
                    .Select("p.ref2")
                    .Select("p.comments")
                    .Select("p.doc_time")
                    .Select("p.slp_code")
                    .Select("p.confirmed")
                    .Select("p.create_date")
                    .Select("p.series")
                    .Select("p.serie_type")
                    .Select("p.tax_date")
                    .Select("p.address2")
                    .Select("p.paid_sum")
                    .Select("p.paid_sum_fc")
                    .Select("p.update_date")
                    .Select("p.closing_date")
                    .Select("p.vat_date")
                    .Select("p.cancel_date")
                    .Select("p.doc_status")
                    .Select("p.sync")
                    .Select("p.esfa_status")
                    .Select("p.error_code")
                    .Select("p.error_description")
                    .Select("p.vm_reference")
                    .Select("p.route_id")
                    .Select("p.doc_entry_hh")
                    .Select(query.AddExp("p.payment_method_id").IsNull("MP002"), "payment_method_id")
                    ;
                // Headers are joined to t_dispatch_x_route by doc_num, company and series, so a
                // header matched by several dispatch rows of the route appears once per matching
                // row.
                query.From("t_sale_order", "p");
                query.From("t_dispatch_x_route", "dxr");
                query.WhereFieldsEqual("dxr.doc_num", "p.doc_num");
                query.WhereFieldsEqual("dxr.system_company_Id", "p.system_company_Id");
                query.WhereFieldsEqual("dxr.series", "p.series");
                query.Where("dxr.route_id", QueryBuilder.RelOps.Equals, strRouteId);
                // DatFechaRuta must be set before this call; get_item_x_warehou,
                // ObtenerInventarioPreventa and mark_as_send_sale_orders set it to DateTime.Now on
                // entry.
                query.Where("dxr.date", QueryBuilder.RelOps.GreaterThanEqual, DatFechaRuta);
                query.Where("p.sync", QueryBuilder.RelOps.Equals, "N");
                query.Where("p.canceled", QueryBuilder.RelOps.Equals, "N");
                query.Where("p.doc_status", QueryBuilder.RelOps.Equals, "O");
                query.Where("p.esfa_status", QueryBuilder.RelOps.Equals, "5");
                string strSql = DBManager.Query.GetQueryString();
                DataTable dtSaleOrder = DBManager.GetDatatable(strSql, true);
                dtSaleOrder.TableName = "t_sale_order";
                // Each table is added as soon as its query finishes, so after a failure in a later
                // query the earlier tables stay in dsData. If a table name already exists in
                // dsData, Add throws DuplicateNameException, which the catch reports.
                dsData.Tables.Add(dtSaleOrder);
                #endregion

                #region Getting rows for table t_sale_order_row
                QueryBuilder query2 = DBManager.Query;
                query2.Select("pd.line_num")
                    .Select("pd.system_company_Id")
                    .Select("pd.doc_entry")
                    .Select("pd.target_type")
                    .Select("pd.target_entry")
                    .Select("pd.base_ref")
                    .Select("pd.base_type")
                    .Select("pd.base_entry")
                    .Select("pd.base_line")
                    .Select("pd.line_status")
                    .Select("pd.item_code")
                    .Select("pd.description")
                    .Select("pd.quantity")
                    .Select("pd.ship_date")
                    .Select("pd.open_qty")
                    .Select("pd.price")
                    .Select("pd.currency")
                    .Select("pd.rate")
                    .Select("pd.disc_prcnt")
                    .Select("pd.line_total")
                    .Select("pd.total_frgn")
                    .Select("pd.open_sum")
                    .Select("pd.open_sum_fc")
                    .Select("pd.whs_code")
                    .Select("pd.slp_code")
                    .Select("pd.commission")
                    .Select("pd.tax_status")
                    .Select("pd.vat_prcnt")
                    .Select("pd.tax_type")
                    .Select("pd.tax_code")
                    .Select("pd.vat_sum")
                    .Select("pd.vat_sum_frgn")
                    .Select("pd.base_qty")
                    .Select("pd.base_open_qty")
                    .Select("pd.family_id")
                    .Select("pd.family_dsc")
                    .Select("pd.brand_id")
                    .Select("pd.brand_dsc")
                    .Select("pd.flavor_id")
                    .Select("pd.flavor_dsc")
                    .Select("pd.promotional")
                    .Select("pd.selling_um")
                    .Select("pd.acct_code")
                    .Select("pd.stock_um")
                    .Select("pd.selling_qty")
                    ;
                query2.From("v_sale_order_row", "pd");
                query2.From("t_sale_order", "p");
                query2.From("t_dispatch_x_route", "dxr");
                query2.WhereFieldsEqual("dxr.doc_num", "p.doc_num");
                query2.WhereFieldsEqual("dxr.system_company_Id", "p.system_company_Id");
                query2.WhereFieldsEqual("dxr.series", "p.series");
                // Lines are tied to headers by doc_entry and company on top of the dispatch join,
                // so only lines of orders passing the header filter are returned.
                query2.WhereFieldsEqual("pd.doc_entry", "p.doc_entry");
                query2.WhereFieldsEqual("pd.system_company_Id", "p.system_company_Id");
                query2.Where("dxr.route_id", QueryBuilder.RelOps.Equals, strRouteId);
                query2.Where("dxr.date", QueryBuilder.RelOps.GreaterThanEqual, DatFechaRuta);
                query2.Where("p.sync", QueryBuilder.RelOps.Equals, "N");
                query2.Where("p.canceled", QueryBuilder.RelOps.Equals, "N");
                query2.Where("p.doc_status", QueryBuilder.RelOps.Equals, "O");
                query2.Where("p.esfa_status", QueryBuilder.RelOps.Equals, "5");
                strSql = DBManager.Query.GetQueryString();
                dtSaleOrder = DBManager.GetDatatable(strSql, true);
                dtSaleOrder.TableName = "t_sale_order_row";
                dsData.Tables.Add(dtSaleOrder);
                #endregion


                #region Getting rows for table t_sale_order_row_x_t_condition_group
                QueryBuilder query3 = DBManager.Query;
                query3.Select("pp.id")
                    .Select("pp.doc_entry")
                    .Select("pp.system_company_Id")
                    .Select("pp.line_num")
                    .Select("pp.promo_id")
                    .Select("pp.condition_group_id")
                    .Select("pp.prcnt_appl")
                    .Select("pp.amount")
                    .Select("pp.qty")
                    .Select("pp.item_code")
                    .Select("pp.family_id")
                    .Select("pp.brand_id")
                    .Select("pp.flavor_id")
                    .Select("pp.cond_qty")
                    .Select("pp.cond_amount")
                    ;
                // Promotion rows use the same doc_entry and company join to the header as the
                // lines do.
                query3.From("t_sale_ord_x_cond_group", "pp");
                query3.From("t_dispatch_x_route", "dxr");
                query3.From("t_sale_order", "p");
                query3.WhereFieldsEqual("dxr.doc_num", "p.doc_num");
                query3.WhereFieldsEqual("dxr.system_company_Id", "p.system_company_Id");
                query3.WhereFieldsEqual("dxr.series", "p.series");
                query3.WhereFieldsEqual("pp.doc_entry", "p.doc_entry");
                query3.WhereFieldsEqual("pp.system_company_Id", "p.system_company_Id");
                query3.Where("dxr.route_id", QueryBuilder.RelOps.Equals, strRouteId);
                query3.Where("dxr.date", QueryBuilder.RelOps.GreaterThanEqual, DatFechaRuta);
                query3.Where("p.sync", QueryBuilder.RelOps.Equals, "N");
                query3.Where("p.canceled", QueryBuilder.RelOps.Equals, "N");
                query3.Where("p.doc_status", QueryBuilder.RelOps.Equals, "O");
                query3.Where("p.esfa_status", QueryBuilder.RelOps.Equals, "5");
                strSql = DBManager.Query.GetQueryString();
                dtSaleOrder = DBManager.GetDatatable(strSql, true);
                dtSaleOrder.TableName = "t_sale_order_row_x_t_condition_group";
                dsData.Tables.Add(dtSaleOrder);
                #endregion


                // result_type MSG with "Proceso exitoso" marks success; dr must already contain
                // result_type, description and date columns.
                dr["result_type"] = "MSG";
                dr["description"] = "Proceso exitoso";
                dr["date"] = DateTime.Now;
            }
            catch (Exception exc)
            {
                // On failure the exception message goes into description and the exception is not
                // rethrown.
                dr["result_type"] = "ERR";
                dr["description"] = exc.Message;
                dr["date"] = DateTime.Now;
            }
        }

        /// <summary>
        /// Returns the invoice table name; because the method is protected virtual, a derived class
        /// can return another name.
        /// </summary>
        protected virtual String DarNombreTablaFactura()
        {
            return "t_invoice";
        }
        #endregion
    }
}
