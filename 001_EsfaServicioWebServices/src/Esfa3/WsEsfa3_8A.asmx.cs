/*
 * Serves a mobile sales client over SOAP. A handheld uploads a compressed XML DataSet whose
 * t_presets table lists the sets it wants, and ObtenerPaquete answers with a GZip-compressed XML
 * DataSet. That reply holds the requested tables plus a result table with one row per table sent
 * or per failed set. Before any package is built, the route's warehouse, company, price list,
 * location and user are stored in instance properties, because the package builders and queries
 * read them from there. Many of the other web methods forward to protected virtual methods that
 * assemble SQL text from arguments passed through EscaparSql, ValidarNumeroSql or
 * ValidarIdentificadorSql. Many of them report failures inside the reply, as ERR rows or strings
 * starting with ERR, instead of raising SOAP faults.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Services;
using System.Web.Services.Description;
using System.Data;
using EsfaServicio.WebServices.Esfa3;
using C1.C1Zip;
using System.IO;
using System.Web.Services.Protocols;
using Cytenor.Data;

namespace EsfaServicio.WebServices.Esfa3 {
    /// <summary>
    /// SOAP service class for the mobile client. It overrides package building, compression, column
    /// lists and several queries of WsEsfaMobile3_8A, and adds web methods for login, end of day,
    /// password change, ticket printing, images and mobile database transfer.
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3 : WsEsfaMobile3_8A {
        /// <summary>
        /// Package id taken from the second '|' part of systemCompanyId in
        /// ObtenerInventarioPreventa. It is set there before the base call, and
        /// ObtenerCamposParaInventarioPreVenta reads it to add a package_id column.
        /// </summary>
        private string _packageId;
        /// <summary>
        /// Passes the base a fragment built from _packageId in place of the literales it receives.
        /// With _packageId "77" the base gets ",77 package_id ", a constant column aliased
        /// package_id. While _packageId is still null, string.Format yields ", package_id ".
        /// </summary>
        protected override string ObtenerCamposParaInventarioPreVenta(string literales) {
            return base.ObtenerCamposParaInventarioPreVenta(string.Format(",{0} package_id ", _packageId));
        }

        /// <summary>
        /// Expects systemCompanyId in the form "company|package". It returns the base inventory
        /// with t_item_x_warehouse renamed to t_inventario_central, plus a result table whose
        /// single row carries MSG or ERR, the package id and status P.
        /// </summary>
        protected override DataSet ObtenerInventarioPreventa(string systemCompanyId, string warehouse, string strProductId,
                                                          string strFamilyId, string strBrandId, string strFlavorId, string strProductDsc,
                                                          string strRouteId, string strUserId, string strPassword,
                                                          string strHhId, string strSystemCompanyId) {
            
            // Splitting "01|77" gives ["01","77"], so the company becomes "01" and the package
            // "77". Without a '|', the array has one element and reading index 1 throws
            // IndexOutOfRangeException here, outside the try, so the caller gets the exception
            // rather than an ERR row.
            var systemCompanyIdAndPackageId = systemCompanyId.Split(Convert.ToChar("|"));
            systemCompanyId = systemCompanyIdAndPackageId[0];
            // Stored before the base call so that the column override above sees this request's
            // package id.
            _packageId = systemCompanyIdAndPackageId[1];
            try {
                var setToSend = base.ObtenerInventarioPreventa(systemCompanyId, warehouse, strProductId, strFamilyId,
                                                        strBrandId, strFlavorId, strProductDsc, strRouteId, strUserId,
                                                        strPassword, strHhId, strSystemCompanyId);

                // The rename needs the base result to contain t_item_x_warehouse. If it does not,
                // Tables[...] returns null, and the NullReferenceException ends in the catch below
                // as an ERR row.
                setToSend.Tables["t_item_x_warehouse"].TableName = "t_inventario_central";
                // Each column assigned below (result_type, description, package_id, date,
                // set_name, status) must exist in the table CreateDtResult returns, or the
                // assignment throws.
                var dtResult = CreateDtResult();
                var result = dtResult.NewRow();
                result["result_type"] = "MSG";
                result["description"] = "Se Envio Inventario Preventa a " + strHhId;
                result["package_id"] = systemCompanyIdAndPackageId[1];
                result["date"] = DateTime.Now;
                result["set_name"] = "t_inventario_central";
                result["status"] = "P";
                dtResult.Rows.Add(result);
                // The result table travels in the same DataSet as the inventory, so the client
                // reads the status and the data from one reply.
                setToSend.Tables.Add(dtResult);
                return setToSend;
            } catch (Exception ex) {
                // Any failure, including a failed rename, produces a fresh DataSet holding only
                // the result table. Its row has result_type ERR, the exception message and
                // set_name "error"; whatever inventory was fetched is dropped.
                var dtResult = CreateDtResult();
                var setToSend = new DataSet();
                var result = dtResult.NewRow();
                result["result_type"] = "ERR";
                result["description"] = ex.Message;
                result["package_id"] = systemCompanyIdAndPackageId[1];
                result["date"] = DateTime.Now;
                result["set_name"] = "error";
                result["status"] = "P";
                dtResult.Rows.Add(result);
                setToSend.Tables.Add(dtResult);
                return setToSend;

            }



        }

        /// <summary>
        /// Adds c.serial to the base product column list, which is a comma-separated select
        /// fragment. For example, a base "a.x, b.y" becomes "a.x, b.y , c.serial ".
        /// </summary>
        protected override string ObtenerCamposDeProducto() {

            StringBuilder strSql = new StringBuilder(base.ObtenerCamposDeProducto());
            StringBuilder systemcompaniesInRouteIds = new StringBuilder();
            string UsuarioDB = DBManager.GetUserDB(IdEmpresa);
            systemcompaniesInRouteIds.Append(IdBodega);
            var dtSystemCompanyIds = ObtenerEmpresasPorRuta(IdRuta, IdEmpresa);
            var builderSystemCompanyIds = new StringBuilder();
            foreach (DataRow item in dtSystemCompanyIds.Rows) {
                builderSystemCompanyIds.Append(item["SYSTEM_COMPANY_ID"]);
                builderSystemCompanyIds.Append("$");
            }
            strSql.Append(" , c.serial ");
            return strSql.ToString();
        }
        /// <summary>
        /// Wraps the base counter-route download so that any exception is returned as a
        /// GZip-compressed DataSet with one ERR row and package_id "-1", instead of being thrown.
        /// The handheld therefore always receives bytes it can unpack; set_name and status stay
        /// unset in that row.
        /// </summary>
        protected override byte[] ObtenerRutaInicialParaContadores(string strUserId, string strPassword, string strHhId) {
            try {
                return base.ObtenerRutaInicialParaContadores(strUserId, strPassword, strHhId);
            } catch (Exception ex) {
                var dtResult = CreateDtResult();
                var dsResult = new DataSet();
                var result = dtResult.NewRow();
                result["result_type"] = "ERR";
                result["description"] = ex.Message;
                result["package_id"] = "-1";
                result["date"] = DateTime.Now;
                dtResult.Rows.Add(result);
                dsResult.Tables.Add(dtResult);
                // This zip_ds override does not read its route and user arguments, so passing
                // "ERR" as the route does not change the bytes produced.
                return zip_ds(dsResult, "ERR", strUserId);
            }

        }
        /// <summary>
        /// Same error wrapping as ObtenerRutaInicialParaContadores, applied to the plain initial
        /// route download; the client tells the cases apart by result_type ERR in the unpacked
        /// table.
        /// </summary>
        protected override byte[] ObtenerRutaInicial(string strUserId, string strPassword, string strHhId) {
            try {
                return base.ObtenerRutaInicial(strUserId, strPassword, strHhId);
            } catch (Exception ex) {
                var dtResult = CreateDtResult();
                var dsResult = new DataSet();
                var result = dtResult.NewRow();
                result["result_type"] = "ERR";
                result["description"] = ex.Message;
                result["package_id"] = "-1";
                result["date"] = DateTime.Now;
                dtResult.Rows.Add(result);
                dsResult.Tables.Add(dtResult);
                return zip_ds(dsResult, "ERR", strUserId);

            }

        }

        /// <summary>
        /// Reads the serial numbers stored in gt_movbods of schema esquemaBd for requisition
        /// numeroDeRequisicion. Each row is tagged with the company, warehouse and doc entry given
        /// as literal values, and the table is named t_serie_x_inventory_list so the client can
        /// find it in the package.
        /// </summary>
        protected virtual DataTable ObtenerSeriesPorProductoParaSolicitudDeInventario(string esquemaBd, string numeroDeRequisicion, string strIdEmpresa, string idBodega, string docEntry) {
            var query = ((Cytenor.Data.DBManager)DBManager).Query;
            query.From(esquemaBd + ".gt_movbods");
            query.Where("no_doc", QueryBuilder.RelOps.Equals, numeroDeRequisicion);
            query.Select("part_id", "item_id");
            query.Select("serie", "serie_num");
            query.SelectLiteral(strIdEmpresa, "system_company_id");
            query.SelectLiteral(idBodega, "warehouse_id");
            query.SelectLiteral(docEntry, "doc_entry");
            var dt = ((Cytenor.Data.DBManager)DBManager).GetDatatable();
            dt.TableName = "t_serie_x_inventory_list";
            return dt;
        }


        /// <summary>
        /// Builds a stock transfer package for requisition strReqNum in warehouse strWarehouseId.
        /// It first reads the header in gt_movbode. When req_status is "1", it returns
        /// t_inventory_list (one synthetic header row), t_inventory_list_detail (lines with
        /// approved quantity) and t_serie_x_inventory_list (serials). Other statuses and empty
        /// results become exceptions whose messages start with a numeric code.
        /// </summary>
        protected virtual DataSet ObtenerRequisicionDeInventario(string strSerieId, string strLocationId, string strDocEntry, string strRouteId, string strReqNum, string strUserId, string strSystemCompanyId, string strWarehouseId, string docNum, string userName) {
            // Sets the current thread culture to es-GT, which changes how DateTime and number
            // values are formatted and parsed on this thread for the rest of the request.
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-GT");
            var strSql = new StringBuilder();
            // Names the step being run. It is updated before each query, so the final catch can
            // tell whether Q1, Q2 or Q3 was the last one reached.
            string strError = string.Empty;
            try {
                // Schema prefix for the gt_movbode, gt_movbodd, gt_movbods and esfa_producto
                // tables, looked up per company.
                var usuarioDb = DBManager.GetUserDB(strSystemCompanyId);
                strSql.Append(@" select");
                strSql.Append(@" sede,");
                strSql.Append(@" tipo_doc,");
                strSql.Append(@" #TO_CHAR#(no_doc) as no_doc,");
                strSql.Append(@" fecha,");
                strSql.Append(@" status,");
                strSql.Append(@" #trim#(customer_id) customer_id,");
                strSql.Append(@" invoice_id,");
                strSql.Append(@" account_id,");
                strSql.Append(@" autorizado,");
                strSql.Append(@" descripcion,");
                strSql.Append(@" generado,");
                strSql.Append(@" req_date,");
                strSql.Append(@" #trim#(user_id) user_id,");
                strSql.Append(@" user_name ,");
                strSql.Append(@" req_status,");
                strSql.Append(@" esfa_doc_num, ");
                strSql.Append(@" esfa_series ");
                strSql.Append(" from ");
                strSql.Append(usuarioDb);
                strSql.Append(".");
                strSql.Append("gt_movbode");
                strSql.Append(" where sede ='");
                strSql.Append(EscaparSql(strWarehouseId));
                strSql.Append("'");
                // The document type comes from the STOCK_TRANSFER_TYPE app setting and goes into
                // the text exactly as configured.
                strSql.Append(" and tipo_doc = '" + ConfigurationManager.AppSettings["STOCK_TRANSFER_TYPE"] + "'");
                strSql.Append(" and no_doc = ");
                // ValidarNumeroSql throws unless strReqNum parses as a whole number, so a value
                // such as "12a" fails here before any query runs and ends as a code 13 error.
                strSql.Append(ValidarNumeroSql(strReqNum));
                // Only headers with generado 'H' are considered; the detail query below applies
                // the same filter, so lines and header refer to the same document.
                strSql.Append(" and generado= 'H'");
                strError = "Error en Q1 Consulta a t_gt_mobode";
                DataTable doc = DBManager.GetDatatable(strSql.ToString(), false, "t_gt_mobode");
                // req_status of the first matching header decides the path. "1" builds the
                // package, "0" and "2" raise coded errors, and any other value falls through to
                // the final return null.
                if (doc.Rows.Count > 0) {
                    string strApproved = doc.Rows[0]["req_status"].ToString();
                    switch (strApproved) {
                        case "1":
                            // These two calls throw for a non-numeric doc entry or doc number
                            // before the values are placed unquoted in the select text; their
                            // return values are not needed.
                            ValidarNumeroSql(strDocEntry);
                            ValidarNumeroSql(docNum);
                            strSql.Length = 0;
                            // This select lists only literal values, so it yields one row that
                            // becomes the header of the transfer document on the client: doc_type
                            // CA, type_document 6, not canceled, printed once, sync N.
                            strSql.Append(" select ");
                            strSql.Append(strDocEntry);							
                            strSql.Append(" doc_entry ,");
                            strSql.AppendFormat("{0} doc_num ,", docNum);							
                            strSql.Append(" '");
                            strSql.Append(EscaparSql(strSystemCompanyId));
                            strSql.Append("' system_company_id ,");
                            strSql.Append(" 'CA' doc_type ,");
                            strSql.Append(" 'N' canceled ,");
                            strSql.Append(" 'N' printed ,");
                            strSql.Append(" " + DarFechaActual() + " date_ ,");
                            strSql.Append(" '");
                            strSql.Append(EscaparSql(strUserId));
                            strSql.Append("' user_id ,");
                            strSql.Append(" '");
                            strSql.Append(EscaparSql(userName));
                            strSql.Append("' user_name ,");
                            strSql.Append(" '");
                            strSql.Append(EscaparSql(strSerieId));
                            strSql.Append("' serie_id ,");
                            strSql.Append(" " + DarFechaActual() + " update_date ,");
                            strSql.Append(" null cancel_date ,");
                            strSql.Append(" '");
                            strSql.Append(EscaparSql(strWarehouseId));
                            strSql.Append("' warehouse_id ,");
                            strSql.Append(" '");
                            strSql.Append(EscaparSql(strLocationId));
                            strSql.Append("' location_id ,");
                            strSql.Append(" '");
                            strSql.Append(EscaparSql(strRouteId));
                            strSql.Append("' route_id ,");
                            strSql.Append(" 'N' sync ,");
                            strSql.Append(" '6' type_document ,");
                            strSql.Append(" 1 times_printed");
                            strSql.Append(" #FROM_DUAL#");
                            strError = "Error en Q2 Consulta a t_inventory_list";
                            DataTable invInfo = DBManager.GetDatatable(strSql.ToString(), false, "t_inventory_list");
                            strSql.Length = 0;
                            strSql.Append(" select");
                            strSql.Append(" '");
                            strSql.Append(EscaparSql(strSystemCompanyId.Trim()));
                            strSql.Append("' system_company_Id ,");
                            strSql.Append(strDocEntry);
                            strSql.Append(" doc_entry ,");
                            // Detail lines join gt_movbodd to esfa_producto on part_id to get
                            // description, family, flavor and brand. Only lines with approved_qty
                            // above zero are sent, and the approved quantity is sent as text in
                            // qty_product.
                            strSql.Append(" #trim#(a.part_id) item_id,");
                            strSql.Append(" 'bueno' state,");
                            strSql.Append(" b.producto_dsc item_desc,");
                            strSql.Append(" b.familia_id id_family,");
                            strSql.Append(" b.familia_dsc dsc_family ,");
                            strSql.Append(" b.sabor_id id_flavor,");
                            strSql.Append(" b.sabor_dsc dsc_flavor ,");
                            strSql.Append(" b.marca_id id_brand,");
                            strSql.Append(" b.marca_dsc dsc_brand,");
                            strSql.Append(" #TO_CHAR#(a.approved_qty) qty_product,");
                            strSql.Append(" #trim#(a.selling_um) stock_um");
                            strSql.Append(" from ");
                            strSql.Append(usuarioDb);
                            strSql.Append(".");
                            strSql.Append("gt_movbodd a,");
                            strSql.Append(usuarioDb);
                            strSql.Append(".");
                            strSql.Append("esfa_producto b");
                            strSql.Append(" where a.part_id = b.producto_id");
                            strSql.Append(" and a.approved_qty > 0");
                            strSql.Append(" and a.sede = '");
                            strSql.Append(EscaparSql(strWarehouseId));
                            strSql.Append("'");
                            strSql.Append(" and a.tipo_doc = '" + ConfigurationManager.AppSettings["STOCK_TRANSFER_TYPE"] + "'");
                            strSql.Append(" and a.no_doc = ");
                            strSql.Append(ValidarNumeroSql(strReqNum));
                            strSql.Append(" and a.generado ='H'");
                            strError = "Error en Q3 Consulta a t_inventory_list_detail";
                            DataTable pprodInfo = DBManager.GetDatatable(strSql.ToString(), false, "t_inventory_list_detail");
                            // IdBodega is passed here instead of strWarehouseId; when called from
                            // ObtenerPaquete, both hold the same value.
                            DataTable serProdInfo = ObtenerSeriesPorProductoParaSolicitudDeInventario(usuarioDb, strReqNum, strSystemCompanyId, IdBodega, strDocEntry);
                            var dbLotItems = DarDataTableLotes(strReqNum, usuarioDb, strSystemCompanyId);
                            dbLotItems.TableName = "t_lots_x_item";
                            // A header whose lines all have zero approved quantity is reported as
                            // error 11 rather than sent as an empty package.
                            if (pprodInfo.Rows.Count > 0) {
                                var dsResult = new DataSet();
                                dsResult.Tables.Add(invInfo);
                                dsResult.Tables.Add(pprodInfo);
                                dsResult.Tables.Add(serProdInfo);
                                return dsResult;
                            }
                            // The code is joined directly to the text. For requisition 5 the
                            // message is "11ws_mobile:send_stock_req la solicitud  : # 5 no posee
                            // cantidades en sus lineas".
                            throw new Exception(11 + "ws_mobile:send_stock_req" + " la solicitud  : # " + strReqNum + " no posee cantidades en sus lineas");
                        case "0":
                            throw new Exception(10 + "ws_mobile:send_stock_req" + " la solicitud  : # " + strReqNum + "no ha sido aprobada");
                        case "2":
                            throw new Exception(12 + "ws_mobile:send_stock_req" + " la solicitud  : # " + strReqNum + " ya fue utilizada");
                        default:
                            break;
                    }
                } else
                    throw new Exception(11 + "ws_mobile:send_stock_req" + " no existen datos para la solicitud : # " + strReqNum);
            } catch (Exception ex) {
                // Every failure, including the coded ones above, is rethrown with prefix 13 and
                // the current step. For example, status "0" for requisition 5 ends as
                // "13ws_mobile:send_stock_req Error en Q1 Consulta a
                // t_gt_mobode:10ws_mobile:send_stock_req la solicitud  : # 5no ha sido aprobada".
                throw new Exception(13 + "ws_mobile:send_stock_req " + strError + ":" + ex.Message);
            }
            // Reached only when req_status is none of "0", "1" or "2". ObtenerPaquete then hands
            // this null to AgregarResultadoDePaquetes, whose loop throws, and the
            // MovimientoDeInventario set is recorded as an ERR row.
            return null;
        }


        /// <summary>
        /// Main sync entry. It checks the device, unpacks the upload, loads the route settings into
        /// instance properties, then walks t_presets and appends each requested set to one reply.
        /// Each set runs in its own try, so a failing set adds an ERR row and the rest still run. A
        /// failure before or around the loop returns a reply with a single ERR row.
        /// </summary>
        protected override byte[] ObtenerPaquete(byte[] zipppedFile, string strDsId, string strUserId, string strPassword, string strHhId, string strRouteId, string strSystemCompanyId, DateTime dtFechaRuta) {
            try {

                // update_hh_id runs before validate_curr_hh, so the device id is recorded for the
                // route before the route is checked against that device.
                update_hh_id(strSystemCompanyId, strRouteId, strHhId);
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-GT");
                // Keeps the route date sent by the client on the instance so that code run later
                // in this request can read it.
                DatFechaRuta = dtFechaRuta;
                if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId)) {
                    throw new Exception("HHID | Este Dispositivo no coincide con esta Ruta " + strHhId);
                }
                // DsData holds the client's upload. Its table names are compared with each
                // returned table to choose INSERT or DELETEINSERT, and its t_presets, t_route and
                // t_serie tables drive the loop below.
                DsData = get_dataset_from_zip(zipppedFile, strRouteId, strUserId);

                // The license check runs only when the client sends t_esfa_licenses. An exception
                // from it reaches the outer catch and replaces the whole reply with one ERR row.
                if (DsData.Tables.Contains("t_esfa_licenses")) {
                    var licensing = new Criptografia.CriptografiaServicio();
                    licensing.VerificarLicenciaSincronizacion(DsData.Tables["t_esfa_licenses"], strSystemCompanyId, strRouteId);
                }

                var dtResult = CreateDtResult();
                var dsResult = new DataSet();
                string strRutId, strSalesEmployee, strPrcLst, strWareN, strLocation, sUsuarioDb, supervisorId;
                supervisorId = String.Empty;

                // strUserId is passed by ref and may be replaced by get_route_values. The possibly
                // changed value is what later goes into IdUsuarioRuta, the requisition query and
                // zip_ds.
                get_route_values(ref strUserId, out strRutId, out strSalesEmployee, out strPrcLst, out strWareN, out strLocation, out supervisorId);
                sUsuarioDb = DBManager.GetUserDB(strSystemCompanyId);

                var updBodega = strWareN;
                var updSucursal = strSalesEmployee;
                var updListaPrecios = strPrcLst;
                var updRuta = strRutId;
                var updUsuario = strUserId;
                var updUbicacion = strLocation;
                var updUsuarioRemoto = sUsuarioDb;

                // These properties must be set before the loop, because the builders read them
                // instead of taking parameters. For example, ObtenerProductosPorBodega filters on
                // IdListaPrecios, and ObtenerPaqueteSoloProductos passes UsuarioDb,
                // IdListaPrecios, Ubicacion and IdBodega.
                IdBodega = updBodega;
                // IdEmpresa receives the second out value of get_route_values (strSalesEmployee).
                // That value is what ObtenerConfiguraciones and ObtenerFormatosDeImpresion filter
                // on, and what the requisition query uses as company.
                IdEmpresa = updSucursal;
                IdListaPrecios = updListaPrecios;
                IdRuta = updRuta;
                IdUsuarioRuta = updUsuario;
                Ubicacion = updUbicacion;
                UsuarioDb = updUsuarioRemoto;
                IdSupervisor = supervisorId;

                // Rows are handled in t_presets order, and each set_name selects one case; a name
                // matching no case is skipped without a result row. If the upload has no
                // t_presets, Tables[...] is null and the outer catch reports it.
                foreach (DataRow drDsId in DsData.Tables["t_presets"].Rows) {
                    switch (drDsId["set_name"].ToString()) {

                        case "MovimientoDeInventario":
                            try {
                                // references holds five '|' fields: serie id, doc entry,
                                // requisition number, doc number and user name. For example,
                                // "A|100|5|200|u1" gives serie "A", doc entry "100", requisition
                                // "5", doc number "200" and user name "u1". Fewer fields throw
                                // IndexOutOfRangeException, which is recorded as an ERR row.
                                var paraObtenerRequisicionDeInventario = drDsId["references"].ToString().Split(Convert.ToChar("|"));
                                // forzarInsert is true, so every requisition table is marked
                                // INSERT, even though the upload does not contain those table
                                // names.
                                AgregarResultadoDePaquetes(DsData, ObtenerRequisicionDeInventario(paraObtenerRequisicionDeInventario[0], Ubicacion,
                                                                                               paraObtenerRequisicionDeInventario[1], IdRuta,
                                                                                               paraObtenerRequisicionDeInventario[2], strUserId, IdEmpresa, IdBodega, paraObtenerRequisicionDeInventario[3], paraObtenerRequisicionDeInventario[4]),
                                                           ref dtResult, strDsId, ref dsResult, true);
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                            
                        // The remaining cases follow one pattern: build a fresh DataSet, fill it
                        // with the matching builder, then copy its tables into dsResult with one
                        // result row per table. A builder that throws leaves an ERR row for its
                        // set_name instead.
                        case "CodigosDeAutorizacion":
                            try {
                                var dsResult2 = new DataSet();
                                ObtenerPaqueteCodigoAutorizacion(ref dsResult2);
                                AgregarResultadoDePaquetes(DsData, dsResult2, ref dtResult, strDsId, ref dsResult); 
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;

                        case "items":
                            try {
                                var ds = new DataSet();
                                ObtenerPaqueteProducto(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;

                        case "onlyitems":
                            try {
                                var ds = new DataSet();
                                ObtenerPaqueteSoloProductos(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;

                        case "customers":
                            try {
                                var ds = new DataSet();
                                ObtenerPaqueteCliente(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;

                        case "onlycustomers":
                            try {
                                var ds = new DataSet();
                                ObtenerPaqueteSoloCliente(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;

                        case "promos":
                            try {
                                var ds = new DataSet();
                                ObtenerPaquetePromo(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;

                        case "surveys":
                            try {
                                var ds = new DataSet();
                                ObtenerPaqueteEncuesta(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;

                        case "finantials":
                            try {
                                var dtr = dtResult.NewRow();
                                var ds = new DataSet();
                                // update_series writes its outcome into dtr, a row that is never
                                // added to dtResult. Only an MSG outcome lets the series package
                                // be included, while the finance package is built either way.
                                update_series(DsData, dtr);
                                if (dtr["result_type"].ToString() == "MSG")
                                    ObtenerPaqueteSerie(ref ds);
                                ObtenerPaqueteFinanza(ref ds);
                                // Removing t_serie from the upload makes
                                // AgregarResultadoDePaquetes mark a returned t_serie as
                                // DELETEINSERT rather than INSERT. When the table cannot be
                                // removed, the thrown exception turns this whole set into an ERR
                                // row.
                                if (DsData.Tables.CanRemove(DsData.Tables["t_serie"]))
                                    DsData.Tables.Remove(DsData.Tables["t_serie"]);
                                else
                                    throw new Exception("Error al sobreescribir tabal de series (ws)");
                                AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;

                        case "messages":
                            try {
                                var ds = new DataSet();
                                ObtenerPaqueteMensaje(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;

                        case "sale_goals":
                            try {
                                var ds = new DataSet();
                                ObtenerPaqueteObjetivo(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;

                        case "invoices":
                            try {
                                var dtr = dtResult.NewRow();
                                var ds = new DataSet();
                                // get_invoices and get_sale_orders report through dtr instead of
                                // throwing. A non-MSG result becomes an ERR row carrying dtr's
                                // description, and any partly filled tables in ds are dropped.
                                get_invoices(strRouteId, ref ds, dtr);
                                if (dtr["result_type"].ToString().Equals("MSG")) {
                                    AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                                } else {
                                    AgregarResultadoDeErrorEnPaquete(new Exception(dtr["description"].ToString()), drDsId["set_name"].ToString(), strDsId, ref dtResult);
                                }
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;

                        case "sale_orders":
                            try {
                                var dtr = dtResult.NewRow();
                                var ds = new DataSet();
                                get_sale_orders(strRouteId, ref ds, dtr);
                                if (dtr["result_type"].ToString().Equals("MSG")) {
                                    AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                                } else {
                                    AgregarResultadoDeErrorEnPaquete(new Exception(dtr["description"].ToString()), drDsId["set_name"].ToString(), strDsId, ref dtResult);
                                }
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;

                        case "item_group":
                            try {
                                var ds = new DataSet();
                                ObtenerPaqueteGrupoProducto(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;

                        case "price_list":
                            try {
                                var ds = new DataSet();
                                ObtenerPaqueteListaPrecio(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;

                        case "filters":
                            try {
                                var ds = new DataSet();
                                ObtenerPaqueteFiltros(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;

                        case "privileges":
                            try {
                                var ds = new DataSet();
                                ObtenerPaquetePrivilegio(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;

                        case "route":
                            try {
                                var ds = new DataSet();
                                // The client's curr_date, curr_week and id_viaje are read from row
                                // 0 of the uploaded t_route before update_route and update_vehicle
                                // run. They are then written into the server's t_route, so the
                                // client keeps its own values. A DBNull curr_date makes the
                                // DateTime cast throw.
                                var tofecha = (DateTime)DsData.Tables["t_route"].Rows[0]["curr_date"];
                                var tosemmana = DsData.Tables["t_route"].Rows[0]["curr_week"];
                                var toviaje = DsData.Tables["t_route"].Rows[0]["id_viaje"];
                                update_route(DsData);
                                update_vehicle(DsData);
                                ObtenerPaqueteRuta(ref ds);
                                // Columns.Add throws DuplicateNameException if the table from
                                // ObtenerPaqueteRuta already has curr_date or id_viaje. curr_week
                                // is assigned without being added, so that column must already
                                // exist there.
                                ds.Tables["t_route"].Columns.Add("curr_date", typeof(DateTime));
                                ds.Tables["t_route"].Columns.Add("id_viaje");
                                ds.Tables["t_route"].Rows[0]["curr_date"] = tofecha;
                                ds.Tables["t_route"].Rows[0]["curr_week"] = tosemmana;
                                ds.Tables["t_route"].Rows[0]["id_viaje"] = toviaje;
                                // Only row 0 is set, and status is forced to "1". An empty route
                                // table makes Rows[0] throw, which records the route set as ERR.
                                ds.Tables["t_route"].Rows[0]["status"] = "1";
                                // As with t_serie, removing the uploaded t_route makes the
                                // returned t_route go out as DELETEINSERT.
                                if (DsData.Tables.CanRemove(DsData.Tables["t_route"]))
                                    DsData.Tables.Remove(DsData.Tables["t_route"]);
                                else
                                    throw new Exception();
                                AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                        // Unlike the other builders, ObtenerPaqueteEstadoFactura also receives the
                        // upload, so it can read tables the client sent.
                        case "verificarEstadoFactura":
                             try {
                                 var ds = new DataSet();
                                 ObtenerPaqueteEstadoFactura(DsData, ref ds);
                                 AgregarResultadoDePaquetes(DsData, ds, ref dtResult, strDsId, ref dsResult);
                            } catch (Exception ex) {
                                AgregarResultadoDeErrorEnPaquete(ex, drDsId["set_name"].ToString(), strDsId, ref dtResult);
                            }
                            break;
                    }
                }
                // The result table is added after all set tables, so it comes last in the reply's
                // XML.
                dsResult.Tables.Add(dtResult);
                return zip_ds(dsResult, strRouteId, strUserId);

            } catch (Exception ex) {
                // Any failure outside the per-set try blocks (device check, unpacking, license,
                // route values, missing t_presets) returns a reply with only this ERR row, tagged
                // with the request's package id.
                var dtResult = CreateDtResult();
                var dtRow = dtResult.NewRow();
                dtRow["result_type"] = "ERR";
                dtRow["set_name"] = "error";
                dtRow["description"] = ex.Message;
                dtRow["package_id"] = strDsId;
                dtRow["status"] = "P";
                dtRow["date"] = DateTime.Now;
                dtResult.Rows.Add(dtRow);
                var dsResult = new DataSet();
                dsResult.Tables.Add(dtResult);
                return zip_ds(dsResult, strRouteId, strUserId);
            }
        }



        #region versiones nuevas funciones antiguas
        /// <summary>
        /// Appends one ERR row to dtResult for set agrupador, with the exception message, package
        /// id strDsId and status P. dtResult is passed by ref although only its rows change.
        /// </summary>
        protected void AgregarResultadoDeErrorEnPaquete(Exception ex, string agrupador, string strDsId, ref DataTable dtResult) {
            var dtRow = dtResult.NewRow();
            dtRow["result_type"] = "ERR";
            dtRow["description"] = ex.Message;
            dtRow["set_name"] = agrupador;
            dtRow["package_id"] = strDsId;
            dtRow["status"] = "P";
            dtRow["date"] = DateTime.Now;

            dtResult.Rows.Add(dtRow);
        }




        /// <summary>
        /// For each table in setDeDatosAAgregar, adds a result row to resultado and a copy of the
        /// table to setDeDatosAEnviar. The row says INSERT when the upload has a table of the same
        /// name or forzarInsert is true, otherwise DELETEINSERT. For example, returning t_x while
        /// the upload lacks t_x gives DELETEINSERT.
        /// </summary>
        protected void AgregarResultadoDePaquetes(DataSet setDeDatosSolicitados, DataSet setDeDatosAAgregar, ref DataTable resultado, string idPaquete, ref DataSet setDeDatosAEnviar, bool forzarInsert = false) {
            foreach (DataTable table in setDeDatosAAgregar.Tables) {
                var dtRow = resultado.NewRow();

                // The non-short-circuit | evaluates both sides; with bool operands, the result is
                // the same as ||.
                if (setDeDatosSolicitados.Tables.Contains(table.TableName) | forzarInsert) {
                    dtRow["result_type"] = "INSERT";
                    dtRow["description"] = "Se envio " + table.TableName + " Para Insertar";
                } else {
                    dtRow["result_type"] = "DELETEINSERT";
                    dtRow["description"] = "Se envio " + table.TableName + " Para Eliminar y Actualizar";
                }


                dtRow["set_name"] = table.TableName;
                dtRow["package_id"] = idPaquete;
                dtRow["status"] = "P";
                dtRow["date"] = DateTime.Now;
                resultado.Rows.Add(dtRow);
                // Copy is needed because a DataTable belongs to only one DataSet, and adding the
                // original would throw. A table name already present in setDeDatosAEnviar throws
                // DuplicateNameException after the result row was added, so the caller's catch
                // leaves both an INSERT row and an ERR row.
                setDeDatosAEnviar.Tables.Add(setDeDatosAAgregar.Tables[table.TableName].Copy());
            }
        }
        #endregion

        #region Funciones Antiguas (no cambiar modificar en WsEsfa3)



        /// <summary>
        /// Serializes the DataSet as XML without schema and compresses it with GZip; the route and
        /// user arguments are not read. Replies therefore use GZip, while get_dataset_from_zip
        /// expects uploads as a zip archive, so the two directions use different formats.
        /// </summary>
        protected override byte[] zip_ds(DataSet ds, string strRouteId, string strUserId) {
            MemoryStream ms = null;
            MemoryStream ws = null;
            byte[] returnZip;
            try {
                ms = new MemoryStream();
                ds.WriteXml(ms, XmlWriteMode.IgnoreSchema);
                ws = new MemoryStream();

                // The GZipStream must be disposed before ws.ToArray runs so that its last block
                // and footer are written; reading ws inside the using would give an incomplete
                // stream.
                using (var zipStream = new System.IO.Compression.GZipStream(ws, System.IO.Compression.CompressionMode.Compress)) {
                    ms.Position = 0;
                    // The buffer is one byte larger than the XML, and each read asks for ms.Length
                    // bytes, so the first read normally takes the whole stream and the next
                    // returns 0 to end the loop.
                    byte[] FileData = new byte[ms.Length + 1];
                    int byteRead = ms.Read(FileData, 0, FileData.Length - 1);
                    while (0 != byteRead) {
                        zipStream.Write(FileData, 0, byteRead);
                        byteRead = ms.Read(FileData, 0, FileData.Length - 1);
                    }
                }
                returnZip = ws.ToArray();

            } catch (Exception e) {
                throw e;
            } finally {
                if (ms != null) ms.Dispose();
                if (ws != null) ws.Dispose();
            }
            return returnZip;
        }

        /// <summary>
        /// Opens the uploaded bytes as a zip archive with C1ZipFile and reads only the first entry
        /// as DataSet XML. Errors are rethrown as a plain Exception carrying just the message,
        /// which ObtenerPaquete's outer catch turns into an ERR reply.
        /// </summary>
        protected override DataSet get_dataset_from_zip(byte[] bytBuff, string strRouteId, string strUserId) {
            try {
                DataSet ds = new DataSet();
                using (MemoryStream ms2 = new MemoryStream()) {
                    ms2.Write(bytBuff, 0, bytBuff.Length);
                    ms2.Position = 0;
                    var zipFile = new C1ZipFile();
                    zipFile.Open(ms2);
                    using (System.IO.Stream strmXmlp = zipFile.Entries[0].OpenReader()) {
                        ds.ReadXml(strmXmlp);
                        return ds;
                    }
                }


            } catch (Exception x) {
                throw new Exception(x.Message);
            }
        }


        /// <summary>
        /// Appends the customer column list for the base customer query. Columns come from alias b
        /// except barcode, which is unqualified, and new is always '0'. The last item has no
        /// trailing comma, so the caller appends its FROM clause directly after it.
        /// </summary>
        protected override void ObtenerColumnasCliente(ref StringBuilder strSql) {
            strSql.Append("   #trim#(b.customer_id) customer_id,");
            strSql.Append("   #trim#(b.system_company_id) system_company_id,");
            strSql.Append("   #trim#(b.business_type_id) business_type_id,");
            strSql.Append("   b.level_id,");
            strSql.Append("   #trim#(b.group_id) group_id,");
            strSql.Append("   b.name,");
            strSql.Append("   b.company_name,");
            strSql.Append("   b.address,");
            strSql.Append("   b.zone,");
            strSql.Append("   b.colony,");
            strSql.Append("   b.village,");
            strSql.Append("   b.small_village,");
            strSql.Append("   b.canton,");
            strSql.Append("   b.phones,");
            strSql.Append("   #trim#(b.channel_id) channel_id,");
            strSql.Append("   b.credit_line,");
            strSql.Append("   b.e_mail,");
            strSql.Append("   b.mail_address,");
            strSql.Append("   b.birthday,");
            strSql.Append("   b.anniversary,");
            strSql.Append("   b.nit,");
            strSql.Append("   b.trade_name,");
            strSql.Append("   b.address2,");
            strSql.Append("   b.apply_discounts,");
            strSql.Append("   b.apply_advantages,");
            strSql.Append("   b.c_status,");
            strSql.Append("   b.warehouse_id,");
            strSql.Append("   b.c_type,");
            strSql.Append("   b.show_sale_history,");
            strSql.Append("   b.price_list,");
            strSql.Append("   b.latitude,");
            strSql.Append("   b.longitude,");
            strSql.Append("   b.contact_person,");
            strSql.Append("   b.fax,");
            strSql.Append("   b.discount,");
            strSql.Append("   b.cellular,");
            strSql.Append("   '0' new ,");
            strSql.Append("   barcode ");
        }

        /// <summary>
        /// Adds four tables after the base filters: t_end_day_checklist, t_print_format, t_config
        /// and t_file. If ds already holds a table with one of these names, Add throws
        /// DuplicateNameException and the filters set becomes an ERR row.
        /// </summary>
        protected override void ObtenerPaqueteFiltros(ref DataSet ds) {
            base.ObtenerPaqueteFiltros(ref ds);
            ds.Tables.Add(ObtenerValidacionesFinDeDia());
            ds.Tables.Add(ObtenerFormatosDeImpresion());
            ds.Tables.Add(ObtenerConfiguraciones());
            ds.Tables.Add(get_files_to_view());
        }

        /// <summary>
        /// Finds promos active today for the route through any of four links (channel, route, group
        /// or customer) and adds their range details, per-customer maximum quantities and promo
        /// links. UNION removes duplicates, so a promo linked two ways appears once.
        /// </summary>
        protected virtual void ObtenerNuevoSetPromos(ref DataSet ds) {
            //Obtenemos todos los promo id aplicables a la ruta
            StringBuilder _qs = new StringBuilder();
            _qs.AppendLine("SELECT DISTINCT promo_id FROM ( ");
            _qs.AppendLine(" select a.promo_id ");
            _qs.AppendLine(" from t_promo a, t_promo_x_t_channel b, t_route c ");
            _qs.AppendLine(" where a.promo_id = b.promo_id ");
            _qs.AppendLine(" and b.channel_id = c.channel_id ");
            _qs.AppendLine(" and CAST(GETDATE() AS DATE) between a.start_date and a.end_date ");
            _qs.AppendLine(" and c.route_id = '" + IdRuta + "' ");
            _qs.AppendLine("UNION ");
            _qs.AppendLine(" select a.promo_id ");
            _qs.AppendLine(" from t_promo a, t_promo_x_t_route b ");
            _qs.AppendLine(" where a.promo_id = b.promo_id ");
            _qs.AppendLine(" and CAST(GETDATE() AS DATE) between a.start_date and a.end_date ");
            _qs.AppendLine(" and b.route_id = '" + IdRuta + "' ");
            _qs.AppendLine("UNION ");
            _qs.AppendLine(" select a.promo_id ");
            _qs.AppendLine(" from t_promo a, t_promo_x_t_group  b, T_ROUTE_GROUP_ROW c ");
            _qs.AppendLine(" where  a.promo_id = b.promo_id");
            _qs.AppendLine(" and b.group_id = c.group_id");
            _qs.AppendLine(" and CAST(GETDATE() AS DATE) between a.start_date and a.end_date ");
            _qs.AppendLine(" and c.route_id = '" + IdRuta + "' ");
            _qs.AppendLine("UNION ");
            _qs.AppendLine(" select a.promo_id ");
            _qs.AppendLine(" from t_promo a, t_promo_x_t_customer b, t_customers_x_t_route c ");
            _qs.AppendLine(" where a.promo_id = b.promo_id ");
            _qs.AppendLine(" and b.customer_id = c.customer_id ");
            _qs.AppendLine(" and CAST(GETDATE() AS DATE) between a.start_date and a.end_date ");
            _qs.AppendLine(" and c.route_id = '" + IdRuta + "') p");
            var applyPromos = DBManager.GetDatatable(_qs.ToString(), false, "t_lista_promos_id", -1);

            //Si no hay promos aplicables a esa ruta entonces no hay nada mas que hacer
            if (applyPromos.Rows.Count == 0)
                return;

            // Builds a quoted IN list: promo ids P1 and P2 give "'P1','P2'". Aggregate without a
            // seed throws on an empty sequence, which is why the zero-row case returns first.
            var applyPromosIn = applyPromos.AsEnumerable().Select(x => String.Format("'{0}'", x["promo_id"])).Aggregate((x, i) => x + "," + i);

            _qs = new StringBuilder();
            _qs.AppendLine("SELECT PROMO_ID, SYSTEM_COMPANY_ID, ACTION_GROUP_ID, LINE_NUMBER, VALUE FROM T_ACTION_RANGE_DETAIL ");
            _qs.AppendLine("WHERE PROMO_ID IN (" + applyPromosIn + ") ");

            ds.Tables.Add(this.DBManager.GetDatatable(_qs.ToString(), false, "t_action_range_detail", -1));

            _qs = new StringBuilder();
            _qs.AppendLine("SELECT PROMO_ID, SYSTEM_COMPANY_ID, CUSTOMER_ID, CURR_QTY, MAX_QTY, 'N' SYNC FROM T_PROMO_MAX_QTY ");
            _qs.AppendLine("WHERE PROMO_ID IN (" + applyPromosIn + ") ");

            ds.Tables.Add(this.DBManager.GetDatatable(_qs.ToString(), false, "t_promo_max_qty", -1));

            _qs = new StringBuilder();
            _qs.AppendLine("SELECT PROMO_ID1, PROMO_ID2, SYSTEM_COMPANY_ID FROM T_PROMOS_LINK ");
            // A link is sent when either side is an applicable promo, so its partner promo may be
            // missing from the list.
            _qs.AppendLine("WHERE PROMO_ID1 IN (" + applyPromosIn + ") OR PROMO_ID2 IN(" + applyPromosIn + ") ");

            ds.Tables.Add(this.DBManager.GetDatatable(_qs.ToString(), false, "t_promos_link", -1));


        }

        /// <summary>
        /// Lists every row of t_file (id and description) regardless of route or company.
        /// </summary>
        protected DataTable get_files_to_view() {
            var _qs = new StringBuilder();
            _qs.Append("select id, description from t_file");
            return DBManager.GetDatatable(_qs.ToString(), false, "t_file", -1);
        }

        /// <summary>
        /// Reads the T_CONFIG items for the current IdEmpresa, which ObtenerPaquete sets before any
        /// package is built.
        /// </summary>
        protected virtual DataTable ObtenerConfiguraciones() {
            var query = ((Cytenor.Data.DBManager)DBManager).Query;
            query.Select("SYSTEM_COMPANY_ID");
            query.Select("ITEM_ID");
            query.Select("VALUE");
            query.From("T_CONFIG");
            query.Where("SYSTEM_COMPANY_ID", QueryBuilder.RelOps.Equals, IdEmpresa);
            return DBManager.GetDatatable(query.GetQueryString(), false, "t_config");
        }

        /// <summary>
        /// Reads the print formats for the current IdEmpresa; CONTENT goes to the client as stored.
        /// </summary>
        protected DataTable ObtenerFormatosDeImpresion() {
            var query = ((Cytenor.Data.DBManager)DBManager).Query;
            query.Select("FORMAT_ID");
            query.Select("SYSTEM_COMPANY_ID");
            query.Select("CONTENT");
            query.From("T_PRINT_FORMAT");
            query.Where("SYSTEM_COMPANY_ID", QueryBuilder.RelOps.Equals, IdEmpresa);
            return DBManager.GetDatatable(query.GetQueryString(), false, "t_print_format");
        }

        /// <summary>
        /// Returns the whole end-of-day checklist without a company filter, so rows of every
        /// company are sent.
        /// </summary>
        protected DataTable ObtenerValidacionesFinDeDia() {
            return DBManager.GetDatatable("SELECT id_item, description, status, system_company_id FROM t_end_day_checklist", false, "t_end_day_checklist");
        }

        /// <summary>
        /// Adds item priorities to the base product package. A failure of the priority query or of
        /// GrabarBitacoraSync is swallowed, so the product package still goes out, with or without
        /// t_item_priority.
        /// </summary>
        protected override void ObtenerPaqueteProducto(ref DataSet ds) {
            base.ObtenerPaqueteProducto(ref ds);
            try {
                var _qs = "select item_id, priority from t_item_priority";
                ds.Tables.Add(DBManager.GetDatatable(_qs, false, "t_item_priority", -1));
                GrabarBitacoraSync("obtenerPaqueteProducto", "Productos", "D");
            } catch (Exception) { }

        }

        /// <summary>
        /// Unlike ObtenerPaqueteProducto, failures here propagate with a get_item: or
        /// get_item_priority: prefix, so ObtenerPaquete records the onlyitems set as ERR. The sync
        /// log entry is written only after both tables were added.
        /// </summary>
        protected virtual void ObtenerPaqueteSoloProductos(ref DataSet ds) {
            try {
                ds.Tables.Add(get_item(UsuarioDb, IdListaPrecios, Ubicacion, IdBodega));
            } catch (Exception e) {
                throw new Exception("get_item:" + e.Message);
            }
            try {
                var _qs = "select item_id, priority from t_item_priority";
                ds.Tables.Add(DBManager.GetDatatable(_qs, false, "t_item_priority", -1));
            } catch (Exception e) {
                throw new Exception("get_item_priority:" + e.Message);
            }
            GrabarBitacoraSync("obtenerPaqueteSoloProducto", "SoloProductos", "D");
        }

        /// <summary>
        /// Adds the warehouse stock for the current route properties; errors are rethrown with the
        /// get_item_x_warehouse: prefix and only the message.
        /// </summary>
        protected virtual void ObtenerPaqueteSoloInventario(ref DataSet ds) {
            try {
                ds.Tables.Add(get_item_x_warehouse(IdBodega, Ubicacion, IdUsuarioRuta, IdRuta, IdEmpresa));
            } catch (Exception e) {
                throw new Exception("get_item_x_warehouse:" + e.Message);
            }
        }

        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/get_sales_detailed_report", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string get_sales_detailed_report(string idArticulo, string routeId) {
            string msg = ObtenerInventarioDetallado(idArticulo, routeId);
            return msg;
        }

        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/get_erp_invoice_info", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public byte[] get_erp_invoice_info(string serieId, string serieType, string routeId, string userId) {
            // Returns the compressed invoice header and rows from ObtenerInformacionFacturaErp, or
            // null when the lookup fails or finds nothing.
            byte[] msg = ObtenerInformacionFacturaErp(serieId, serieType, routeId, userId);
            return msg;
        }

        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/get_validation_document_info", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public byte[] get_validation_document_info(string[] dt, string routeId, string userId) {
            // Each string in dt is a '|' record of seven fields. The reply is a compressed
            // t_validation_document table with status Y or N per record, or null on any error.
            byte[] msg = ObtenerValidacionDeDocumentos(dt, routeId, userId);
            return msg;
        }

        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/send_images_x_customer", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string send_images_x_customer(string customer, byte[] img1, byte[] img2, byte[] img3) {

            string msg = EnviarImagenesCliente(customer, img1, img2, img3);
            return msg;
        }
        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/send_images_x_item", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string send_images_x_item(string docEntry, string routeId, string company, string item, byte[] img) {

            string msg = EnviarImagenProducto(docEntry, routeId, company, item, img);
            return msg;
        }
        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/user_login", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string user_login(string user, string password) {
            // Checks the credentials against the Active Directory domain named by AppSettings
            // "AD", using Negotiate. An empty user or password is refused without calling
            // ValidateCredentials, because && stops at the first false. The reply is "EXITO" or an
            // access-denied message; an unreachable domain raises an exception from the
            // PrincipalContext instead.
            bool valid;
            using (var pc = new System.DirectoryServices.AccountManagement.PrincipalContext(System.DirectoryServices.AccountManagement.ContextType.Domain, ConfigurationManager.AppSettings["AD"])) {
                valid = !string.IsNullOrEmpty(user) && !string.IsNullOrEmpty(password)
                    && pc.ValidateCredentials(user, password, System.DirectoryServices.AccountManagement.ContextOptions.Negotiate);
            }
            if (!valid) return "wsERROR: Acceso denegado";
            else return "EXITO";
        }
        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/notificar_fin_dia", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string notificar_fin_dia(string ruta, int fechaAnio, int fechaMes, int fechaDia, int totalFac, int totalPed, int totalTrasladosRec) {
            string msg = NotificarFinDia(ruta, fechaAnio, fechaMes, fechaDia, totalFac, totalPed, totalTrasladosRec);            
            return msg;
        }
        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/validar_estado_docs", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string validar_estado_docs(string [] docs) {
            // Each entry of docs is 'table|doc_num|series|serie_type|canceled'; ValidarEstadoDocs
            // applies them in one transaction and returns the count and outcome.
            string msg = ValidarEstadoDocs(docs);
            return msg;
        }
        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/consultar_cuentas", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public byte[] consultar_cuentas(string fechaInicio, string fechaFin, string slpCode, string routeId, string userId) {
            byte[] msg = ConsultarCuentas(fechaInicio, fechaFin, slpCode, routeId, userId);
            return msg;
        }
        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/obtener_credito", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string obtener_credito(string routeId, string customerId) {
            string msg = ObtenerCredito(routeId, customerId);
            return msg;
        }
        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/semana_actual", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string semana_actual(string ruta, int fechaAnio, int fechaMes, int fechaDia) {
            // Returns an SQL statement for the client to run, not a value: it sets curr_week to
            // the calendar week of ruta on the given date, or to 1 when CALENDARIO has no row.
            var _qs = new StringBuilder();
            try {
                _qs.Append(" SELECT SEMANA ");
                _qs.Append(" FROM CALENDARIO ");
                _qs.Append(" WHERE RUTA = '" + EscaparSql(ruta) + "' ");
                // The date text is dd-MM-yyyy: fechaDia 5 and fechaMes 3 become "05-03-", followed
                // by the year as given.
                _qs.Append(" AND FECHA = #STRING_TO_DATE#('" + Convert.ToString(fechaDia).PadLeft(2, Convert.ToChar("0")) + "-" + Convert.ToString(fechaMes).PadLeft(2, Convert.ToChar("0")) + "-" + fechaAnio.ToString() + "',#string_to_date_format#)  ");
                DataTable dtr = DBManager.GetDatatable(_qs.ToString(), false, "t_week", -1);
                if (dtr.Rows.Count > 0) {
                    // Only the first column of the first row is used, trimmed; a SEMANA of " 12"
                    // gives "Update t_route set curr_week = 12".
                    return "Update t_route set curr_week = " + dtr.Rows[0][0].ToString().Trim();
                } else {
                    return "Update t_route set curr_week = 1";
                }
            } catch (Exception x) {
                // Errors come back as "ERR|" plus the message, so the caller must check the prefix
                // before running the text as SQL.
                return "ERR|" + x.Message;
            }
        }
        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/validar_fin_de_dia", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string validar_fin_de_dia(string ruta, int fechaAnio, int fechaMes, int fechaDia) {
            try {
                // Returns whatever FN_INICIODIA_CHECK yields for the route, converted to a string,
                // or ERR| plus the message.
                return DBManager.GetString("select dbo.FN_INICIODIA_CHECK('" + EscaparSql(ruta) + "') as RESULTADO");
            } catch (Exception x) {
                return "ERR|" + x.Message;
            }
        }

        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/validar_inicializacion_db", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string validar_inicializacion_db(string ruta, int fechaAnio, int fechaMes, int fechaDia) {

            string qs = "";
            try {
                // Looks for open (STATUS 'O') initialization requests for the route created today
                // by the database clock; finding none becomes an ERR reply.
                qs = "SELECT * FROM T_MOBILE_DB_INIT WHERE ROUTE_ID = '" + EscaparSql(ruta) + "' AND STATUS = 'O' AND CAST(CREATE_DATE AS DATE) = CAST(GETDATE() as DATE) ";
                DataTable dtr = DBManager.GetDatatable(qs, false, "t_mobile_db", -1);
                if (dtr.Rows.Count == 0) throw new Exception("No hay datos de inicializacion para la ruta " + ruta);
                // Only the first matching request is closed, so if several are open the others
                // stay 'O'. REQ_ID is inserted unquoted, as the text read from the table.
                string strReqId = dtr.Rows[0]["REQ_ID"].ToString();
                DBManager.ExecuteNonQuery("UPDATE T_MOBILE_DB_INIT SET STATUS = 'C', log_date = getdate() WHERE REQ_ID = " + strReqId, -1);
                return "MSG|" + "Exito";
            } catch (Exception x) {
                return "ERR|" + x.Message;
            }
        }

        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/validar_carga_db", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string validar_carga_db(string ruta, int fechaAnio, int fechaMes, int fechaDia) {

            string qs = "";
            try {
                // Same flow as validar_inicializacion_db, against T_MOBILE_DB_LOAD: the first open
                // load request created today is closed, or ERR is returned.
                qs = "SELECT * FROM T_MOBILE_DB_LOAD WHERE ROUTE_ID = '" + EscaparSql(ruta) + "' AND STATUS = 'O' AND CAST(CREATE_DATE AS DATE) = CAST(GETDATE() as DATE) ";
                DataTable dtr = DBManager.GetDatatable(qs, false, "t_mobile_db", -1);
                if (dtr.Rows.Count == 0) throw new Exception("No hay datos de carga de base para la ruta " + ruta);
                string strReqId = dtr.Rows[0]["REQ_ID"].ToString();
                DBManager.ExecuteNonQuery("UPDATE T_MOBILE_DB_LOAD SET STATUS = 'C', log_date = getdate() WHERE REQ_ID = " + strReqId, -1);
                return "MSG|" + "Exito";
            } catch (Exception x) {
                return "ERR|" + x.Message;
            }
        }

        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/validar_cambio_clave", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string validar_cambio_clave(string ruta, string provisional, string nueva) {
            try {
                // The open change request must match the provisional password exactly as stored;
                // no row means an ERR reply.
                DataTable dtr = DBManager.GetDatatable("SELECT * FROM T_PASSWORD_CHANGE_REQ WHERE ROUTE_ID = '" + EscaparSql(ruta) + "' AND STATUS = 'O' AND PROV_PASS = '" + EscaparSql(provisional) + "'", false, "t_mobile_pass", -1);
                if (dtr.Rows.Count == 0) throw new Exception("No hay datos de cambio de clave para la ruta " + ruta);
                Criptografia.CriptografiaServicio cifrador = new EsfaServicio.Criptografia.CriptografiaServicio();
                // The new password is encrypted with Encrypt_old so it can be compared with the
                // stored values in the same form.
                string nuevaEncriptada = cifrador.Encrypt_old(nueva);
                // Collects the three most recent NEW_PASSWORD values from T_PASSWORD_LOG for the
                // route's sales employee, plus the current T_USER password, and keeps those equal
                // to the encrypted new one; any match means the password is a reuse.
                DataTable passTable = DBManager.GetDatatable($@"SELECT * FROM
                                                                        (SELECT PASS FROM
                                                                        (select top 3 NEW_PASSWORD PASS
                                                                        from T_PASSWORD_LOG TPL 
                                                                        inner join T_ROUTE TR ON TR.SALE_EMPLOYEE_ID = TPL.LOGIN_USER_ID
                                                                        where TR.ROUTE_ID = '{EscaparSql(ruta)}'
                                                                        order by DATE_TIME desc) A
                                                                        UNION 
                                                                        select PASSWORD from T_USER TU
                                                                        inner join T_ROUTE TR ON TR.SALE_EMPLOYEE_ID = TU.USER_ID
                                                                        where TR.ROUTE_ID = '{EscaparSql(ruta)}') B
                                                                    where PASS = '{EscaparSql(nuevaEncriptada)}'", false, "t_pass_hist", -1);

                if (passTable.Rows.Count > 0) {
                    throw new Exception("Esta clave ya fué utilizada anteriormente en la ruta " + ruta + " favor cambiar la nueva clave e intentar de nuevo");
                }

                // On success, this method only closes the request with status 'C' and a log date;
                // it does not write the new password.
                string strReqId = dtr.Rows[0]["REQ_ID"].ToString();
                DBManager.ExecuteNonQuery("UPDATE T_PASSWORD_CHANGE_REQ SET STATUS = 'C', log_date = getdate() WHERE REQ_ID = " + strReqId, -1);
                return "MSG|" + "Exito";
            } catch (Exception x) {
                return "ERR|" + x.Message;
            }
        }

        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/enviar_impresion", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string enviar_impresion(string data, string name, string share, string print) {
            try {
                // Rejects name, share or print if it contains & | < > ^ " % or a line break, and
                // rejects a name containing characters not allowed in file names. Null or empty
                // values pass these checks.
                if (!EsArgumentoDeComandoSeguro(name) || !EsArgumentoDeComandoSeguro(share) || !EsArgumentoDeComandoSeguro(print)
                    || (name != null && name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0))
                    return "ERR|Parametros de impresion no validos";

                // GS and ESC are the control characters 29 and 27. initPrinter is ESC @ followed
                // by GS V A and the character 1.
                string GS = Convert.ToString((char)29);
                string ESC = Convert.ToString((char)27);

                String initPrinter = "";
                initPrinter = initPrinter
                                + ESC + "@";
                initPrinter = initPrinter
                        + GS + "VA" + (char)1;

                // Every {cut} marker in data is replaced by that sequence, and one more copy is
                // appended, so the ticket always ends with it. A null data makes Replace throw,
                // which returns ERR.
                data = data.Replace("{cut}", initPrinter);

                data += initPrinter;
                // The ticket is written as name.txt in the tickets folder under the configured
                // MapPath, overwriting any file with the same name.
                string _path = Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/tickets/") + name + ".txt";
                System.IO.File.WriteAllText(_path, data);//escribe en la ruta indicada

                System.Diagnostics.Process CmdProcess = new System.Diagnostics.Process();
                System.Diagnostics.ProcessStartInfo CmdStartInfo = new System.Diagnostics.ProcessStartInfo();
                CmdStartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                CmdStartInfo.FileName = @"C:\windows\system32\cmd.exe";

                // The copy command is a template whose placeholders test, MAQUINA and PRINTER are
                // replaced, in that order, by name, share and print. This gives a copy of name.txt
                // to a target of the form \\share\"print".
                var temp = @"/c copy C:\\APPSERV\\eSFAServ\\tickets\\test.txt \\MAQUINA\""PRINTER""";
                var cmdParam = temp.Replace("test", name).Replace("MAQUINA", share).Replace("PRINTER", print);

                CmdStartInfo.Arguments = cmdParam;
                CmdProcess.StartInfo = CmdStartInfo;
                // Start launches cmd.exe and returns at once. "OK" means only that the copy was
                // started, not that it finished or succeeded.
                CmdProcess.Start();

                return "OK";
            } catch (Exception x) {
                return "ERR|" + x.Message;
            }
        }

        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/get_mobile_db", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public byte[] get_mobile_db(string routeId, string fecha) {

            byte[] dbBuffer = ObtenerBaseMovil(routeId, fecha);
            return dbBuffer;
        }

        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/send_mobile_db", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string send_mobile_db(byte[] file, string routeId, string fecha) {
            string msg = EnviarBaseMovil(file, routeId, fecha);
            return msg;
        }

        /// <summary>
        /// Adds the prepared file routeId_fecha.a from dbs/OUT into a new routeId_fecha.zip, reads
        /// the zip into memory, then deletes both files and returns the bytes. Each prepared file
        /// can therefore be downloaded once; any error is rethrown to the SOAP caller.
        /// </summary>
        protected virtual byte[] ObtenerBaseMovil(string routeId, string fecha) {
            try {
                //Se crea el archivo ZIP
                var zipFile = new C1.C1Zip.C1ZipFile();
                zipFile.Create(Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/dbs/OUT/" + routeId + "_" + fecha + ".zip"));

                //Input File
                string strAInput = Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/dbs/OUT/" + routeId + "_" + fecha + ".a");
                //Se agrega la BD al ZIP
                zipFile.Entries.Add(strAInput);
                //Output File
                string strZipOutput = Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/dbs/OUT/" + routeId + "_" + fecha + ".zip");

                //Se Envia La BD al telefono
                System.IO.FileStream fs = new System.IO.FileStream(strZipOutput, System.IO.FileMode.Open, System.IO.FileAccess.Read);
                // The file length is cast to int, so the zip must stay below int.MaxValue bytes; a
                // single Read call is used to load it.
                int length = (int)fs.Length;
                byte[] buffer = new byte[length + 1];
                fs.Read(buffer, 0, length);
                fs.Close();
                //Elminamos Los archivos
                System.IO.File.Delete(strAInput);
                System.IO.File.Delete(strZipOutput);

                return buffer;

            } catch (Exception) {
                throw;
            }
        }

        /// <summary>
        /// Writes the uploaded bytes to dbs/IN/routeId_fecha.zip, replacing an existing file, then
        /// opens it with the password set on the C1ZipFile. It extracts the first entry as
        /// routeId_fecha.a and deletes the zip.
        /// </summary>
        protected virtual string EnviarBaseMovil(byte[] file, string routeId, string fecha) {
            try {

                var zipFile = new C1.C1Zip.C1ZipFile();
                zipFile.Password = "ZIP_PASSWORD_PLACEHOLDER";
                string strZip = Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/dbs/IN/" + routeId + "_" + fecha + ".zip");
                System.IO.FileStream fs = new FileStream(strZip, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite);
                fs.Write(file, 0, file.Length);
                fs.Close();
                zipFile.Open(strZip);
                zipFile.Entries.Extract(0, Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/dbs/IN/" + routeId + "_" + fecha + ".a"));
                System.IO.File.Delete(Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/dbs/IN/" + routeId + "_" + fecha + ".zip"));
                // Failures return "ERR_WS: " plus the message instead of throwing, so the client
                // must check that prefix rather than "EXITO".
                return "EXITO: Archivo " + routeId + "_" + fecha + ".a enviado";
            } catch (Exception x) {
                return "ERR_WS: " + x.Message;
            }
        }


        protected virtual string ObtenerCredito(string routeId, string customerId) {
            return null;
        }

        protected virtual byte[] ConsultarCuentas(string fechaInicio, string fechaFin, string slpCode, string routeId, string userId) {

            return null;
        }

        /// <summary>
        /// Applies cancel flags to several documents in one transaction. It returns
        /// "count|MSG|Proceso exitoso" when all updates succeed, or "count|ERR|document|message"
        /// after rolling everything back.
        /// </summary>
        protected virtual string ValidarEstadoDocs(string[] docs) {
            StringBuilder strSql = new StringBuilder();
            // Begin returns a transaction handle; the same handle indexes DBManager, is passed to
            // each ExecuteUpdate, and is used for Commit or Rollback.
            int strTrans = ((Cytenor.Data.DBManager)DBManager).Transaction.Begin();
            string docActual = string.Empty;
            long cambios = 0;
            try {
                ((Cytenor.Data.DBManager)DBManager)[strTrans].CreateCommand().CommandTimeout = 120;
                foreach (string d in docs) {
                    // Fields: [0] table, [1] doc_num, [2] series, [3] serie_type, [4] canceled
                    // flag. For example, "t_invoice|15|A|IN|Y" sets canceled 'Y' on t_invoice rows
                    // with doc_num 15, series 'A' and serie_type 'IN'. A record with fewer than
                    // five fields throws and rolls back every update.
                    string[] doc = d.Split('|');
                    docActual = d;
                    strSql.Length = 0;
                    strSql.Append("update " + ValidarIdentificadorSql(doc[0]) + " ");
                    strSql.Append("set canceled = '" + EscaparSql(doc[4]) + "' ");
                    strSql.Append(" where doc_num = " + ValidarNumeroSql(doc[1]) + " ");
                    strSql.Append(" and series = '" + EscaparSql(doc[2]) + "' ");
                    strSql.Append(" and serie_type = '" + EscaparSql(doc[3]) + "' ");
                    // cambios adds up the affected rows of each update; a document matching no row
                    // adds 0 and does not stop the loop.
                    cambios += DBManager.ExecuteUpdate(strSql.ToString(), strTrans);
                }
                ((Cytenor.Data.DBManager)DBManager).Transaction.Commit(strTrans);
                return string.Format("{0}|MSG|Proceso exitoso", cambios);
            } catch (Exception x) {
                ((Cytenor.Data.DBManager)DBManager).Transaction.Rollback(strTrans);
                // On error, the count reflects updates that were rolled back, and docActual is the
                // raw record that was being processed, e.g. "2|ERR|t_x|5|A|IN|Y|message".
                return string.Format("{0}|ERR|{1}|{2}", cambios, docActual, x.Message);
            }
        }


        /// <summary>
        /// Records the end of day for the route and date. If T_ENDDAY_X_ROUTE already has that row,
        /// only regdate is refreshed and the totals sent now are not stored; otherwise a row with
        /// the invoice, order and receipt totals is inserted.
        /// </summary>
        protected virtual string NotificarFinDia(string ruta, int fechaAnio, int fechaMes, int fechaDia, int totalFac, int totalPed, int totalTrasladosRec) {
            StringBuilder strSql = new StringBuilder();
            int strTrans = ((Cytenor.Data.DBManager)this.DBManager).Transaction.Begin();
            try {
                ((Cytenor.Data.DBManager)DBManager)[strTrans].CreateCommand().CommandTimeout = 120;
                strSql.Append(" IF EXISTS (select 1 from T_ENDDAY_X_ROUTE ");
                strSql.Append(" where route_id = '" + EscaparSql(ruta) + "' and ");
                strSql.Append(" date_ended = #STRING_TO_DATE#('" + Convert.ToString(fechaDia).PadLeft(2, Convert.ToChar("0")) + "-" + Convert.ToString(fechaMes).PadLeft(2, Convert.ToChar("0")) + "-" + fechaAnio.ToString() + "',#string_to_date_format#) ) ");
                strSql.Append(" BEGIN ");
                strSql.Append(" update  T_ENDDAY_X_ROUTE set regdate=getdate() ");
                strSql.Append(" where route_id = '" + EscaparSql(ruta) + "' and ");
                strSql.Append(" date_ended = #STRING_TO_DATE#('" + Convert.ToString(fechaDia).PadLeft(2, Convert.ToChar("0")) + "-" + Convert.ToString(fechaMes).PadLeft(2, Convert.ToChar("0")) + "-" + fechaAnio.ToString() + "',#string_to_date_format#)  ");
                strSql.Append(" END ");
                strSql.Append(" ELSE ");
                strSql.Append(" BEGIN ");
                strSql.Append(" insert into  ");
                strSql.Append("T_ENDDAY_X_ROUTE (ROUTE_ID, DATE_ENDED, TOTAL_INVOICES, TOTAL_SALESORD, TOTAL_INVRECEIPTS) values ");
                strSql.Append(" ('" + EscaparSql(ruta) + "', ");
                strSql.Append("#STRING_TO_DATE#('" + Convert.ToString(fechaDia).PadLeft(2, Convert.ToChar("0")) + "-" + Convert.ToString(fechaMes).PadLeft(2, Convert.ToChar("0")) + "-" + fechaAnio.ToString() + "',#string_to_date_format#) , ");
                strSql.Append(totalFac.ToString() + ", ");
                strSql.Append(totalPed.ToString() + ", ");
                strSql.Append(totalTrasladosRec.ToString() + ") ");
                strSql.Append(" END ");

                // Both paths commit; the reply is MSG when at least one row was affected and ERR
                // otherwise.
                if ((this.DBManager.ExecuteUpdate(strSql.ToString(), -1) > 0)) {
                    ((Cytenor.Data.DBManager)DBManager).Transaction.Commit(strTrans);
                    return "MSG|Proceso exitoso";
                }
                ((Cytenor.Data.DBManager)DBManager).Transaction.Commit(strTrans);
                return "ERR|no se logró insertar ";
            } catch (Exception x) {
                ((Cytenor.Data.DBManager)this.DBManager).Transaction.Rollback(strTrans);
                return "ERR|" + x.Message;
            }
        }

        protected virtual string EnviarImagenesCliente(string customer, byte[] img1, byte[] img2, byte[] img3) {

            return null;
        }

        /// <summary>
        /// Saves one product image per doc entry, route and item per day. It stores the file as
        /// JPEG under ctrimgs, records its path in t_image_x_item and returns that path.
        /// </summary>
        protected virtual string EnviarImagenProducto(string docEntry, string routeId, string company, string item, byte[] img) {
            try {
                string basepath = Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/ctrimgs");
                if (!System.IO.Directory.Exists(basepath))
                    System.IO.Directory.CreateDirectory(basepath);

                // Looks for an image already recorded today for this doc entry, route and item.
                // Today is written as an eight-digit year-month-day string that CAST turns into a
                // date.
                string path = DBManager.GetString("select imagen from t_image_x_item where doc_entry = " + ValidarNumeroSql(docEntry) +
                    " and route_id = '" + EscaparSql(routeId) + "' and item_id = '" + EscaparSql(item) + "' AND CAST(create_date as DATE) = CAST('" + DateTime.Now.Year.ToString() +
                    DateTime.Now.Month.ToString().PadLeft(2, '0') + DateTime.Now.Day.ToString().PadLeft(2, '0') + "' AS DATE)");

                // Only the first image per day is saved; later calls, or a null img, return null
                // without writing anything.
                if (string.IsNullOrEmpty(path) && img != null) {
                    var filepath = Path.Combine(basepath, string.Format("{0:ddMMyyyy}_{1}_{2}_{3}.jpg", DateTime.Now, item, docEntry, routeId));
                    // The bytes are decoded as an image and re-encoded as JPEG, so bytes that are
                    // not an image throw and return "ERR: " plus the message.
                    using (var _img = System.Drawing.Image.FromStream(new System.IO.MemoryStream(img)))
                        _img.Save(filepath, System.Drawing.Imaging.ImageFormat.Jpeg);

                    DBManager.ExecuteInsert("insert into t_image_x_item (doc_entry, company, route_id, item_id, imagen) values ("
                    + ValidarNumeroSql(docEntry) + ", '" + EscaparSql(company) + "', '" + EscaparSql(routeId) + "', '" + EscaparSql(item) + "', '" + EscaparSql(filepath) + "')");
                    // Returns the saved path on success, null when nothing was saved, and "ERR: "
                    // plus a message on failure, so callers must handle three outcomes.
                    return filepath;
                }
                return null;

            } catch (Exception x) {
                return "ERR: " + x.Message;
            }
        }
        protected virtual string ObtenerInventarioDetallado(string idArticulo, string routeId) {
            return null;
        }
        /// <summary>
        /// Returns a compressed DataSet with the ERP invoice header (t_invoice) and its lines
        /// (t_invoice_row), or null when anything fails.
        /// </summary>
        protected virtual byte[] ObtenerInformacionFacturaErp(string serieId, string serieType, string routeId, string userId) {
            try {
                var ds = new System.Data.DataSet("NewDataSet");

                StringBuilder queryString = new StringBuilder();
                queryString.Append(" SELECT doc_entry, doc_num, series, slp_code, system_company_id, address, card_code, card_name, doc_total, doc_status");
                queryString.Append(" from " + TablaFacturasErp() + " ");
                // serieId is matched against doc_num and serieType against series; both must pass
                // ValidarNumeroSql, since they are placed unquoted.
                queryString.Append(" where doc_num = " + ValidarNumeroSql(serieId) + " and series = " + ValidarNumeroSql(serieType));

                DataTable dt = DBManager.GetDatatable(queryString.ToString(), false, "t_invoice");

                if (dt == null) return null;

                ds.Tables.Add(dt);

                queryString.Length = 0;
                queryString.Append(" SELECT doc_entry, line_num, system_company_id, item_code, description, quantity, price, line_total, whs_code, slp_code, vat_sum, acct_code");
                queryString.Append(" from " + TablaFacturasErp() + "_row");
                // Lines are read for the doc_entry of the first header row. With no header row,
                // Rows[0] throws and the method returns null.
                queryString.Append(String.Format(" where doc_entry = {0}", dt.Rows[0]["doc_entry"]));

                ds.Tables.Add(DBManager.GetDatatable(queryString.ToString(), false, "t_invoice_row"));

                return zip_ds(ds, routeId, userId);
            } catch (Exception) {

                // Every error, including a non-numeric id, yields null instead of a message.
                return null;
            }
        }

        /// <summary>
        /// Name of the ERP invoice table; the line table is this name followed by _row.
        /// </summary>
        private string TablaFacturasErp() {
            return "t_invoice_erp";
        }

        /// <summary>
        /// Checks whether each document the client lists exists on the server. It returns a
        /// compressed t_validation_document table with status Y or N per document, or null on any
        /// error.
        /// </summary>
        protected virtual byte[] ObtenerValidacionDeDocumentos(string[] dtValidacionDocumento, string routeId, string userId) {

            try {
                var ds = new System.Data.DataSet("NewDataSet");

                var dt = new DataTable() { TableName = "t_validation_document" };

                dt.Columns.Add("route_id", typeof(string));
                dt.Columns.Add("table_id", typeof(string));
                dt.Columns.Add("system_company_id", typeof(string));
                dt.Columns.Add("doc_num", typeof(string));
                dt.Columns.Add("series", typeof(string));
                dt.Columns.Add("serie_type", typeof(string));
                dt.Columns.Add("status", typeof(string));
                dt.Columns.Add("local", typeof(string));

                foreach (string doc in dtValidacionDocumento) {

                    string[] documento = doc.Split('|');

                    // Each record has seven '|' fields, mapped to table_id, system_company_id,
                    // doc_num, series, serie_type, status and local; route_id stays null. A record
                    // with fewer fields throws, and the whole call returns null.
                    dt.Rows.Add(null, documento[0], documento[1], documento[2], documento[3], documento[4], documento[5], documento[6]);
                }

                foreach (DataRow dr in dt.Rows) {
                    StringBuilder queryString = new StringBuilder();
                    queryString.Append("Select * from ");
                    // table_id must pass ValidarIdentificadorSql; a null value, turned into null
                    // by ?., is rejected as well.
                    queryString.Append(ValidarIdentificadorSql(dr["table_id"]?.ToString()));
                    queryString.Append(" where doc_num='" + EscaparSql(dr["doc_num"]?.ToString()) + "'");
                    queryString.Append(" and series='" + EscaparSql(dr["series"]?.ToString()) + "'");
                    queryString.Append(" and serie_type='" + EscaparSql(dr["serie_type"]?.ToString()) + "'");
                    queryString.Append(" and system_company_id='" + EscaparSql(dr["system_company_id"]?.ToString()) + "'");

                    DataTable result = DBManager.GetDatatable(queryString.ToString(), true, "my_table");
                    if (result.Rows.Count > 0) {
                        // The status and local values sent by the client are overwritten: status
                        // is Y when the table has the document and N otherwise, and local is
                        // always N.
                        dr["status"] = "Y";
                    } else {
                        dr["status"] = "N";
                    }

                    dr["local"] = "N";
                }

                ds.Tables.Add(dt);

                return zip_ds(ds, routeId, userId);


            } catch (Exception) {

                return null;
            }

        }

        /// <summary>
        /// Builds t_item_x_warehouse from esfa_producto_x_ubicacion for the given warehouse and
        /// location, keeping only parts priced in the current IdListaPrecios. The name matches the
        /// table that ObtenerInventarioPreventa renames to t_inventario_central.
        /// </summary>
        protected override DataTable ObtenerProductosPorBodega(string bodega, string ubicacion, string usuario, string ruta, string empresa) {

            DataTable dt = null;

            try {
                var strSql = new System.Text.StringBuilder();

                // on_hand and initial_on_hand both take stock.qty, and the other quantities are
                // fixed at '0'. DISTINCT collapses the repeated rows produced when a part has
                // several price rows.
                strSql.Append(" SELECT DISTINCT stock.part_id AS 'item_id', '" + bodega + "' AS 'warehouse_id', '" + ubicacion + "' AS 'location_id',");
                strSql.Append(" stock.qty AS 'on_hand', '0' AS 'is_commited', '0' AS 'counted', '" + usuario + "' AS 'user_id', ");
                strSql.Append(" '0' AS 'on_order', '0' AS 'on_hand2', '0' AS 'is_commited2', stock.qty AS 'initial_on_hand'");
                strSql.Append(" FROM " + DBManager.GetUserDB(empresa) + ".esfa_producto_x_ubicacion stock,");
                strSql.Append(" " + DBManager.GetUserDB(empresa) + ".esfa_discount_price_date ListaDePrecios ");
                strSql.Append(" WHERE  (stock.part_id = ListaDePrecios.part_id)");
                strSql.Append(" AND  (ListaDePrecios.discount_code = '" + IdListaPrecios + "')");
                strSql.Append(" AND  (stock.location_id = '" + ubicacion + "')");
                strSql.Append(" AND  (stock.warehouse_id = '" + bodega + "')");

                // Errors are written to the console and rethrown unchanged, so callers still see
                // them.
                dt = DBManager.GetDatatable(strSql.ToString(), false, "t_item_x_warehouse");


            } catch (Exception e) {

                Console.WriteLine(e.Message);
                throw;
            }

            return dt;
        }

        /// <summary>
        /// Loads the ERP sale orders and their lines for the route's customers into dsData, and
        /// reports the outcome in dr as MSG or ERR instead of throwing.
        /// </summary>
        protected override void get_sale_orders(string strRouteId, ref DataSet dsData, DataRow dr) {

            try {
                System.Text.StringBuilder strSql = new System.Text.StringBuilder();
                strSql.Append(" select b.doc_entry, #trim#(b.system_company_Id) system_company_Id, b.doc_num,  ");
                strSql.Append(" b.doc_type, b.canceled, ");
                strSql.Append(" b.printed, b.object_type, b.doc_date,  ");
                strSql.Append(" b.doc_due_date, #trim#(b.card_code) card_code, b.card_name,  ");
                strSql.Append(" b.address, b.vat_sum, b.vat_sum_fc,  ");
                strSql.Append(" b.disc_percent, b.disc_sum, b.disc_sum_fc,  ");
                strSql.Append(" #trim#(b.doc_curr) doc_curr, b.doc_rate, b.doc_total, ");
                strSql.Append(" b.doc_total_fc, b.paid_to_date, b.paid_fc, ");
                strSql.Append(" b.ref1, 'ERP' as ref2, b.comments, ");
                strSql.Append(" b.doc_time, #trim#(b.slp_code) slp_code, ");
                strSql.Append(" b.confirmed, b.create_date, #trim#(b.series) series, ");
                strSql.Append(" b.tax_date, b.address2, b.paid_sum, ");
                strSql.Append(" b.paid_sum_fc, b.update_date, ");
                strSql.Append(" b.vat_date, b.cancel_date, b.doc_status, 'N' as sync, 'IN' as serie_type ");
                strSql.Append(" from t_sale_order_erp b ");
                // Orders are limited to customers assigned to the route in t_customers_x_t_route
                // and not canceled. The line query repeats the same filter, so the lines sent
                // match the headers sent.
                strSql.Append(" where  card_code in ( ");
                strSql.Append(" select distinct a.customer_id from t_customers_x_t_route a ");
                strSql.Append(" where a.route_id = '" + EscaparSql(strRouteId) + "') ");
                strSql.Append(" and   b.canceled= 'N' ");

                // If this header query succeeds but the line query fails, dsData keeps
                // t_sale_order while dr reports ERR; ObtenerPaquete then drops that DataSet.
                dsData.Tables.Add(DBManager.GetDatatable(strSql.ToString(), false, "t_sale_order"));


                strSql.Length = 0;
                strSql.Append(" select b.line_num, #trim#(b.system_company_Id) system_company_Id, b.doc_entry,  ");
                strSql.Append(" b.target_type, b.target_entry, b.base_ref, ");
                strSql.Append(" b.base_type, b.base_entry, b.base_line,  ");
                strSql.Append(" b.line_status,  #trim#(b.item_code)  item_code, b.description,  ");
                strSql.Append(" b.quantity, b.ship_date, b.open_qty,  ");
                strSql.Append(" b.price, #trim#(b.currency) currency, b.rate,  ");
                strSql.Append(" b.disc_prcnt, b.line_total, b.total_frgn, ");
                strSql.Append(" b.open_sum, b.open_sum_fc, #trim#(b.whs_code) whs_code,  ");
                strSql.Append(" #trim#(b.slp_code) slp_code, b.commission, b.tax_status, ");
                strSql.Append(" b.tax_type, #trim#(b.tax_code) tax_code, b.vat_sum, b.vat_sum_frgn, b.base_qty, b.acct_code ");
                strSql.Append(" from t_sale_order_erp_row b ");
                strSql.Append(" where doc_entry  in ( ");
                strSql.Append(" select doc_entry from  t_sale_order_erp b where  card_code in ( ");
                strSql.Append(" select distinct a.customer_id ");
                strSql.Append(" from t_customers_x_t_route a ");
                strSql.Append(" where a.route_id = '" + EscaparSql(strRouteId) + "') ");
                strSql.Append(" and   b.canceled= 'N' )");

                dsData.Tables.Add(DBManager.GetDatatable(strSql.ToString(), false, "t_sale_order_row"));

                // dr may be null; in that case neither success nor failure is reported, and errors
                // are swallowed.
                if (dr != null) {
                    dr["result_type"] = "MSG";
                    dr["description"] = "Proceso exitoso";
                    dr["date"] = DateTime.Now;
                }
            } catch (Exception ex) {
                if (dr != null) {
                    dr["result_type"] = "ERR";
                    dr["description"] = ex.Message;
                    dr["date"] = DateTime.Now;
                }
            }
        }

        /// <summary>
        /// Adds every row of V_BOM and V_BOM_ROW as t_bill_of_material and t_bill_of_material_row;
        /// errors are rethrown with the wsBOM: prefix and only the message.
        /// </summary>
        protected void get_bill_of_materials(ref DataSet dsData) {
            try {
                System.Text.StringBuilder strSql = new System.Text.StringBuilder();
                strSql.Append("select * from [V_BOM]");
                dsData.Tables.Add(DBManager.GetDatatable(strSql.ToString(), false, "t_bill_of_material"));

                strSql.Length = 0;
                strSql.Append("select * from [V_BOM_ROW]");
                dsData.Tables.Add(DBManager.GetDatatable(strSql.ToString(), false, "t_bill_of_material_row"));
            } catch (Exception x) {
                throw new Exception("wsBOM: " + x.Message);
            }
        }

        /// <summary>
        /// Returns V_EQUIPMENT_CARD rows whose customer is assigned to the route; errors are
        /// rethrown with the wsEqptCrd: prefix.
        /// </summary>
        protected DataTable get_equipment_card(string strRouteId) {
            try {
                System.Text.StringBuilder strSql = new System.Text.StringBuilder();
                strSql.Append("select * from [V_EQUIPMENT_CARD] where customer in (select distinct a.customer_id from t_customers_x_t_route a where a.route_id = '" + EscaparSql(strRouteId) + "') ");

                return DBManager.GetDatatable(strSql.ToString(), false, "t_equipment_card");
            } catch (Exception x) {
                throw new Exception("wsEqptCrd: " + x.Message);
            }
        }

        /// <summary>
        /// Returns activities that are not closed ('Y') for customers of the route; errors are
        /// rethrown with the wsACTIVITY: prefix.
        /// </summary>
        protected DataTable get_activities(string strRouteId) {
            try {
                System.Text.StringBuilder strSql = new System.Text.StringBuilder();
                strSql.Append("select * from [V_ACTIVITY] where closed <> 'Y' and card_code in (select distinct a.customer_id from t_customers_x_t_route a where a.route_id = '" + EscaparSql(strRouteId) + "') ");

                return DBManager.GetDatatable(strSql.ToString(), false, "t_activity");
            } catch (Exception x) {
                throw new Exception("wsACTIVITY: " + x.Message);
            }
        }

        /// <summary>
        /// Returns the stored addresses, with coordinates and salesperson, of the route's
        /// customers; errors are rethrown with the wsAddrXCust: prefix.
        /// </summary>
        protected DataTable get_address_x_customer(string strRouteId) {
            try {
                System.Text.StringBuilder strSql = new System.Text.StringBuilder();
                strSql.Append("select system_company_id, customer_id, name, Address, zone,group_id, level_id, zip_code, latitude, longitude, slp_code from t_address_x_customer where customer_id in (select distinct a.customer_id from t_customers_x_t_route a where a.route_id = '" + EscaparSql(strRouteId) + "') ");

                return DBManager.GetDatatable(strSql.ToString(), false, "t_address_x_customer");
            } catch (Exception x) {
                throw new Exception("wsAddrXCust: " + x.Message);
            }
        }

        /// <summary>
        /// Doubles single quotes so the value can sit inside a quoted SQL literal: a'b becomes
        /// a''b. Null stays null, and concatenating it between quotes gives the empty literal ''.
        /// </summary>
        private static string EscaparSql(string valor) {
            return valor == null ? null : valor.Replace("'", "''");
        }

        /// <summary>
        /// Accepts only text that long.TryParse reads as an integer with the invariant culture, and
        /// returns the original string unchanged. For example, "-5" and " 12" pass as written,
        /// while "1.5" or "" throw.
        /// </summary>
        private static string ValidarNumeroSql(string valor) {
            long numero;
            if (!long.TryParse(valor, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out numero))
                throw new Exception("Valor numerico no valido: " + valor);
            return valor;
        }

        /// <summary>
        /// Allows only letters, digits, underscore, dot and square brackets. dbo.[t_invoice]
        /// passes, while a name with a space, quote or semicolon throws; null also throws.
        /// </summary>
        private static string ValidarIdentificadorSql(string valor) {
            if (valor == null || !System.Text.RegularExpressions.Regex.IsMatch(valor, @"^[A-Za-z0-9_\.\[\]]+$"))
                throw new Exception("Identificador no valido: " + valor);
            return valor;
        }

        /// <summary>
        /// Returns true for null or empty text, or when none of &amp; | &lt; &gt; ^ " % CR LF
        /// appear; enviar_impresion applies it to each value placed in the cmd.exe arguments.
        /// </summary>
        private static bool EsArgumentoDeComandoSeguro(string valor) {
            return string.IsNullOrEmpty(valor) || valor.IndexOfAny(new[] { '&', '|', '<', '>', '^', '"', '%', '\r', '\n' }) < 0;
        }


        #endregion
    }
}
