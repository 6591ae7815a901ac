/*
 * Exposes SOAP web methods and protected helpers that build route-specific SQL, returning
 * products, stock, units, promotions with their condition and action groups, and surveys as named
 * DataTables, and that move DataSets in and out of password-protected zip files on disk. Query
 * helpers read shared instance state (IdRuta, IdBodega, IdListaPrecios, DsData, DatFechaRuta), so
 * those fields must be filled before the helpers run. When DsData holds a matching table, item and
 * stock queries drop rows already present there. Every promotion-detail query nests
 * get_sql_promo_select as a derived table, so its column list and filters shape all of them. Files
 * live under folders resolved from the MapPath application setting.
 */
using System;
using System.IO;
using System.Data;
using System.Web;
using System.Configuration;
using System.Globalization;
using System.Text;
using System.Threading;
using System.Collections.Generic;
using System.Linq;
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;
using System.ComponentModel;
using Cytenor.Data;
using Cytenor.Application.eSFA.Data;
using C1.C1Zip;
using mdl_invoicing_bo;

namespace EsfaServicio.WebServices
{
    /// <summary>
    /// Summary description for WsEsfaMobile
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [ToolboxItem(false)]
    public partial class WsEsfaMobile38 : WsCommonService
    {
        #region "Variables globales"

        /// <summary>
        /// Warehouse code; get_item passes it together with IdRuta to ObtenerBodegasDeLaRuta, so it
        /// must be set before get_item runs or the warehouse subquery compares against an empty
        /// literal.
        /// </summary>
        protected string IdBodega;
        protected string IdEmpresa;
        /// <summary>
        /// Discount code that ObtenerProductosPorBodega filters on; it is read from the field
        /// rather than from a parameter, so callers must assign it first.
        /// </summary>
        protected string IdListaPrecios;
        /// <summary>
        /// Route id read by get_item when building the warehouse subquery; the strRouteId
        /// parameters elsewhere do not update this field.
        /// </summary>
        protected string IdRuta;
        protected string IdUsuarioRuta;
        protected string Ubicacion;
        protected string UsuarioDb;
        protected string IdSupervisor;
        protected string IdPaquete;
        protected string IdRol;
        /// <summary>
        /// Data the caller already holds; get_item and get_item_x_warehouse remove rows whose keys
        /// appear in its t_item or t_item_x_warehouse tables, and a null value or missing table
        /// leaves query results untouched.
        /// </summary>
        protected DataSet DsData;

        /// <summary>
        /// Built once per service instance from the eschema.xml file under the configured MapPath
        /// folder; it is readonly, so it can only be assigned in the constructor.
        /// </summary>
        protected readonly cls_invoicing _objInv;
        #endregion

        /// <summary>
        /// Date used in every date-range filter; a default value (year 1) marks it as unset, and
        /// DarFechaActual then replaces it with the current time.
        /// </summary>
        protected DateTime DatFechaRuta;

        public WsEsfaMobile38()
        {
            // Server.MapPath needs the current web request context, so constructing this service
            // outside a request cannot resolve the schema path.
            _objInv = new cls_invoicing(Server.MapPath("//"+ConfigurationManager.AppSettings["MapPath"]+"/Include/Schema/eschema.xml"));
        }

        /// <summary>
        /// Doubles each single quote so a value can sit inside a quoted SQL literal: O'Neil becomes
        /// O''Neil. A null input gives null, which string concatenation then treats as empty text.
        /// </summary>
        private static string EscaparValorSql(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }

        /// <summary>
        /// Tells whether a path resolves inside a folder. Both are made absolute first, so "..\"
        /// segments are resolved before the comparison, and the comparison ignores case.
        /// </summary>
        private static bool EstaDentroDeCarpeta(string ruta, string carpeta)
        {
            string strCarpeta = Path.GetFullPath(carpeta);
            // Adding the trailing separator keeps a sibling folder from matching by prefix:
            // without it a folder ending in "in" would also match a path inside a folder ending in
            // "inbox".
            if (!strCarpeta.EndsWith(Path.DirectorySeparatorChar.ToString())) strCarpeta += Path.DirectorySeparatorChar;
            return Path.GetFullPath(ruta).StartsWith(strCarpeta, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Returns a SQL expression that converts the route date to a date value, with
        /// #STRING_TO_DATE# and #string_to_date_format# left as tokens in the text. Day and month
        /// are zero-padded, so day 5 of month 3 becomes "05-03-" followed by the four-digit year.
        /// </summary>
        public string DarFechaActual()
        {

            // Changes the culture of the whole request thread, not only this method, so later
            // culture-sensitive formatting on the thread also uses es-GT.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");

            // The first call with an unset date fixes it to now; later calls on the same instance
            // reuse that value, so every date filter built during one request compares against the
            // same day.
            if (DatFechaRuta.Year == 1) DatFechaRuta = DateTime.Now;

            return "#STRING_TO_DATE#('" + Convert.ToString(DatFechaRuta.Day).PadLeft(2, Convert.ToChar("0")) + "-" + Convert.ToString(DatFechaRuta.Month).PadLeft(2, Convert.ToChar("0")) + "-" + DatFechaRuta.Year.ToString() + "',#string_to_date_format#)";
        }

        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/check_new_version", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool check_new_version(string strStaticId)
        {
            // Reports whether t_version holds a row whose static_id is above the given id and
            // whose min_version (null read as 0) is at least that id.
            bool blnNewVersionExists;
            long lngStaticId;
            // Only a parseable integer reaches the SQL text; anything else, including null or
            // empty, returns false before any query runs.
            if (!long.TryParse(strStaticId, NumberStyles.Integer, CultureInfo.InvariantCulture, out lngStaticId)) return false;
            try
            {
                // The id is concatenated as text after the parse check; the result is compared
                // with 1, so any other number means no newer version.
                blnNewVersionExists = Convert.ToInt16(DBManager.GetString(" select 1 from t_version where static_id > " + strStaticId +
                                                   " and #NVL#(min_version,0)  >= " + strStaticId, -1)) == 1;
            }
            catch (Exception)
            {
                // Any failure, including an empty or non-numeric query result that Convert.ToInt16
                // rejects, is reported as "no new version" instead of a SOAP fault.
                return false;
            }

            return blnNewVersionExists;

        }

        /// <summary>
        /// Builds an empty result table named t_result with five string columns and a DateTime
        /// "date" column; Type.GetType resolves the column types from their full names.
        /// </summary>
        protected DataTable CreateDtResult()
        {

            var dtResult = new DataTable();
            DataColumn objColumn = new DataColumn() { ColumnName = "result_type", DataType = Type.GetType("System.String") };
            dtResult.Columns.Add(objColumn);

            objColumn = new DataColumn("description") { DataType = Type.GetType("System.String") };
            dtResult.Columns.Add(objColumn);

            objColumn = new DataColumn("set_name") { DataType = Type.GetType("System.String") };
            dtResult.Columns.Add(objColumn);

            objColumn = new DataColumn("package_id") { DataType = Type.GetType("System.String") };
            dtResult.Columns.Add(objColumn);

            objColumn = new DataColumn("status") { DataType = Type.GetType("System.String") };
            dtResult.Columns.Add(objColumn);

            objColumn = new DataColumn("date") { DataType = Type.GetType("System.DateTime") };
            dtResult.Columns.Add(objColumn);

            dtResult.TableName = "t_result";

            return dtResult;
        }


        /// <summary>
        /// Writes the DataSet as XML with its schema, adds that XML to a password-protected zip
        /// named "f" plus the user id and route id, and returns the zip file's bytes.
        /// </summary>
        protected virtual byte[] zip_ds(DataSet ds, string strRouteId, string strUserId)
        {
            // Path.GetFileName keeps only the last path segment of user id plus route id, so
            // separators in either value cannot move the files out of include/xml.
            string strNombreArchivo = Path.GetFileName(strUserId + strRouteId);
            var objAs = new C1ZipFile();
            // The zip and XML names depend only on user and route, so two calls for the same pair
            // write to the same files on disk.
            objAs.Create(Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/include/xml/f") + strNombreArchivo + ".zip");
            objAs.Password = "<ZIP_PASSWORD>";
            // WriteSchema stores column types with the data, so a reader rebuilds typed columns
            // instead of treating every value as a string.
            ds.WriteXml(Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/include/xml/f") + strNombreArchivo + ".xml", XmlWriteMode.WriteSchema);
            objAs.Entries.Add(Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/include/xml/f") + strNombreArchivo + ".xml");

            string strFileName = Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/include/xml/f") + strNombreArchivo + ".zip";
            // The zip is read back from disk after the entry is added; the returned array is sized
            // from the file length at that moment.
            var objSqlFile = new FileStream(strFileName, FileMode.Open, FileAccess.Read);
            var intWholeFile = (int)objSqlFile.Length;
            var bytBuf = new byte[intWholeFile + 1];
            objSqlFile.Read(bytBuf, 0, intWholeFile);
            objSqlFile.Close();

            return bytBuf;
        }

        /// <summary>
        /// Reverse of zip_ds: stores the received bytes as the user-and-route zip, extracts its
        /// first entry to a temporary XML file, loads that into a new DataSet and deletes the XML.
        /// </summary>
        protected virtual DataSet get_dataset_from_zip(byte[] bytBuff, string strRouteId, string strUserId)
        {
            // A new GUID names the temporary XML, so concurrent requests extracting into the same
            // folder do not overwrite each other.
            string strFileName = "{" + Guid.NewGuid().ToString() + "}";

            var objAs = new C1ZipFile { Password = "<ZIP_PASSWORD>" };
            var objDs = new DataSet();

            // Uses the same file name as zip_ds for this user and route, so an upload replaces a
            // zip produced earlier for them; this zip is left on disk afterwards.
            string strFile = Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/include/xml/f") + Path.GetFileName(strUserId + strRouteId) + ".zip";
            var objSqlFile = new FileStream(strFile, FileMode.Create, FileAccess.ReadWrite);
            objSqlFile.Write(bytBuff, 0, bytBuff.Length);
            objSqlFile.Close();
            objAs.Open(strFile);
            // Only entry 0 is read; any further entries in the archive are ignored.
            objAs.Entries.Extract(0, Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/include/xml/") + strFileName + ".xml");
            objDs.ReadXml(Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/include/xml/") + strFileName + ".xml");
            File.Delete(Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/include/xml/") + strFileName + ".xml");

            return objDs;
        }

        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/get_inbox_path", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string get_inbox_path()
        {
            // Returns the physical server path of the inbox folder, not a URL.
            return Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/");
        }

        /// <summary>
        /// Stores an uploaded data zip and header zip in inbox/incoming, logs which document types
        /// the data zip carries, and returns the DataSet read from the header zip. The out
        /// parameter gets the stored data file's name without its folder.
        /// </summary>
        protected virtual DataSet put_file_to_incoming(byte[] bytBuff, string strRouteId, string strUserId, out string strFilename, byte[] bytBuffHeader)
        {
            string strFileName = "{" + Guid.NewGuid().ToString() + "}";

            var objAs = new C1ZipFile();
            var objDs = new DataSet();

            // Name pattern is "f" + user id + route id + braced GUID + ".zip"; the same GUID later
            // names the header copy, with an "h" prefix, and the temporary XML.
            strFilename = "f" + strUserId + strRouteId + strFileName + ".zip";
            string strFile = Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/f") + strUserId + strRouteId + strFileName + ".zip";
            // FileMode.Create overwrites any file with that name; the data zip stays in the
            // incoming folder after this method returns.
            var objSqlFileDatos = new FileStream(strFile, FileMode.Create, FileAccess.ReadWrite);
            objSqlFileDatos.Write(bytBuff, 0, bytBuff.Length);
            objSqlFileDatos.Close();

            var objArchivo = new C1ZipFile();
            var objDatosExtraidos = new DataSet();
            objArchivo.Open(strFile);
            // The password is set after Open and before any entry is extracted.
            objArchivo.Password = "<ZIP_PASSWORD>";

            foreach (C1ZipEntry entry in objArchivo.Entries)
            {

                // Only entries whose name ends in "a" are read; other entries stay inside the zip.
                if (entry.FileName.EndsWith("a"))
                {

                    string strCarpetaEntrada = Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/");
                    string strArchivoExtraido = Server.MapPath("//" + 
                        ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/" + entry.FileName);
                    // Entry names come from the uploaded archive, so an entry whose name would
                    // resolve outside the incoming folder is skipped rather than extracted.
                    if (!EstaDentroDeCarpeta(strArchivoExtraido, strCarpetaEntrada)) continue;
                    // An existing file with the entry's name is removed before extraction.
                    if (File.Exists(strArchivoExtraido)) File.Delete(strArchivoExtraido);

                    entry.Extract(strArchivoExtraido);
                    // The same DataSet collects every matching entry, so tables loaded from an
                    // earlier entry are still present when a later entry's table checks run.
                    objDatosExtraidos.ReadXml(strArchivoExtraido);

                    // The extracted XML is deleted as soon as it is loaded; only the DataSet keeps
                    // its content.
                    File.Delete(strArchivoExtraido);                    

                    // Each non-empty table among the seven checked produces one GrabarBitacoraSync
                    // call with its label; a missing or empty table logs nothing.
                    if (objDatosExtraidos.Tables.Contains("t_invoice") && objDatosExtraidos.Tables["t_invoice"].Rows.Count > 0)
                        GrabarBitacoraSync("send_package", "Facturas", "U");
                    if (objDatosExtraidos.Tables.Contains("t_sale_order") && objDatosExtraidos.Tables["t_sale_order"].Rows.Count > 0)
                        GrabarBitacoraSync("send_package", "Pedidos", "U");
                    if (objDatosExtraidos.Tables.Contains("t_payment") && objDatosExtraidos.Tables["t_payment"].Rows.Count > 0)
                        GrabarBitacoraSync("send_package", "Pagos", "U");
                    if (objDatosExtraidos.Tables.Contains("t_bank_deposit") && objDatosExtraidos.Tables["t_bank_deposit"].Rows.Count > 0)
                        GrabarBitacoraSync("send_package", "Depositos", "U");
                    if (objDatosExtraidos.Tables.Contains("t_inventory_task") && objDatosExtraidos.Tables["t_inventory_task"].Rows.Count > 0)
                        GrabarBitacoraSync("send_package", "TareasInventario", "U");
                    if (objDatosExtraidos.Tables.Contains("t_inventory_list") && objDatosExtraidos.Tables["t_inventory_list"].Rows.Count > 0)
                        GrabarBitacoraSync("send_package", "MovimientosInventario", "U");
                    if (objDatosExtraidos.Tables.Contains("t_log_hh") && objDatosExtraidos.Tables["t_log_hh"].Rows.Count > 0)
                        GrabarBitacoraSync("send_package", "Log", "U");

                }
            }

            // Header bytes are written to the "h" file in the same folder; bytBuffHeader must not
            // be null or Write throws before any header data is read.
            strFile = Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/h") + strUserId + strRouteId + strFileName + ".zip";
            objSqlFileDatos = new FileStream(strFile, FileMode.Create, FileAccess.ReadWrite);
            objSqlFileDatos.Write(bytBuffHeader, 0, bytBuffHeader.Length);
            objSqlFileDatos.Close();

            // objAs is opened here for the first time, on the header zip, and its first entry
            // becomes the returned DataSet.
            objAs.Open(strFile);
            objAs.Password = "<ZIP_PASSWORD>";
            objAs.Entries.Extract(0, Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/") + strFileName + ".xml");
            objDs.ReadXml(Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/") + strFileName + ".xml");
            File.Delete(Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/") + strFileName + ".xml");
            // The header zip and its temporary XML are both deleted, unlike the data zip.
            File.Delete(strFile);

            return objDs;
        }

        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/get_system_date", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string get_system_date(string strNameCultureInfo)
        {
            // The culture name must be valid or CultureInfo throws; the setting persists on the
            // thread but does not affect this method's output, which uses the invariant culture.
            Thread.CurrentThread.CurrentCulture = new CultureInfo(strNameCultureInfo);

            // Server local time in a fixed 24-hour "yyyy-MM-dd HH:mm:ss" text, so the client
            // parses the same layout whatever culture it sent.
            return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Units of measure from the units table in the given schema, returned as t_unit; strDbUser
        /// is inserted unquoted as the schema prefix.
        /// </summary>
        protected DataTable get_units(string strDbUser)
        {
            string strSql = "  select ";
            strSql += "  #trim#(unit_of_measure) unit_of_measure, description, scale";
            strSql = strSql + "  from " + strDbUser + ".units";

            return DBManager.GetDatatable(strSql, false, "t_unit");
        }

        /// <summary>
        /// Per-part unit conversion factors from the given schema, returned as t_part_units_conv.
        /// </summary>
        protected DataTable get_part_unit_conv(string strDbUser)
        {
            string strSql = "";
            strSql += "  select ";
            strSql += "  part_id, from_um, to_um, ";
            strSql += "  conversion_factor";
            strSql = strSql + "  from " + strDbUser + ".part_units_conv";

            return DBManager.GetDatatable(strSql, false, "t_part_units_conv");
        }

        /// <summary>
        /// Column list for product queries, mapping product, family, brand, flavor and secondary
        /// classification columns onto English aliases; the last column has no trailing comma, so
        /// the text must be followed directly by " from". All columns use the alias c.
        /// </summary>
        protected virtual string ObtenerCamposDeProducto()
        {
            var strSql = new StringBuilder();
            strSql.Append("  #trim#(c.producto_id) item_id,");
            strSql.Append("  c.producto_dsc description,");
            strSql.Append("  c.producto_ldsc large_description,");
            strSql.Append("  #trim#(c.familia_id) family_id ,");
            strSql.Append("  #trim#(c.familia_dsc) family_dsc,");
            strSql.Append("  c.familia_ldsc family_ldsc,");
            strSql.Append("  #trim#(c.marca_id) brand_id,");
            strSql.Append("  #trim#(c.marca_dsc) brand_dsc,");
            strSql.Append("  #trim#(c.sabor_id) flavor_id,");
            strSql.Append("  #trim#(c.sabor_dsc) flavor_dsc,");
            strSql.Append("  c.std2_familia_id std2_family_id,");
            strSql.Append("  c.std2_familia_dsc std2_family_dsc,");
            strSql.Append("  c.std2_familia_ldsc std2_family_ldsc,");
            strSql.Append("  c.std2_marca_id std2_brand_id,");
            strSql.Append("  c.std2_marca_dsc std2_brand_dsc,");
            strSql.Append("  c.pro_total_id pro_total_id,");
            strSql.Append("  c.pro_total_dsc pro_total_dsc,");
            strSql.Append("  #trim#(c.stock_um) stock_um ");
            return strSql.ToString();
        }

        /// <summary>
        /// Returns products that have stock rows at the given location in the route's warehouses
        /// and an entry in the given discount list, minus items already present in DsData.t_item.
        /// </summary>
        protected virtual DataTable get_item(string strDbUser, string strDiscountCode, string strLocationId, string strWarehouseId)
        {
            var strSql = new StringBuilder();

            strSql.Append("  select");
            strSql.Append(ObtenerCamposDeProducto());
            strSql.Append(" from ");
            strSql.Append(strDbUser);
            strSql.Append(".esfa_producto c");
            strSql.Append("  where c.producto_id in ");
            strSql.Append(" (select distinct b.part_id  from ");
            strSql.Append(strDbUser);
            strSql.Append(".esfa_discount_price_date b,  ");
            strSql.Append(strDbUser);
            // The product ids come from a subquery joining location stock (a) with the discount
            // price list (b) on part_id; DISTINCT avoids repeating a part listed at several dates.
            strSql.Append(".esfa_producto_x_ubicacion a where a.location_id = '");
            strSql.Append(EscaparValorSql(strLocationId.Trim()));
            strSql.Append("'     and a.warehouse_id in (");
            // The warehouse filter is a subquery from ObtenerBodegasDeLaRuta built from the IdRuta
            // and IdBodega fields, not from this method's warehouse parameter.
            strSql.Append(ObtenerBodegasDeLaRuta(IdRuta, IdBodega));
            strSql.Append(")     and a.part_id = b.part_id ");
            strSql.Append("  and b.discount_code = '");
            strSql.Append(EscaparValorSql(strDiscountCode));
            strSql.Append("')");

            // A transaction is begun before the query and committed after the DsData filtering; a
            // new command on that transaction gets a 1000-second timeout.
            int intIdTrans = ((Cytenor.Data.DBManager)DBManager).Transaction.Begin();
            ((Cytenor.Data.DBManager)DBManager)[intIdTrans].CreateCommand().CommandTimeout = 1000;
            var dtbItem = DBManager.GetDatatable(strSql.ToString(), false, "t_item");
            // Each nested check guards a case where DsData has nothing to filter by: no DataSet,
            // no tables, or no t_item table.
            if (DsData != null)
            {
                if (DsData.Tables.Count > 0)
                {
                    if (DsData.Tables.Contains("t_item"))
                    {
                        foreach (DataRow dr in DsData.Tables["t_item"].Rows)
                        {
                            DataRow[] foundRows;

                            // item_id is quoted for the DataTable filter syntax; a quote inside an
                            // id would otherwise end the literal early.
                            foundRows = dtbItem.Select(" item_id = '" + EscaparValorSql(Convert.ToString(dr["item_id"])) + "'");

                            if (foundRows.Length != 0)
                            {
                                // Only the first matching row is removed per DsData row; the
                                // item_id duplicates that could come from the query are handled by
                                // the IN subquery returning each product once.
                                dtbItem.Rows.Remove(foundRows[0]);
                            }

                        }
                    }

                }

            }
            ((Cytenor.Data.DBManager)DBManager).Transaction.Commit(intIdTrans);

            return dtbItem;
        }

        /// <summary>
        /// Minimum and maximum quantities per item for one company and route, returned as
        /// t_min_stock.
        /// </summary>
        protected DataTable get_min_stock(string strRouteId, string strsystemCompanyId)
        {
            string strSql = "";
            strSql += "  select";
            strSql += "  #trim#(system_company_Id) system_company_Id, #trim#(route_id) route_id, #trim#(item_id) item_id, min_quantity, max_quantity";
            strSql += "  from t_min_stock";
            strSql = strSql + "  where system_company_Id = '" + EscaparValorSql(strsystemCompanyId) + "'";
            strSql = strSql + "  and route_id ='" + EscaparValorSql(strRouteId) + "'";

            return DBManager.GetDatatable(strSql, false, "t_min_stock");
        }

        /// <summary>
        /// Returns a one-row SQL subquery yielding the given warehouse code as whs_code; it is
        /// meant to be placed inside an IN (...) list, and overrides can return several rows.
        /// </summary>
        protected virtual string ObtenerBodegasDeRutaYClientes(string idRuta, string idBodega)
        {
            return " Select '" + EscaparValorSql(idBodega) + "' whs_code ";
        }

        /// <summary>
        /// Same single-warehouse subquery as above; get_item embeds it in "warehouse_id in (...)",
        /// so any override must still return one column.
        /// </summary>
        protected virtual string ObtenerBodegasDeLaRuta(string idRuta, string idBodega)
        {
            return " Select '" + EscaparValorSql(idBodega) + "' whs_code ";
        }

        /// <summary>
        /// Builds stock rows for one warehouse and location, restricted to parts in the price list
        /// named by IdListaPrecios. Warehouse, location and user come back as literal columns, and
        /// the count and commitment columns are fixed at 0.
        /// </summary>
        protected virtual DataTable ObtenerProductosPorBodega(string bodega, string ubicacion, string usuario, string ruta, string empresa)
        {
            
            // A separate data manager instance runs this query, so it is not part of the
            // transaction get_item opens on the shared DBManager.
            var objDbManager = new Cytenor.Application.eSFA.Data.DBManager();
            DataTable dt = null;
            try
            {

                QueryBuilder objQb = ((Cytenor.Data.DBManager)objDbManager).Query;
                objQb.Select("stock.part_id", "item_id");
                objQb.SelectLiteral(bodega, "warehouse_id");
                objQb.SelectLiteral(ubicacion, "location_id");
                objQb.Select("stock.qty", "on_hand");
                objQb.SelectLiteral("0", "is_commited");
                objQb.SelectLiteral("0", "counted");
                objQb.SelectLiteral(usuario, "user_id");
                objQb.SelectLiteral("0", "on_order");
                objQb.SelectLiteral("0", "on_hand2");
                objQb.SelectLiteral("0", "is_commited2");
                // The schema prefix comes from the company id through GetUserDB, and the two
                // tables are joined on part_id.
                objQb.From(DBManager.GetUserDB(empresa) + ".esfa_producto_x_ubicacion", "stock");
                objQb.From(DBManager.GetUserDB(empresa) + ".esfa_discount_price_date", "ListaDePrecios");
                objQb.WhereFieldsEqual("stock.part_id", "ListaDePrecios.part_id");
                objQb.Where("ListaDePrecios.discount_code", QueryBuilder.RelOps.Equals, IdListaPrecios);
                objQb.Where("stock.location_id", QueryBuilder.RelOps.Equals, ubicacion);
                objQb.Where("stock.warehouse_id", QueryBuilder.RelOps.Equals, bodega);
                dt = ((Cytenor.Data.DBManager)objDbManager).GetDatatable();
                // The table name must be t_item_x_warehouse so it matches the table that
                // get_item_x_warehouse filters against in DsData.
                dt.TableName = "t_item_x_warehouse";
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                // A bare throw keeps the original stack trace after the message is written to the
                // console.
                throw;

            }
            return dt;
        }

        ///<summary>
        /// Permite consultar la exisntecia de productos por bodega de la ruta seleccionada
        /// </summary>
        protected virtual DataTable get_item_x_warehouse(string strWarehouseId, string strLocationId, string strUserId, string strRouteId, string strsystemCompanyId)
        {
            // Rows come from ObtenerProductosPorBodega, so IdListaPrecios must already be set.
            DataTable dtbItem = ObtenerProductosPorBodega(strWarehouseId, strLocationId, strUserId, strRouteId, strsystemCompanyId);
            if (DsData != null)
            {
                if (DsData.Tables.Count > 0)
                {
                    if (DsData.Tables.Contains("t_item_x_warehouse"))
                    {

                        foreach (DataRow dr in DsData.Tables["t_item_x_warehouse"].Rows)
                        {
                            DataRow[] foundRows;

                            // A row is removed only when item, warehouse and location all match a
                            // DsData row; the same item at another location stays.
                            foundRows = dtbItem.Select(" item_id = '" + EscaparValorSql(Convert.ToString(dr["item_id"])) + "' and  warehouse_id = '" + EscaparValorSql(Convert.ToString(dr["warehouse_id"])) + "' and  location_id = '" + EscaparValorSql(Convert.ToString(dr["location_id"])) + "'");

                            if (foundRows.Length != 0)
                            {
                                dtbItem.Rows.Remove(foundRows[0]);
                            }

                        }
                    }

                }

            }

            return dtbItem;
        }

        /// <summary>
        /// Builds a UNION of promotions for a route that are active on DarFechaActual: linked
        /// through the route's channel, through its group and level, or directly to the route,
        /// plus, when asked, promotions for customers on the route. UNION drops rows repeated
        /// across branches, so a promotion reachable several ways appears once.
        /// </summary>
        protected virtual string get_sql_promo_select(string strRouteId, string strsystemCompanyId, bool blnIncludCustomers = false)
        {
            var strSql = new StringBuilder();

            // Every branch selects the same eleven columns in the same order; UNION requires that,
            // and dependent queries join on the trimmed promo_id and system_company_Id.
            strSql.Append(" select #trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.radom,   a.description, a.name, a.start_date,   a.end_date, a.show_reminder, a.message,   a.type_2, a.exclusive  from t_promo a, t_promo_x_t_channel  b, t_route c");
            strSql.Append(" where ");
            strSql.Append(" a.system_company_Id = b.system_company_Id");
            strSql.Append(" and a.promo_id = b.promo_id");
            strSql.Append(" and b.channel_id = c.channel_id");
            strSql.Append(" and b.system_company_Id = c.system_company_Id");
            // The date expression is built by DarFechaActual, which fixes DatFechaRuta on first
            // use, so every branch compares against the same day.
            strSql.Append(" and  " + DarFechaActual() + " between a.start_date and a.end_date");
            strSql.Append(" and c.route_id='");
            strSql.Append(EscaparValorSql(strRouteId));
            strSql.Append("'");
            strSql.Append(" and c.system_company_Id ='");
            strSql.Append(EscaparValorSql(strsystemCompanyId));
            strSql.Append("'");
            strSql.Append(" union  ");

            strSql.Append(" select #trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.radom,   a.description, a.name, a.start_date,   a.end_date, a.show_reminder, a.message,   a.type_2, a.exclusive from t_promo a, t_promo_x_t_group  b, t_route c");
            strSql.Append(" where ");
            strSql.Append(" a.system_company_Id = b.system_company_Id");
            strSql.Append(" and a.promo_id = b.promo_id");
            // Group promotions match only when both group_id and level_id equal the route's
            // values.
            strSql.Append(" and b.group_id = c.group_id");
            strSql.Append(" and b.level_id = c.level_id");
            strSql.Append(" and b.system_company_Id = c.system_company_Id");
            strSql.Append(" and  " + DarFechaActual() + " between a.start_date and a.end_date");
            strSql.Append(" and c.route_id ='");
            strSql.Append(EscaparValorSql(strRouteId));
            strSql.Append("'");
            strSql.Append(" and c.system_company_Id ='");
            strSql.Append(EscaparValorSql(strsystemCompanyId));
            strSql.Append("'");
            strSql.Append(" union ");

            strSql.Append(" select #trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.radom,   a.description, a.name, a.start_date,   a.end_date, a.show_reminder, a.message,   a.type_2, a.exclusive from t_promo a, t_promo_x_t_route  b");
            strSql.Append(" where ");
            strSql.Append(" a.system_company_Id = b.system_company_Id");
            strSql.Append(" and a.promo_id = b.promo_id");
            strSql.Append(" and  " + DarFechaActual() + " between a.start_date and a.end_date");
            strSql.Append(" and b.route_id ='");
            strSql.Append(EscaparValorSql(strRouteId));
            strSql.Append("'");
            strSql.Append(" and b.system_company_Id ='");
            strSql.Append(EscaparValorSql(strsystemCompanyId));
            strSql.Append("'");
            // The customer branch reuses get_sql_promo_x_cust_select with this query's column
            // list, so the UNION columns stay aligned.
            if (blnIncludCustomers)
            {
                strSql.Append(" union ");
                strSql.Append(get_sql_promo_x_cust_select(strRouteId, strsystemCompanyId, "#trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.radom,   a.description, a.name, a.start_date,   a.end_date, a.show_reminder, a.message,   a.type_2, a.exclusive  "));
            }

            return strSql.ToString();
        }

        /// <summary>
        /// Active promotions for the route including customer-specific ones, returned as t_promo.
        /// </summary>
        protected virtual DataTable get_promo(string strRouteId, string strsystemCompanyId)
        {
            return DBManager.GetDatatable(get_sql_promo_select(strRouteId, strsystemCompanyId, true), false, "t_promo");
        }

        /// <summary>
        /// Direct route-to-promotion links whose promotion is active on the route date, returned as
        /// t_promo_x_t_route; channel, group and customer links are not included.
        /// </summary>
        protected virtual DataTable get_promo_x_route(string strRouteId, string strsystemCompanyId)
        {
            var strSql = new StringBuilder();
            strSql.Append(" SELECT  A.system_company_Id, A.PROMO_ID, A.ROUTE_ID FROM T_PROMO_X_T_ROUTE A , T_PROMO  B  ");
            strSql.Append(" where a.system_company_Id ='");
            strSql.Append(EscaparValorSql(strsystemCompanyId));
            strSql.Append("'");
            strSql.Append(" and  a.ROUTE_ID = '");
            strSql.Append(EscaparValorSql(strRouteId));
            strSql.Append("'");
            strSql.Append(" and a.system_company_Id = b.system_company_Id and a.promo_id = b.promo_id ");
            strSql.Append("  and " + DarFechaActual() + " between B.start_date and B.end_date ");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_promo_x_t_route");
        }

        /// <summary>
        /// Condition groups of the route's active promotions. The promotion UNION becomes derived
        /// table b, and a's ids are trimmed because b's ids are trimmed, so padded values still
        /// match.
        /// </summary>
        private string get_sql_conditions_select(string strRouteId, string strSystemCompanyId)
        {
            var strSql = new StringBuilder();
            strSql.Append("  select");
            strSql.Append("  a.condition_group_id, #trim#(a.system_company_Id) system_company_Id, #trim#(a.promo_id) promo_id, a.description, a.group_type");
            strSql.Append("  from t_condition_group a , (");
            strSql.Append(get_sql_promo_select(strRouteId, strSystemCompanyId, true));
            strSql.Append(") b ");
            strSql.Append("  where #trim#(a.system_company_Id) = b.system_company_Id ");
            strSql.Append("  and  #trim#(a.promo_id) = b.promo_id ");
            // Adds its own date range check on top of the one inside the promotion subquery.
            strSql.Append("  and " + DarFechaActual() + " between start_date and end_date ");

            return strSql.ToString();
        }

        /// <summary>
        /// Runs the condition-group query and names the result t_condition_group.
        /// </summary>
        protected virtual DataTable get_conditions(string strRouteId, string strSystemCompanyId)
        {
            return DBManager.GetDatatable(get_sql_conditions_select(strRouteId, strSystemCompanyId), false, "t_condition_group");
        }

        /// <summary>
        /// Condition lines (item, family, brand and flavor, with value limits) for the route's
        /// active promotions, joined to the same promotion subquery by trimmed ids, returned as
        /// t_condition_group_detail.
        /// </summary>
        protected virtual DataTable get_condition_group_det(string strRouteId, string strSystemCompanyId)
        {
            var strSql = new StringBuilder();
            strSql.Append(" select ");
            strSql.Append(" #trim#(a.promo_id) promo_id, #trim#(a.system_company_Id) system_company_Id, a.condition_group_id, ");
            strSql.Append(" a.line_number, #trim#(a.condition_type_id) condition_type_id, #trim#(a.item_id) item_id, ");
            strSql.Append(" a.item_type, a.value, a.min_value, ");
            strSql.Append(" a.max_value, a.item_level, #trim#(a.item_description) item_description, ");
            strSql.Append(" #trim#(a.family_id) family_id, a.flovor_id, #trim#(a.brand_id) brand_id, ");
            strSql.Append(" a.family_description, a.flavor_description, a.brand_description");
            strSql.Append(" from t_condition_group_detail a , (");
            strSql.Append(get_sql_promo_select(strRouteId, strSystemCompanyId, true));
            strSql.Append(") b ");
            strSql.Append("  where #trim#(a.system_company_Id) = b.system_company_Id ");
            strSql.Append("  and  #trim#(a.promo_id) = b.promo_id ");
            strSql.Append("  and " + DarFechaActual() + " between start_date and end_date ");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_condition_group_detail");
        }

        /// <summary>
        /// Action groups tied to condition groups for the route's active promotions, returned as
        /// t_action_group.
        /// </summary>
        protected virtual DataTable get_actions(string strRouteId, string strSystemComapanyId)
        {
            var strSql = new StringBuilder();
            strSql.Append("  select");
            strSql.Append("  #trim#(a.system_company_Id) system_company_Id, #trim#(a.promo_id) promo_id, a.action_group_id, a.condition_group_id, a.description");
            strSql.Append("  from t_action_group a ,(");
            strSql.Append(get_sql_promo_select(strRouteId, strSystemComapanyId, true));
            strSql.Append(") b ");
            strSql.Append("  where #trim#(a.system_company_Id) = b.system_company_Id ");
            strSql.Append("  and  #trim#(a.promo_id) = b.promo_id ");
            strSql.Append("  and " + DarFechaActual() + " between start_date and end_date ");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_action_group");
        }

        /// <summary>
        /// Action lines for the route's active promotions, including plus_value, joined to the
        /// promotion subquery by trimmed ids and returned as t_action_group_detail.
        /// </summary>
        protected virtual DataTable get_actions_group_det(string strRouteId, string strSystemCompanyId)
        {
            var strSql = new StringBuilder();
            strSql.Append("  select");
            strSql.Append("  #trim#(a.promo_id) promo_id,");
            strSql.Append("  #trim#(a.system_company_Id) system_company_Id,");
            strSql.Append("  a.action_group_id,");
            strSql.Append("  a.line_number,");
            strSql.Append("  #trim#(a.action_type_id) action_type_id,");
            strSql.Append("  #trim#(a.item_id) item_id,");
            strSql.Append("  a.item_type,");
            strSql.Append("  a.value,");
            strSql.Append("  a.min_value,");
            strSql.Append("  a.max_value,");
            strSql.Append("  a.item_level,");
            strSql.Append("  #trim#(a.item_description) item_description,");
            strSql.Append("  #trim#(a.family_id) family_id,");
            strSql.Append("  #trim#(a.flavor_id) flavor_id,");
            strSql.Append("  #trim#(a.brand_id) brand_id,");
            strSql.Append("  a.family_description,");
            strSql.Append("  a.flavor_description,");
            strSql.Append("  a.brand_description,");
            strSql.Append("  a.plus_value");
            strSql.Append("  from t_action_group_detail a ,( ");
            strSql.Append(get_sql_promo_select(strRouteId, strSystemCompanyId, true));
            strSql.Append(" ) b ");
            strSql.Append("  where #trim#(a.system_company_Id) = b.system_company_Id ");
            strSql.Append("  and  #trim#(a.promo_id) = b.promo_id ");
            strSql.Append("  and " + DarFechaActual() + " between start_date and end_date ");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_action_group_detail");
        }

        /// <summary>
        /// Builds a SELECT DISTINCT of the caller's column list over promotions assigned to
        /// customers served by the route. strTable is inserted as the column list, so it must use
        /// aliases a, b or c.
        /// </summary>
        protected virtual string get_sql_promo_x_cust_select(string strRouteId, string strSystemCompanyId, string strTable)
        {
            var strSql = new StringBuilder();
            strSql.Append(" select distinct ");
            strSql.Append(strTable);
            strSql.Append(" from t_promo a, t_promo_x_t_customer b, t_customers_x_t_route c");
            strSql.Append(" where a.promo_id = b.promo_id");
            strSql.Append(" and a.system_company_Id = b.system_company_Id");
            // The customer link is matched through system_company_Id2 on the assignment,
            // separately from the promotion's own company.
            strSql.Append(" and b.system_company_Id2 = c.system_company_Id");
            strSql.Append(" and b.customer_id = c.customer_id");
            strSql.Append(" and c.route_id = '");
            strSql.Append(EscaparValorSql(strRouteId));
            strSql.Append("'");
            // The company filter is the IN list from ObtenerEmpresasXRuta, so the company id
            // parameter reaches the SQL only through that helper.
            strSql.Append(string.Format(" and c.system_company_Id IN ({0}) ", ObtenerEmpresasXRuta(strRouteId, strSystemCompanyId)));

            return strSql.ToString();
        }

        /// <summary>
        /// Customer-to-promotion pairs for the route, returned as t_promo_x_t_customer; unlike the
        /// promotion query, this has no date filter.
        /// </summary>
        protected virtual DataTable get_promo_x_customer(string strRouteId, string strSystemCompanyId)
        {
            return DBManager.GetDatatable(get_sql_promo_x_cust_select(strRouteId, strSystemCompanyId
                , "#trim#(b.system_company_Id) system_company_Id, #trim#(b.promo_id) promo_id, #trim#(b.customer_id) customer_id"), false, "t_promo_x_t_customer");
        }

        /// <summary>
        /// Returns the SQL for surveys active on the route date that are assigned to the route, to
        /// the route's channel, or to customers on the route. Each branch is DISTINCT and UNION
        /// removes surveys found through more than one branch; the text is returned unexecuted.
        /// </summary>
        protected virtual string get_survey_sql(string strRouteId, string strSystemCompanyId)
        {
            var strSql = new StringBuilder();
            strSql.Append(" select distinct  #trim#(a.survey_id) survey_id, #trim#(a.system_company_Id) system_company_Id, a.description,   a.questions, a.name, a.title,   a.start_date, a.end_date from t_survey a, t_survey_x_t_route b ");
            strSql.Append(" where a.survey_id = b.survey_id");
            strSql.Append(" and a.system_company_Id = b.system_company_Id");
            strSql.Append(" and  " + DarFechaActual() + " between a.start_date and a.end_date ");
            strSql.Append(" and b.route_id ='");
            strSql.Append(EscaparValorSql(strRouteId));
            strSql.Append("'");
            strSql.Append(" and b.system_company_Id ='");
            strSql.Append(EscaparValorSql(strSystemCompanyId));
            strSql.Append("'");
            strSql.Append(" union ");
            strSql.Append(" select distinct #trim#(a.survey_id) survey_id, #trim#(a.system_company_Id) system_company_Id, a.description,   a.questions, a.name, a.title,   a.start_date, a.end_date from t_survey a, t_survey_x_t_channel b , t_route  c");
            strSql.Append(" where a.survey_id = b.survey_id");
            strSql.Append(" and a.system_company_Id  = b.system_company_Id");
            strSql.Append(" and a.system_company_Id = c.system_company_Id");
            strSql.Append(" and  " + DarFechaActual() + " between a.start_date and a.end_date ");
            strSql.Append(" and b.channel_id = c.channel_id");
            strSql.Append(" and c.route_id = '");
            strSql.Append(EscaparValorSql(strRouteId));
            strSql.Append("'");
            strSql.Append(" and c.system_company_Id ='");
            strSql.Append(EscaparValorSql(strSystemCompanyId));
            strSql.Append("'");
            strSql.Append(" union ");
            strSql.Append(" select distinct #trim#(a.survey_id) survey_id, #trim#(a.system_company_Id) system_company_Id, a.description,   a.questions, a.name, a.title,   a.start_date, a.end_date  from t_survey a, t_survey_x_customer b, t_customers_x_t_route c");
            strSql.Append(" where ");
            strSql.Append(" a.survey_id  = b.survey_id");
            strSql.Append(" and a.system_company_Id=  b.system_company_Id");
            strSql.Append(" and  " + DarFechaActual() + " between a.start_date and a.end_date ");
            strSql.Append(" and b.customer_id = c.customer_id");
            strSql.Append(" and b.system_company_Id = c.system_company_Id");
            strSql.Append(" and c.route_id = '");
            strSql.Append(EscaparValorSql(strRouteId));
            strSql.Append("'");
            strSql.Append(" and c.system_company_Id ='");
            strSql.Append(EscaparValorSql(strSystemCompanyId));
            strSql.Append("'");

            return strSql.ToString();
        }


    }
}
