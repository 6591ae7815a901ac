/*
 * Builds the data packages a handheld downloads for a sales route and answers a few lookups, by
 * assembling SQL text, running it through DBManager and zipping the resulting DataSet with zip_ds.
 * ObtenerRutaInicial wraps ObtenerRuta, which first resolves the route from the user and checks
 * the device licence. It then stores the route values in inherited properties (IdRuta, IdEmpresa
 * and others) that the package and query methods read. Next it fills one DataSet inside a single
 * transaction, and finally binds the route to the device id in a second transaction. The remaining
 * overrides supply column lists and queries to the base class; string values placed between quotes
 * go through EscaparSql, and numeric arguments are checked with long.TryParse before being
 * inserted unquoted.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Threading;
using System.Web;
using System.Web.Services;
using Cytenor.Data;

using System.Globalization;
using System.Text;

using Cytenor;
using Cytenor.Application.eSFA;

namespace EsfaServicio.WebServices.Esfa3
{
	/// <summary>
	/// Service variant that inherits the package pipeline from WsEsfa3 and overrides only the hooks
	/// below, so any behaviour not overridden here comes from the base class.
	/// </summary>
	[WebService(Namespace = "http://tempuri.org/")]
	[WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
	[ToolboxItem(false)]
	public class WsEsfa3Braretia : WsEsfa3
	{
		
		#region Constructor

		public WsEsfa3Braretia()
        {
        }

		#endregion

		#region ObtenerInformacion

        /// <summary>
        /// Returns the product column list as one fragment for a query built elsewhere; the last
        /// column, c.costo, has no trailing comma so the caller can append FROM directly, and a
        /// column added at the end must also add a comma to the line before it.
        /// </summary>
        protected override string ObtenerCamposDeProducto()
        {
            var strSql = new StringBuilder();

            strSql.Append("  #trim#(c.producto_id) item_id,");
            strSql.Append("  c.producto_dsc description,");
            strSql.Append("  c.producto_ldsc large_description,");
            strSql.Append("  #trim#(c.familia_id) family_id ,");
            strSql.Append("  #trim#(c.familia_dsc) family_dsc,");
            strSql.Append("  #trim#(c.marca_id) brand_id,");
            strSql.Append("  #trim#(c.marca_dsc) brand_dsc,");
            strSql.Append("  #trim#(c.sabor_id) flavor_id,");
            strSql.Append("  #trim#(c.sabor_dsc) flavor_dsc,");
            strSql.Append("  c.pro_total_id pro_total_id,");
            strSql.Append("  c.pro_total_dsc pro_total_dsc,");
            strSql.Append("  #trim#(c.stock_um) stock_um, ");
            strSql.Append("  c.imagen, ");
            strSql.Append("  c.costo ");

            return strSql.ToString();

        }
		/// <summary>
		/// No exception escapes this method: any failure in ObtenerRuta becomes a one-row result
		/// table with result_type ERR and the exception message, zipped under the route id "ERR",
		/// so the caller receives an error package instead of a fault.
		/// </summary>
		protected override byte[] ObtenerRutaInicial(string strUserId, string strPassword, string strHhId)
		{
            try{
                return ObtenerRuta(strUserId, strPassword, strHhId);
            }catch(Exception ex){
                //Armando un datatable con el exception
                DataTable dtResult = CreateDtResult();
                DataSet dsResult = new DataSet();
                DataRow drResult = dtResult.NewRow();
                drResult["result_type"] = "ERR";
                drResult["description"] = ex.Message;
                drResult["package_id"] = "-1";
                drResult["date"] = DateTime.Now;
                dtResult.Rows.Add(drResult);

                //Comprimirlo en un dataset
                dsResult.Tables.Add(dtResult);
                
                return zip_ds(dsResult, "ERR", strUserId);
            }
		}
        /// <summary>
        /// Steps run in a fixed order. Route values come first, because the package methods read
        /// the properties set from them. Every package is then added to the same dsData under
        /// transaction iTransaccionId, which is committed only after the last package. Only after
        /// that commit is the device bound to the route, in its own transaction.
        /// </summary>
        private byte[] ObtenerRuta(string strUserId, string strPassword, string strHhId){
			// Culture-sensitive formatting and parsing on this thread use es-GT while the packages
			// are built.
			Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
			int iTransaccionId = ((DBManager)DBManager).Transaction.Begin();
			((DBManager)DBManager)[iTransaccionId].CreateCommand().CommandTimeout = 1200;
			DatFechaRuta = DateTime.Now;
			//'se obtendrá la ruta
			var dsData = new DataSet();
			string strRouteId;
			// Holds the label of the step in progress; both catch blocks prefix it to the
			// exception message so the failing step can be identified.
			string strRouteErp = "";
			// Set once the first transaction is committed, so the outer catch does not try to roll
			// back a transaction that was already committed.
			bool blnRutaConfirmada = false;
			try
			{
				strRouteErp = "get_route_values";
				string strSupervisorId;
				string strPriceListId;
				string strWarehouseId;
				string strLocation;
				string strSystemCompanyId;

				// strUserId is passed by ref, so get_route_values may replace it, and the value it
				// leaves is the one stored in IdUsuarioRuta and passed to zip_ds.
				get_route_values(ref strUserId, out strRouteId, out strSystemCompanyId, out strPriceListId, out strWarehouseId, out strLocation, out strSupervisorId);

				var cs = new Criptografia.CriptografiaServicio();
				// The licence check receives the encrypted device id, not the raw strHhId; if it
				// throws, the outer catch rolls back before any package query has run.
				string encHhId = cs.Encriptar(strHhId);
				cs.VerificaLicencia(encHhId, strSystemCompanyId, strRouteId);
				//lo primero que se hará es ver si la ruta dada pertenece a este dispositivo
				var strSql = new StringBuilder();

				// Cleared so a failure in GetUserDB is reported without a step label.
				strRouteErp = "";

				string strDBUser = DBManager.GetUserDB(strSystemCompanyId);

				
				// obtenemos los valores que pueden cambiar de ruta a ruta
				IdEmpresa = strSystemCompanyId;
				IdListaPrecios = strPriceListId;
				IdRuta = strRouteId;
				IdUsuarioRuta = strUserId;
				UsuarioDb = strDBUser;
				Ubicacion = strLocation;
				IdBodega = strWarehouseId;
				IdSupervisor = strSupervisorId;

				

				strRouteErp = "obtenerPaqueteProducto";
                // Each package appends its tables to dsData; table names must differ across
                // packages because a DataSet rejects two tables with the same name.
                ObtenerPaqueteProducto(ref dsData);

				strRouteErp = "obtenerPaqueteCliente";
                ObtenerPaqueteCliente(ref dsData);

				strRouteErp = "ObtenerPaqueteSerie";
                ObtenerPaqueteSerie(ref dsData);

				strRouteErp = "ObtenerPaqueteFinanza";
				ObtenerPaqueteFinanza(ref dsData);

                strRouteErp = "ObtenerPaqueteObjetivo";
                ObtenerPaqueteObjetivo(ref dsData);

                strRouteErp = "ObtenerPaqueteGrupoProducto";
                ObtenerPaqueteGrupoProducto(ref dsData);

                strRouteErp = "ObtenerPaqueteListaPrecio";
                ObtenerPaqueteListaPrecio(ref dsData);

				//Obtenemos la informacion que es estatica o no se puede obtener por ruta
				strRouteErp = "obtenerPaqueteFiltros";
				ObtenerPaqueteFiltros(ref dsData);

				strRouteErp = "obtenerPaquetePrivilegio";
				ObtenerPaquetePrivilegio(ref dsData);

				//' #Ruta==================================================
				strRouteErp = "obtenerPaqueteRuta";
				ObtenerPaqueteRuta(ref dsData);

				strRouteErp = "obtenerPaqueteConfiguraciones";
				ObtenerPaqueteConfiguraciones(ref dsData);
				//si todo sale bien entonces se hace commit y guarda la transaccion
				((DBManager)DBManager).Transaction.Commit(iTransaccionId);
				blnRutaConfirmada = true;


				//' si todo anda bien guardamos en la ruta el id del dispositivo, la ruta sera de este dispositivo
				strRouteErp = "Me.DBManager.Transaction.Begin()";
				// A separate transaction, so the device binding can fail and roll back without
				// undoing the package reads already committed.
				var iTransaccionDevice = ((DBManager)DBManager).Transaction.Begin();
				try
				{
					// Returns 1 only when the route exists for this company and is either
					// unclaimed (HH_ID null) or already claimed by this same device; a route held
					// by another device yields no row and ends in the "Este Dispositivo no
					// coincide" error.
					strSql.Append("select  1  from T_ROUTE  rut ");
					strSql.Append("where rut.ROUTE_ID ='");
					strSql.Append(EscaparSql(strRouteId));
					strSql.Append("' ");
					strSql.Append("and system_company_Id = '");
					strSql.Append(EscaparSql(strSystemCompanyId));
					strSql.Append("' ");
					strSql.Append("and (HH_ID is null or HH_ID ='");
					strSql.Append(EscaparSql(strHhId));
					strSql.Append("') ");

					if (DBManager.GetString(strSql.ToString(), iTransaccionDevice) == "1")
					{
						// Reset so the UPDATE text does not follow the SELECT in the same builder.
						strSql.Length = 0;
						strSql.Append("update T_ROUTE ");
						strSql.Append("set HH_ID  =  '");
						strSql.Append(EscaparSql(strHhId));
						strSql.Append("'");
						strSql.Append("where ROUTE_ID ='");
						strSql.Append(EscaparSql(strRouteId));
						strSql.Append("' ");
						strSql.Append("and system_company_Id = '");
						strSql.Append(EscaparSql(strSystemCompanyId));
						strSql.Append("' ");
						strRouteErp = "update T_ROUTE ";

                        // Exactly one row must change; zero or several updated rows count as
                        // access denied and roll back the binding.
                        if (DBManager.ExecuteUpdate(strSql.ToString(), iTransaccionDevice) != 1)
							throw new Exception("Acceso Denegado!");
					}
					else
					    throw new Exception("Este Dispositivo no coincide con esta Ruta");

					
					((DBManager)DBManager).Transaction.Commit(iTransaccionDevice);
				}
				catch (Exception ex)
				{
					((DBManager)DBManager).Transaction.Rollback(iTransaccionDevice);
					// The message gains the current step label here and again in the outer catch,
					// so a device mismatch surfaces as the Begin() label twice followed by "Este
					// Dispositivo no coincide con esta Ruta".
					throw new Exception(strRouteErp + " " + ex.Message);
				}
			}
			catch (Exception ex)
			{
				if (!blnRutaConfirmada)
					((DBManager)DBManager).Transaction.Rollback(iTransaccionId);
				throw new Exception(strRouteErp + " " + ex.Message);
			}

            // Reached only when both transactions succeeded; the package is zipped under the
            // resolved route id.
            return zip_ds(dsData, strRouteId, strUserId);
		}

		#endregion

		#region get

		/// <summary>
		/// Adds two tables: t_invoice, with the open (doc_status O), uncanceled ERP invoices of
		/// every customer assigned to route IdRuta, and t_invoice_row, with the lines of those same
		/// invoices. The route comes from the IdRuta property, not from the strRouteId parameter.
		/// When dr is given, it receives an MSG or ERR status; with dr null an exception is
		/// swallowed, and t_invoice may already be in dsData if the row query failed.
		/// </summary>
		protected override void get_invoices(string strRouteId, ref DataSet dsData, DataRow dr)
		{
			try
			{
				var strSql = new StringBuilder();

				strSql.Append(" select b.doc_entry, #trim#(b.system_company_Id) system_company_Id, b.doc_num,   b.doc_type, b.canceled, ");
				strSql.Append(" b.printed, b.object_type, b.doc_date,   b.doc_due_date, #trim#(b.card_code) card_code, b.card_name,   b.address, ");
				strSql.Append(" b.vat_sum, b.vat_sum_fc,   b.disc_percent, b.disc_sum, b.disc_sum_fc,   #trim#(b.doc_curr) doc_curr, b.doc_rate, b.doc_total, ");
				// ref2, sync and serie_type are constants written into every row, not columns read
				// from t_invoice_erp.
				strSql.Append(" b.doc_total_fc, b.paid_to_date, b.paid_fc,   b.ref1, 'ERP' as ref2, b.comments,   b.doc_time, #trim#(b.slp_code) slp_code, ");
				strSql.Append(" b.confirmed, b.create_date, #trim#(b.series) series,    b.tax_date, b.address2, b.paid_sum,   b.paid_sum_fc, ");
				strSql.Append(" b.update_date,   b.vat_date, b.cancel_date, b.doc_status, 'N' as sync, 'IN' as serie_type ");
				strSql.Append(" from t_invoice_erp b ");
				strSql.Append(" where  card_code in ( ");

				strSql.Append(" select distinct a.customer_id from t_customers_x_t_route a ");
                strSql.Append(" where a.route_id = '" + EscaparSql(IdRuta) + "') ");

				strSql.Append(" and   b.canceled= 'N' ");
				strSql.Append(" and  b.doc_status ='O' ");

				dsData.Tables.Add(DBManager.GetDatatable(strSql.ToString(), false, "t_invoice"));
				
				strSql.Length = 0;
				strSql.Append(" select b.line_num, #trim#(b.system_company_Id) system_company_Id, b.doc_entry,   b.target_type, b.target_entry, b.base_ref, ");
				strSql.Append(" b.base_type, b.base_entry, b.base_line,   b.line_status,  #trim#(b.item_code)  item_code, b.description,   b.quantity, ");
				strSql.Append(" b.ship_date, b.open_qty,   b.price, #trim#(b.currency) currency, b.rate,   b.disc_prcnt, b.line_total, b.total_frgn, ");
				strSql.Append(" b.open_sum, b.open_sum_fc, #trim#(b.whs_code) whs_code,   #trim#(b.slp_code) slp_code, b.commission, b.tax_status,   b.vat_prcnt, ");
				strSql.Append(" b.tax_type, #trim#(b.tax_code) tax_code, b.vat_sum, b.vat_sum_frgn, b.base_qty, b.acct_code ");
				strSql.Append(" from t_invoice_erp_row b ");
				strSql.Append(" where doc_entry  in ( ");
				// The row query repeats the header filter as a subquery on doc_entry, so both
				// tables cover the same invoices.
				strSql.Append(" select doc_entry from  t_invoice_erp b where  card_code in ( ");
                strSql.Append(" select distinct a.customer_id ");
                strSql.Append(" from t_customers_x_t_route a ");
                strSql.Append(" where a.route_id = '" + EscaparSql(IdRuta) + "') ");
				strSql.Append(" and   b.canceled= 'N' ");
				strSql.Append(" and  b.doc_status ='O') ");

				dsData.Tables.Add(DBManager.GetDatatable(strSql.ToString(), false, "t_invoice_row"));


				if (dr == null) return;
				dr["result_type"] = "MSG";
				dr["description"] = "Proceso exitoso";
				dr["date"] = DateTime.Now;

			}
			catch (Exception ex)
			{
				if (dr == null) return;
				dr["result_type"] = "ERR";
				dr["description"] = ex.Message;
				dr["date"] = DateTime.Now;
			}
		}

		/// <summary>
		/// Appends the customer column list to the caller's builder; new ('0') and selected (0) are
		/// constants, and barcode, unqualified unlike the b. columns, ends without a comma so the
		/// caller continues with FROM.
		/// </summary>
		protected override void ObtenerColumnasCliente(ref StringBuilder strSql)
		{
			strSql.Append("   #trim#(b.customer_id) customer_id,");
			strSql.Append("   #trim#(b.system_company_Id) system_company_Id,");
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
			strSql.Append("   0 selected , ");
			strSql.Append("   barcode ");
			
		}

		/// <summary>
		/// Returns the route's customer assignments with a constant attended value of 'N'. The
		/// company condition is whatever DarEmpresasXRuta returns, appended right after
		/// "system_company_Id ", so that text must carry its own operator and value.
		/// </summary>
		protected override DataTable get_customers_x_route(string strRouteId, string strSystemCompanyId)
		{
			var strSql = new StringBuilder();
			strSql.Append(" select");
			strSql.Append(" #trim#(customer_id) customer_id");
			strSql.Append(" , #trim#(route_id) route_id");
			strSql.Append(" , #trim#(system_company_Id) system_company_Id");
			strSql.Append(" , sync");
			strSql.Append(" , day_");
			strSql.Append(" , #trim#(week_) week_");
			strSql.Append(" , priority");
			strSql.Append(" , deactivate");
			strSql.Append(" , deactivate_comment");

			strSql.Append(",'N' attended  ");

			strSql.Append(" from t_customers_x_t_route");
			strSql.Append(" where route_id ='");
			strSql.Append(EscaparSql(strRouteId));
			strSql.Append("'");
			strSql.Append(" and system_company_Id ");
			strSql.Append(DarEmpresasXRuta(strRouteId, strSystemCompanyId));

			return DBManager.GetDatatable(strSql.ToString(), false, "t_customers_x_t_route");

		}

		/// <summary>
		/// Retorna el string de consulta para obtener el detalle de inventario de acuerdo a la ruta
		/// </summary>
		/// <param name="idArticulo">Id del articulo</param>
		/// <param name="routeId">Id de la ruta</param>
		/// <returns>String con la trama del resultado</returns>
		protected override string ObtenerInventarioDetallado(string idArticulo, string routeId)
		{
			var strSql = new StringBuilder();

			strSql.Append(" SELECT");
			// Positions inside item_id carry the variant: characters 9-11 are the size and 12-14
			// the color, and the LIKE below matches every item whose id starts with idArticulo.
			strSql.Append(" SUBSTRING(tixw.item_id, 12, 3) color_id,");
			strSql.Append(" SUBSTRING(tixw.item_id, 9, 3) size_id,");
			strSql.Append(" tuxb.warehouse_des,");
			strSql.Append(" tixw.on_hand");
			strSql.Append(" FROM T_WAREHOUSE_X_ROUTE twxr");
			strSql.Append(" LEFT JOIN T_ITEM_X_WAREHOUSE tixw");
			strSql.Append(" ON twxr.WHS_CODE = tixw.warehouse_id");
			// Warehouse descriptions come from a table named with its database and schema; the
			// inner join drops stock rows whose warehouse has no entry there.
			strSql.Append(" JOIN eSFA_Interface_Zalvoza.dbo.t_ubicaciones_x_bodega tuxb");
			strSql.Append(" ON tixw.warehouse_id = tuxb.warehouse_id");
			strSql.Append(" WHERE twxr.route_id = '" + EscaparSql(routeId) + "'");
			strSql.Append(" AND tixw.item_id LIKE '" + EscaparSql(idArticulo) + "%'");
			strSql.Append(" ORDER BY tixw.warehouse_id");

			var dataTableResultado = DBManager.GetDatatable(strSql.ToString(), false, "t_item_x_warehouse");
			// The empty return also guards the final Length - 1, which would otherwise be negative
			// on an empty builder.
			if (dataTableResultado == null || !(dataTableResultado.Rows.Count > 0)) return String.Empty;

			// The builder is reused for the text result. For each color it writes "color$", then,
			// per size, a header, a 40-dash rule and one line per store, with colors separated by
			// "|"; two colors 010 and 020 give "010$...|020$...".
			strSql.Length = 0;
			//Hacer grouping por color color_id
			var colores = dataTableResultado.AsEnumerable().GroupBy(x => x["color_id"]);
			foreach (var colorGrouping in colores)
			{
				strSql.Append(colorGrouping.Key + "$"); //Apenda el color y el separador de columna
				//Hacer grouping por talla size_id
				var tallas = colorGrouping.GroupBy(y => y["size_id"]);
				//Recorrer -> Concatenar key + color
				foreach (var tallaGrouping in tallas)
				{
					// The header is "TALLA: " plus the size, right-aligned to 25 characters.
					strSql.Append(String.Format("TALLA: {0}", tallaGrouping.Key).PadLeft(25));
					strSql.Append(Environment.NewLine);
					strSql.Append("Tienda".PadRight(20));
					strSql.Append("Disponible".PadLeft(20));
					strSql.Append(Environment.NewLine);
					strSql.Append("----------------------------------------");
					strSql.Append(Environment.NewLine);
					foreach (var row in tallaGrouping)
					{
						// Store names are padded to 30 and quantities right-aligned to 7, so each
						// line is 37 characters; Convert.ToInt32 rounds a fractional on_hand to a
						// whole number, midpoints to even.
						strSql.Append(row["warehouse_des"].ToString().PadRight(30));
						strSql.Append(Convert.ToInt32(row["on_hand"]).ToString().PadLeft(7));
						strSql.Append(Environment.NewLine);
					}
					strSql.Append(Environment.NewLine);
				}
				strSql.Append("|");  //Apendar el separador de color
			}
			strSql.Length = strSql.Length - 1;  //Remover el ultimo separador de color

			return strSql.ToString();
		}

		/// <summary>
		/// Retorna el nombre de la tabla de facturas en el erp.
		/// </summary>
		/// <returns>string</returns>
		private string TablaFacturasErp()
		{
			// Also used with a _row suffix to name the invoice line table, so both tables must
			// follow that naming.
			return "t_invoice_erp";
		}

		private static string EscaparSql(string valor)
		{
			// Doubles single quotes so the value can sit inside a SQL string literal: O'Brien
			// becomes O''Brien. Null returns null, which concatenates as an empty string.
			return valor == null ? null : valor.Replace("'", "''");
		}

        /// <summary>
        /// Obtiene la informacion de la factura mediante el serieid y el tipo de serie
        /// </summary>
        /// <param name="serieId">Serie id</param>
        /// <param name="serieType">Serie tipo</param>
        /// <param name="routeId">Ruta id para que los metodos que comprimen la data sepan en que ruta esta el usuario</param>
        /// <param name="userId">Usuario id, para que los metodos que comprimen la data sepan a que usuario se le va comprimir</param>
        /// <returns></returns>
        protected override byte[] ObtenerInformacionFacturaErp(string serieId, string serieType, string routeId, string userId)
        {
            try
            {
                long numero;
                // Both values are inserted unquoted into the WHERE clause, so each must parse as a
                // long; otherwise null is returned and no query runs. numero only receives the
                // parsed values.
                if (!long.TryParse(serieId, out numero) || !long.TryParse(serieType, out numero)) return null;

                var dsData = new DataSet("NewDataSet");
                var strSql = new StringBuilder();

                strSql.Append(" SELECT doc_entry, doc_num, series, slp_code, system_company_id, address, card_code, card_name, doc_total, doc_status");
                strSql.Append(" from " + TablaFacturasErp() + " ");
                strSql.Append(" where doc_num = " + serieId + " and series = " + serieType);

                var dataTableInvoice = DBManager.GetDatatable(strSql.ToString(), false, "t_invoice");
                if (dataTableInvoice == null) return null;
                dsData.Tables.Add(dataTableInvoice);

                strSql.Length = 0;
                strSql.Append(" SELECT doc_entry, line_num, system_company_id, item_code, description, quantity, price, line_total, whs_code, slp_code, vat_sum, acct_code");
                strSql.Append(" from " + TablaFacturasErp() + "_row");
                // Lines are read for the first matching header only; an empty header table makes
                // Rows[0] throw, and the catch turns that into a null result.
                strSql.Append(string.Format(" where doc_entry = {0}", dataTableInvoice.Rows[0]["doc_entry"]));
                dsData.Tables.Add(DBManager.GetDatatable(strSql.ToString(), false, "t_invoice_row"));

                return zip_ds(dsData, routeId, userId);
            }
            catch (Exception)
            {
                // Every failure, including database errors, returns null rather than an error
                // package.
                return null;
            }
        }

        /// <summary>
        /// Obtiene la cuenta recibos emitidos en una fecha dada mas los saldos adeudados de las facturas
        /// </summary>
        /// <param name="fechaInicio">Fecha de inicio</param>
        /// <param name="fechaFin">Fecha de fin</param>
        /// <param name="slpCode">Slp code</param>
        /// <param name="routeId">Ruta id para que los metodos que comprimen la data sepan en que ruta esta el usuario</param>
        /// <param name="userId">Usuario id, para que los metodos que comprimen la data sepan a que usuario se le va comprimir</param>
        /// <returns></returns>
        protected override byte[] ConsultarCuentas(string fechaInicio, string fechaFin, string slpCode, string routeId, string userId)
        {
            try
            {
                long numero;
                // slpCode is placed unquoted in the procedure call, so it must parse as a long.
                if (!long.TryParse(slpCode, out numero)) return null;

                var dsData = new DataSet("NewDataSet");
                var strSql = new StringBuilder();

                // The procedure runs through OPENQUERY, whose query text is itself a string
                // literal, so the dates are escaped twice: one quote becomes four, the outer
                // literal reduces them to two and the inner call to one. Result columns are
                // renamed '1' to '15', so consumers see only those labels.
                strSql.Append("select [CardName] as '1', [CardCode] as '2', [DocDate] as '3', [No_Fact1] as '4', [No_Fact2] as '5', [valor de fact] as '6', [COD VENDEDOR] as '7', [VENDEDOR] as '8', [#Abono] as '9', [Desc] as '10', [Devol] as '11', [Imp.NC] as '12', [Cheque Post] as '13', [Cheque Fech] as '14', [Efectivo] as '15' from openquery([192.168.100.240], 'EXEC [base2010].dbo.SP_Detalle_Cobros ''" + EscaparSql(EscaparSql(fechaInicio)) + "'', ''" + EscaparSql(EscaparSql(fechaFin)) + "'',  " + slpCode + "')");

                var dataTableCollections = DBManager.GetDatatable(strSql.ToString(), false, "t_consulta_cuentas");

                dsData.Tables.Add(dataTableCollections);
                return zip_ds(dsData, routeId, userId);
            }
            catch (Exception)
            {
                // Any failure yields null.
                return null;
            }
        }

		#endregion
	}
}
