/*
 * Provides a second WsEsfa3 variant, mainly changing how requisitions, stock, series, items and
 * prices are read. A stock-transfer requisition is turned into an inventory list header, its
 * detail lines and its lot lines, depending on the requisition status. The product and customer
 * packages extend the base ones with consignment stock, lots per item and customer addresses, all
 * read from the company schema given by GetUserDB. Series data joins local route tables with
 * company-schema views through UNION. The item, stock and price overrides read the inherited route
 * context (IdEmpresa, IdBodega, IdRuta) set before the packages run.
 */
using System;
using System.Data;
using System.Text;
using System.Web.Services;

namespace EsfaServicio.WebServices.Esfa3
{
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3Zalbelio : WsEsfa3
    {
        /// <summary>
        /// Adiciona el doc_entry
        /// </summary>
        protected override DataSet ObtenerRequisicionDeInventario(string strSerieId, string strLocationId, string strDocEntry, string strRouteId, string strReqNum, string strUserId, string strSystemCompanyId, string strWarehouseId, string docNum, string userName)
        {
            // Reads the requisition header for this warehouse, the configured stock-transfer type
            // and the number, limited to generado 'H'. Its req_status then picks the result: "1"
            // builds the three tables, "0" and "2" throw, and any other status leaves the switch
            // and the method returns null.
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-GT");
            System.Text.StringBuilder strSQL = new StringBuilder();
            string strSourceTable = string.Empty;
            try
            {
                string strUserDb = this.DBManager.GetUserDB(strSystemCompanyId);

                strSQL.Append(" select");
                strSQL.Append(" sede,");
                strSQL.Append(" tipo_doc,");
                strSQL.Append(" #TO_CHAR#(no_doc) as no_doc,");
                strSQL.Append(" fecha,");
                strSQL.Append(" status,");
                strSQL.Append(" #trim#(customer_id) customer_id,");
                strSQL.Append(" invoice_id,");
                strSQL.Append(" account_id,");
                strSQL.Append(" autorizado,");
                strSQL.Append(" descripcion,");
                strSQL.Append(" generado,");
                strSQL.Append(" req_date,");
                strSQL.Append(" #trim#(user_id) user_id,");
                strSQL.Append(" user_name ,");
                strSQL.Append(" req_status,");
                strSQL.Append(" esfa_doc_num, ");
                strSQL.Append(" esfa_series ");
                strSQL.Append(" from ");
                strSQL.Append(strUserDb);
                strSQL.Append(".");
                strSQL.Append("gt_movbode");
                strSQL.Append(" where sede ='");
                strSQL.Append(strWarehouseId);
                strSQL.Append("'");
                strSQL.Append(" and tipo_doc = '" + System.Configuration.ConfigurationManager.AppSettings["STOCK_TRANSFER_TYPE"] + "'");
                strSQL.Append(" and no_doc = ");
                // A non-numeric strReqNum throws FormatException before strSourceTable is set, so
                // the caller gets "13ws_mobile:send_stock_req :" followed by the parse message.
                strSQL.Append(long.Parse(strReqNum));
                strSQL.Append(" and generado= 'H'");
                strSourceTable = "Error en Q1 Consulta a t_gt_mobode";
                DataTable dtOrder = this.DBManager.GetDatatable(strSQL.ToString(), false, "t_gt_mobode");
                if (dtOrder.Rows.Count > 0)
                {
                    // Only the first matching header row is looked at. If several rows match, the
                    // others are ignored.
                    string requestStatus = dtOrder.Rows[0]["req_status"].ToString();

                    switch (requestStatus)
                    {
                        case "1":
                            strSQL.Length = 0;
                            // Builds the header row from literals and parameters alone, with no
                            // table read. strDocEntry and docNum go in unquoted, so they must
                            // already be valid SQL numbers. date_ and update_date both come from
                            // DarFechaActual.
                            strSQL.Append(" select ");
                            strSQL.Append(strDocEntry);
                            strSQL.Append(" doc_entry ,");
                            strSQL.Append(string.Format("{0} doc_num ,", docNum));
                            strSQL.Append(" '");
                            strSQL.Append(strSystemCompanyId);
                            strSQL.Append("' system_company_id ,");
                            strSQL.Append(" 'CA' doc_type ,");
                            strSQL.Append(" 'N' canceled ,");
                            strSQL.Append(" 'N' printed ,");
                            strSQL.Append(" " + DarFechaActual() + " date_ ,");
                            strSQL.Append(" '");
                            strSQL.Append(strUserId);
                            strSQL.Append("' user_id ,");
                            strSQL.Append(" '");
                            strSQL.Append(userName);
                            strSQL.Append("' user_name ,");
                            strSQL.Append(" '");
                            strSQL.Append(strSerieId);
                            strSQL.Append("' serie_id ,");
                            strSQL.Append(" " + DarFechaActual() + " update_date ,");
                            strSQL.Append(" null cancel_date ,");
                            strSQL.Append(" '");
                            strSQL.Append(strWarehouseId);
                            strSQL.Append("' warehouse_id ,");
                            strSQL.Append(" '");
                            strSQL.Append(strLocationId);
                            strSQL.Append("' location_id ,");
                            strSQL.Append(" '");
                            strSQL.Append(strRouteId);
                            strSQL.Append("' route_id ,");
                            strSQL.Append(" 'N' sync ,");
                            strSQL.Append(" '6' type_document ,");
                            strSQL.Append(" 1 times_printed");
                            strSQL.Append(" #FROM_DUAL#");
                            strSourceTable = "Error en Q2 Consulta a t_inventory_list";
                            DataTable oInventoryList = this.DBManager.GetDatatable(strSQL.ToString(), false, "t_inventory_list");

                            strSQL.Length = 0;
                            // Detail lines are kept only when approved_qty > 0 and the product
                            // exists in esfa_producto. In this query the requisition number is
                            // appended as given, not parsed.
                            strSQL.Append(" select");
                            strSQL.Append(" '");
                            strSQL.Append(strSystemCompanyId.Trim());
                            strSQL.Append("' system_company_Id ,");
                            strSQL.Append(strDocEntry);
                            strSQL.Append(" doc_entry ,");
                            strSQL.Append(" #trim#(a.part_id) item_id,");
                            strSQL.Append(" 'bueno' state,"); 
                            strSQL.Append(" b.producto_dsc item_desc,");
                            strSQL.Append(" b.familia_id id_family,");
                            strSQL.Append(" b.familia_dsc dsc_family ,");
                            strSQL.Append(" b.sabor_id id_flavor,"); 
                            strSQL.Append(" b.sabor_dsc dsc_flavor ,");
                            strSQL.Append(" b.marca_id id_brand,");
                            strSQL.Append(" b.marca_dsc dsc_brand,");
                            strSQL.Append(" #TO_CHAR#(a.approved_qty) qty_product,");
                            strSQL.Append(" #trim#(a.selling_um) stock_um");
                            strSQL.Append(" from ");
                            strSQL.Append(strUserDb);
                            strSQL.Append(".");
                            strSQL.Append("gt_movbodd a,");
                            strSQL.Append(strUserDb);
                            strSQL.Append(".");
                            strSQL.Append("esfa_producto b");
                            strSQL.Append(" where a.part_id = b.producto_id");
                            strSQL.Append(" and a.approved_qty > 0");
                            strSQL.Append(" and a.sede = '");
                            strSQL.Append(strWarehouseId);
                            strSQL.Append("'");
                            strSQL.Append(" and a.tipo_doc = '" + System.Configuration.ConfigurationManager.AppSettings["STOCK_TRANSFER_TYPE"] + "'");
                            strSQL.Append(" and a.no_doc = ");
                            strSQL.Append(strReqNum);
                            strSQL.Append(" and a.generado ='H'");
                            strSourceTable = "Error en Q3 Consulta a t_inventory_list_detail";
                            DataTable oInventoryListDetail = this.DBManager.GetDatatable(strSQL.ToString(), false, "t_inventory_list_detail");

                            // Lot lines are read even if the detail check below then fails. This
                            // call passes the IdBodega property, not strWarehouseId.
                            DataTable oInventoryListSerie = ObtenerSeriesPorProductoParaSolicitudDeInventario(strUserDb, strReqNum, strSystemCompanyId, IdBodega, strDocEntry);

                            // The result is returned only when at least one approved detail line
                            // exists, and its three tables are in the order header, detail, lots.
                            if (oInventoryListDetail.Rows.Count > 0)
                            {
                                var oDataSet = new DataSet();
                                oDataSet.Tables.Add(oInventoryList);
                                oDataSet.Tables.Add(oInventoryListDetail);
                                oDataSet.Tables.Add(oInventoryListSerie);
                                return oDataSet;
                            }
                            // Adding an int to a string joins them, so the message starts
                            // "11ws_mobile:...". The outer catch then wraps it as
                            // "13ws_mobile:send_stock_req Error en Q3 Consulta a
                            // t_inventory_list_detail:11ws_mobile:...".
                            throw new Exception(11 + "ws_mobile:send_stock_req" + " la solicitud  : # " + strReqNum + " no posee cantidades en sus lineas");
                        case "0":
                            // At this point strSourceTable is still the Q1 text, so an unapproved
                            // requisition reaches the caller as "13... Error en Q1 Consulta a
                            // t_gt_mobode:10ws_mobile:...".
                            throw new Exception(10 + "ws_mobile:send_stock_req" + " la solicitud  : # " + strReqNum + "no ha sido aprobada");
                        case "2":
                            throw new Exception(12 + "ws_mobile:send_stock_req" + " la solicitud  : # " + strReqNum + " ya fue utilizada");
                        default:
                            break;
                    }
                }
                else
                {
                    // No header row found: this is code 11 again, also wrapped by the catch below
                    // with the Q1 prefix.
                    throw new Exception(11 + "ws_mobile:send_stock_req" + " no existen datos para la solicitud : # " + strReqNum);
                }
            }
            catch (Exception exc)
            {
                // Every failure in this method, including the status errors thrown above, is
                // rethrown with code 13 and the last step name in front of the inner text.
                throw new Exception(13 + "ws_mobile:send_stock_req " + strSourceTable + ":" + exc.Message);
            }
            return null;
        }
        /// <summary>
        /// The base product tables come first. Base failures are outside this try and pass through
        /// unchanged, while failures in the two extra reads get the "get_item_package_ep:" prefix.
        /// </summary>
        protected override void ObtenerPaqueteProducto(ref DataSet ds)
        {
            base.ObtenerPaqueteProducto(ref ds);            

            try
            {
                // The {1} slot is given an empty string, so the name is simply
                // "<schema>.v_consignment_stock". All consignment rows in that view are read, with
                // no warehouse filter.
                var cmdTextExistencias = string.Format("SELECT customer_id, system_company_id, item_id,  warehouse_id, lot_id,  on_hand, initial_on_hand FROM {0}{1}.v_consignment_stock", this.DBManager.GetUserDB(this.IdEmpresa), "");
                ds.Tables.Add(this.DBManager.GetDatatable(cmdTextExistencias, false, "t_consignment_stock"));

                // Lots are limited to WhsCode equal to the route warehouse IdBodega.
                cmdTextExistencias = string.Format("SELECT item_id, lot_number, quantity FROM {0}{1}.v_lots_x_item where WhsCode = '{2}'", this.DBManager.GetUserDB(this.IdEmpresa), "", IdBodega);
                ds.Tables.Add(this.DBManager.GetDatatable(cmdTextExistencias, false, "t_lots_x_item"));

            }
            catch (Exception exc)
            {
                throw new Exception("get_item_package_ep:" + exc.Message);
            }
        }

        /// <summary>
        /// Base customer tables first. The address table for route IdRuta is added last, and only
        /// its failure gets the step name.
        /// </summary>
        protected override void ObtenerPaqueteCliente(ref DataSet ds)
        {
            base.ObtenerPaqueteCliente(ref ds);

            string strSourceTable = string.Empty;

            try
            {
                strSourceTable = "get_address_x_customer";
                ds.Tables.Add(this.get_address_x_customer(this.IdRuta));
            }
            catch (Exception exc)
            {
                throw new Exception(strSourceTable + " " + exc.Message);
            }
        }

        /// <summary>
        /// Returns only the column list, so any caller must alias the product table as c. Aliases
        /// give English output names, for example c.familia_dsc becomes family_dsc, and the string
        /// has no leading "select" or trailing comma.
        /// </summary>
        protected override string ObtenerCamposDeProducto()
        {
            StringBuilder strSQL = new StringBuilder();

            strSQL.Append("  #trim#(c.producto_id) item_id,");
            strSQL.Append("  c.producto_dsc description,");
            strSQL.Append("  c.producto_ldsc large_description,");
            strSQL.Append("  #trim#(c.familia_id) family_id ,");
            strSQL.Append("  #trim#(c.familia_dsc) family_dsc,");
            strSQL.Append("  c.familia_ldsc family_ldsc,");
            strSQL.Append("  #trim#(c.marca_id) brand_id,");
            strSQL.Append("  #trim#(c.marca_dsc) brand_dsc,");
            strSQL.Append("  #trim#(c.sabor_id) flavor_id,");
            strSQL.Append("  #trim#(c.sabor_dsc) flavor_dsc,");
            strSQL.Append("  c.std2_familia_id std2_family_id,");
            strSQL.Append("  c.std2_familia_dsc std2_family_dsc,");
            strSQL.Append("  c.std2_familia_ldsc std2_family_ldsc,");
            strSQL.Append("  c.std2_marca_id std2_brand_id,");
            strSQL.Append("  c.std2_marca_dsc std2_brand_dsc,");
            strSQL.Append("  c.pro_total_id pro_total_id,");
            strSQL.Append("  c.pro_total_dsc pro_total_dsc,");
            strSQL.Append("  c.serial serial,");
            strSQL.Append("  #trim#(c.stock_um) stock_um ");

            return strSQL.ToString();
        } 

        /// <summary>
        /// Both docEntry and numeroDeRequisicion are parsed as long, so a non-numeric value throws
        /// FormatException before any query runs. The schema comes from GetUserDB(IdEmpresa), and
        /// the rows are filtered only by no_doc.
        /// </summary>
        protected override DataTable ObtenerSeriesPorProductoParaSolicitudDeInventario(string esquemaBd, string numeroDeRequisicion, string strIdEmpresa, string idBodega, string docEntry)
        {
            var strSQL = string.Format("SELECT part_id as item_id, serie as lot_num, cantidad as quantity, {0} as doc_entry, '{1}' as warehouse_id, '{2}' as system_company_id FROM {3}.gt_movbods WHERE no_doc = {4}", long.Parse(docEntry), idBodega, strIdEmpresa, this.DBManager.GetUserDB(this.IdEmpresa), long.Parse(numeroDeRequisicion));

            return this.DBManager.GetDatatable(strSQL, false, "t_lots_x_inventory_list");
        }
        /// <summary>
        /// DISTINCT removes repeated customer rows when a customer is linked to the route more than
        /// once. The text from DarEmpresasXRuta completes the comparison on a.system_company_Id, so
        /// it must begin with an operator.
        /// </summary>
        protected override System.Data.DataTable get_customers(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder strSQL = new StringBuilder();
            strSQL.Append("   select distinct ");
            this.ObtenerColumnasCliente(ref strSQL);
            strSQL.Append("   from t_customers_x_t_route a, t_customer b");
            strSQL.Append("   where a.customer_id = b.customer_id");
            strSQL.Append("   and a.route_id = " + "'" + strRouteId.Replace("'", "''") + "'");
            strSQL.Append("   and a.system_company_Id " + DarEmpresasXRuta(strRouteId, strSystemCompanyId));
            strSQL.Append("  and b.system_company_Id = a.system_company_Id ");

            return this.DBManager.GetDatatable(strSQL.ToString(), false, "t_customer");
        }  
        /// <summary>
        /// Combines series linked in the local tables with those in the company-schema views
        /// V_SERIE and V_SERIE_X_T_ROUTE. Both halves must list the same columns in the same order
        /// for the UNION, and rows that match exactly appear once.
        /// </summary>
        protected override System.Data.DataTable get_series(string strRouteId, string strSystemCompanyId)
        {
            string strSQL = "";
            strSQL += "  select";

            strSQL += "  #trim#(a.serie_id) serie_id,";
            strSQL += "  #trim#(a.serie_type) serie_type,";
            strSQL += "  #trim#(a.system_company_Id) system_company_Id,";

            strSQL += "  a.name,";
            strSQL += "  a.initial_number,";
            strSQL += "  a.next_number,";
            strSQL += "  a.last_number,";
            strSQL += "  a.prefix_string,";
            strSQL += "  a.suffix_string,";
            strSQL += "  a.remark,";
            strSQL += "  #trim#(a.locked) locked,";
            strSQL += "  a.year_end_closing,";
            strSQL += "  a.company_name1,";
            strSQL += "  a.company_name2,";
            strSQL += "  a.address,";
            strSQL += "  a.phones,";
            strSQL += "  a.nit,";
            strSQL += "  a.resolution_number,";
            strSQL += "  a.resolution_date,";
            strSQL += "  a.patente";

            strSQL += "  from t_serie a , t_serie_x_t_route b";
            strSQL += "  where a.serie_id = b.serie_id";
            strSQL += "  and b.route_id =" + "'" + strRouteId + "'";
            strSQL += "and b.system_company_Id ";
            strSQL += DarEmpresasXRuta(strRouteId, strSystemCompanyId);
            strSQL += " and b.SERIE_TYPE = a.SERIE_TYPE ";
            strSQL += " and b.system_company_Id = a.system_company_Id ";

            strSQL += " UNION ";

            strSQL += "  select";

            strSQL += "  #trim#(a.serie_id) serie_id,";
            strSQL += "  #trim#(a.serie_type) serie_type,";
            strSQL += "  #trim#(a.system_company_Id) system_company_Id,";

            strSQL += "  a.name,";
            strSQL += "  a.initial_number,";
            strSQL += "  a.next_number,";
            strSQL += "  a.last_number,";
            strSQL += "  a.prefix_string,";
            strSQL += "  a.suffix_string,";
            strSQL += "  a.remark,";
            strSQL += "  #trim#(a.locked) locked,";
            strSQL += "  a.year_end_closing,";
            strSQL += "  a.company_name1,";
            strSQL += "  a.company_name2,";
            strSQL += "  a.address,";
            strSQL += "  a.phones,";
            strSQL += "  a.nit,";
            strSQL += "  a.resolution_number,";
            strSQL += "  a.resolution_date,";
            strSQL += "  a.patente";

            strSQL += "  from "+this.DBManager.GetUserDB(this.IdEmpresa)+".V_SERIE a , " + this.DBManager.GetUserDB(this.IdEmpresa) + ".V_SERIE_X_T_ROUTE b";
            strSQL += "  where a.serie_id = b.serie_id";
            strSQL += "  and b.route_id =" + "'" + strRouteId + "'";
            strSQL += "and b.system_company_Id ";
            strSQL += DarEmpresasXRuta(strRouteId, strSystemCompanyId);
            strSQL += " and b.SERIE_TYPE = a.SERIE_TYPE ";
            strSQL += " and b.system_company_Id = a.system_company_Id ";

            return this.DBManager.GetDatatable(strSQL, false, "t_serie");
        }

        /// <summary>
        /// Same two-source UNION as get_series, but for the route-to-series links only. The company
        /// filter text again comes from DarEmpresasXRuta.
        /// </summary>
        protected override System.Data.DataTable get_series_x_route(string strRouteId, string strSystemCompanyId)
        {
            string strSQL = "";

            strSQL += "  select";
            strSQL += "  #trim#(a.serie_type) serie_type, #trim#(a.serie_id) serie_id, #trim#(a.route_id) route_id, #trim#(a.system_company_Id) system_company_Id";
            strSQL += "  from t_serie_x_t_route a";
            strSQL += "  where a.system_company_Id " + DarEmpresasXRuta(strRouteId, strSystemCompanyId);
            strSQL += "  and a.route_id =" + "'" + strRouteId + "'";

            strSQL += "  UNION";

            strSQL += "  select";
            strSQL += "  #trim#(a.serie_type) serie_type, #trim#(a.serie_id) serie_id, #trim#(a.route_id) route_id, #trim#(a.system_company_Id) system_company_Id";
            strSQL += "  from " + this.DBManager.GetUserDB(this.IdEmpresa) + ".V_SERIE_X_T_ROUTE a";
            strSQL += "  where a.system_company_Id " + DarEmpresasXRuta(strRouteId, strSystemCompanyId);
            strSQL += "  and a.route_id =" + "'" + strRouteId + "'";

            return this.DBManager.GetDatatable(strSQL, false, "t_serie_x_t_route");
        }

        /// <summary>
        /// Returns every row of esfa_producto in the strDbUser schema, with no filter, in the
        /// column layout given by ObtenerCamposDeProducto.
        /// </summary>
        protected override System.Data.DataTable get_item(string strDbUser, string strDiscountCode, string strLocationId, string strWarehouseId)
        {
            StringBuilder strSQL = new StringBuilder();
            strSQL.Append(" select");
            strSQL.Append(this.ObtenerCamposDeProducto());
            strSQL.Append(" from ");
            strSQL.Append(strDbUser);
            strSQL.Append(".esfa_producto c");

            return this.DBManager.GetDatatable(strSQL.ToString(), false, "t_item");
        }

        /// <summary>
        /// The first half gives one row per product that has a location row in the given warehouse.
        /// isnull turns a missing quantity into 0, and the same value fills on_hand and
        /// initial_on_hand while the other counters are 0.
        /// </summary>
        protected override System.Data.DataTable get_item_x_warehouse(string strWarehouseId, string strLocationId, string strUserId, string strRouteId, string strsystemCompanyId)
        {
            StringBuilder strSQL = new StringBuilder();
            strSQL.Append(" select");
            strSQL.Append(" ep.producto_id item_id,");
            strSQL.Append(" epxu.warehouse_id,");
            strSQL.Append(" epxu.location_id,");
            strSQL.Append(" '" + strUserId + "' user_id,");
            strSQL.Append(" isnull(epxu.qty, 0) on_hand,");
            strSQL.Append(" 0 is_commited,");
            strSQL.Append(" 0 counted,");
            strSQL.Append(" 0 on_order,");
            strSQL.Append(" 0 on_hand2,");
            strSQL.Append(" 0 is_commited2,");
            strSQL.Append(" isnull(epxu.qty, 0) initial_on_hand");
            strSQL.Append(" from");
            strSQL.Append(" " + this.DBManager.GetUserDB(strsystemCompanyId) + ".esfa_producto ep INNER JOIN");
            strSQL.Append(" (select * from " + this.DBManager.GetUserDB(strsystemCompanyId) + ".esfa_producto_x_ubicacion");
            strSQL.Append(" WHERE warehouse_id = '" + strWarehouseId + "' ) epxu");
            strSQL.Append(" ON ep.producto_id = epxu.part_id");

            strSQL.Append(" UNION");

            // The second half maps rows of the fixed interface table gt_movbodd: warehouse_d
            // becomes warehouse_id, warehouse_o becomes location_id and approved_qty becomes
            // on_hand. Only rows with the fixed warehouse_d code shown and a non-null sede are
            // kept.
            strSQL.Append(" select");
            strSQL.Append(" ep.part_id item_id, ep.warehouse_d warehouse_id, ep.warehouse_o location_id, '" + strUserId + "' user_id,");
            strSQL.Append(" isnull(ep.approved_qty, 0) on_hand, 0 is_commited, 0 counted, 0 on_order, 0 on_hand2, 0 is_commited2,");
            strSQL.Append(" isnull(ep.approved_qty, 0) initial_on_hand from");
            strSQL.Append(" eSFA_Interface.dbo.gt_movbodd ep WHERE warehouse_d = 'BCON' AND ep.sede IS NOT null");

            return this.DBManager.GetDatatable(strSQL.ToString(), false, "t_item_x_warehouse");
        }

        /// <summary>
        /// Reads prices for every price list used by a customer of the route. Grouping by code,
        /// part, unit, price and status gives each distinct price its latest change date. For
        /// example, rows for part P at price 10 on d1, price 10 on d2 and price 12 on d3 give two
        /// rows: price 10 with the later of d1 and d2, and price 12 with d3.
        /// </summary>
        protected override System.Data.DataTable get_discount_price_x_date(string strDbUser, string strDiscountCode, string strIdEmpresa, string strIdRuta)
        {
            StringBuilder strSQL = new StringBuilder();
            strSQL.Append(" select");
            strSQL.Append(" a.discount_code, a.part_id , a.selling_um selling_um, a.default_unit_price, max(a.change_date) change_date , status");
            strSQL.Append(" FROM " + this.DBManager.GetUserDB(strIdEmpresa) + ".esfa_discount_price_date a where a.discount_code in");
            strSQL.Append(" (SELECT DISTINCT tc.PRICE_LIST FROM T_CUSTOMERS_X_T_ROUTE tcxtr");
            strSQL.Append(" JOIN T_CUSTOMER tc ON tcxtr.customer_id = tc.CUSTOMER_ID WHERE tcxtr.ROUTE_ID = '" + strIdRuta + "')");
            strSQL.Append(" group by a.discount_code, a.part_id , a.selling_um, a.default_unit_price , status");

            return this.DBManager.GetDatatable(strSQL.ToString(), false, "t_discount_price_date");
        }  

    }
}
