/*
 * Answers mobile sales devices by overriding hooks of an inherited web service. The main path is
 * ObtenerPaquete. It unpacks the uploaded dataset and checks the device and its licence. It then
 * loads route values into inherited properties and builds one outgoing dataset per preset the
 * device asked for, logging each outcome in a shared result table. The query helpers here
 * (serials, stock, product fields, print formats) read those inherited properties, such as IdRuta,
 * IdBodega, IdEmpresa and IdListaPrecios, so they depend on ObtenerPaquete having set them earlier
 * in the request. Serial and stock lookups use route-specific tables when t_series_x_route has
 * rows for the route, and company tables otherwise. Replies leave through zip_ds as
 * gzip-compressed XML, and most failures come back as ERR result rows rather than as thrown
 * exceptions.
 */
using System;
using System.Linq;
using System.Web.Services;
using System.Data;
using System.Text;
using Cytenor.Data;
using System.Web.Security;
using System.Web;
using System.Configuration;
using System.IO;
using System.Drawing.Drawing2D;
using System.Web.UI.WebControls;
using C1.C1Zip;
using System.Web.Services.Protocols;
using System.Threading;
using System.Globalization;
using EsfaServicio.Criptografia;
using System.IO.Compression;
using Cytenor.Application.eSFA.Data;

namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// Published as an ASMX web service bound to WS-I Basic Profile 1.1, and ToolboxItem(false)
    /// keeps the class out of the designer toolbox. Most of its behaviour comes from the base
    /// class, which calls the overrides below.
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3Cr : EsfaServicio.WebServices.WsEsfaMobile4_1Cr
    {
        /// <summary>
        /// Package id taken by ObtenerInventarioPreventa from the text after the '|' and read by
        /// ObtenerCamposParaInventarioPreVenta. It is an instance field, so it holds only the value
        /// from the current call and must be set before anything asks for the pre-sale inventory
        /// fields.
        /// </summary>
        string _packageId;

        /// <summary>
        /// Doubles every single quote so the value can sit inside a single-quoted SQL literal, e.g.
        /// O'Neil becomes O''Neil. A null stays null, and both string.Format and string
        /// concatenation render a null as empty text.
        /// </summary>
        private static string EscaparLiteral(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }

        /// <summary>
        /// Parses the text as a long in the invariant culture and prints it back, so only a plain
        /// integer reaches unquoted SQL. For example, " 0042 " becomes "42", since
        /// NumberStyles.Integer allows surrounding spaces and a sign. Non-numeric text throws
        /// FormatException, null throws ArgumentNullException, and values beyond the long range
        /// throw OverflowException.
        /// </summary>
        private static string LiteralNumerico(string valor)
        {
            return long.Parse(valor, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Returns the serial numbers a route may carry, with columns item_id, serie_num,
        /// system_company_id and status. If the route has its own rows in t_series_x_route, those
        /// rows are returned. Otherwise the method looks up free serials ('F') in T_SERIES_X_ITEM
        /// for the route's warehouses and companies.
        /// </summary>
        protected override DataTable ObtenerSeriesPorBodega(string strIdBodega, string strIdEmpresa)
        {
            // This probe only checks whether the route has rows. IdRuta is an inherited property
            // set in ObtenerPaquete, not the strIdBodega argument.
            string sqlSeriesEnRuta = string.Format("select route_id from t_series_x_route where route_id='{0}'", EscaparLiteral(IdRuta));
            string routeTblName = "series_route";
            string commRoute = "eSFa";
            string roueTableNameInDb = "T_SERIES_X_ROUTE";
            // The three strings go by ref because the DBManager overload requires it. Only the
            // first table of the returned dataset is used.
            DataSet dsLocation = DBManager.GetDataset(sqlSeriesEnRuta, ref routeTblName, ref commRoute, ref roueTableNameInDb);
            if (dsLocation.Tables[0].Rows.Count > 0)
            {
                // Reads the same route table again, selecting a constant 'F' as status so the
                // result has the same four columns as the fallback query below.
                sqlSeriesEnRuta = string.Format("Select item_id,serie_num,system_company_id,'F' as status from t_series_x_route where route_id = '{0}'", EscaparLiteral(IdRuta));
                string itemInRuta = "T_SERIES_X_ITEM";
                // Copy() gives a table detached from the dataset it was loaded into, so it can be
                // returned or added to another dataset on its own.
                DataTable dt = DBManager.GetDataset(sqlSeriesEnRuta, ref routeTblName, ref itemInRuta, ref itemInRuta).Tables[0].Copy();
                return dt;
            }

            // The fallback builds a '$'-joined list of warehouses, which is later split into the
            // IN list.
            StringBuilder sbWarehouse = new StringBuilder();

            // Schema prefix for the company's database, placed in front of T_SERIES_X_ITEM below.
            string userDb = DBManager.GetUserDB(strIdEmpresa);
            // Each route warehouse code is followed by '$', and the caller's warehouse is appended
            // last without one. For example, route warehouses B1 and B2 plus B9 give "B1$B2$B9",
            // which splits into three codes with no empty entry.
            foreach (DataRow row in DBManager.GetDatatable(ObtenerBodegasDeLaRuta(IdRuta, strIdEmpresa), false, "my_table").Rows)
            {
                sbWarehouse.Append(row["whs_code"]);
                sbWarehouse.Append("$");
            }
            sbWarehouse.Append(strIdBodega);

            StringBuilder scb = new StringBuilder();
            // Each company id is followed by '$', so the split has a trailing empty entry. For
            // example, "C1$C2$" splits into "C1", "C2" and "".
            foreach (DataRow row in ObtenerEmpresasPorRuta(IdRuta, strIdEmpresa).Rows)
            {
                scb.Append(row["SYSTEM_COMPANY_ID"]);
                scb.Append("$");
            }
            // The builder comes from DBManager.Query, and the parameterless GetDatatable call
            // below takes no query text. No other query should be built on DBManager between the
            // two calls.
            QueryBuilder queryBuilder = DBManager.Query;
            queryBuilder.Select("sxi.item_id")
                .Select("sxi.serie_num")
                .Select("sxi.system_company_id")
                .Select("sxi.status")
                .WhereIn("sxi.system_company_id", scb.ToString().Split('$'))
                .WhereIn("sxi.warehouse_id", sbWarehouse.ToString().Split('$'))
                .Where("sxi.status", QueryBuilder.RelOps.Equals, "F")
                .From(userDb + ".T_SERIES_X_ITEM", "sxi");

            return DBManager.GetDatatable();
        }
        /// <summary>
        /// Returns stock rows shaped like t_item_x_warehouse for one warehouse. Routes that have
        /// rows in t_series_x_route read the per-route stock table. Other routes read company stock
        /// by location. In both branches only items present in the current price list
        /// IdListaPrecios are kept, and the commitment, count and order columns are filled with
        /// constant '0'.
        /// </summary>
        protected override DataTable ObtenerProductosPorBodega(string bodega, string ubicacion, string usuario, string ruta, string empresa)
        {
            // A separate DBManager instance, used only by the fallback branch, whose Query builder
            // and parameterless GetDatatable work as a pair.
            Cytenor.Application.eSFA.Data.DBManager dba = new Cytenor.Application.eSFA.Data.DBManager();
            DataTable toReturn = null;
            try
            {
                // Same existence probe as in ObtenerSeriesPorBodega, but driven by the ruta
                // argument rather than IdRuta.
                string sqlSeriesEnRuta = string.Format("select route_id from t_series_x_route where route_id='{0}'", EscaparLiteral(ruta));
                string routeTblName = "series_route";
                string commRoute = "eSFa";
                string roueTableNameInDb = "T_SERIES_X_ROUTE";
                DataSet dsLocation = DBManager.GetDataset(sqlSeriesEnRuta, ref routeTblName, ref commRoute, ref roueTableNameInDb);
                if (dsLocation.Tables[0].Rows.Count > 0)
                {
                    StringBuilder strSql = new StringBuilder();

                    // The warehouse and user are emitted as escaped string literals, and
                    // location_id is fixed to '0' to match the stock.location = '0' filter below.
                    strSql.Append(" SELECT stock.item_id AS 'item_id', '" + EscaparLiteral(bodega) + "' AS 'warehouse_id', '0' AS 'location_id', ");
                    strSql.Append(" stock.qty AS 'on_hand', '0' AS 'is_commited', '0' AS 'counted', '" + EscaparLiteral(usuario) + "' AS 'user_id', ");
                    strSql.Append(" '0' AS 'on_order', '0' AS 'on_hand2', '0' AS 'is_commited2' ");

                    strSql.Append(" FROM dbo.esfa_producto_x_ubicacion_x_ruta stock, ");
                    // The price list table is named by a three-part name in a fixed database, not
                    // in the company schema used by the fallback branch.
                    strSql.Append(" esfa_interface_rutas_telefonica.dbo.esfa_discount_price_date ListaDePrecios");
                    strSql.Append(" WHERE  (stock.item_id = ListaDePrecios.part_id)   ");
                    // The comma join plus this equality acts as an inner join, so an item missing
                    // from the price list gets no stock row.
                    strSql.Append(" AND  (ListaDePrecios.discount_code = '" + EscaparLiteral(IdListaPrecios) + "')  ");
                    strSql.Append(" AND  (stock.location = '0')  ");
                    strSql.Append(" AND  (stock.warehouse_id = '" + EscaparLiteral(bodega) + "')");
                    strSql.Append(" AND  (stock.route_id = '" + EscaparLiteral(ruta) + "')");
                    // The table is named t_item_x_warehouse here so that both branches return the
                    // same table name.
                    toReturn = DBManager.GetDatatable(strSql.ToString(), false, "t_item_x_warehouse");
                }
                else
                {
                    QueryBuilder query = dba.Query;
                    // SelectLiteral places the warehouse, location and user arguments into every
                    // row as constant columns, mirroring the literal columns of the route branch.
                    query.Select("stock.part_id", "item_id")
                        .SelectLiteral(bodega, "warehouse_id")
                        .SelectLiteral(ubicacion, "location_id")
                        .Select("stock.qty", "on_hand")
                        .SelectLiteral("0", "is_commited")
                        .SelectLiteral("0", "counted")
                        .SelectLiteral(usuario, "user_id")
                        .SelectLiteral("0", "on_order")
                        .SelectLiteral("0", "on_hand2")
                        .SelectLiteral("0", "is_commited2");
                    // Two From calls plus WhereFieldsEqual form the stock and price list join in
                    // the company schema. Here rows are filtered by the ubicacion argument,
                    // whereas the route branch uses the fixed '0' location and the route id.
                    query.From(DBManager.GetUserDB(empresa) + ".esfa_producto_x_ubicacion", "stock")
                        .From(DBManager.GetUserDB(empresa) + ".esfa_discount_price_date", "ListaDePrecios")
                        .WhereFieldsEqual("stock.part_id", "ListaDePrecios.part_id")
                        .Where("ListaDePrecios.discount_code", QueryBuilder.RelOps.Equals, IdListaPrecios)
                        .Where("stock.location_id", QueryBuilder.RelOps.Equals, ubicacion)
                        .Where("stock.warehouse_id", QueryBuilder.RelOps.Equals, bodega);

                    toReturn = dba.GetDatatable();
                    // The table gets the same name as in the route branch, and it is the name
                    // ObtenerInventarioPreventa looks up in the base result.
                    toReturn.TableName = "t_item_x_warehouse";
                }
            }
            catch (Exception ex)
            {
                // The message is written to the console, and then the bare throw passes the
                // original exception on with its stack trace intact.
                Console.WriteLine(ex.Message);
                throw;
            }
            return toReturn;
        }

        /// <summary>
        /// The literales argument is not used. The base method receives ",&lt;package id&gt;
        /// package_id ", e.g. ",57 package_id " when _packageId is "57", which adds a constant
        /// package_id column to each inventory row.
        /// </summary>
        protected override string ObtenerCamposParaInventarioPreVenta(string literales)
        {
            return base.ObtenerCamposParaInventarioPreVenta(string.Format(",{0} package_id ", _packageId));
        }
        /// <summary>
        /// systemCompanyId carries two values as "company|package". For "01|57", the base method
        /// gets "01" and _packageId becomes "57". On success the stock table is renamed
        /// t_inventario_central and a MSG row is added. On failure a dataset holding only an ERR
        /// row is returned instead.
        /// </summary>
        protected override DataSet ObtenerInventarioPreventa(string systemCompanyId
            , string warehouse
            , string strProductId
            , string strFamilyId
            , string strBrandId
            , string strFlavorId
            , string strProductDsc
            , string strRouteId
            , string strUserId
            , string strPassword
            , string strHhId
            , string strSystemCompanyId)
        {
            // If the text has no '|', toSplit[1] throws IndexOutOfRangeException on the next line.
            // That line is outside the try, so the exception reaches the caller instead of
            // becoming an ERR row.
            string[] toSplit = systemCompanyId.Split(Convert.ToChar("|"));

            // This must happen before the base call, because ObtenerCamposParaInventarioPreVenta
            // reads _packageId.
            _packageId = toSplit[1];

            try
            {
                DataSet toReturn = base.ObtenerInventarioPreventa(toSplit[0], warehouse, strProductId, strFamilyId
                    , strBrandId, strFlavorId, strProductDsc, strRouteId, strUserId, strPassword, strHhId
                    , strSystemCompanyId);
                // If the base result has no t_item_x_warehouse table, the indexer yields null. The
                // resulting NullReferenceException is caught below and returned as an ERR row.
                toReturn.Tables["t_item_x_warehouse"].TableName = "t_inventario_central";
                // CreateDtResult is inherited, and the assignments below assume it has the
                // result_type, description, package_id and date columns.
                DataTable dtPackageResult = CreateDtResult();
                DataRow newRow = dtPackageResult.NewRow();
                newRow["result_type"] = "MSG";
                newRow["description"] = "Se Envio Inventario Preventa a " + strHhId;
                newRow["package_id"] = toSplit[1];
                newRow["date"] = DateTime.Now;
                dtPackageResult.Rows.Add(newRow);

                toReturn.Tables.Add(dtPackageResult);

                return toReturn;
            }
            catch (Exception ex)
            {
                // The error path returns a fresh dataset that holds only the result table. It
                // still carries the package id, so the caller can tell which package failed.
                DataTable dtPackageResult = CreateDtResult();
                DataSet result = new DataSet();
                DataRow newRow = dtPackageResult.NewRow();
                newRow["result_type"] = "ERR";
                newRow["description"] = ex.Message;
                newRow["package_id"] = toSplit[1];
                newRow["date"] = DateTime.Now;
                dtPackageResult.Rows.Add(newRow);
                result.Tables.Add(dtPackageResult);
                return result;
            }
        }

        /// <summary>
        /// Extends the base product column list with a serial flag computed per product. The
        /// subquery yields 'Y' when at least one free ('F') serial of that product exists in
        /// IdBodega for the route's companies, and isnull turns a missing row into 'N'.
        /// </summary>
        protected override string ObtenerCamposDeProducto()
        {
            StringBuilder strBuilder = new StringBuilder(base.ObtenerCamposDeProducto());
            StringBuilder sbWarehouse = new StringBuilder();
            string userDb = DBManager.GetUserDB(IdEmpresa);

            // Only the current warehouse goes in here, and since there is no '$' the split below
            // yields exactly one code.
            sbWarehouse.Append(IdBodega);

            StringBuilder sbScb = new StringBuilder();
            // The company list is built as in ObtenerSeriesPorBodega, so its split also ends with
            // an empty entry.
            foreach (DataRow row in ObtenerEmpresasPorRuta(IdRuta, IdEmpresa).Rows)
            {
                sbScb.Append(row["SYSTEM_COMPANY_ID"]);
                sbScb.Append("$");
            }

            QueryBuilder queryReturn = DBManager.Query;
            // "{0}" is a placeholder left in the SELECT list. The AppendFormat call below fills it
            // once the query text exists.
            queryReturn.Select("{0}")
                .WhereIn("sxi.system_company_id", sbScb.ToString().Split(Convert.ToChar("$")))
                .WhereIn("sxi.warehouse_id", sbWarehouse.ToString().Split(Convert.ToChar("$")))
                .Where("sxi.status", QueryBuilder.RelOps.Equals, "F")
                .WhereFieldsEqual("sxi.ITEM_ID", "c.producto_id")
                .From(userDb + ".T_SERIES_X_ITEM", "sxi");

            StringBuilder sb = new StringBuilder();
            // The text is read back through DBManager.Query and {0} becomes Top 1 'Y' serial, so
            // the subquery returns at most one row. AppendFormat throws FormatException if the
            // query text holds any other unescaped braces.
            sb.AppendFormat(DBManager.Query.GetQueryString(), "Top 1 'Y' serial");

            strBuilder.Append(",");
            // The finished fragment looks like ",isnull((select Top 1 'Y' serial from ... where
            // ...),'N') as serial", appended after the base fields.
            strBuilder.Append("isnull((");
            strBuilder.Append(sb);
            strBuilder.Append("),'N') as serial");

            return strBuilder.ToString();
        }

        /// <summary>
        /// Passes through to the base method. If the base call throws, it instead returns the same
        /// zipped byte format carrying a single ERR row with package_id "-1".
        /// </summary>
        protected override byte[] ObtenerRutaInicialParaContadores(
            string strUserId,
            string strPassword,
            string strHhId)
        {
            try
            {
                return base.ObtenerRutaInicialParaContadores(strUserId, strPassword, strHhId);
            }
            catch (Exception ex)
            {
                DataTable dtPackageResult = CreateDtResult();
                DataSet result = new DataSet();
                DataRow newRow = dtPackageResult.NewRow();
                newRow["result_type"] = "ERR";
                newRow["description"] = ex.Message;
                newRow["package_id"] = "-1";
                newRow["date"] = DateTime.Now;
                dtPackageResult.Rows.Add(newRow);
                result.Tables.Add(dtPackageResult);
                // "ERR" takes the place of the route id in the file name. For user u1 the XML is
                // written as fu1ERR.xml and then compressed.
                return zip_ds(result, "ERR", strUserId);
            }
        }

        /// <summary>
        /// Same wrapper as ObtenerRutaInicialParaContadores: any exception from the base method
        /// becomes a zipped ERR reply with package_id "-1".
        /// </summary>
        protected override byte[] ObtenerRutaInicial(string strUserId, string strPassword, string strHhId)
        {
            try
            {
                return base.ObtenerRutaInicial(strUserId, strPassword, strHhId);
            }
            catch (Exception ex)
            {
                DataTable dtPackageResult = CreateDtResult();
                DataSet result = new DataSet();
                DataRow newRow = dtPackageResult.NewRow();
                newRow["result_type"] = "ERR";
                newRow["description"] = ex.Message;
                newRow["package_id"] = "-1";
                newRow["date"] = DateTime.Now;
                dtPackageResult.Rows.Add(newRow);
                result.Tables.Add(dtPackageResult);
                return zip_ds(result, "ERR", strUserId);
            }
        }

        /// <summary>
        /// Lists the serials recorded in gt_movbods for a requisition number. part_id and serie are
        /// renamed to item_id and serie_num, and the company, warehouse and doc entry are added as
        /// constant columns. Rows are matched on no_doc alone.
        /// </summary>
        private DataTable ObtenerSeriesPorProductoParaSolicitudDeInventario(string esquemaBd, string numeroDeRequisicion, string strIdEmpresa, string idBodega, string docEntry)
        {
            QueryBuilder query2 = DBManager.Query
                .From(esquemaBd + ".gt_movbods")
                .Where("no_doc", QueryBuilder.RelOps.Equals, numeroDeRequisicion)
                .Select("part_id", "item_id")
                .Select("serie", "serie_num")
                .SelectLiteral(strIdEmpresa, "system_company_id")
                .SelectLiteral(idBodega, "warehouse_id")
                .SelectLiteral(docEntry, "doc_entry");
            // This uses the same DBManager.Query builder and parameterless GetDatatable pairing as
            // elsewhere in the class.
            DataTable serieSolicitud = DBManager.GetDatatable();
            // The table is named to match what the device expects for inventory-list serials.
            serieSolicitud.TableName = "t_serie_x_inventory_list";
            return serieSolicitud;
        }

        /// <summary>
        /// Turns an approved stock requisition into a header table, a lines table and a serials
        /// table. The header in gt_movbode is matched by warehouse, type 'I', number and generado
        /// 'H'. A req_status of "1" builds the three tables, "0" and "2" raise coded errors, and
        /// any other status falls through to return null. Every exception is rewrapped with code 13
        /// and the label of the step that was running.
        /// </summary>
        private DataSet ObtenerRequisicionDeInventario(
            string strSerieId,
            string strLocationId,
            string strDocEntry,
            string strRouteId,
            string strReqNum,
            string strUserId,
            string strSystemCompanyId,
            string strWarehouseId,
            string docNum,
            string userName
            )
        {
            // Sets the thread culture for the rest of the request, which affects culture-sensitive
            // formatting and parsing on this thread.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            StringBuilder sbQuery = new StringBuilder();
            // paso holds the label of the last query started, and the final catch puts it into the
            // error message. It is still empty if LiteralNumerico fails before Q1.
            string paso = String.Empty;
            try
            {
                string userDb = DBManager.GetUserDB(strSystemCompanyId);
                sbQuery.Append(" select");
                sbQuery.Append(" sede,");
                sbQuery.Append(" tipo_doc,");
                // Tokens between # marks are not resolved here. They stay in the SQL text as
                // written for the DBManager call to handle.
                sbQuery.Append(" #TO_CHAR#(no_doc) as no_doc,");
                sbQuery.Append(" fecha,");
                sbQuery.Append(" status,");
                sbQuery.Append(" #trim#(customer_id) customer_id,");
                sbQuery.Append(" invoice_id,");
                sbQuery.Append(" account_id,");
                sbQuery.Append(" autorizado,");
                sbQuery.Append(" descripcion,");
                sbQuery.Append(" generado,");
                sbQuery.Append(" req_date,");
                sbQuery.Append(" #trim#(user_id) user_id,");
                sbQuery.Append(" user_name ,");
                sbQuery.Append(" req_status,");
                sbQuery.Append(" esfa_doc_num, ");
                sbQuery.Append(" esfa_series ");
                sbQuery.Append(" from ");
                sbQuery.Append(userDb);
                sbQuery.Append(".");
                sbQuery.Append("gt_movbode");
                sbQuery.Append(" where sede ='");
                sbQuery.Append(EscaparLiteral(strWarehouseId));
                sbQuery.Append("'");
                // The 'I' type and 'H' generado filters are repeated in the lines query, so header
                // and lines come from the same requisition.
                sbQuery.Append(" and tipo_doc ='I'");
                sbQuery.Append(" and no_doc = ");
                // A requisition number that is not an integer throws here, before paso is set. The
                // message then becomes "13ws_mobile:send_stock_req :" followed by the parse error.
                sbQuery.Append(LiteralNumerico(strReqNum));
                sbQuery.Append(" and generado= 'H'");
                paso = "Error en Q1 Consulta a t_gt_mobode";
                DataTable dtSolicitud = DBManager.GetDatatable(sbQuery.ToString(), false, "t_gt_mobode");

                // If several headers match, only the first row's req_status decides the outcome.
                if (dtSolicitud.Rows.Count > 0)
                {
                    // The status is compared as text, so a value such as "1.0" or " 1" matches no
                    // case and the method returns null.
                    string estadoSolicitud = dtSolicitud.Rows[0]["req_status"].ToString();
                    switch (estadoSolicitud)
                    {
                        case "1":
                            // The header is a SELECT of constants with no source table, so dt1
                            // always has one row. It carries the device's doc entry and doc
                            // number, the company and user, and fixed values: doc_type 'CA',
                            // type_document '7', times_printed 1 and sync 'N'.
                            sbQuery.Length = 0; sbQuery.Append(" select ");
                            sbQuery.Append(LiteralNumerico(strDocEntry));
                            sbQuery.Append(" doc_entry ,");
                            // The doc number goes through LiteralNumerico, so a non-integer docNum
                            // aborts with the Q1 label still in paso.
                            sbQuery.AppendFormat("{0}", LiteralNumerico(docNum));
                            sbQuery.Append(" doc_num ,");
                            sbQuery.Append(" '");
                            sbQuery.Append(EscaparLiteral(strSystemCompanyId));
                            sbQuery.Append("' system_company_id ,");
                            sbQuery.Append(" 'CA' doc_type ,");
                            sbQuery.Append(" 'N' canceled ,");
                            sbQuery.Append(" 'N' printed ,");
                            // DarFechaActual is inherited, and its text is placed directly into
                            // the SQL for both date_ and update_date.
                            sbQuery.Append(" " + DarFechaActual() + " date_ ,");
                            sbQuery.Append(" '");
                            sbQuery.Append(EscaparLiteral(strUserId));
                            sbQuery.Append("' user_id ,");
                            sbQuery.Append(" '");
                            sbQuery.Append(EscaparLiteral(userName));
                            sbQuery.Append("' user_name ,");
                            sbQuery.Append(" '");
                            sbQuery.Append(EscaparLiteral(strSerieId));
                            sbQuery.Append("' serie_id ,");
                            sbQuery.Append(" " + DarFechaActual() + " update_date ,");
                            sbQuery.Append(" null cancel_date ,");
                            sbQuery.Append(" '");
                            sbQuery.Append(EscaparLiteral(strWarehouseId));
                            sbQuery.Append("' warehouse_id ,");
                            sbQuery.Append(" '");
                            sbQuery.Append(EscaparLiteral(strLocationId));
                            sbQuery.Append("' location_id ,");
                            sbQuery.Append(" '");
                            sbQuery.Append(EscaparLiteral(strRouteId));
                            sbQuery.Append("' route_id ,");
                            sbQuery.Append(" 'N' sync ,");
                            sbQuery.Append(" '7' type_document ,");
                            sbQuery.Append(" 1 times_printed");
                            // This token closes the constant SELECT, and its final form is left to
                            // DBManager.
                            sbQuery.Append(" #FROM_DUAL#");
                            paso = "Error en Q2 Consulta a t_inventory_list";
                            DataTable dt1 = DBManager.GetDatatable(sbQuery.ToString(), false, "t_inventory_list");

                            sbQuery.Length = 0;
                            sbQuery.Append(" select");
                            sbQuery.Append(" '");
                            // The company id is trimmed here but not in the header query, so
                            // trailing spaces would make the two tables' values differ.
                            sbQuery.Append(EscaparLiteral(strSystemCompanyId.Trim()));
                            sbQuery.Append("' system_company_Id ,");
                            sbQuery.Append(LiteralNumerico(strDocEntry));
                            sbQuery.Append(" doc_entry ,");
                            // The lines join the requisition detail with the product catalogue to
                            // pick up family, flavour and brand. The state of every line is the
                            // literal 'bueno'.
                            sbQuery.Append(" #trim#(a.part_id) item_id,");
                            sbQuery.Append(" 'bueno' state,");
                            sbQuery.Append(" b.producto_dsc item_desc,");
                            sbQuery.Append(" b.familia_id id_family,");
                            sbQuery.Append(" b.familia_dsc dsc_family ,");
                            sbQuery.Append(" b.sabor_id id_flavor,");
                            sbQuery.Append(" b.sabor_dsc dsc_flavor ,");
                            sbQuery.Append(" b.marca_id id_brand,");
                            sbQuery.Append(" b.marca_dsc dsc_brand,");
                            sbQuery.Append(" #TO_CHAR#(a.approved_qty) qty_product,");
                            sbQuery.Append(" #trim#(a.selling_um) stock_um");
                            sbQuery.Append(" from ");
                            sbQuery.Append(userDb);
                            sbQuery.Append(".");
                            sbQuery.Append("gt_movbodd a,");
                            sbQuery.Append(userDb);
                            sbQuery.Append(".");
                            sbQuery.Append("esfa_producto b");
                            sbQuery.Append(" where a.part_id = b.producto_id");
                            // Only lines with a positive approved quantity are sent. If none
                            // qualify, the method raises the code 11 error below.
                            sbQuery.Append(" and a.approved_qty > 0");
                            sbQuery.Append(" and a.sede = '");
                            sbQuery.Append(EscaparLiteral(strWarehouseId));
                            sbQuery.Append("'");
                            sbQuery.Append(" and a.tipo_doc ='I'");
                            sbQuery.Append(" and a.no_doc = ");
                            sbQuery.Append(LiteralNumerico(strReqNum));
                            sbQuery.Append(" and a.generado ='H'");
                            paso = "Error en Q3 Consulta a t_inventory_list_detail";
                            DataTable dt2 = DBManager.GetDatatable(sbQuery.ToString(), false, "t_inventory_list_detail");

                            // This passes IdBodega rather than strWarehouseId. In ObtenerPaquete
                            // the two are equal, because IdBodega is what that method passes as
                            // the warehouse.
                            DataTable dtSeries = ObtenerSeriesPorProductoParaSolicitudDeInventario(userDb, strReqNum, strSystemCompanyId, IdBodega, strDocEntry);
                            DataTable qDtLote = DarDataTableLotes(strReqNum, userDb, strSystemCompanyId);
                            qDtLote.TableName = "t_lots_x_item";

                            // The header row always exists, so the lines table alone decides
                            // whether the requisition is usable.
                            if (dt2.Rows.Count > 0)
                            {
                                // The tables are returned in the order header, lines, series.
                                // ObtenerPaquete forces each one to be reported as INSERT.
                                DataSet dsReqInv = new DataSet();
                                dsReqInv.Tables.Add(dt1);
                                dsReqInv.Tables.Add(dt2);
                                dsReqInv.Tables.Add(dtSeries);
                                return dsReqInv;
                            }
                            else
                            {
                                // The numeric code is concatenated directly onto the text, e.g.
                                // "11ws_mobile:send_stock_req la solicitud  : # 25 no posee
                                // cantidades en sus lineas".
                                throw new Exception(11 + "ws_mobile:send_stock_req" + " la solicitud  : # " + strReqNum + " no posee cantidades en sus lineas");
                            }
                        case "0":
                            // For requisition 25 this message comes out as "...# 25no ha sido
                            // aprobada", because the text has no space after the number. The catch
                            // below then prefixes it with code 13 and the Q1 label.
                            throw new Exception(10 + "ws_mobile:send_stock_req" + " la solicitud  : # " + strReqNum + "no ha sido aprobada");
                        case "2":
                            // Status "2" means the requisition has already been used, so it is
                            // rejected.
                            throw new Exception(12 + "ws_mobile:send_stock_req" + " la solicitud  : # " + strReqNum + " ya fue utilizada");
                    }
                }
                else
                {
                    // No header row matched the warehouse, type, number and generado filters.
                    throw new Exception(11 + "ws_mobile:send_stock_req" + " no existen datos para la solicitud : # " + strReqNum);
                }
            }
            catch (Exception ex)
            {
                // Every error, including the coded ones raised above, is rewrapped, and only its
                // message survives. For example, a "0" status ends as "13ws_mobile:send_stock_req
                // Error en Q1 Consulta a t_gt_mobode:10ws_mobile:...".
                throw new Exception(13 + "ws_mobile:send_stock_req " + paso + ":" + ex.Message);
            }
            // This is reached when req_status is not "0", "1" or "2". ObtenerPaquete then passes
            // null on, fails on it, and records an ERR row for the preset.
            return null;
        }

        /// <summary>
        /// Handles one sync upload. It records the device against the route, checks that the device
        /// matches and that its licence is valid, then unzips the uploaded dataset and loads route
        /// values. Each row of t_presets selects a package builder, and every built table is copied
        /// into dsFinal and logged in dtPackageResult. A failure before the loop returns a zipped
        /// reply holding a single ERR row.
        /// </summary>
        protected override byte[] ObtenerPaquete(
            byte[] zipppedFile,
            String strDsId,
            String strUserId,
            String strPassword,
            String strHhId,
            String strRouteId,
            String strSystemCompanyId,
            DateTime dtFechaRuta
        )
        {
            try
            {
                // The device id is written for the route before the validation below runs.
                this.update_hh_id(strSystemCompanyId, strRouteId, strHhId);
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
                // DatFechaRuta is an inherited property, so the device's route date is visible to
                // the package builders that follow.
                DatFechaRuta = dtFechaRuta;

                // A mismatch throws. The outer catch turns it into a reply whose only row has
                // set_name "error".
                if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                {
                    throw new Exception("Este Dispositivo no coincide con esta Ruta");
                }
                // The uploaded data is kept in the inherited DsData property. Its t_presets table
                // drives the loop, and AgregarResultadoDePaquetes checks its table names.
                DsData = get_dataset_from_zip(zipppedFile, strRouteId, strUserId);
                // The device id is encrypted and then checked for a sync licence against company
                // and route. If the check throws, the whole request ends in the outer catch.
                CriptografiaServicio cs = new CriptografiaServicio();
                string crypted = cs.Encriptar(strHhId);
                cs.VerificarLicenciaSincronizacion(crypted, strSystemCompanyId, strRouteId);
                // This result table collects one row per table sent and one per failed preset. It
                // is added to the reply last.
                DataTable dtPackageResult = CreateDtResult();
                DataSet dsFinal = new DataSet();
                string strCompany;
                string strPriceListId;
                string strPresaleRoute;
                string strWarehouse;
                string strLocation;
                string strSupervisor;
                // strUserId is passed by ref, so the user id used for the rest of the request,
                // including the zip file name, is whatever get_route_values leaves in it.
                this.get_route_values(ref strUserId, out strPresaleRoute, out strCompany, out strPriceListId, out strWarehouse, out strLocation, out strSupervisor);
                string strUserDb = DBManager.GetUserDB(strSystemCompanyId);
                // These inherited properties feed the query helpers above, which is why they are
                // set before any preset runs.
                IdBodega = strWarehouse;
                IdEmpresa = strCompany;
                IdListaPrecios = strPriceListId;
                IdRuta = strPresaleRoute;
                IdUsuarioRuta = strUserId;
                Ubicacion = strLocation;
                UsuarioDb = strUserDb;
                IdSupervisor = strSupervisor;

                // Presets are handled in upload order, each inside its own try, so one failure
                // adds an ERR row and the rest continue. Unknown set names are skipped. A repeated
                // set name tries to add a table name already in dsFinal, and the
                // DuplicateNameException this raises is recorded as an ERR row.
                foreach (DataRow oPresetsRow in DsData.Tables["t_presets"].Rows)
                {
                    switch (oPresetsRow["set_name"].ToString())
                    {
                        case "MovimientoDeInventario":
                            try
                            {
                                // references is expected as
                                // "serie|docEntry|reqNum|docNum|userName", e.g.
                                // "A|101|25|300|user1". With fewer than five parts, indexing
                                // throws and the catch records an ERR row.
                                string[] strRefSolIn = oPresetsRow["references"].ToString().Split(Convert.ToChar("|"));
                                // forzarInsert is true, so every requisition table is reported as
                                // INSERT whether or not the device uploaded a table of that name.
                                this.AgregarResultadoDePaquetes(DsData, ObtenerRequisicionDeInventario(strRefSolIn[0], Ubicacion, strRefSolIn[1], IdRuta, strRefSolIn[2], strUserId, IdEmpresa, IdBodega, strRefSolIn[3], strRefSolIn[4]), ref dtPackageResult, strDsId, ref dsFinal, true);
                            }
                            catch (Exception exReqIn)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exReqIn, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                        case "CodigosDeAutorizacion":
                            try
                            {
                                DataSet dsCodigos = new DataSet();
                                this.ObtenerPaqueteCodigoAutorizacion(ref dsCodigos);
                                // The catch-free path adds each table built for this preset and a
                                // matching INSERT or DELETEINSERT row.
                                this.AgregarResultadoDePaquetes(DsData, dsCodigos, ref dtPackageResult, strDsId, ref dsFinal);
                            }
                            catch (Exception exAu)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exAu, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                        case "items":
                            try
                            {
                                DataSet dsProductos = new DataSet();
                                this.ObtenerPaqueteProducto(ref dsProductos);
                                this.AgregarResultadoDePaquetes(DsData, dsProductos, ref dtPackageResult, strDsId, ref dsFinal);
                            }
                            catch (Exception exItm)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exItm, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                        case "customers":
                            try
                            {
                                DataSet dsClientes = new DataSet();
                                this.ObtenerPaqueteCliente(ref dsClientes);
                                this.AgregarResultadoDePaquetes(DsData, dsClientes, ref dtPackageResult, strDsId, ref dsFinal);
                            }
                            catch (Exception exCus)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exCus, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                        case "promos":
                            try
                            {
                                DataSet dsPromos = new DataSet();
                                this.ObtenerPaquetePromo(ref dsPromos);
                                this.AgregarResultadoDePaquetes(DsData, dsPromos, ref dtPackageResult, strDsId, ref dsFinal);
                            }
                            catch (Exception exPro)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exPro, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                        case "surveys":
                            try
                            {
                                DataSet dsEncuestas = new DataSet();
                                this.ObtenerPaqueteEncuesta(ref dsEncuestas);
                                this.AgregarResultadoDePaquetes(DsData, dsEncuestas, ref dtPackageResult, strDsId, ref dsFinal);
                            }
                            catch (Exception exSur)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exSur, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                        case "finantials":
                            try
                            {
                                // NewRow gives a row with the result table's columns for
                                // update_series to fill. The row is used only to read its
                                // result_type and is not added to dtPackageResult.
                                DataRow drFinanzas = dtPackageResult.NewRow();

                                DataSet dsFinanzas = new DataSet();
                                update_series(DsData, drFinanzas);
                                // Series are packaged only when update_series reports MSG. The
                                // finance package is built either way.
                                if (drFinanzas["result_type"].ToString() == "MSG")
                                {
                                    this.ObtenerPaqueteSerie(ref dsFinanzas);
                                }
                                this.ObtenerPaqueteFinanza(ref dsFinanzas);
                                this.AgregarResultadoDePaquetes(DsData, dsFinanzas, ref dtPackageResult, strDsId, ref dsFinal);
                            }
                            catch (Exception exFin)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exFin, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                        case "messages":
                            try
                            {
                                DataSet dsMensajes = new DataSet();
                                this.ObtenerPaqueteMensaje(ref dsMensajes);
                                this.AgregarResultadoDePaquetes(DsData, dsMensajes, ref dtPackageResult, strDsId, ref dsFinal);
                            }
                            catch (Exception exMsg)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exMsg, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                        case "sale_goals":
                            try
                            {
                                DataSet dsObjetivos = new DataSet();
                                this.ObtenerPaqueteObjetivo(ref dsObjetivos);
                                this.AgregarResultadoDePaquetes(DsData, dsObjetivos, ref dtPackageResult, strDsId, ref dsFinal);
                            }
                            catch (Exception exObj)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exObj, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                        case "invoices":
                            try
                            {
                                // get_invoices reports through drFacturas. A non-MSG result is
                                // logged as an ERR row whose message is the row's description, and
                                // nothing is sent.
                                DataRow drFacturas = dtPackageResult.NewRow();
                                DataSet dsFacturas = new DataSet();
                                get_invoices(strRouteId, ref dsFacturas, drFacturas);
                                if (drFacturas["result_type"].ToString().Equals("MSG"))
                                {
                                    this.AgregarResultadoDePaquetes(DsData, dsFacturas, ref dtPackageResult, strDsId, ref dsFinal);
                                }
                                else
                                {
                                    this.AgregarResultadoDeErrorEnPaquete(new Exception(drFacturas["description"].ToString()), oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                                }
                            }
                            catch (Exception exInv)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exInv, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                        case "sale_orders":
                            try
                            {
                                DataRow drPedidos = dtPackageResult.NewRow();
                                DataSet dsPedidos = new DataSet();

                                // This follows the same pattern as invoices: drPedidos carries the
                                // outcome, and only MSG lets the orders through.
                                get_sale_orders(strRouteId, ref dsPedidos, drPedidos);
                                if (drPedidos["result_type"].ToString().Equals("MSG"))
                                {
                                    this.AgregarResultadoDePaquetes(DsData, dsPedidos, ref dtPackageResult, strDsId, ref dsFinal);
                                }
                                else
                                {
                                    this.AgregarResultadoDeErrorEnPaquete(new Exception(drPedidos["description"].ToString()), oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                                }
                            }
                            catch (Exception exSaleOr)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exSaleOr, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                        case "item_group":
                            try
                            {
                                DataSet dsGrupoProducto = new DataSet();
                                this.ObtenerPaqueteGrupoProducto(ref dsGrupoProducto);
                                this.AgregarResultadoDePaquetes(DsData, dsGrupoProducto, ref dtPackageResult, strDsId, ref dsFinal);
                            }
                            catch (Exception exGpr)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exGpr, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                        case "price_list":
                            try
                            {
                                DataSet dsListaPrecio = new DataSet();
                                this.ObtenerPaqueteListaPrecio(ref dsListaPrecio);
                                this.AgregarResultadoDePaquetes(DsData, dsListaPrecio, ref dtPackageResult, strDsId, ref dsFinal);
                            }
                            catch (Exception exLPr)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exLPr, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                        case "filters":
                            try
                            {
                                DataSet dsFiltros = new DataSet();
                                this.ObtenerPaqueteFiltros(ref dsFiltros);
                                this.AgregarResultadoDePaquetes(DsData, dsFiltros, ref dtPackageResult, strDsId, ref dsFinal);
                            }
                            catch (Exception exFil)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exFil, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                        case "privileges":
                            try
                            {
                                DataSet dsPrivilegios = new DataSet();
                                this.ObtenerPaquetePrivilegio(ref dsPrivilegios);
                                this.AgregarResultadoDePaquetes(DsData, dsPrivilegios, ref dtPackageResult, strDsId, ref dsFinal);
                            }
                            catch (Exception exPrv)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exPrv, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                        case "route":
                            try
                            {
                                DataSet dsRuta = new DataSet();
                                // Route and vehicle data from the upload are written before the
                                // route package is built. If either write throws, no route tables
                                // are sent and an ERR row is logged.
                                update_route(DsData);
                                update_vehicle(DsData);
                                this.ObtenerPaqueteRuta(ref dsRuta);
                                this.AgregarResultadoDePaquetes(DsData, dsRuta, ref dtPackageResult, strDsId, ref dsFinal);
                            }
                            catch (Exception exRta)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exRta, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                        case "verificarEstadoFactura":
                            try
                            {
                                DataSet dsEstadoFactura = new DataSet();
                                // This builder receives the uploaded DsData because it checks
                                // invoice states against what the device sent.
                                ObtenerPaqueteEstadoFactura(DsData, ref dsEstadoFactura);
                                this.AgregarResultadoDePaquetes(DsData, dsEstadoFactura, ref dtPackageResult, strDsId, ref dsFinal);
                            }
                            catch (Exception exEFa)
                            {
                                this.AgregarResultadoDeErrorEnPaquete(exEFa, oPresetsRow["set_name"].ToString(), strDsId, ref dtPackageResult);
                            }
                            break;
                    }
                }

                // The result table is added after all presets have run, so it lists every table
                // sent and every error.
                dsFinal.Tables.Add(dtPackageResult);
                return this.zip_ds(dsFinal, strRouteId, strUserId);
            }
            catch (Exception ex)
            {
                // This catch covers failures outside the per-preset tries, such as the device
                // check, the licence check, unzipping and loading route values.
                DataTable dtPackageResult = CreateDtResult();
                DataRow newResRow = dtPackageResult.NewRow();
                newResRow["result_type"] = "ERR";
                newResRow["set_name"] = "error";
                newResRow["description"] = ex.Message;
                newResRow["package_id"] = strDsId;
                newResRow["status"] = "P";
                newResRow["date"] = DateTime.Now;
                dtPackageResult.Rows.Add(newResRow);

                DataSet dsFinal = new DataSet();
                dsFinal.Tables.Add(dtPackageResult);
                return this.zip_ds(dsFinal, strRouteId, strUserId);
            }
        }
        /// <summary>
        /// Appends one ERR row naming the failed preset, using the exception message as the
        /// description and status "P".
        /// </summary>
        private void AgregarResultadoDeErrorEnPaquete(Exception ex, string agrupador, string strDsId, ref DataTable dtResult)
        {
            DataRow dr = dtResult.NewRow();
            dr["result_type"] = "ERR";
            dr["description"] = ex.Message;
            dr["set_name"] = agrupador;
            dr["package_id"] = strDsId;
            dr["status"] = "P";
            dr["date"] = System.DateTime.Now;
            dtResult.Rows.Add(dr);
        }
        /// <summary>
        /// For each table to send, this logs INSERT when the device uploaded a table of the same
        /// name or forzarInsert is set, and DELETEINSERT otherwise. It then adds a copy of the
        /// table to the outgoing dataset. For example, a built t_route is logged INSERT only if
        /// DsData also contains t_route.
        /// </summary>
        private void AgregarResultadoDePaquetes(DataSet setDeDatosSolicitados, DataSet setDeDatosAAgregar, ref DataTable resultado, String idPaquete, ref DataSet setDeDatosAEnviar, bool forzarInsert = false)
        {
            foreach (DataTable dr in setDeDatosAAgregar.Tables)
            {
                DataRow newRow = resultado.NewRow();
                // The non-short-circuit | evaluates both operands, which has no side effect here.
                if (setDeDatosSolicitados.Tables.Contains(dr.TableName) | forzarInsert)
                {
                    newRow["result_type"] = "INSERT";
                    newRow["description"] = "Se envio " + dr.TableName + " Para Insertar";
                }
                else
                {
                    newRow["result_type"] = "DELETEINSERT";
                    newRow["description"] = "Se envio " + dr.TableName + " Para Eliminar y Actualizar";
                }
                newRow["set_name"] = dr.TableName;
                newRow["package_id"] = idPaquete;
                newRow["status"] = "P";
                newRow["date"] = DateTime.Now;
                resultado.Rows.Add(newRow);
                // A copy is needed because a DataTable still belongs to setDeDatosAAgregar, and a
                // table can belong to only one DataSet at a time. A name already present in the
                // target makes Add throw.
                setDeDatosAEnviar.Tables.Add(setDeDatosAAgregar.Tables[dr.TableName].Copy());
            }

        }

        /// <summary>
        /// Writes a gzip copy next to the source file as &lt;name&gt;.gz, replacing any existing
        /// one through File.Create. Hidden files and files whose extension is .gz are left alone,
        /// and then no .gz is created.
        /// </summary>
        private void Compress(FileInfo fi)
        {
            // Get the stream of the source file.
            using (FileStream inFile = fi.OpenRead())
            {
                // Prevent compressing hidden and already compressed files.
                if ((File.GetAttributes(fi.FullName) & FileAttributes.Hidden) != FileAttributes.Hidden & fi.Extension != ".gz")
                {
                    // Create the compressed file.
                    using (FileStream outFile = File.Create(fi.FullName + ".gz"))
                    {
                        // The using blocks nest so the gzip stream is disposed first, which writes
                        // its trailer before the output file closes.
                        using (GZipStream Compress = new GZipStream(outFile, CompressionMode.Compress))
                        {
                            // Copy the source file into the compression stream.
                            byte[] buffer = new byte[4097];
                            // The file is copied in chunks of up to 4097 bytes until Read returns
                            // 0 at end of file.
                            int numRead = inFile.Read(buffer, 0, buffer.Length);
                            while (numRead != 0)
                            {
                                Compress.Write(buffer, 0, numRead);
                                numRead = inFile.Read(buffer, 0, buffer.Length);
                            }
                            Console.WriteLine("Compressed {0} from {1} to {2} bytes.",
                                fi.Name, fi.Length.ToString(), outFile.Length.ToString());
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Writes the dataset as schema-less XML to f&lt;user&gt;&lt;route&gt;.xml under the
        /// configured MapPath's include/xml folder. It then gzips that file and returns the .gz
        /// bytes. For user u1 and route R7 the files are fu1R7.xml and fu1R7.xml.gz.
        /// </summary>
        protected override byte[] zip_ds(DataSet ds, string strRouteId, string strUserId)
        {
            // Path.GetFileName keeps only the text after the last directory separator in the
            // combined name.
            string nombreArchivo = Path.GetFileName(strUserId + strRouteId + ".xml");
            ds.WriteXml(Server.MapPath(
                       "//" + ConfigurationManager.AppSettings["MapPath"] + "/include/xml/f") + nombreArchivo
                            , XmlWriteMode.IgnoreSchema);

            DirectoryInfo dir = new DirectoryInfo(Server.MapPath(
                       "//" + ConfigurationManager.AppSettings["MapPath"] + "/include/xml/"));

            // GetFiles takes the name as a search pattern, and [0] throws IndexOutOfRangeException
            // if nothing matches. The XML was written just above, so a match is expected.
            FileInfo f = dir.GetFiles("f" + nombreArchivo)[0];
            // Compress skips hidden files. In that case no fresh .gz is written, and the open
            // below reads an older file or fails.
            Compress(f);
            long lngFileSize;
            FileStream oFile = new FileStream(f.FullName + ".gz", FileMode.Open, FileAccess.Read);
            lngFileSize = oFile.Length;
            // The buffer is one byte longer than the compressed file, so the returned array ends
            // with one extra zero byte after the gzip data.
            byte[] arrContent = new byte[lngFileSize + 1];
            oFile.Read(arrContent, 0, Convert.ToInt32(lngFileSize));
            oFile.Close();

            return arrContent;
        }

        /// <summary>
        /// Appends the customer select list, mostly from alias b with ids trimmed through the
        /// #trim# token. new is fixed to '0', and date_created comes from DarFechaActual. The last
        /// column has no trailing comma, so the caller can follow it directly with the FROM clause.
        /// </summary>
        protected override void ObtenerColumnasCliente(ref StringBuilder strSql)
        {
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
            strSql.Append("   b.last_atention,");
            strSql.Append("   b.fax,");
            strSql.Append("   b.discount,");
            strSql.Append("   b.cellular,");
            strSql.Append("   '0' new ,");
            // barcode has no alias prefix, so it resolves only while a single table in the
            // caller's FROM has that column.
            strSql.Append("   barcode, ");
            strSql.Append(DarFechaActual() + " date_created ");
        }
        /// <summary>
        /// The base filter tables come first, then the end-of-day checklist and the print formats.
        /// Adding a table whose name the base already used would throw DuplicateNameException.
        /// </summary>
        protected override void ObtenerPaqueteFiltros(ref DataSet ds)
        {
            base.ObtenerPaqueteFiltros(ref ds);
            ds.Tables.Add(this.ObtenerValidacionesFinDeDia());
            ds.Tables.Add(this.ObtenerFormatosDeImpresion());
        }

        /// <summary>
        /// Reads the print format contents for the current company IdEmpresa. The table is named
        /// t_print_format for the device.
        /// </summary>
        private DataTable ObtenerFormatosDeImpresion()
        {
            QueryBuilder q_format = DBManager.Query;
            q_format.Select("FORMAT_ID")
                .Select("SYSTEM_COMPANY_ID")
                .Select("CONTENT")
                .From("T_PRINT_FORMAT")
                .Where("SYSTEM_COMPANY_ID", QueryBuilder.RelOps.Equals, IdEmpresa);
            // The builder's text is passed explicitly to GetDatatable together with the table
            // name, unlike the parameterless calls elsewhere.
            return DBManager.GetDatatable(q_format.GetQueryString(), false, "t_print_format");
        }
        /// <summary>
        /// Returns every row of the end-of-day checklist for all companies, since no filter is
        /// applied, under the name t_end_day_checklist.
        /// </summary>
        protected DataTable ObtenerValidacionesFinDeDia()
        {
            string sql =
            "SELECT id_item, description, status, system_company_id FROM t_end_day_checklist";
            return DBManager.GetDatatable(sql, false, "t_end_day_checklist");
        }
    }
}
