/*
 * Provides a lighter route download and several query overrides for another WsEsfa3 variant.
 * ObtenerRutaInicial resolves the route, verifies the device licence and sets the inherited route
 * properties. It then fills a DataSet with only the filter, privilege and route packages in one
 * transaction, and binds the route to the device in a second. Exceptions are not converted into a
 * result package; they propagate, prefixed with the label of the failing step. The package
 * overrides read the same inherited properties, so they depend on those being set first.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Threading;
using System.Web;
using System.Web.Services;
using System.Globalization;
using System.Text;
using Cytenor.Data;

namespace EsfaServicio.WebServices.Esfa3
{
	[WebService(Namespace = "http://tempuri.org/")]
	[WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
	[ToolboxItem(false)]
	public class WsEsfa3Ra : WsEsfa3
	{
		#region ObtenerInformacion

		/// <summary>
		/// Same two-transaction sequence as the other route download, but with a 100000 timeout and
		/// only three packages; the product, customer and finance packages are not requested here.
		/// </summary>
		protected override byte[] ObtenerRutaInicial(string strUserId, string strPassword, string strHhId)
		{
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            int iTransaccionId = ((DBManager)DBManager).Transaction.Begin();
            ((DBManager)DBManager)[iTransaccionId].CreateCommand().CommandTimeout = 100000;
			DatFechaRuta = DateTime.Now;
			//'se obtendrá la ruta
			var dsData = new DataSet();
			string strRouteId;
			string strRouteErp = "";
			// True until the read transaction commits; the outer catch rolls back only while it is
			// still open.
			bool blnLecturaAbierta = true;
			try
			{
				strRouteErp = "get_route_values";
				string strSupervisorId;
				string strPriceListId;
				string strWarehouseId;
				string strLocation;
				string strSystemCompanyId;

				get_route_values(ref strUserId, out strRouteId, out strSystemCompanyId, out strPriceListId, out strWarehouseId, out strLocation, out strSupervisorId);

				var cs = new Criptografia.CriptografiaServicio();
			    string encHhId = cs.Encriptar(strHhId);
                cs.VerificaLicencia(encHhId, strSystemCompanyId, strRouteId);
				//lo primero que se hará es ver si la ruta dada pertenece a este dispositivo
				var strSql = new StringBuilder();

				strRouteErp = "";

                var strDBUser = DBManager.GetUserDB(strSystemCompanyId);

				// obtenemos los valores que pueden cambiar de ruta a ruta
				IdEmpresa = strSystemCompanyId;
				IdListaPrecios = strPriceListId;
				IdRuta = strRouteId;
				IdUsuarioRuta = strUserId;
                UsuarioDb = strDBUser;
                Ubicacion = strLocation;
                IdBodega = strWarehouseId;
                IdSupervisor = strSupervisorId;
				//Obtenemos la informacion que es estatica o no se puede obtener por ruta
				strRouteErp = "obtenerPaqueteFiltros";
				// Filters come first; ObtenerPaqueteFiltros reads IdRuta and IdEmpresa, set just
				// above.
				ObtenerPaqueteFiltros(ref dsData);

				strRouteErp = "obtenerPaquetePrivilegio";
				ObtenerPaquetePrivilegio(ref dsData);

				//' #Ruta==================================================
				strRouteErp = "obtenerPaqueteRuta";
				ObtenerPaqueteRuta(ref dsData);

                ((DBManager)DBManager).Transaction.Commit(iTransaccionId);
                blnLecturaAbierta = false;

				//' si todo anda bien guardamos en la ruta el id del dispositivo, la ruta sera de este dispositivo
				strRouteErp = "Me.DBManager.Transaction.Begin()";
                // Separate transaction for the device binding, so a mismatch does not undo the
                // committed reads.
                int iTransaccionDevice = ((DBManager)DBManager).Transaction.Begin();

				try
				{
					// Yields 1 only when the route is free (HH_ID null) or already bound to this
					// device.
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

                        // Exactly one updated row is required; otherwise the binding rolls back
                        // with "Acceso Denegado!".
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
					throw new Exception(strRouteErp + " " + ex.Message);
				}
			}
			catch (Exception ex)
			{
				if (blnLecturaAbierta)
					((DBManager)DBManager).Transaction.Rollback(iTransaccionId);
				// Messages from the inner catch receive the same label a second time here.
				throw new Exception(strRouteErp + " " + ex.Message);
			}

			return zip_ds(dsData, strRouteId, strUserId);
		}

		#endregion

		#region get

		/// <summary>
		/// Reads discount prices for one discount code from esfa_discount_price_date under the
		/// schema named by strDbUser, returning rate as status; strIdEmpresa and strIdRuta do not
		/// restrict the query.
		/// </summary>
		protected override DataTable get_discount_price_x_date(string strDbUser, string strDiscountCode, string strIdEmpresa, string strIdRuta)
		{
			string sql = string.Empty;
			sql += "  select a.discount_code, a.part_id , #trim#(a.selling_um) selling_um, a.default_unit_price, change_date, rate as status ";
			sql += "  from " + strDbUser + ".esfa_discount_price_date a";
			sql += "  where discount_code = '" + EscaparSql(strDiscountCode) + "'";
			return DBManager.GetDatatable(sql, false, "t_discount_price_date");
		}

		/// <summary>
		/// Lists survey assignments per customer: property_id is exposed as customer_id, and only
		/// rows whose trimmed company and survey ids match a row of the get_survey_sql subquery are
		/// kept, through a join written in the WHERE clause.
		/// </summary>
		protected override DataTable get_survey_x_customer(string strRouteId, string strSystemCompanyId)
		{
			var strSql = new StringBuilder();
			strSql.Append(" select ");
			strSql.Append(" #trim#(a.survey_id) survey_id,");
			strSql.Append(" #trim#(a.system_company_Id) system_company_Id,");
			strSql.Append(" #trim#(a.property_id) customer_id,");
			strSql.Append(" a.obligatory,");
			strSql.Append(" a.start_date,");
			strSql.Append(" a.end_date");
			strSql.Append(" from ");
			strSql.Append(" T_SURVEY_X_PROPERTY a");
			strSql.Append(" ,( ");
			strSql.Append(get_survey_sql(strRouteId, strSystemCompanyId));
			strSql.Append(" )  b");
			strSql.Append(" where  (b.system_company_Id = #trim#(a.system_company_Id)  and ");
			strSql.Append(" b.survey_id = #trim#(a.survey_id)) ");

			return DBManager.GetDatatable(strSql.ToString(), false, "t_survey_x_customer");
		}

		/// <summary>
		/// Returns one value per T_CONFIG item, preferring the route's override: the LEFT JOIN
		/// keeps every global item and ISNULL falls back to it. A global value of 10 with a route
		/// value of 5 gives 5; with no route row it gives 10.
		/// </summary>
		protected override DataTable ObtenerConfiguraciones()
		{
			var strSql = new StringBuilder();
			strSql.Append("SELECT ");
			strSql.Append("tc.SYSTEM_COMPANY_ID, ");
			strSql.Append("tc.item_id ITEM_ID, ");
			strSql.Append("ISNULL(tcxr.value, tc.value) VALUE ");
			strSql.Append("FROM T_CONFIG tc LEFT JOIN (SELECT * FROM T_CONFIG_X_ROUTE WHERE route_id = '" + EscaparSql(IdRuta) + "') tcxr ");
			strSql.Append("ON tc.item_id = tcxr.item_id ");
			return DBManager.GetDatatable(strSql.ToString(), false, "T_CONFIG");
		}

		private static string EscaparSql(string valor)
		{
			// Doubles single quotes for use inside a SQL string literal; null stays null.
			return valor == null ? null : valor.Replace("'", "''");
		}

		#endregion

		#region ObtenerPaquetes
		/// <summary>
		/// Paquete Promoción
		/// </summary>
		protected override void ObtenerPaquetePromo(ref DataSet ds)
		{
		}

		/// <summary>
		/// Paquete filtros
		/// </summary>
		protected override void ObtenerPaqueteFiltros(ref DataSet ds)
		{
			// Adds four tables in order: print settings for the route, business types, the
			// route-aware configuration above and print formats.
			ds.Tables.Add(get_print_x_route(IdRuta, IdEmpresa));
			ds.Tables.Add(get_business_type(IdEmpresa));
            ds.Tables.Add(ObtenerConfiguraciones());
			ds.Tables.Add(ObtenerFormatosDeImpresion());
		}

		/// <summary>
		/// Paquete Finanzas
		/// </summary>
		protected override void ObtenerPaqueteFinanza(ref DataSet ds)
		{
			// Banks and customer taxes are read for the route; currencies and taxes are read
			// without route or company arguments.
			ds.Tables.Add(get_banks(IdEmpresa, IdRuta));
			ds.Tables.Add(get_currencies());
			ds.Tables.Add(get_currency_x_system_company(IdEmpresa));
			ds.Tables.Add(get_taxes());
			ds.Tables.Add(get_taxes_x_customers(IdEmpresa, IdRuta));
		}

		/// <summary>
		/// Paquete Clientes
		/// </summary>
		protected override void ObtenerPaqueteCliente(ref DataSet ds)
		{
			// Holds the name of the call in progress so the rethrown message says which of the
			// three queries failed.
			string strTablaErp = string.Empty;

			try
			{
				strTablaErp = "get_customers_x_route";
				ds.Tables.Add(get_customers_x_route(IdRuta, IdEmpresa));

				strTablaErp = "get_customers";
				ds.Tables.Add(get_customers(IdRuta, IdEmpresa));

				strTablaErp = "DarTiposDePagoPorCliente";
				ds.Tables.Add(DarTiposDePagoPorCliente(IdRuta, IdEmpresa));
			

			}
			catch (Exception ex)
			{
				throw new Exception(strTablaErp + " " + ex.Message);
			}
		}

		/// <summary>
		/// Paquete de Productos
		/// </summary>
		protected override void ObtenerPaqueteProducto(ref DataSet ds)
		{
			// Each table has its own try so the error names the failing query; a failure stops the
			// package, and tables already added remain in ds.
			try
			{
				ds.Tables.Add(get_item_x_warehouse(IdBodega, Ubicacion, IdUsuarioRuta, IdRuta, IdEmpresa));
			}
			catch (Exception ex)
			{
				throw new Exception("get_item_x_warehouse:" + ex.Message);
			}

			try
			{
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

		protected override void ObtenerPaquetePrivilegio(ref DataSet ds)
		{
			// The two Contains checks skip a table already present under that name, since adding a
			// second table with the same name to a DataSet throws.
			ds.Tables.Add(get_privileges());

			ds.Tables.Add(get_priv_role(IdUsuarioRuta, IdSupervisor, IdEmpresa));

			if (!ds.Tables.Contains("t_user_x_t_system_company"))
				ds.Tables.Add(get_user_x_company(IdUsuarioRuta, IdSupervisor, IdEmpresa));

			if (!ds.Tables.Contains("t_user"))
				ds.Tables.Add(get_users(IdUsuarioRuta));
		}

		#endregion
	}
}
