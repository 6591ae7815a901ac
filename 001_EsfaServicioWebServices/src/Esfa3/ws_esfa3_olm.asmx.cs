/*
 * Builds the data packages that a route's device downloads and handles what the device uploads, by
 * overriding the WsEsfa3 package builders with SQL written for this deployment. ObtenerRutaInicial
 * and ObtenerPaquete first copy the t_route row for the user into the inherited context properties
 * (IdBodega, IdEmpresa, IdRuta, IdListaPrecios, IdUsuarioRuta, Ubicacion, UsuarioDb,
 * IdSupervisor). The ObtenerPaquete* methods read those properties, so this setup has to come
 * first. ObtenerRutaInicial also creates missing document series and binds the device to the route
 * inside transactions. ObtenerPaquete dispatches on each uploaded t_presets row and records a
 * success or error row per set instead of failing as a whole. The other methods unpack uploaded
 * zips, check which uploaded documents already exist on the server, and compute stock from loads
 * minus invoices.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.Services;
using System.IO;
using System.DirectoryServices.AccountManagement;
using System.Threading;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Configuration;
using C1.C1Zip;
using mdl_invoicing_bo;
using Cytenor.Data;

namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// The class declares no fields of its own. Every override reads or writes the route-context
    /// properties inherited from WsEsfa3, so results depend on which request last filled them.
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3Olm : WsEsfa3
    {
        #region "metodos sobreescrito"
        /// <summary>
        /// Appends four tables to ds in a fixed order: stock per warehouse, item master, units, and
        /// unit conversions. Each step rethrows with its step name as a prefix, so a unit failure
        /// surfaces as "get_units:" plus the inner message. Tables added before the failing step
        /// stay in ds.
        /// </summary>
        protected override void ObtenerPaqueteProducto(ref DataSet ds)
        {
            try
            {
                // All arguments come from the instance context properties, so ObtenerRutaInicial
                // or ObtenerPaquete must have set them before this call.
                ds.Tables.Add(get_item_x_warehouse(IdBodega, Ubicacion, IdUsuarioRuta, IdRuta, IdEmpresa));
            }
            catch (Exception ex)
            {
                throw new Exception("get_item_x_warehouse:" + ex.Message);
            }

            try
            {
                // In this class get_item shapes its query only from UsuarioDb. The price list,
                // location and warehouse passed here do not filter the products returned.
                ds.Tables.Add(get_item(UsuarioDb, IdListaPrecios, Ubicacion, IdBodega));
            }

            catch (Exception ex)
            {
                throw new Exception("get_item:" + ex.Message);
            }

            try
            {
                ds.Tables.Add(get_units(UsuarioDb));
            }
            catch (Exception ex)
            {
                throw new Exception("get_units:" + ex.Message);
            }

            try
            {
                ds.Tables.Add(get_part_unit_conv(UsuarioDb));
            }
            catch (Exception ex)
            {
                throw new Exception("get_part_unit_conv:" + ex.Message);
            }
        }
        /// <summary>
        /// The header comes first, then the per-date price rows for every price list used by the
        /// route's customers plus IdListaPrecios.
        /// </summary>
        protected override void ObtenerPaqueteListaPrecio(ref DataSet ds)
        {
            AgregarEncabezadoListaDePrecios(ref ds);
            ds.Tables.Add(get_discount_price_x_date(UsuarioDb, IdListaPrecios, IdEmpresa, IdRuta));
        }
        protected override void ObtenerPaqueteObjetivo(ref DataSet ds)
        {
            ds.Tables.Add(get_sale_goals_det(IdEmpresa, IdRuta));
            // Writes a download ("D") entry to the sync log only after the goals table was added.
            // If the query throws, nothing is logged.
            GrabarBitacoraSync("obtenerPaqueteObjetivo", "Objetivos", "D");
        }
        protected override void ObtenerPaqueteSoloProductos(ref DataSet ds)
        {
            try
            {
                ds.Tables.Add(get_item(UsuarioDb, IdListaPrecios, Ubicacion, IdBodega));
            }
            catch (Exception ex)
            {
                throw new Exception("get_item:" + ex.Message);
            }
        }
        /// <summary>
        /// Returns the status rows of T_INVENTORY_LIST_STATUS for the current warehouse. The
        /// current route id is added as a constant ROUTE_ID column, so every row carries IdRuta
        /// whatever route it belongs to.
        /// </summary>
        protected override void ObtenerPaqueteCodigoAutorizacion(ref DataSet ds)
        {
            try
            {
                StringBuilder strB = new StringBuilder();
                // IdRuta and IdBodega are spliced into the SQL text as quoted literals.
                strB.Append("SELECT DOCUMENT, STATUS, WAREHOUSE_ID, '" + IdRuta + "' ROUTE_ID FROM T_INVENTORY_LIST_STATUS WHERE WAREHOUSE_ID = '" + IdBodega + "'");

                ds.Tables.Add(base.DBManager.GetDatatable(strB.ToString(), false, "T_INVENTORY_LIST_STATUS"));
            }
            catch (Exception ex)
            {
                throw new Exception("get_item:" + ex.Message);
            }
        }
        /// <summary>
        /// Returns only a comma-separated column list over alias c, with no leading "select" and no
        /// FROM. get_item wraps it with " select" and " from &lt;db&gt;.esfa_producto c", so the
        /// alias c and the missing trailing comma on the last column must be kept. Columns wrapped
        /// in #trim# keep that token in the text passed to GetDatatable.
        /// </summary>
        protected override string ObtenerCamposDeProducto()
        {
            StringBuilder SQL = new StringBuilder();

            SQL.Append("  #trim#(c.producto_id) item_id,");
            SQL.Append("  c.producto_dsc description,");
            SQL.Append("  c.producto_ldsc large_description,");
            SQL.Append("  #trim#(c.familia_id) family_id ,");
            SQL.Append("  #trim#(c.familia_dsc) family_dsc,");
            SQL.Append("  c.familia_ldsc family_ldsc,");
            SQL.Append("  #trim#(c.marca_id) brand_id,");
            SQL.Append("  #trim#(c.marca_dsc) brand_dsc,");
            SQL.Append("  #trim#(c.sabor_id) flavor_id,");
            SQL.Append("  #trim#(c.sabor_dsc) flavor_dsc,");
            SQL.Append("  c.std2_familia_id std2_family_id,");
            SQL.Append("  c.std2_familia_dsc std2_family_dsc,");
            SQL.Append("  c.std2_familia_ldsc std2_family_ldsc,");
            SQL.Append("  c.std2_marca_id std2_brand_id,");
            SQL.Append("  c.std2_marca_dsc std2_brand_dsc,");
            SQL.Append("  c.pro_total_id pro_total_id,");
            SQL.Append("  c.pro_total_dsc pro_total_dsc,");
            SQL.Append("  #trim#(c.stock_um) stock_um,");
            SQL.Append("  c.serial serial ");

            return SQL.ToString();
        }
        /// <summary>
        /// Reports its outcome as "ERR|..." or "MSG|..." text instead of throwing; any exception
        /// also becomes "ERR|" plus its message. strReqNumLine must be "series|docnum": "A|123"
        /// stores target_series A and target_doc_num 123. Text without '|' makes split[1] throw,
        /// and that arrives as an ERR string.
        /// </summary>
        protected override string MarkAsUseStockReqWh(string strSystemCompanyId, string strWarehouseId, string strReqNum, string strRouteId, string strHhId, string strReqNumLine)
        {
            try
            {
                // The es-GT culture is set on the request thread, so any culture-sensitive
                // formatting later on this thread follows it.
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");

                // The device must match the route before anything is written. A mismatch returns
                // an error string without touching the table.
                if (!this._objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                    return "ERR|Este Dispositivo no coincide con esta Ruta";

                String[] split = strReqNumLine.Split(new Char[] { '|' });

                StringBuilder strBuilder = new StringBuilder();

                // Closes the requisition (status 'C') and stamps the route and the target document
                // that consumed it.
                strBuilder.Append("update t_inventory_list_status set status = 'C', update_date = getdate(), route_id = '" + EscaparSql(strRouteId) + "', target_series = '" + EscaparSql(split[0]) + "', target_doc_num = '" + EscaparSql(split[1]) + "' where document = '" + EscaparSql(strReqNum) + "' ");

                // An affected-row count of zero means no row has that document number, which is
                // reported as missing data rather than as an exception.
                if (base.DBManager.ExecuteUpdate(strBuilder.ToString()) > 0)
                {
                    return "MSG|Proceso exitoso";
                }
                else
                {
                    return "ERR|no existen datos para la solicitud: " + strReqNum;
                }
            }
            catch (Exception ex)
            {
                return "ERR|" + ex.Message;
            }
        }
        /// <summary>
        /// Unions two configuration sources into ITEM_ID/VALUE rows under a fixed company id
        /// literal. From T_CONFIG, ISNULL lets a T_CONFIG_X_ROUTE value for IdRuta override the
        /// global value item by item. The FEL_* columns of the T_CONFIG_PRINT row for IdUsuarioRuta
        /// are UNPIVOTed, so a FEL_Nit column value becomes one row with ITEM_ID 'FEL_Nit'.
        /// </summary>
        protected override DataTable ObtenerConfiguraciones()
        {
            // Each FEL column is converted to NCHAR(100) because UNPIVOT needs all source columns
            // of one type. Values therefore come back padded to 100 characters. FEL_IdVendedor is
            // selected but not in the UNPIVOT list, so it yields no row. UNION drops duplicate
            // rows across the two halves.
            string strQuery = @"SELECT 'GARDEVO' SYSTEM_COMPANY_ID, tc.item_id ITEM_ID, ISNULL(tcxr.value, tc.value) VALUE FROM T_CONFIG tc LEFT JOIN (SELECT * FROM T_CONFIG_X_ROUTE WHERE route_id = '" + IdRuta + @"') tcxr ON tc.item_id = tcxr.item_id UNION SELECT 'GARDEVO' SYSTEM_COMPANY_ID, ITEM_ID, VALUE FROM (SELECT FEL_IdVendedor ,CONVERT(NCHAR(100), FEL_Bodega) FEL_Bodega ,CONVERT(NCHAR(100), FEL_NombreBodega) FEL_NombreBodega ,CONVERT(NCHAR(100), FEL_Sucursal) FEL_Sucursal ,CONVERT(NCHAR(100), FEL_NombreSucursal) FEL_NombreSucursal ,CONVERT(NCHAR(100), FEL_Nit) FEL_Nit ,CONVERT(NCHAR(100), FEL_Empresa) FEL_Empresa ,CONVERT(NCHAR(100), FEL_NombreVendedor) FEL_NombreVendedor ,CONVERT(NCHAR(100), FEL_Direccion) FEL_Direccion ,CONVERT(NCHAR(100), FEL_Telefonos) FEL_Telefonos ,CONVERT(NCHAR(100), FEL_CodigoPostal) FEL_CodigoPostal ,CONVERT(NCHAR(100), FEL_Municipio) FEL_Municipio ,CONVERT(NCHAR(100), FEL_Departamento) FEL_Departamento ,CONVERT(NCHAR(100), FEL_Regimen) FEL_Regimen ,CONVERT(NCHAR(100), FEL_AgenteRetencion) FEL_AgenteRetencion ,CONVERT(NCHAR(100), FEL_CodigoEstablecimiento) FEL_CodigoEstablecimiento ,CONVERT(NCHAR(100), FEL_PagoISR1) FEL_PagoISR1 ,CONVERT(NCHAR(100), FEL_PagoISR2) FEL_PagoISR2 ,CONVERT(NCHAR(100), FEL_AgenteIVA1) FEL_AgenteIVA1 ,CONVERT(NCHAR(100), FEL_AgenteIVA2) FEL_AgenteIVA2 ,CONVERT(NCHAR(100), FEL_CodigoMoneda) FEL_CodigoMoneda ,CONVERT(NCHAR(100), FEL_CodigoPais) FEL_CodigoPais ,CONVERT(NCHAR(100), FEL_Pais) FEL_Pais ,CONVERT(NCHAR(100), FEL_CorreoEmisor) FEL_CorreoEmisor FROM T_CONFIG_PRINT WHERE FEL_IdVendedor = '" + IdUsuarioRuta + @"') AS SourceTable UNPIVOT(VALUE FOR ITEM_ID IN(FEL_Empresa , FEL_Bodega , FEL_NombreBodega , FEL_Sucursal , FEL_NombreSucursal , FEL_Nit , FEL_NombreVendedor , FEL_Direccion , FEL_Telefonos , FEL_CodigoPostal , FEL_Municipio , FEL_Departamento , FEL_Regimen , FEL_AgenteRetencion , FEL_CodigoEstablecimiento , FEL_PagoISR1 , FEL_PagoISR2 , FEL_AgenteIVA1 , FEL_AgenteIVA2 , FEL_CodigoMoneda , FEL_CodigoPais , FEL_Pais , FEL_CorreoEmisor) ) AS PivotTable ";
            return base.DBManager.GetDatatable(strQuery, false, "T_CONFIG");
        }
        /// <summary>
        /// Marks each validation row "Y" if its doc_num exists in the table named by its table_id,
        /// otherwise "N", and always sets local to "N". It runs one query per distinct table_id.
        /// Series, serie_type and company are taken from the first row of each group, so every row
        /// of a group is expected to share them.
        /// </summary>
        protected override DataTable ActualizarResultadosDeValidacion(DataTable dtValidacionDocumento)
        {
            try
            {
                // id_uk is removed only when the table has rows, so callers get the column back on
                // an empty input.
                if (dtValidacionDocumento.Rows.Count > 0)
                    dtValidacionDocumento.Columns.Remove("id_uk");

                var grupoTabla = dtValidacionDocumento.AsEnumerable().GroupBy(x => x.Field<object>("table_id"));

                foreach (var item in grupoTabla)
                {
                    // Builds an unquoted list with a trailing comma that the next line cuts off.
                    // Doc numbers 10 and 11 give "10,11," and then "10,11", so doc_num values must
                    // be numeric text.
                    string strDocumentos = item.Select(x => x.Field<object>("doc_num")).Aggregate(string.Empty, (current, docnum) => current + string.Format("{0},", docnum));
                    strDocumentos = strDocumentos.Substring(0, strDocumentos.Length - 1);
                    StringBuilder sbQuery = new StringBuilder();
                    // item.Key is the raw table_id value used directly as the table name.
                    sbQuery.Append(string.Format("select * from {0}", item.Key));
                    sbQuery.Append(" where doc_num in (" + strDocumentos + ")");
                    sbQuery.Append(string.Format(" and series = '{0}'", item.First()["series"]));
                    sbQuery.Append(string.Format(" and serie_type = '{0}'", item.First()["serie_type"]));
                    sbQuery.Append(string.Format(" and system_company_id = '{0}'", item.First()["system_company_id"]));

                    var dtDocumentosExitentes = base.DBManager.GetDatatable(sbQuery.ToString(), true, "my_table");

                    foreach (DataRow linea in item)
                    {
                        // Both sides are compared as decimals, so a stored 10 matches an uploaded
                        // "10.0". A non-numeric doc_num throws here.
                        if (dtDocumentosExitentes.AsEnumerable().Any(x => Convert.ToDecimal(x["doc_num"]) == Convert.ToDecimal(linea["doc_num"])))
                        {
                            linea["status"] = "Y";
                        }
                        else
                        {
                            linea["status"] = "N";
                        }
                        linea["local"] = "N";
                    }
                }

                return dtValidacionDocumento;
            }
            catch (Exception ex)
            {
                // Only the message is carried into the new exception; the inner exception and its
                // stack are not attached.
                throw new Exception(ex.Message);
            }
        }
        /// <summary>
        /// Chooses between two customer queries depending on whether the route is in group 'BPP'.
        /// For BPP routes it returns the customers of every route whose VEHICLE_ID equals
        /// IdUsuarioRuta, with show_sale_history fixed to 'N'. Other routes get only their own
        /// customers, with show_sale_history 'Y' when the customer has KPI sales or KPI log
        /// activity from the current month onward in the current year.
        /// </summary>
        protected override DataTable get_customers(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder strBuilder = new StringBuilder();
            // Only the presence of a row matters; the t_route columns themselves are not used.
            DataTable dt = base.DBManager.GetDatatable("select * from t_route where route_id = '" + strRouteId + "' and group_id = 'BPP'", false, "t_route");

            if (dt.Rows.Count > 0)
            {
                strBuilder.Append(" select distinct ");
                strBuilder.Append(" tc.customer_id, tc.system_company_Id, tc.business_type_id, ");
                strBuilder.Append(" tc.level_id, tc.group_id, tc.name, ");
                strBuilder.Append(" tc.company_name, tc.address, tc.zone, ");
                strBuilder.Append(" tc.colony, tc.village, tc.small_village, ");
                strBuilder.Append(" tc.canton, tc.phones, tc.channel_id, ");
                strBuilder.Append(" tc.credit_line, tc.e_mail, tc.mail_address, ");
                strBuilder.Append(" tc.birthday, tc.anniversary, tc.nit, ");
                strBuilder.Append(" tc.trade_name, tc.address2, tc.apply_discounts, ");
                strBuilder.Append(" tc.apply_advantages, tc.c_status, tc.warehouse_id, ");
                strBuilder.Append(" tc.c_type, 'N' show_sale_history, tc.price_list, ");
                strBuilder.Append(" tc.latitude, tc.longitude, tc.contact_person, ");
                strBuilder.Append(" tc.last_atention, tc.fax, tc.discount, ");
                strBuilder.Append(" tc.cellular, '0' new, 0 selected, barcode ");
                strBuilder.Append(" FROM T_CUSTOMER tc INNER JOIN T_CUSTOMERS_X_T_ROUTE tcxtr ");
                strBuilder.Append(" ON tc.CUSTOMER_ID = tcxtr.CUSTOMER_ID ");
                strBuilder.Append(" WHERE tcxtr.ROUTE_ID IN ");
                // IdUsuarioRuta is compared against VEHICLE_ID, so for BPP routes the route user
                // id doubles as the vehicle key.
                strBuilder.Append(" (SELECT tr.ROUTE_ID FROM T_ROUTE tr WHERE tr.VEHICLE_ID = '" + IdUsuarioRuta + "') ");

                return base.DBManager.GetDatatable(strBuilder.ToString(), false, "t_customer");
            }
            else
            {
                strBuilder.Append("   select distinct ");
                strBuilder.Append("   tc.customer_id, tc.system_company_Id, tc.business_type_id, ");
                strBuilder.Append("   tc.level_id, tc.group_id, tc.name, ");
                strBuilder.Append("   tc.company_name, tc.address, tc.zone,");
                strBuilder.Append("   tc.colony, tc.village, tc.small_village,");
                strBuilder.Append("   tc.canton, tc.phones, tc.channel_id, ");
                strBuilder.Append("   tc.credit_line, tc.e_mail, tc.mail_address,");
                strBuilder.Append("   tc.birthday, tc.anniversary, tc.nit,");
                strBuilder.Append("   tc.trade_name, tc.address2, tc.apply_discounts,");
                strBuilder.Append("   tc.apply_advantages, tc.c_status, tc.warehouse_id,");
                // COALESCE takes visit1 (KPI sales) before visit2 (KPI log). ISNULL turns a
                // customer found in neither into 'N'.
                strBuilder.Append("   tc.c_type, ISNULL(COALESCE(b.visit1, c.visit2), 'N') show_sale_history, tc.price_list,");
                strBuilder.Append("   tc.latitude, tc.longitude, tc.contact_person,");
                strBuilder.Append("   tc.last_atention, tc.fax, tc.discount,");
                strBuilder.Append("   tc.cellular, '0' new, 0 selected,  barcode ");
                strBuilder.Append(" FROM ");
                strBuilder.Append(" (SELECT customer_id FROM T_CUSTOMERS_X_T_ROUTE tcxtr WHERE tcxtr.ROUTE_ID = '" + strRouteId + "') a ");
                strBuilder.Append(" JOIN T_CUSTOMER tc ON a.CUSTOMER_ID = tc.CUSTOMER_ID ");
                strBuilder.Append(" LEFT JOIN ");
                // YEAR equal and MONTH at least the current month keep only rows from the current
                // month onward, within the current year.
                strBuilder.Append(" (SELECT DISTINCT CARD_CODE, 'Y' visit1 FROM t_kpi_sales WHERE YEAR(DOC_DATE) = YEAR(GETDATE()) AND MONTH(DOC_DATE) >= MONTH(GETDATE())) b ");
                strBuilder.Append(" ON a.CUSTOMER_ID = b.CARD_CODE ");
                strBuilder.Append(" LEFT JOIN ");
                strBuilder.Append(" (SELECT DISTINCT customer_id, 'Y' visit2 FROM t_kpi_log WHERE YEAR(CURR_DATE) = YEAR(GETDATE()) AND MONTH(CURR_DATE) >= MONTH(GETDATE())) c ");
                strBuilder.Append(" ON a.CUSTOMER_ID = c.CUSTOMER_ID ");
                return base.DBManager.GetDatatable(strBuilder.ToString(), false, "t_customer");
            }
        }
        /// <summary>
        /// Returns route-customer links. BPP routes get the links of every route of the vehicle
        /// user, with day_ forced to '7'. Other routes get this route's own links, filtered by
        /// company.
        /// </summary>
        protected override DataTable get_customers_x_route(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder strBuilder = new StringBuilder();

            DataTable dt = base.DBManager.GetDatatable("select * from t_route where route_id = '" + strRouteId + "' and group_id = 'BPP'", false, "t_route");

            if (dt.Rows.Count > 0)
            {
                strBuilder.Append(" SELECT distinct ");
                strBuilder.Append(" customer_id, route_id, system_company_Id, sync, '7' day_, ");
                strBuilder.Append(" week_, priority, deactivate, deactivate_comment,'N' attended ");
                strBuilder.Append(" from T_CUSTOMERS_X_T_ROUTE tcxtr ");
                strBuilder.Append(" WHERE tcxtr.ROUTE_ID IN ");
                strBuilder.Append(" (SELECT tr.ROUTE_ID FROM T_ROUTE tr WHERE tr.VEHICLE_ID = '" + IdUsuarioRuta + "') ");

                return base.DBManager.GetDatatable(strBuilder.ToString(), false, "t_customers_x_t_route");
            }
            else
            {
                strBuilder.Append(" select");
                strBuilder.Append(" customer_id, route_id, system_company_Id, sync, day_, ");
                strBuilder.Append(" week_, priority, deactivate, deactivate_comment,'N' attended ");
                strBuilder.Append(" from t_customers_x_t_route");
                strBuilder.Append(" where route_id ='");
                strBuilder.Append(strRouteId);
                strBuilder.Append("'");
                strBuilder.Append(" and system_company_Id ");
                // The text returned by DarEmpresasXRuta is appended straight after "and
                // system_company_Id ", so it must complete that comparison as valid SQL.
                strBuilder.Append(DarEmpresasXRuta(strRouteId, strSystemCompanyId));
                return base.DBManager.GetDatatable(strBuilder.ToString(), false, "t_customers_x_t_route");
            }
        }
        /// <summary>
        /// Returns every product in strDbUser.esfa_producto with the columns from
        /// ObtenerCamposDeProducto. No WHERE clause is added, so the other parameters do not narrow
        /// the result.
        /// </summary>
        protected override DataTable get_item(string strDbUser, string strDiscountCode, string strLocationId, string strWarehouseId)
        {
            StringBuilder strBuilder = new StringBuilder();

            strBuilder.Append(" select");
            strBuilder.Append(ObtenerCamposDeProducto());
            strBuilder.Append(" from ");
            strBuilder.Append(strDbUser);
            strBuilder.Append(".esfa_producto c");

            return base.DBManager.GetDatatable(strBuilder.ToString(), false, "t_item");
        }
        /// <summary>
        /// For routes in group 'BPP' or 'BVB' it lists every product with all quantities zero, with
        /// warehouse, location and user added as constants. For other routes it joins products to
        /// their stock rows in strWarehouseId and subtracts the quantity still pending on invoice
        /// headers with EV01 '0'. A product with stock 50 and 12 pending gives on_hand 38, on_order
        /// 12 and initial_on_hand 50.
        /// </summary>
        protected override DataTable get_item_x_warehouse(string strWarehouseId, string strLocationId, string strUserId, string strRouteId, string strsystemCompanyId)
        {
            StringBuilder strB = new StringBuilder();
            DataTable dt = base.DBManager.GetDatatable("select * from t_route where route_id = '" + strRouteId + "' and (group_id = 'BPP' or group_id = 'BVB')", false, "t_route");

            if (dt.Rows.Count > 0)
            {
                strB.Append(" select");
                strB.Append(" producto_id item_id,");
                // In this branch, warehouse, location and user are injected as literal columns
                // instead of being read from a stock table.
                strB.Append(" '" + strWarehouseId + "' warehouse_id,");
                strB.Append(" '" + strLocationId + "' location_id,");
                strB.Append(" '" + strUserId + "' user_id,");
                strB.Append(" 0 on_hand,");
                strB.Append(" 0 is_commited,");
                strB.Append(" 0 counted,");
                strB.Append(" 0 on_order,");
                strB.Append(" 0 on_hand2,");
                strB.Append(" 0 is_commited2,");
                strB.Append(" 0 initial_on_hand");
                strB.Append(" from");
                strB.Append(" " + base.DBManager.GetUserDB(strsystemCompanyId) + ".esfa_producto ");
                return base.DBManager.GetDatatable(strB.ToString(), false, "t_item_x_warehouse");
            }
            else
            {
                strB.Append(" select");
                strB.Append(" ep.producto_id item_id,");
                strB.Append(" epxu.warehouse_id,");
                strB.Append(" epxu.location_id,");
                strB.Append(" '" + strUserId + "' user_id,");
                strB.Append(" isnull(epxu.qty, 0) - ISNULL(b.qty, 0) on_hand,");
                strB.Append(" 0 is_commited,");
                strB.Append(" 0 counted,");
                // on_order is b.qty without ISNULL, so it is NULL for products with nothing
                // pending, while on_hand treats the same case as 0.
                strB.Append(" b.qty on_order,");
                strB.Append(" 0 on_hand2,");
                strB.Append(" 0 is_commited2,");
                strB.Append(" isnull(epxu.qty, 0) initial_on_hand");
                strB.Append(" from");
                // INNER JOIN to the warehouse's stock rows drops products that have no row for
                // strWarehouseId.
                strB.Append(" " + base.DBManager.GetUserDB(strsystemCompanyId) + ".esfa_producto ep INNER JOIN");
                strB.Append(" (select * from " + base.DBManager.GetUserDB(strsystemCompanyId) + ".esfa_producto_x_ubicacion WHERE warehouse_id = '" + strWarehouseId + "') epxu");
                strB.Append(" ON ep.producto_id = epxu.part_id");
                strB.Append(" LEFT JOIN(SELECT tefd.LITM item_id, SUM(tefd.UORG) qty FROM TBL_ESFA_FAC_ENC tefe");
                strB.Append(" JOIN TBL_ESFA_FAC_DET tefd ON tefe.VR02 = tefd.VR02");
                // DATEDIFF counts day boundaries, so "< 30" keeps headers dated today and the 29
                // days before, plus any later-dated ones.
                strB.Append(" WHERE tefe.EV01 = '0' AND DATEDIFF(DAY, tefe.EDDT, GETDATE()) < 30");
                strB.Append(" GROUP BY tefd.LITM) b");
                strB.Append(" ON ep.producto_id = b.item_id");

                return base.DBManager.GetDatatable(strB.ToString(), false, "t_item_x_warehouse");
            }


        }
        /// <summary>
        /// Returns price rows for every discount code that is the price list of a customer on
        /// strIdRuta, plus strDiscountCode added by the UNION. GROUP BY with max(change_date)
        /// collapses rows that differ only in change_date into one row carrying the latest date.
        /// The schema comes from GetUserDB(strIdEmpresa).
        /// </summary>
        protected override DataTable get_discount_price_x_date(string strDbUser, string strDiscountCode, string strIdEmpresa, string strIdRuta)
        {
            StringBuilder strB = new StringBuilder();
            strB.Append(" select");
            strB.Append(" a.discount_code, a.part_id , #trim#(a.selling_um) selling_um, a.default_unit_price, max(a.change_date) change_date , status");
            strB.Append(" FROM " + base.DBManager.GetUserDB(strIdEmpresa) + ".esfa_discount_price_date a");
            strB.Append(" where a.discount_code in ");
            strB.Append(" (SELECT DISTINCT tc.PRICE_LIST FROM");
            strB.Append(" T_CUSTOMERS_X_T_ROUTE tcxtr");
            strB.Append(" JOIN T_CUSTOMER tc ON tcxtr.customer_id = tc.CUSTOMER_ID");
            strB.Append(" LEFT JOIN " + base.DBManager.GetUserDB(strIdEmpresa) + ".esfa_discount_price_date edp ON tc.CHANNEL_ID = edp.region AND tc.PRICE_LIST = edp.discount_code");
            // The UNION adds the given discount code even when no customer on the route uses it.
            strB.Append(" WHERE tcxtr.ROUTE_ID = '" + strIdRuta + "' UNION SELECT '" + strDiscountCode + "') ");
            strB.Append(" group by a.discount_code, a.part_id , a.selling_um, a.default_unit_price , status");

            return base.DBManager.GetDatatable(strB.ToString(), false, "t_discount_price_date");
        }
        /// <summary>
        /// Returns all goal detail rows stored for the route; the company id is not part of the
        /// filter.
        /// </summary>
        protected override DataTable get_sale_goals_det(string strSystemCompanyId, string strRouteId)
        {
            StringBuilder strB = new StringBuilder();
            strB.Append("SELECT * FROM t_sale_goal_x_route_detail WHERE ROUTE_ID = '" + strRouteId + "'");

            return base.DBManager.GetDatatable(strB.ToString(), false, "t_sale_goal_x_route_detail");

        }
        /// <summary>
        /// Validates a stock requisition and, when it is approved, builds the inventory header, its
        /// lines and any linked dispatch orders. step names the query being run and is prefixed to
        /// every error in the catch. Exceptions thrown inside the try, including the status cases,
        /// are therefore wrapped once more. For example, status "0" arrives as
        /// "13ws_mobile:send_stock_req Error en Q1 Consulta a gtmovbode:10ws_mobile:send_stock_req
        /// ...".
        /// </summary>
        protected override DataSet ObtenerRequisicionDeInventario(string strSerieId, string strLocationId, string strDocEntry, string strRouteId, string strReqNum, string strUserId, string strSystemCompanyId, string strWarehouseId, string docNum, string userName)
        {
            // Sets the es-GT culture on the request thread before any formatting.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            StringBuilder strBuilder = new StringBuilder();
            string step = string.Empty;
            try
            {
                string strDbUser = base.DBManager.GetUserDB(strSystemCompanyId);


                strBuilder.Length = 0;
                strBuilder.Append(" SELECT a.part_id");
                // The first two checks read the DBESFA_Interface database by name, whereas the
                // later queries use the schema returned by GetUserDB.
                strBuilder.Append(" FROM DBESFA_Interface.dbo.gt_movbodd a");
                strBuilder.Append(" JOIN DBESFA_Interface.dbo.esfa_producto b ON a.part_id = b.producto_id");
                // The LEFT JOIN together with "c.part_id IS NULL" finds approved lines that have
                // no price in IdListaPrecios.
                strBuilder.Append(" LEFT JOIN(SELECT* FROM DBESFA_INTERFACE.DBO.ESFA_DISCOUNT_PRICE_DATE WHERE discount_code = '" + IdListaPrecios + "') c ON a.part_id = c.part_id");
                strBuilder.Append(" WHERE a.no_doc = '" + strReqNum + "'");
                strBuilder.Append(" AND a.sede = '" + strWarehouseId + "'");
                strBuilder.Append(" AND a.approved_qty > 0");
                strBuilder.Append(" AND c.part_id IS NULL");

                step = "Error en Q1 Consulta a gtmovbodd vs precios";
                var existe_precios = base.DBManager.GetDatatable(strBuilder.ToString(), false, "dtgta");

                if (existe_precios.Rows.Count > 0)
                {
                    // Only the first unpriced part is named in the message, even when several
                    // lines lack a price.
                    throw new Exception(string.Format("ws_mobile:send_stock_req no exite precio para el producto y solicitud: {0}|{1}", strReqNum, existe_precios.Rows[0]["part_id"]));
                }

                strBuilder.Length = 0;
                strBuilder.Append(" SELECT a.part_id");
                strBuilder.Append(" FROM DBESFA_Interface.dbo.gt_movbodd a");
                // The same LEFT JOIN / IS NULL pattern finds approved lines whose part has no
                // product master row.
                strBuilder.Append(" LEFT JOIN DBESFA_Interface.dbo.esfa_producto b ON a.part_id = b.producto_id");
                strBuilder.Append(" WHERE a.no_doc = '" + strReqNum + "'");
                strBuilder.Append(" AND a.sede = '" + strWarehouseId + "'");
                strBuilder.Append(" AND a.approved_qty > 0");
                strBuilder.Append(" AND b.producto_id IS NULL");

                step = "Error en Q1 Consulta a gtmovbodd vs productos";
                var existe_movimiento = base.DBManager.GetDatatable(strBuilder.ToString(), false, "dtgtb");

                if (existe_movimiento.Rows.Count > 0)
                {
                    throw new Exception(string.Format("ws_mobile:send_stock_req no hay maestro de articulo para la requsicion y producto: {0}|{1}", strReqNum, existe_movimiento.Rows[0]["part_id"]));
                }

                strBuilder.Length = 0;
                strBuilder.Append(" select sede, no_doc, status,  req_status");
                strBuilder.Append(" from " + strDbUser + ".gt_movbode");
                strBuilder.Append(" where sede = '" + strWarehouseId + "'");
                // The document type comes from the STOCK_TRANSFER_TYPE app setting. generado 'H'
                // is required both here and in the detail query.
                strBuilder.Append(" and tipo_doc = '" + ConfigurationManager.AppSettings["STOCK_TRANSFER_TYPE"] + "'");
                strBuilder.Append(" and no_doc = '" + strReqNum + "'");
                strBuilder.Append(" and generado = 'H'");
                step = "Error en Q1 Consulta a gtmovbode";

                DataTable dtGt_Movbode = base.DBManager.GetDatatable(strBuilder.ToString(), false, "dtgtc");

                if (dtGt_Movbode.Rows.Count == 0)
                {
                    throw new Exception("ws_mobile:send_stock_req no existen datos para la solicitud: " + strReqNum);
                }

                // Only the first header row's req_status decides the outcome.
                string reqStatus = dtGt_Movbode.Rows[0]["req_status"].ToString();

                switch (reqStatus)
                {

                    // Status "1" means approved and unused. The header is a SELECT of constants
                    // with no source table, so exactly one row comes back. strDocEntry and docNum
                    // are placed unquoted, so they must be numeric text; ObtenerPaquete normalizes
                    // them through decimal.Parse first. The DarFechaActual text is spliced in as
                    // an SQL expression for date_ and update_date.
                    case "1":
                        strBuilder.Length = 0;
                        strBuilder.Append(" select ");
                        strBuilder.Append(strDocEntry);
                        strBuilder.Append(" doc_entry ,");
                        strBuilder.AppendFormat("{0} doc_num ,", docNum);
                        strBuilder.Append("'" + strSystemCompanyId + "' system_company_id ,");
                        strBuilder.Append(" 'CA' doc_type ,");
                        strBuilder.Append(" 'N' canceled ,");
                        strBuilder.Append(" 'N' printed ,");
                        strBuilder.Append(" " + DarFechaActual() + " date_ ,");
                        strBuilder.Append(" '" + strUserId + "' user_id ,");
                        strBuilder.Append(" '" + userName + "' user_name ,");
                        strBuilder.Append(" '" + strReqNum + "' serie_id , ");
                        strBuilder.Append(DarFechaActual() + " update_date ,");
                        strBuilder.Append(" null cancel_date ,");
                        strBuilder.Append(" '" + strWarehouseId + "' warehouse_id ,");
                        strBuilder.Append(" '" + strLocationId + "' location_id ,");
                        strBuilder.Append(" '" + strRouteId + "' route_id ,");
                        strBuilder.Append(" 'N' sync ,");
                        strBuilder.Append(" '6' type_document ,");
                        strBuilder.Append(" 1 times_printed");
                        strBuilder.Append(" #FROM_DUAL#");
                        step = "Error en Q2 Consulta a t_inventory_list";
                        DataTable dtInventorylist = base.DBManager.GetDatatable(strBuilder.ToString(), false, "t_inventory_list");

                        // Detail lines are the approved quantities of this requisition joined to
                        // the product master. approved_qty is converted to text as qty_product,
                        // and a constant 'bueno' state is added.
                        strBuilder.Length = 0;
                        strBuilder.Append(" select");
                        strBuilder.Append(" '");
                        strBuilder.Append(strSystemCompanyId.Trim());
                        strBuilder.Append("' system_company_Id ,");
                        strBuilder.Append(strDocEntry);
                        strBuilder.Append(" doc_entry ,");
                        strBuilder.Append(" #trim#(a.part_id) item_id,");
                        strBuilder.Append(" 'bueno' state,");
                        strBuilder.Append(" b.producto_dsc item_desc,");
                        strBuilder.Append(" b.familia_id id_family,");
                        strBuilder.Append(" b.familia_dsc dsc_family ,");
                        strBuilder.Append(" b.sabor_id id_flavor,");
                        strBuilder.Append(" b.sabor_dsc dsc_flavor ,");
                        strBuilder.Append(" b.marca_id id_brand,");
                        strBuilder.Append(" b.marca_dsc dsc_brand,");
                        strBuilder.Append(" #TO_CHAR#(a.approved_qty) qty_product,");
                        strBuilder.Append(" #trim#(a.selling_um) stock_um");
                        strBuilder.Append(" from ");
                        strBuilder.Append(" " + strDbUser + ".gt_movbodd a,");
                        strBuilder.Append(" " + strDbUser + ".esfa_producto b");
                        strBuilder.Append(" where a.part_id = b.producto_id");
                        strBuilder.Append(" and a.approved_qty > 0");
                        strBuilder.Append(" and a.sede = '" + strWarehouseId + "'");
                        strBuilder.Append(" and a.tipo_doc = '" + ConfigurationManager.AppSettings["STOCK_TRANSFER_TYPE"] + "'");
                        strBuilder.Append(" and a.no_doc = '" + strReqNum + "'");
                        strBuilder.Append(" and a.generado ='H'");

                        step = "Error en Q3 Consulta a t_inventory_list_detail";
                        DataTable dtinventoryListDetail = base.DBManager.GetDatatable(strBuilder.ToString(), false, "t_inventory_list_detail");

                        // The result is returned only when at least one line has a positive
                        // approved quantity; the header table alone is never returned.
                        if (dtinventoryListDetail.Rows.Count > 0)
                        {
                            DataSet dataSetResult = new DataSet();
                            dataSetResult.Tables.Add(dtInventorylist);
                            dataSetResult.Tables.Add(dtinventoryListDetail);

                            step = "Error en Q4 Consulta a ordenes";
                            // Dispatch orders are appended to the same DataSet, which therefore
                            // holds two or four tables depending on the route group.
                            ObtenerOrdenesDespacho(strRouteId, strReqNum, ref dataSetResult);
                            return dataSetResult;
                        }

                        // Concatenating the int 11 with a string yields
                        // "11ws_mobile:send_stock_req", so the number becomes a message prefix.
                        throw new Exception(11 + "ws_mobile:send_stock_req" + " la solicitud: # " + strReqNum + " no posee cantidades en sus lineas");
                    case "0":
                        throw new Exception(10 + "ws_mobile:send_stock_req" + " la solicitud: # " + strReqNum + "no ha sido aprobada");

                    case "2":
                        throw new Exception(12 + "ws_mobile:send_stock_req" + " la solicitud: # " + strReqNum + " ya fue utilizada");

                    default:

                        // Any req_status other than 0, 1 or 2 returns null instead of throwing, so
                        // callers receive a null DataSet.
                        return null;

                }
            }
            catch (Exception ex)
            {
                throw new Exception(13 + "ws_mobile:send_stock_req " + step + ":" + ex.Message);
            }
        }
        /// <summary>
        /// Saves the uploaded data zip to the incoming folder as "f"+user+route+{guid}.zip and
        /// opens it with the zip password. It reads every entry whose name ends in "a" as XML and
        /// writes an upload ("U") sync-log entry for each known table that has rows. The header zip
        /// is then saved as "h...zip" and its first entry is read as XML into the returned DataSet.
        /// strFilename gets the f-file name without a path. The header zip and the temporary XML
        /// are deleted; the f-file is left in place.
        /// </summary>
        protected override DataSet put_file_to_incoming(
            byte[] bytBuff,
            string strRouteId,
            string strUserId,
            out string strFilename,
            byte[] bytBuffHeader)
        {
            // The braced GUID is shared by the f-file, the h-file and the temporary XML name,
            // which keeps the files of concurrent uploads apart.
            string myguid = "{" + Guid.NewGuid().ToString() + "}";
            //Copiar el archivo en el servidor
            C1ZipFile o1 = new C1ZipFile();
            DataSet ds = new DataSet();
            strFilename = "f" + strUserId + strRouteId + myguid + ".zip";
            // The physical folder is resolved through Server.MapPath from the MapPath app setting
            // plus "/inbox/incoming".
            string filename = Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/f") + strUserId + strRouteId + myguid + ".zip";
            FileStream objfilestream = new FileStream(filename,
                        FileMode.Create,
                        FileAccess.ReadWrite);
            objfilestream.Write(bytBuff, 0, bytBuff.Length);
            objfilestream.Close();
            var o2 = new C1ZipFile();
            var ds2 = new DataSet();

            // The data zip is reopened from disk with a separate C1ZipFile instance; o1 is used
            // later for the header zip.
            o2.Open(filename);
            o2.Password = "<zip-password>";

            foreach (var entry in o2.Entries)
            {
                // Entries whose names do not end with "a" are neither extracted nor read.
                if (entry.FileName.EndsWith("a"))
                {
                    string tmpFilename = Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/" + Path.GetFileName(entry.FileName));

                    // Any leftover file with the same name is removed before extracting the entry
                    // over it.
                    if (File.Exists(tmpFilename))
                        File.Delete(tmpFilename);

                    entry.Extract(tmpFilename);
                    // Every entry is read into the same ds2. The table checks below therefore see
                    // the tables of all entries read so far, not just the current one.
                    ds2.ReadXml(tmpFilename);
                    File.Delete(tmpFilename);

                    if (ds2.Tables.Contains("t_invoice") && ds2.Tables["t_invoice"].Rows.Count > 0)
                        GrabarBitacoraSync("send_package", "Facturas", "U");
                    if (ds2.Tables.Contains("t_sale_order") && ds2.Tables["t_sale_order"].Rows.Count > 0)
                        GrabarBitacoraSync("send_package", "Pedidos", "U");
                    if (ds2.Tables.Contains("t_payment") && ds2.Tables["t_payment"].Rows.Count > 0)
                        GrabarBitacoraSync("send_package", "Pagos", "U");
                    if (ds2.Tables.Contains("t_bank_deposit") && ds2.Tables["t_bank_deposit"].Rows.Count > 0)
                        GrabarBitacoraSync("send_package", "Depositos", "U");
                    if (ds2.Tables.Contains("t_inventory_task") && ds2.Tables["t_inventory_task"].Rows.Count > 0)
                        GrabarBitacoraSync("send_package", "TareasInventario", "U");
                    if (ds2.Tables.Contains("t_inventory_list") && ds2.Tables["t_inventory_list"].Rows.Count > 0)
                        GrabarBitacoraSync("send_package", "MovimientosInventario", "U");
                    if (ds2.Tables.Contains("t_log_hh") && ds2.Tables["t_log_hh"].Rows.Count > 0)
                        GrabarBitacoraSync("send_package", "Log", "U");
                }
            }

            // filename is reused for the header zip, which is the file deleted at the end.
            filename = Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/h") + strUserId + strRouteId + myguid + ".zip";
            objfilestream = new FileStream(filename,
                 FileMode.Create,
                 FileAccess.ReadWrite);
            objfilestream.Write(bytBuffHeader, 0, bytBuffHeader.Length);
            objfilestream.Close();


            o1.Open(filename);
            o1.Password = "<zip-password>";
            // Only the first entry (index 0) of the header zip is extracted.
            o1.Entries.Extract(0, Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/") + myguid + ".xml");
            ds.ReadXml(Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/") + myguid + ".xml");
            File.Delete(Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/") + myguid + ".xml");
            File.Delete(filename);
            return ds;
        }
        /// <summary>
        /// Each input string must hold seven '|' fields: table, company, doc_num, series,
        /// serie_type, status, local. "t_invoice|C1|15|A|IN|x|y" becomes a row with route_id null
        /// and those values in order. Rows are then grouped by table and checked against the
        /// database as in ActualizarResultadosDeValidacion, and the result is returned zipped. Any
        /// exception makes the method return null instead of a zip.
        /// </summary>
        protected override byte[] ObtenerValidacionDeDocumentos(string[] dtValidacionDocumento, string routeId, string userId)
        {
            try
            {
                System.Data.DataSet dsData = new System.Data.DataSet("NewDataSet");

                DataTable dsDocumentosInsertados = new DataTable() { TableName = "t_validation_document" };

                dsDocumentosInsertados.Columns.Add("route_id", typeof(string));
                dsDocumentosInsertados.Columns.Add("table_id", typeof(string));
                dsDocumentosInsertados.Columns.Add("system_company_id", typeof(string));
                dsDocumentosInsertados.Columns.Add("doc_num", typeof(string));
                dsDocumentosInsertados.Columns.Add("series", typeof(string));
                dsDocumentosInsertados.Columns.Add("serie_type", typeof(string));
                dsDocumentosInsertados.Columns.Add("status", typeof(string));
                dsDocumentosInsertados.Columns.Add("local", typeof(string));

                foreach (string documento in dtValidacionDocumento)
                {
                    string[] linea = documento.Split(new Char[] { '|' });
                    // A line with fewer than seven fields throws IndexOutOfRangeException, which
                    // ends in the null return.
                    dsDocumentosInsertados.Rows.Add(null, linea[0], linea[1], linea[2], linea[3], linea[4], linea[5], linea[6]);
                }

                var grupoTabla = dsDocumentosInsertados.AsEnumerable().GroupBy(x => x.Field<object>("table_id"));

                foreach (var item in grupoTabla)
                {
                    // Each doc_num is quoted, so 15 and 16 give "'15','16'," and then "'15','16'"
                    // after the trim below.
                    string strDocumentos = item.Select(x => x.Field<object>("doc_num")).Aggregate(string.Empty, (current, docnum) => current + string.Format("'{0}',", EscaparSql(Convert.ToString(docnum))));

                    strDocumentos = strDocumentos.Substring(0, strDocumentos.Length - 1);

                    // The table name is spliced in unquoted, so it must pass EsNombreDeTabla. A
                    // name with spaces or semicolons stops the whole call with a null result.
                    if (!EsNombreDeTabla(Convert.ToString(item.Key)))
                        throw new Exception("Tabla no valida");

                    StringBuilder sbQuery = new StringBuilder();
                    sbQuery.Append(string.Format("select * from {0}", item.Key));
                    sbQuery.Append(" where doc_num in (" + strDocumentos + ")");
                    sbQuery.Append(string.Format(" and series = '{0}'", EscaparSql(Convert.ToString(item.First()["series"]))));
                    sbQuery.Append(string.Format(" and serie_type = '{0}'", EscaparSql(Convert.ToString(item.First()["serie_type"]))));
                    sbQuery.Append(string.Format(" and system_company_id = '{0}'", EscaparSql(Convert.ToString(item.First()["system_company_id"]))));

                    var dtDocumentosExitentes = base.DBManager.GetDatatable(sbQuery.ToString(), true, "my_table");

                    foreach (DataRow linea in item)
                    {
                        // Stored and uploaded doc_num values are compared as decimals; a
                        // non-numeric value throws and the method returns null.
                        if (dtDocumentosExitentes.AsEnumerable().Any(x => Convert.ToDecimal(x["doc_num"]) == Convert.ToDecimal(linea["doc_num"])))
                        {
                            linea["status"] = "Y";
                        }
                        else
                        {
                            linea["status"] = "N";
                        }
                        linea["local"] = "N";
                    }
                }

                dsData.Tables.Add(dsDocumentosInsertados);

                return zip_ds(dsData, routeId, userId);
            }

            catch (Exception)
            {
                return null;
            }
        }


        #region "Metodos sobreescrito WsEsfa3"
        /// <summary>
        /// Builds the full initial download for a user and binds the calling device to the route.
        /// Route values are read and the series are created if needed, then the license is checked
        /// and every package is added in a fixed order inside one transaction. After that commit, a
        /// second transaction writes HH_ID when the route has no device or already has this one.
        /// Any failure returns a zipped result table holding one ERR row with package_id "-1",
        /// zipped under the route id "ERR".
        /// </summary>
        protected override byte[] ObtenerRutaInicial(string strUserId, string strPassword, string strHhId)
        {
            try
            {
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
                // Opens the first transaction. Its id, connid, is committed after all packages are
                // built or rolled back on failure.
                int connid = ((Cytenor.Data.DBManager)base.DBManager).Transaction.Begin();
                ((Cytenor.Data.DBManager)base.DBManager)[connid].CreateCommand().CommandTimeout = 1200;

                // DatFechaRuta records the server time of this initial load for the rest of the
                // request.
                DatFechaRuta = DateTime.Now;

                DataSet dsRutaInicial = new DataSet();

                string strRouteId;
                // x holds the name of the step in progress and is prefixed to error messages, so a
                // failure in get_units shows as "obtenerPaqueteProducto get_units:..." after the
                // outer wrap.
                string x = "";
                bool blnRutaConfirmada = false;
                try
                {
                    x = "get_route_values";
                    string strSupervisor, strSystemCompanyId, strWarehouseId, strLocationId, strDiscountCode;
                    // strUserId is passed by ref and replaced by the sale_employee_id stored on
                    // the route, so later steps and the zip use the stored form.
                    get_route_values(
                        ref strUserId,
                        out strRouteId,
                        out strSystemCompanyId,
                        out strDiscountCode,
                        out strWarehouseId,
                        out strLocationId,
                        out strSupervisor);

                    x = "verify_route_values";
                    // Creates the route's document series when they are missing; it throws when
                    // the warehouse view lacks the route or its contingency range.
                    VerificarRuta(strRouteId);

                    EsfaServicio.Criptografia.CriptografiaServicio _criptografiaServicio = new EsfaServicio.Criptografia.CriptografiaServicio();
                    // The device id is encrypted and verified against company and route. Package
                    // building goes on only if VerificaLicencia returns normally.
                    string strLicenseId = _criptografiaServicio.Encriptar(strHhId);
                    _criptografiaServicio.VerificaLicencia(strLicenseId, strSystemCompanyId, strRouteId);




                    StringBuilder strBuilder = new StringBuilder();
                    x = "init_route_load";

                    string strDbUser = base.DBManager.GetUserDB(strSystemCompanyId);

                    // These assignments must come before the package calls below, which read them
                    // instead of taking parameters.
                    IdBodega = strWarehouseId;
                    IdEmpresa = strSystemCompanyId;
                    IdListaPrecios = strDiscountCode;
                    IdRuta = strRouteId;
                    IdUsuarioRuta = strUserId;
                    Ubicacion = strLocationId;
                    UsuarioDb = strDbUser;
                    IdSupervisor = strSupervisor;

                    x = "obtenerPaqueteProducto";
                    // Every package call appends to dsRutaInicial. The first one to throw skips
                    // the rest and rolls back connid through the outer catch.
                    ObtenerPaqueteProducto(ref dsRutaInicial);
                    x = "obtenerPaqueteCliente";
                    ObtenerPaqueteCliente(ref dsRutaInicial);
                    x = "obtenerPaquetePromo";
                    ObtenerPaquetePromo(ref dsRutaInicial);
                    x = "obtenerPaqueteEncuesta";
                    ObtenerPaqueteEncuesta(ref dsRutaInicial);
                    x = "ObtenerPaqueteSerie";
                    ObtenerPaqueteSerie(ref dsRutaInicial);
                    x = "ObtenerPaqueteFinanza";
                    ObtenerPaqueteFinanza(ref dsRutaInicial);
                    x = "ObtenerPaqueteMensaje";
                    ObtenerPaqueteMensaje(ref dsRutaInicial);
                    x = "ObtenerPaqueteObjetivo";
                    ObtenerPaqueteObjetivo(ref dsRutaInicial);
                    x = "ObtenerPaqueteGrupoProducto";
                    ObtenerPaqueteGrupoProducto(ref dsRutaInicial);
                    x = "ObtenerPaqueteListaPrecio";
                    ObtenerPaqueteListaPrecio(ref dsRutaInicial);
                    x = "obtenerPaqueteFiltros";
                    ObtenerPaqueteFiltros(ref dsRutaInicial);
                    x = "obtenerPaquetePrivilegio";
                    ObtenerPaquetePrivilegio(ref dsRutaInicial);
                    x = "obtenerPaqueteRuta";
                    ObtenerPaqueteRuta(ref dsRutaInicial);
                    x = "obtenerPaqueteCodigoAutorizacion";
                    ObtenerPaqueteCodigoAutorizacion(ref dsRutaInicial);

                    ((Cytenor.Data.DBManager)base.DBManager).Transaction.Commit(connid);
                    // From here on connid is committed, so the outer catch must not roll it back;
                    // the flag guards that.
                    blnRutaConfirmada = true;


                    x = "Me.DBManager.Transaction.Begin()";
                    // The device binding runs in its own transaction, so a device mismatch does
                    // not undo the committed package reads.
                    int dbUserConn = ((Cytenor.Data.DBManager)base.DBManager).Transaction.Begin();

                    try
                    {
                        // The query yields "1" only when the route row exists for this company and
                        // has no device or this same device.
                        strBuilder.Append("select  1  from T_ROUTE  rut ");
                        strBuilder.Append("where rut.ROUTE_ID ='");
                        strBuilder.Append(strRouteId);
                        strBuilder.Append("' ");
                        strBuilder.Append("and system_company_Id = '");
                        strBuilder.Append(strSystemCompanyId);
                        strBuilder.Append("' ");
                        strBuilder.Append("and (HH_ID is null or HH_ID ='");
                        strBuilder.Append(EscaparSql(strHhId));
                        strBuilder.Append("') ");

                        if (base.DBManager.GetString(strBuilder.ToString(), dbUserConn) == "1")
                        {
                            strBuilder.Length = 0;
                            strBuilder.Append("update T_ROUTE ");
                            strBuilder.Append("set HH_ID  =  '");
                            strBuilder.Append(EscaparSql(strHhId));
                            strBuilder.Append("'");

                            strBuilder.Append("where ROUTE_ID ='");
                            strBuilder.Append(strRouteId);
                            strBuilder.Append("' ");
                            strBuilder.Append("and system_company_Id = '");
                            strBuilder.Append(strSystemCompanyId);
                            strBuilder.Append("' ");

                            x = "update T_ROUTE ";
                            // Exactly one row has to change; any other count is treated as access
                            // denied.
                            if (base.DBManager.ExecuteUpdate(strBuilder.ToString(), dbUserConn) != 1)
                            {
                                throw new Exception("Acceso Denegado!");
                            }
                        }
                        else
                        {
                            throw new Exception("Este Dispositivo no coincide con esta Ruta");
                        }

                        ((Cytenor.Data.DBManager)base.DBManager).Transaction.Commit(dbUserConn);

                    }
                    catch (Exception ex)
                    {
                        ((Cytenor.Data.DBManager)base.DBManager).Transaction.Rollback(dbUserConn);
                        // The step name is prefixed here and again by the outer catch. A device
                        // mismatch therefore reads "Me.DBManager.Transaction.Begin()
                        // Me.DBManager.Transaction.Begin() Este Dispositivo no coincide con esta
                        // Ruta".
                        throw new Exception(x + " " + ex.Message);
                    }

                }
                catch (Exception ex)
                {
                    // Rolls back only the package transaction when it was not yet committed.
                    if (!blnRutaConfirmada)
                        ((Cytenor.Data.DBManager)base.DBManager).Transaction.Rollback(connid);
                    throw new Exception(x + " " + ex.Message);
                }

                // The download log entry is written only after both transactions succeeded.
                GrabarBitacoraSync("ObtenerRutaInicial", "RutaInicial", "D");

                return zip_ds(dsRutaInicial, strRouteId, strUserId);
            }
            catch (Exception ex)
            {
                // Errors are returned as a zipped one-row result table rather than as a SOAP
                // fault, so the device always receives a package.
                DataTable tblResult = CreateDtResult();
                DataSet dsData = new DataSet();
                DataRow drResult = tblResult.NewRow();
                drResult["result_type"] = "ERR";
                drResult["description"] = ex.Message;
                drResult["package_id"] = "-1";
                drResult["date"] = DateTime.Now;
                tblResult.Rows.Add(drResult);
                dsData.Tables.Add(tblResult);
                return zip_ds(dsData, "ERR", strUserId);
            }

        }
        /// <summary>
        /// Handles an incremental sync. It updates and checks the device id, unzips the upload into
        /// DsData and checks licenses if a license table came with it. It reloads route values into
        /// the context properties, then serves each t_presets row by its set_name. Each set has its
        /// own try/catch, so a failing set adds an error row and the others still run; unknown set
        /// names are skipped. Failures outside the loop return a single ERR row with set_name
        /// "error" and status "P".
        /// </summary>
        protected override byte[] ObtenerPaquete(byte[] zipppedFile, string strDsId, string strUserId, string strPassword, string strHhId, string strRouteId, string strSystemCompanyId, DateTime dtFechaRuta)
        {
            try
            {
                /*Actualiza el hh_id a la tabla T_ROUTE, para poder validar o comparar lo que tenga con el actual, caso contrario no se envía*/
                update_hh_id(strSystemCompanyId, strRouteId, strHhId);
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
                // DatFechaRuta takes the route date sent by the device rather than the server
                // clock.
                DatFechaRuta = dtFechaRuta;

                if (!this._objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                {
                    throw new Exception("Este Dispositivo no coincide con esta Ruta");
                }

                // DsData keeps the uploaded tables for the handlers below (update_series,
                // update_route, update_vehicle, ObtenerPaqueteEstadoFactura) and for
                // AgregarResultadoDePaquetes.
                this.DsData = this.get_dataset_from_zip(zipppedFile, strRouteId, strUserId);

                /*ValidaLicencia*/
                if (DsData.Tables.Contains("t_esfa_licenses"))
                {
                    EsfaServicio.Criptografia.CriptografiaServicio _criptografiaServicio = new EsfaServicio.Criptografia.CriptografiaServicio();
                    _criptografiaServicio.VerificarLicenciaSincronizacion(DsData.Tables["t_esfa_licenses"], strSystemCompanyId, strRouteId);
                }

                DataTable tblResult = CreateDtResult();
                DataSet dsData = new DataSet();
                string _strRouteId, _strSupervisor, _strSystemCompanyId, _strWarehouseId, _strLocationId, _strDiscountCode;
                get_route_values(
                    ref strUserId,
                    out _strRouteId,
                    out _strSystemCompanyId,
                    out _strDiscountCode,
                    out _strWarehouseId,
                    out _strLocationId,
                    out _strSupervisor);

                // strDbUser comes from the strSystemCompanyId parameter, while IdEmpresa below
                // comes from the route lookup; the two can differ.
                string strDbUser = base.DBManager.GetUserDB(strSystemCompanyId);

                IdBodega = _strWarehouseId;
                IdEmpresa = _strSystemCompanyId;
                IdListaPrecios = _strDiscountCode;
                IdRuta = _strRouteId;
                IdUsuarioRuta = strUserId;
                Ubicacion = _strLocationId;
                UsuarioDb = strDbUser;
                IdSupervisor = _strSupervisor;

                // If the upload has no t_presets table, the indexer returns null and .Rows throws.
                // That lands in the outer catch as a single error package.
                foreach (System.Data.DataRow drPresetRow in this.DsData.Tables["t_presets"].Rows)
                {

                    switch (drPresetRow["set_name"].ToString())
                    {
                        case "MovimientoDeInventario":
                            try
                            {
                                // references must be "serie|docEntry|reqNum|docNum|userName", for
                                // example "A|15|R100|3|u1". The two numbers are parsed and
                                // re-formatted with the invariant culture so that only numeric
                                // text reaches the unquoted SQL, whatever the thread culture. A
                                // non-numeric value throws FormatException and becomes an error
                                // row for this set.
                                string[] solicitud = drPresetRow["references"].ToString().Split(Convert.ToChar("|"));
                                AgregarResultadoDePaquetes(DsData, ObtenerRequisicionDeInventario(EscaparSql(solicitud[0]), Ubicacion, decimal.Parse(solicitud[1], CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture), IdRuta, EscaparSql(solicitud[2]), strUserId, IdEmpresa, IdBodega, decimal.Parse(solicitud[3], CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture), EscaparSql(solicitud[4])), ref tblResult, strDsId, ref dsData);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }

                            break;
                        case "CodigosDeAutorizacion":
                            try
                            {
                                DataSet dsCodigoAutorizacion = new DataSet();
                                // Authorization codes use the current IdBodega and IdRuta, not
                                // values from the upload.
                                ObtenerPaqueteCodigoAutorizacion(ref dsCodigoAutorizacion);
                                AgregarResultadoDePaquetes(DsData, dsCodigoAutorizacion, ref tblResult, strDsId, ref dsData);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }

                            break;

                        case "items":
                            try
                            {
                                DataSet dsProductos = new DataSet();
                                ObtenerPaqueteProducto(ref dsProductos);
                                AgregarResultadoDePaquetes(DsData, dsProductos, ref tblResult, strDsId, ref dsData);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }
                            break;
                        case "onlyitems":
                            try
                            {
                                DataSet dsProductos = new DataSet();
                                ObtenerPaqueteSoloProductos(ref dsProductos);
                                AgregarResultadoDePaquetes(DsData, dsProductos, ref tblResult, strDsId, ref dsData);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }
                            break;
                        case "customers":
                            try
                            {
                                DataSet dsClinetes = new DataSet();
                                ObtenerPaqueteCliente(ref dsClinetes);
                                AgregarResultadoDePaquetes(DsData, dsClinetes, ref tblResult, strDsId, ref dsData);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }
                            break;
                        case "promos":
                            try
                            {
                                DataSet dsPromos = new DataSet();
                                ObtenerPaquetePromo(ref dsPromos);
                                AgregarResultadoDePaquetes(DsData, dsPromos, ref tblResult, strDsId, ref dsData);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }
                            break;
                        case "surveys":
                            try
                            {
                                DataSet dsEncuesta = new DataSet();
                                ObtenerPaqueteEncuesta(ref dsEncuesta);
                                AgregarResultadoDePaquetes(DsData, dsEncuesta, ref tblResult, strDsId, ref dsData);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }
                            break;
                        case "finantials":
                            try
                            {
                                // tblRowResult only carries the outcome of update_series and is
                                // never added to tblResult. Series are re-sent only when that
                                // outcome is "MSG"; finance data is sent in every case.
                                DataRow tblRowResult = tblResult.NewRow();
                                DataSet dsTmpFinantials = new DataSet();
                                update_series(DsData, tblRowResult);
                                if (tblRowResult["result_type"].ToString() == "MSG") ObtenerPaqueteSerie(ref dsTmpFinantials);
                                ObtenerPaqueteFinanza(ref dsTmpFinantials);
                                // The uploaded t_serie table is removed from DsData before
                                // merging. CanRemove is false when the table is missing, which
                                // raises the error and records it for this set.
                                if (DsData.Tables.CanRemove(DsData.Tables["t_serie"])) DsData.Tables.Remove(DsData.Tables["t_serie"]); else throw new Exception("Error al sobreescribir tabal de series (ws)");
                                AgregarResultadoDePaquetes(DsData, dsTmpFinantials, ref tblResult, strDsId, ref dsData);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }
                            break;
                        case "messages":
                            try
                            {
                                DataSet dsMensaje = new DataSet();
                                ObtenerPaqueteMensaje(ref dsMensaje);
                                AgregarResultadoDePaquetes(DsData, dsMensaje, ref tblResult, strDsId, ref dsData);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }
                            break;
                        case "sale_goals":

                            try
                            {
                                DataSet dsSaleGoals = new DataSet();
                                ObtenerPaqueteObjetivo(ref dsSaleGoals);
                                AgregarResultadoDePaquetes(DsData, dsSaleGoals, ref tblResult, strDsId, ref dsData);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }
                            break;
                        case "invoices":
                            try
                            {
                                // The row receives get_invoices' outcome. Anything other than
                                // "MSG" becomes an error entry with that row's description.
                                DataRow tblRowResult = tblResult.NewRow();
                                DataSet dsEncuesta = new DataSet();
                                // Invoices and sale orders use the strRouteId parameter, while the
                                // other sets use IdRuta from the route lookup.
                                get_invoices(strRouteId, ref dsEncuesta, tblRowResult);
                                if (tblRowResult["result_type"].ToString().Equals("MSG"))
                                {
                                    AgregarResultadoDePaquetes(DsData, dsEncuesta, ref tblResult, strDsId, ref dsData);
                                }
                                else
                                {
                                    AgregarResultadoDeErrorEnPaquete(new Exception(tblRowResult["description"].ToString()), drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                                }

                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }
                            break;
                        case "sale_orders":
                            try
                            {
                                DataRow tblRowResult = tblResult.NewRow();
                                DataSet dsOrdenesDeVenta = new DataSet();
                                get_sale_orders(strRouteId, ref dsOrdenesDeVenta, tblRowResult);
                                if (tblRowResult["result_type"].ToString().Equals("MSG"))
                                {
                                    AgregarResultadoDePaquetes(DsData, dsOrdenesDeVenta, ref tblResult, strDsId, ref dsData);
                                }
                                else
                                {
                                    AgregarResultadoDeErrorEnPaquete(new Exception(tblRowResult["description"].ToString()), drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                                }

                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }
                            break;
                        case "item_group":
                            try
                            {
                                DataSet dsItemGrp = new DataSet();
                                ObtenerPaqueteGrupoProducto(ref dsItemGrp);
                                AgregarResultadoDePaquetes(DsData, dsItemGrp, ref tblResult, strDsId, ref dsData);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }
                            break;
                        case "price_list":
                            try
                            {
                                DataSet dsItemGrp = new DataSet();
                                ObtenerPaqueteListaPrecio(ref dsItemGrp);
                                AgregarResultadoDePaquetes(DsData, dsItemGrp, ref tblResult, strDsId, ref dsData);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }
                            break;
                        case "filters":
                            try
                            {
                                DataSet dsFilters = new DataSet();
                                ObtenerPaqueteFiltros(ref dsFilters);
                                AgregarResultadoDePaquetes(DsData, dsFilters, ref tblResult, strDsId, ref dsData);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }
                            break;
                        case "privileges":
                            try
                            {
                                DataSet dsPrivilege = new DataSet();
                                ObtenerPaquetePrivilegio(ref dsPrivilege);
                                AgregarResultadoDePaquetes(DsData, dsPrivilege, ref tblResult, strDsId, ref dsData);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }
                            break;
                        case "route":
                            try
                            {
                                DataSet dsRoute = new DataSet();
                                // curr_date, curr_week and id_viaje are read from the uploaded
                                // route row before update_route and update_vehicle run. They are
                                // copied into the freshly built server route row afterwards. A
                                // DBNull curr_date makes the cast throw, which turns into an error
                                // row.
                                DateTime dt = (DateTime)DsData.Tables["t_route"].Rows[0]["curr_date"];
                                object obj_semana = DsData.Tables["t_route"].Rows[0]["curr_week"];
                                object obj_viaje = DsData.Tables["t_route"].Rows[0]["id_viaje"];

                                update_route(DsData);
                                update_vehicle(DsData);

                                ObtenerPaqueteRuta(ref dsRoute);

                                // Only curr_date and id_viaje are added as columns; curr_week is
                                // assigned directly, so the server t_route table must already have
                                // that column.
                                dsRoute.Tables["t_route"].Columns.Add("curr_date", typeof(DateTime));
                                dsRoute.Tables["t_route"].Columns.Add("id_viaje");
                                dsRoute.Tables["t_route"].Rows[0]["curr_date"] = dt;
                                dsRoute.Tables["t_route"].Rows[0]["curr_week"] = obj_semana;
                                dsRoute.Tables["t_route"].Rows[0]["id_viaje"] = obj_viaje;
                                // status is forced to "1" on the returned route whatever the
                                // stored value is.
                                dsRoute.Tables["t_route"].Rows[0]["status"] = "1";

                                // The uploaded t_route is removed from DsData before the server
                                // version is merged; if it cannot be removed, a bare exception
                                // records an error.
                                if (DsData.Tables.CanRemove(DsData.Tables["t_route"])) DsData.Tables.Remove(DsData.Tables["t_route"]); else throw new Exception();
                                AgregarResultadoDePaquetes(DsData, dsRoute, ref tblResult, strDsId, ref dsData);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }
                            break;
                        case "verificarEstadoFactura":
                            try
                            {
                                DataSet dsEstadoFactura = new DataSet();
                                ObtenerPaqueteEstadoFactura(DsData, ref dsEstadoFactura);
                                AgregarResultadoDePaquetes(DsData, dsEstadoFactura, ref tblResult, strDsId, ref dsData);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPresetRow["set_name"].ToString(), strDsId, ref tblResult);
                            }
                            break;

                    }
                }

                // The result table is added last, after every set that succeeded.
                dsData.Tables.Add(tblResult);

                return zip_ds(dsData, strRouteId, strUserId);
            }
            catch (Exception ex)
            {
                DataTable tblResult = CreateDtResult();
                DataRow drResult = tblResult.NewRow();
                drResult["result_type"] = "ERR";
                drResult["set_name"] = "error";
                drResult["description"] = ex.Message;
                drResult["package_id"] = strDsId;
                drResult["status"] = "P";
                drResult["date"] = DateTime.Now;
                tblResult.Rows.Add(drResult);
                DataSet dsData = new DataSet();
                dsData.Tables.Add(tblResult);
                return zip_ds(dsData, strRouteId, strUserId);
            }
        }

        /// <summary>
        /// Computes remaining stock per item for the route. It starts from the newest TYPE_DOCUMENT
        /// 8 inventory list and subtracts today's non-canceled invoice quantities. An item loaded
        /// with 100 and invoiced 30 today returns cantidad 70. Items invoiced but absent from that
        /// list are not returned. A device mismatch or a route with no such list throws instead of
        /// returning an error package.
        /// </summary>
        protected override byte[] ObtenerQtyProduct(string strJj, string warehouse, string strRouteId, string strUserId, string strPassword, string strLocationId, string systemCompanyId, string strHhId)
        {
            if (!this._objInv.validate_curr_hh(strHhId, systemCompanyId, strRouteId))
                throw new Exception("Este Dispositivo no coincide con esta Ruta");

            // TOP 1 with ORDER BY DATE_ DESC picks the newest type-8 list; only its doc_entry is
            // used.
            DataTable dt = base.DBManager.GetDatatable("SELECT TOP 1 * FROM T_INVENTORY_LIST WHERE ROUTE_ID = '" + EscaparSql(strRouteId) + "' AND TYPE_DOCUMENT = 8 ORDER BY DATE_ DESC", false, "t_inventory_temp");

            if (dt.Rows.Count == 0)
                throw new Exception("WS_OLW_ERR: No hay datos inventario para esta ruta");

            string strDocEntry = dt.Rows[0]["doc_entry"].ToString();

            StringBuilder strBuilder = new StringBuilder();
            strBuilder.Append(" select");
            strBuilder.Append(" a.item_id part_id,");
            strBuilder.Append(" isnull(a.QUANTITY, 0) - ISNULL(b.QUANTITY, 0) cantidad");
            strBuilder.Append(" FROM");
            strBuilder.Append(" (SELECT tild.item_id, tild.QTY_PRODUCT QUANTITY");
            // strDocEntry is placed unquoted as read from the table.
            strBuilder.Append(" FROM T_INVENTORY_LIST_DETAIL tild WHERE tild.DOC_ENTRY = " + strDocEntry + ") a");
            strBuilder.Append(" LEFT JOIN");
            strBuilder.Append(" (SELECT tir.ITEM_CODE, SUM(tir.QUANTITY) QUANTITY");
            strBuilder.Append(" FROM t_invoice ti JOIN t_invoice_row tir ON ti.doc_entry = tir.doc_entry");
            // The cutoff is today at midnight, built from DateTime.Today's year, month and day, so
            // only invoices dated today or later are subtracted.
            strBuilder.AppendFormat(" WHERE ti.ROUTE_ID = '{0}' AND ti.CANCELED = 'N' AND ti.DOC_DATE >= CONVERT(DATETIME, '{1}-{2}-{3}', 102)", EscaparSql(strRouteId), DateTime.Today.Year, DateTime.Today.Month, DateTime.Today.Day);
            strBuilder.Append(" GROUP BY tir.ITEM_CODE) b");
            strBuilder.Append(" ON a.ITEM_ID = b.ITEM_CODE");

            DataSet dsData = new DataSet();

            dsData.Tables.Add(base.DBManager.GetDatatable(strBuilder.ToString(), false, "t_item_x_warehouse"));

            return zip_ds(dsData, strRouteId, strUserId);
        }
        /// <summary>
        /// Finds the route whose sale_employee_id matches strUserId, comparing both in upper case,
        /// so "abc" matches a stored "ABC". Only the first row is used when several match. Null
        /// discount code, warehouse, location, supervisor and employee id become "". strUserId is
        /// overwritten with the stored employee id, so the caller continues with "ABC". No match
        /// throws "1676ws_mobile:get_route_valuesacceso denegado!".
        /// </summary>
        protected override void get_route_values(ref string strUserId, out string strRouteId, out string strSystemCompanyId, out string strDiscountCode, out string strWarehouseId, out string strLocationId, out string strSupervisor)
        {

            string strQuery = " select route_id, system_company_Id, discount_code,warehouse_id,location, supervisor ,sale_employee_id, records_hisotry from t_route where upper(sale_employee_id) = '" + EscaparSql(strUserId.ToUpper()) + "'";

            DataTable dt = base.DBManager.GetDatatable(strQuery, false, "t_route");

            if (!(dt.Rows.Count > 0))
            {
                throw new Exception(1676 + "ws_mobile:get_route_values" + "acceso denegado!");
            }

            strRouteId = dt.Rows[0]["route_id"].ToString();
            strSystemCompanyId = dt.Rows[0]["system_company_Id"].ToString();
            strDiscountCode = base.check_db_null(dt.Rows[0]["discount_code"], "").ToString();
            strWarehouseId = base.check_db_null(dt.Rows[0]["warehouse_id"], "").ToString();
            strLocationId = base.check_db_null(dt.Rows[0]["location"], "").ToString();
            strSupervisor = base.check_db_null(dt.Rows[0]["supervisor"], "").ToString();
            strUserId = base.check_db_null(dt.Rows[0]["sale_employee_id"], "").ToString();

        }
        /// <summary>
        /// Accepts only non-empty names made of letters, digits, '_' and '.'. "dbo.t_invoice"
        /// passes, while "t_invoice;" or "t invoice" fails. char.IsLetterOrDigit also accepts
        /// non-ASCII letters.
        /// </summary>
        private static bool EsNombreDeTabla(string valor)
        {
            return !string.IsNullOrEmpty(valor) && valor.All(c => char.IsLetterOrDigit(c) || c == '_' || c == '.');
        }
        /// <summary>
        /// Returns at once when series "IN"+route exists; the other series are not checked.
        /// Otherwise it finds the route in t_vw_bodega by matching 'R' plus the integer vendedor,
        /// so vendedor "007" matches route "R7". It requires both contingency bounds and then, in
        /// one transaction, inserts eight series, their route links and a print mapping. Any
        /// failure rolls everything back and rethrows with the 1677 prefix.
        /// </summary>
        private void VerificarRuta(string strRouteId)
        {

            DataTable dt = base.DBManager.GetDatatable("select * from t_serie where serie_id = 'IN" + strRouteId + "'", false, "t_route");

            if (dt.Rows.Count > 0) return;

            // CAST(vendedor AS int) strips leading zeros before 'R' is prepended, so the route id
            // must use the unpadded number.
            dt = base.DBManager.GetDatatable("select * from t_vw_bodega where concat('R' , cast(vendedor as int)) = '" + strRouteId + "'", false, "t_bodega");

            if (dt.Rows.Count == 0) throw new Exception("WS_OLW_ERR: No hay datos de ruta en vista de bodegas [" + strRouteId + "]");

            string contingenciaDel = dt.Rows[0]["CONTINGENCIA_DEL"].ToString();
            string contingenciaAL = dt.Rows[0]["CONTINGENCIA_AL"].ToString();

            // Both contingency bounds must be non-empty, because they are spliced unquoted as
            // numbers into the FF series.
            if (string.IsNullOrEmpty(contingenciaDel) || string.IsNullOrEmpty(contingenciaAL)) throw new Exception("WS_OLW_ERR: No hay correlativos de contingencia FROM: [" + contingenciaDel + "] TO: [" + contingenciaAL + "]");

            // -1 means no transaction is open. It is reset after the commit so the catch never
            // rolls back a committed transaction.
            int transaccion = -1;
            try
            {
                transaccion = ((Cytenor.Data.DBManager)base.DBManager).Transaction.Begin();
                StringBuilder strBuilder = new StringBuilder();

                strBuilder.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                // Each series id is its two-letter type followed by the route id, under a fixed
                // company id literal, numbered from 1 to 99999999.
                strBuilder.Append("VALUES('IN" + strRouteId + "', 'IN', 'GARDEVO', 'Facturas ', 1, 1, 99999999, 'IN-', GETDATE(), 'IN" + strRouteId + "') ");

                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                strBuilder.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                // The FF series starts at CONTINGENCIA_DEL and ends at CONTINGENCIA_AL, so its
                // initial and next numbers are both the lower bound.
                strBuilder.Append("VALUES('FF" + strRouteId + "', 'FF', 'GARDEVO', 'FEL ', " + contingenciaDel + ", " + contingenciaDel + ", " + contingenciaAL + ", 'FF-', GETDATE(), 'FF" + strRouteId + "') ");

                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                strBuilder.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strBuilder.Append("VALUES('PO" + strRouteId + "', 'PO', 'GARDEVO', 'Pedidos ', 1, 1, 99999999, 'PO-', GETDATE(), 'PO" + strRouteId + "') ");
                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                strBuilder.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strBuilder.Append("VALUES('RC" + strRouteId + "', 'RC', 'GARDEVO', 'Pagos ', 1, 1, 99999999, 'RC-', GETDATE(), 'RC" + strRouteId + "') ");
                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                strBuilder.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strBuilder.Append("VALUES('RT" + strRouteId + "', 'RT', 'GARDEVO', 'Devolucion ', 1, 1, 99999999, 'RT-', GETDATE(), 'RT" + strRouteId + "') ");
                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                strBuilder.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strBuilder.Append("VALUES('DE" + strRouteId + "', 'DE', 'GARDEVO', 'Deposito ', 1, 1, 99999999, 'DE-', GETDATE(), 'DE" + strRouteId + "') ");
                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                strBuilder.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strBuilder.Append("VALUES('RL" + strRouteId + "', 'RL', 'GARDEVO', 'Inventario ', 1, 1, 99999999, 'RL-', GETDATE(), 'RL" + strRouteId + "') ");
                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                strBuilder.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strBuilder.Append("VALUES('SU" + strRouteId + "', 'SU', 'GARDEVO', 'Encuestas ', 1, 1, 99999999, 'SU-', GETDATE(), 'SU" + strRouteId + "') ");
                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                // Each of the eight series is linked to the route under the same serie type.
                strBuilder.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('IN', 'IN" + strRouteId + "', '" + strRouteId + "', 'GARDEVO') ");
                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                strBuilder.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('FF', 'FF" + strRouteId + "', '" + strRouteId + "', 'GARDEVO') ");
                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                strBuilder.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('PO', 'PO" + strRouteId + "', '" + strRouteId + "', 'GARDEVO') ");
                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                strBuilder.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RC', 'RC" + strRouteId + "', '" + strRouteId + "', 'GARDEVO') ");
                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                strBuilder.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RT', 'RT" + strRouteId + "', '" + strRouteId + "', 'GARDEVO') ");
                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                strBuilder.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('DE', 'DE" + strRouteId + "', '" + strRouteId + "', 'GARDEVO') ");
                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                strBuilder.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RL', 'RL" + strRouteId + "', '" + strRouteId + "', 'GARDEVO') ");
                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                strBuilder.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('SU', 'SU" + strRouteId + "', '" + strRouteId + "', 'GARDEVO') ");
                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                // A print mapping 'NA' is inserted for the route in the same transaction as the
                // series.
                strBuilder.Append("INSERT INTO T_PRINT_X_ROUTE(SYSTEM_COMPANY_ID, ROUTE_ID, PRINT_ID) VALUES('GARDEVO', '" + strRouteId + "', 'NA') ");
                base.DBManager.ExecuteInsert(strBuilder.ToString(), transaccion);
                strBuilder.Length = 0;

                ((Cytenor.Data.DBManager)base.DBManager).Transaction.Commit(transaccion);
                transaccion = -1;
            }
            catch (Exception ex)
            {
                if (transaccion != -1)
                    ((Cytenor.Data.DBManager)base.DBManager).Transaction.Rollback(transaccion);
                throw new Exception(1677 + " ws_mobile:insert_route_values" + ex.Message);
            }
        }
        /// <summary>
        /// Adds dispatch orders only for routes in group 'BPP'; other routes get nothing added. It
        /// selects orders with DOC_STATUS 'C', not canceled and ESFA_STATUS 'P' whose VM_REFERENCE
        /// equals the requisition number, across every route of the vehicle user. Headers and rows
        /// use identical filters so the rows match the headers. Errors are rethrown with the prefix
        /// "13REQ_ORDERS: ".
        /// </summary>
        private void ObtenerOrdenesDespacho(string strRouteId, string solicitud, ref DataSet dsData)
        {
            try
            {
                StringBuilder strBuilder = new StringBuilder();

                DataTable dt = base.DBManager.GetDatatable("select * from t_route where route_id = '" + strRouteId + "' and group_id = 'BPP'", false, "t_route");

                if (dt.Rows.Count > 0)
                {

                    strBuilder.Length = 0;
                    strBuilder.Append(" SELECT ");
                    strBuilder.Append(" doc_entry, system_company_Id, doc_num, doc_date, canceled, ");
                    strBuilder.Append(" doc_due_date, card_code, card_name, address, doc_status, ");
                    strBuilder.Append(" doc_total, comments, series, esfa_status, 'N' confirmed, 'N' sync, ");
                    // route_id is returned under the column name slp_code, and confirmed and sync
                    // are fixed to 'N' for the device.
                    strBuilder.Append(" disc_sum, vat_sum, serie_type, route_id slp_code ");
                    strBuilder.Append(" FROM T_SALE_ORDER tso ");
                    strBuilder.Append(" WHERE tso.DOC_STATUS = 'C' ");
                    strBuilder.Append(" AND tso.CANCELED = 'N' ");
                    strBuilder.Append(" AND tso.ESFA_STATUS = 'P' ");
                    strBuilder.Append(" AND tso.VM_REFERENCE = '" + solicitud + "' ");
                    strBuilder.Append(" AND tso.ROUTE_ID IN (SELECT DISTINCT ROUTE_ID FROM t_route WHERE VEHICLE_ID = '" + IdUsuarioRuta + "') ");
                    dsData.Tables.Add(base.DBManager.GetDatatable(strBuilder.ToString(), false, "t_sale_order"));

                    strBuilder.Length = 0;
                    strBuilder.Append(" SELECT ");
                    strBuilder.Append(" tsor.system_company_Id, tsor.doc_entry, tsor.item_code, ");
                    strBuilder.Append(" tsor.description, tsor.quantity, tsor.price, tsor.line_total, tsor.promotional ");
                    // Rows are joined to their order so the header filters apply to them as well.
                    strBuilder.Append(" FROM T_SALE_ORDER tso JOIN T_SALE_ORDER_ROW tsor ON tso.DOC_ENTRY = tsor.DOC_ENTRY ");
                    strBuilder.Append(" WHERE tso.DOC_STATUS = 'C' ");
                    strBuilder.Append(" AND tso.CANCELED = 'N' ");
                    strBuilder.Append(" AND tso.ESFA_STATUS = 'P' ");
                    strBuilder.Append(" AND tso.VM_REFERENCE = '" + solicitud + "' ");
                    strBuilder.Append(" AND tso.ROUTE_ID IN (SELECT DISTINCT ROUTE_ID FROM t_route WHERE VEHICLE_ID = '" + IdUsuarioRuta + "') ");
                    dsData.Tables.Add(base.DBManager.GetDatatable(strBuilder.ToString(), false, "t_sale_order_row"));
                }
            }
            catch (Exception ex)
            {
                throw new Exception(13 + "REQ_ORDERS: " + ex.Message);
            }
        }

        #endregion

        #endregion
    }
}
