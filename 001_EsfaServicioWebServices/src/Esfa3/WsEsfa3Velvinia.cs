/*
 * Serves a handheld route device by overriding steps of the WsEsfa3 base service.
 * ObtenerRutaInicial builds a complete first download for a route, and ObtenerPaquete unpacks an
 * uploaded zipped dataset, walks its t_presets rows and rebuilds each package they name. Both
 * first resolve the route from the user through get_route_values and store the results in
 * inherited properties such as IdRuta, IdEmpresa, IdBodega and UsuarioDb. The package builders and
 * the query overrides below read those properties, so they must be assigned before any
 * ObtenerPaquete* call. The queries are SQL text built by concatenation, with quoted route, user
 * and warehouse values passed through EscaparSql, and VerificarRuta seeds document series for a
 * route that has none.
 */
using System;
using System.Data;
using System.Configuration;
using System.Runtime.Serialization.Formatters.Binary;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Linq;
using System.CodeDom.Compiler;
using Cytenor.Data;
using System.Text;
using System.ComponentModel;
using System.DirectoryServices.AccountManagement;

namespace EsfaServicio.WebServices.Esfa3
{
	/// <summary>
	/// Summary description for WsEsfa3
	/// </summary>
	[WebService(Namespace = "http://tempuri.org/")]
	[WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
	[ToolboxItem(false)]
	public class WsEsfa3Velvinia : WsEsfa3
	{
		/// <summary>
		/// Gets its result in two transactions. The first resolves the route, ensures its series
		/// exist, checks the licence, fills dsData with every package and commits. The second binds
		/// the device id to the route. The zipped dataset is returned only if both succeed. Any
		/// failure is rethrown with strLastError, the name of the running step, as a prefix.
		/// </summary>
		protected override byte[] ObtenerRutaInicial(string strUserId, string strPassword, string strHhId)
		{
			// Sets the culture on the request thread, so date and number formatting done later in
			// this request follows es-GT rules.
			System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-GT");
			// trx_log_id covers the package-building phase. It is committed before the
			// device-binding transaction opens, so a later device mismatch cannot undo it.
			int trx_log_id = DBManager.Transaction.Begin();
			// 1200 seconds is a 20-minute timeout, set on a command created from this
			// transaction's connection.
			DBManager[trx_log_id].CreateCommand().CommandTimeout = 1200;
			// The initial download always takes the server's current time as the route date.
			// ObtenerPaquete takes it from the caller instead.
			DatFechaRuta = DateTime.Now;

			DataSet dsData = new DataSet();
			string strRouteId;
			// Names the running step for error messages. For example, a failure inside
			// ObtenerPaqueteCliente is rethrown as "obtenerPaqueteCliente " followed by the
			// original message.
			string strLastError = "";
			// Tells the outer catch whether trx_log_id is already committed, so it is not rolled
			// back after the device-binding step fails.
			bool blnLogCommitted = false;
			try
			{
				strLastError = "get_route_values";
				string strUbicacion, strSystemCompanyId, strWarehouseId, strSupervisorId, strPriceLevelId;
				// strUserId is passed by ref, so get_route_values may replace it. The value it
				// leaves is the one later stored in IdUsuarioRuta and passed to zip_ds.
				get_route_values(ref strUserId, out strRouteId, out strSystemCompanyId, out strPriceLevelId, out strWarehouseId, out strUbicacion, out strSupervisorId);

				strLastError = "verify_route_values";
				// Runs before the licence check and before any package is built, so any series
				// rows it inserts already exist when the packages are read.
				this.VerificarRuta(strRouteId);

				// strLastError still reads verify_route_values here, so a licence failure is
				// reported under that step name.
				EsfaServicio.Criptografia.CriptografiaServicio criptografia = new EsfaServicio.Criptografia.CriptografiaServicio();
				string strEncriptarHhId = criptografia.Encriptar(strHhId);
				criptografia.VerificaLicencia(strEncriptarHhId, strSystemCompanyId, strRouteId);

				StringBuilder sbQuery = new StringBuilder();
				// Cleared so that an error from GetUserDB is reported without a step prefix.
				strLastError = "";

				// The returned value is placed, unquoted, in front of company tables such as
				// esfa_producto by the query overrides.
				string strDbUser = DBManager.GetUserDB(strSystemCompanyId, -1);
				// These assignments are the shared state read by every package builder and query
				// override, so they must happen before the package calls below.
				this.IdBodega = strWarehouseId;
				this.IdEmpresa = strSystemCompanyId;
				this.IdListaPrecios = strPriceLevelId;
				this.IdRuta = strRouteId;
				this.IdUsuarioRuta = strUserId;
				this.Ubicacion = strUbicacion;
				this.UsuarioDb = strDbUser;
				this.IdSupervisor = strSupervisorId;

				// Each builder appends its tables to the same dsData. The step name is set before
				// each call so a failure reports which package broke.
				strLastError = "obtenerPaqueteProducto";
				ObtenerPaqueteProducto(ref dsData);
				strLastError = "obtenerPaqueteCliente";
				ObtenerPaqueteCliente(ref dsData);
				strLastError = "obtenerPaquetePromo";
				ObtenerPaquetePromo(ref dsData);
				strLastError = "obtenerPaqueteEncuesta";
				ObtenerPaqueteEncuesta(ref dsData);
				strLastError = "ObtenerPaqueteSerie";
				ObtenerPaqueteSerie(ref dsData);
				strLastError = "ObtenerPaqueteFinanza";
				ObtenerPaqueteFinanza(ref dsData);
				strLastError = "ObtenerPaqueteMensaje";
				ObtenerPaqueteMensaje(ref dsData);
				strLastError = "ObtenerPaqueteObjetivo";
				ObtenerPaqueteObjetivo(ref dsData);
				strLastError = "ObtenerPaqueteGrupoProducto";
				ObtenerPaqueteGrupoProducto(ref dsData);
				strLastError = "ObtenerPaqueteListaPrecio";
				ObtenerPaqueteListaPrecio(ref dsData);
				strLastError = "obtenerPaqueteFiltros";
				ObtenerPaqueteFiltros(ref dsData);
				strLastError = "obtenerPaquetePrivilegio";
				ObtenerPaquetePrivilegio(ref dsData);
				strLastError = "obtenerPaqueteRuta";
				ObtenerPaqueteRuta(ref dsData);

				// The package work is committed here, before the device check. A mismatch found
				// afterwards rolls back only intTrx.
				DBManager.Transaction.Commit(trx_log_id);
				blnLogCommitted = true;

				strLastError = "Me.DBManager.Transaction.Begin()";
				int intTrx = DBManager.Transaction.Begin();
				try
				{
					// Yields 1 only when the route belongs to the company and either has no device
					// bound yet or is already bound to this same device id.
					sbQuery.Append("select  1  from T_ROUTE  rut ");
					sbQuery.Append("where rut.ROUTE_ID ='");
					sbQuery.Append(EscaparSql(strRouteId));
					sbQuery.Append("' ");
					sbQuery.Append("and system_company_Id = '");
					sbQuery.Append(EscaparSql(strSystemCompanyId));
					sbQuery.Append("' ");
					sbQuery.Append("and (HH_ID is null or HH_ID ='");
					sbQuery.Append(EscaparSql(strHhId));
					sbQuery.Append("') ");

					// A route bound to a different device returns no row, so the else branch
					// rejects the request.
					if (DBManager.GetString(sbQuery.ToString(), intTrx) == "1")
					{
						// Resetting Length reuses the builder for the UPDATE that writes this
						// device id onto the route.
						sbQuery.Length = 0;
						sbQuery.Append("update T_ROUTE ");
						sbQuery.Append("set HH_ID  =  '");
						sbQuery.Append(EscaparSql(strHhId));
						sbQuery.Append("'");
						sbQuery.Append("where ROUTE_ID ='");
						sbQuery.Append(EscaparSql(strRouteId));
						sbQuery.Append("' ");
						sbQuery.Append("and system_company_Id = '");
						sbQuery.Append(EscaparSql(strSystemCompanyId));
						sbQuery.Append("' ");

						strLastError = "update T_ROUTE ";
						// Exactly one row must change. Zero rows, or more than one row for the
						// route and company, aborts the binding.
						if (DBManager.ExecuteUpdate(sbQuery.ToString(), intTrx) != 1)
						{ throw new Exception("Acceso Denegado!"); }
					}
					else
					{
						throw new Exception("Este Dispositivo no coincide con esta Ruta");
					}

					DBManager.Transaction.Commit(intTrx);
				}
				catch (Exception ex)
				{
					// Rolls back only the device binding. The message is prefixed here and again
					// by the outer catch, so a mismatch reaches the caller as
					// "Me.DBManager.Transaction.Begin() Me.DBManager.Transaction.Begin() Este
					// Dispositivo no coincide con esta Ruta".
					DBManager.Transaction.Rollback(intTrx);
					throw new Exception(strLastError + " " + ex.Message);
				}
			}
			catch (Exception ex)
			{
				// Skips the rollback once trx_log_id has been committed.
				if (!blnLogCommitted)
					DBManager.Transaction.Rollback(trx_log_id);
				throw new Exception(strLastError + " " + ex.Message);
			}

			// The sync log entry is written only after both transactions succeed. Any exception
			// skips it.
			GrabarBitacoraSync("ObtenerRutaInicial", "RutaInicial", "D");
			// strRouteId is definitely assigned here by the out parameter of get_route_values.
			return zip_ds(dsData, strRouteId, strUserId);


		}
		/// <summary>
		/// Handles a sync from a device whose request fails or passes as a whole. It validates the
		/// device, unpacks the upload into DsData and reloads the route values, then builds the
		/// package named by each t_presets row. Each package has its own try, so one failure adds
		/// an error row to dtResult and the loop goes on. The reply is dsTemp plus dtResult,
		/// zipped. An error outside the loop rolls back trx_log_id and returns a zip holding a
		/// single ERR row instead of throwing.
		/// </summary>
		protected override byte[] ObtenerPaquete(byte[] zipppedFile, string strDsId, string strUserId, string strPassword, string strHhId, string strRouteId, string strSystemCompanyId, DateTime dtFechaRuta)
		{
			// One transaction spans the device check and every package. It is committed even when
			// some packages recorded errors.
			int trx_log_id = DBManager.Transaction.Begin();
			DBManager[trx_log_id].CreateCommand().CommandTimeout = 1200;

			try
			{
				// Uses the company and route passed by the caller, not the ones resolved from the
				// user further down.
				this.update_hh_id(strSystemCompanyId, strRouteId, strHhId);
				System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-GT");
				// Unlike the initial download, the route date here comes from the caller.
				DatFechaRuta = dtFechaRuta;

				// A false result aborts the whole sync. The outer catch turns this message into
				// the single ERR row.
				if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
				{
					throw new Exception("Este Dispositivo no coincide con esta Ruta");
				}

				// The preset list, the t_serie and t_route tables used by some packages, and the
				// optional licence table all come from this uploaded dataset.
				DsData = get_dataset_from_zip(zipppedFile, strRouteId, strUserId);
				// The licence table is optional. Uploads without t_esfa_licenses skip the sync
				// licence check.
				if (DsData.Tables.Contains("t_esfa_licenses"))
				{
					EsfaServicio.Criptografia.CriptografiaServicio criptografia = new EsfaServicio.Criptografia.CriptografiaServicio();
					criptografia.VerificarLicenciaSincronizacion(DsData.Tables["t_esfa_licenses"], strSystemCompanyId, strRouteId);
				}
				// dtResult collects one row per package outcome. dsTemp gathers the package tables
				// that AgregarResultadoDePaquetes passes into it.
				DataTable dtResult = CreateDtResult();
				DataSet dsTemp = new DataSet();
				string strRouteId2, strSystemCompanyId2, strSupervisorId2, strPriceLevelId, strWarehouseId, strLocationId, strDbUser;

				// The properties take the values resolved here, while the strRouteId and
				// strSystemCompanyId arguments are still the ones used by GetUserDB on the next
				// line and by zip_ds.
				get_route_values(ref strUserId, out strRouteId2, out strSystemCompanyId2, out strPriceLevelId, out strWarehouseId, out strLocationId, out strSupervisorId2);
				strDbUser = DBManager.GetUserDB(strSystemCompanyId, -1);

				this.IdBodega = strWarehouseId;
				this.IdEmpresa = strSystemCompanyId2;
				this.IdListaPrecios = strPriceLevelId;
				this.IdRuta = strRouteId2;
				this.IdUsuarioRuta = strUserId;
				this.Ubicacion = strLocationId;
				this.UsuarioDb = strDbUser;
				this.IdSupervisor = strSupervisorId2;

				// A missing t_presets table throws into the outer catch. A set_name not listed in
				// the switch is skipped and adds no result row.
				foreach (DataRow drCurrent in DsData.Tables["t_presets"].Rows)
				{
					switch (drCurrent["set_name"].ToString())
					{
						// references holds pipe-separated fields, used by position. For
						// "a|b|c|d|e", the parts go in as the 1st, 3rd, 5th, 9th and 10th
						// arguments. Fewer than five parts throws and becomes an error row for
						// this set. This is the only set that passes true as the last
						// AgregarResultadoDePaquetes argument.
						case "MovimientoDeInventario":
							try
							{
								string[] finantial_result = drCurrent["references"].ToString().Split(Convert.ToChar("|"));
								AgregarResultadoDePaquetes(DsData, ObtenerRequisicionDeInventario(finantial_result[0], Ubicacion,
										finantial_result[1], IdRuta, finantial_result[2], strUserId, IdEmpresa, IdBodega,
										finantial_result[3], finantial_result[4]), ref dtResult, strDsId, ref dsTemp, true);
							}
							catch (Exception ex)
							{
								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;
						case "CodigosDeAutorizacion":
							try
							{
								// Built in a fresh dataset, like every package below, so each set
								// is merged on its own.
								DataSet dsAutorizacion = new DataSet();
								this.ObtenerPaqueteCodigoAutorizacion(ref dsAutorizacion);
								this.AgregarResultadoDePaquetes(DsData, dsAutorizacion, ref dtResult, strDsId, ref dsTemp, false);
							}
							catch (Exception ex)
							{
								this.AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;
						// items uses the full product builder, while onlyitems uses
						// ObtenerPaqueteSoloProductos.
						case "items":
							try
							{
								DataSet ds_items = new DataSet();
								ObtenerPaqueteProducto(ref ds_items);
								AgregarResultadoDePaquetes(DsData, ds_items, ref dtResult, strDsId, ref dsTemp,false);
							}
							catch (Exception ex)
							{
								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;

						case "onlyitems":
							try
							{
								DataSet ds_items = new DataSet();
								ObtenerPaqueteSoloProductos(ref ds_items);
								AgregarResultadoDePaquetes(DsData, ds_items, ref dtResult, strDsId, ref dsTemp,false);
							}
							catch (Exception ex)
							{
								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;

						case "customers":
							try
							{
								DataSet ds_customers = new DataSet();
								ObtenerPaqueteCliente(ref ds_customers);
								AgregarResultadoDePaquetes(DsData, ds_customers, ref dtResult, strDsId, ref dsTemp,false);
							}
							catch (Exception ex)
							{
								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;
						case "promos":
							try
							{
								DataSet ds_promos = new DataSet();
								ObtenerPaquetePromo(ref ds_promos);
								AgregarResultadoDePaquetes(DsData, ds_promos, ref dtResult, strDsId, ref dsTemp,false);
							}
							catch (Exception ex)
							{
								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;
						case "surveys":
							try
							{
								DataSet ds_surveys = new DataSet();
								ObtenerPaqueteEncuesta(ref ds_surveys);
								AgregarResultadoDePaquetes(DsData, ds_surveys, ref dtResult, strDsId, ref dsTemp,false);
							}
							catch (Exception ex)
							{
								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;

						// drResult is not added to dtResult; it only carries the outcome of
						// update_series. Series tables are fetched only when that outcome is MSG,
						// while finance tables are always fetched.
						case "finantials":
							try
							{
								DataRow drResult = dtResult.NewRow();
								DataSet ds_finantials = new DataSet();

								update_series(DsData, drResult);

								if (drResult["result_type"].ToString() == "MSG")
									 ObtenerPaqueteSerie(ref ds_finantials);

								ObtenerPaqueteFinanza(ref ds_finantials);

								// The uploaded t_serie table must be removable before merging. If
								// it is absent, CanRemove receives null, returns false, and the
								// set fails with an error row.
								if (DsData.Tables.CanRemove(DsData.Tables["t_serie"]))
									 DsData.Tables.Remove(DsData.Tables["t_serie"]);
								else
									 throw new Exception("Error al sobreescribir tabal de series (ws)");

								AgregarResultadoDePaquetes(DsData, ds_finantials, ref dtResult, strDsId, ref dsTemp,false);
							}
							catch (Exception ex)
							{
								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;

						case "messages":
							try
							{
								DataSet ds_mensajes = new DataSet();
								ObtenerPaqueteMensaje(ref ds_mensajes);
								AgregarResultadoDePaquetes(DsData, ds_mensajes, ref dtResult, strDsId, ref dsTemp,false);
							}
							catch (Exception ex)
							{
								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;
						case "sale_goals":
							try
							{
								DataSet ds_goals = new DataSet();
								ObtenerPaqueteObjetivo(ref ds_goals);
								AgregarResultadoDePaquetes(DsData, ds_goals, ref dtResult, strDsId, ref dsTemp,false);
							}
							catch (Exception ex)
							{
								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;
						// get_invoices reports through drResult rather than throwing. MSG merges
						// the tables, and any other value, including a row it left unset, becomes
						// an error row carrying the description.
						case "invoices":
							try
							{
								DataRow drResult = dtResult.NewRow();
								DataSet ds_invoice = new DataSet();
								get_invoices(strRouteId, ref ds_invoice, drResult);

								if (drResult["result_type"].ToString().Equals("MSG"))
								{
									AgregarResultadoDePaquetes(DsData, ds_invoice, ref dtResult, strDsId, ref dsTemp,false);
								}
								else
								{
									AgregarResultadoDeErrorEnPaquete(new Exception(drResult["description"].ToString()), drCurrent["set_name"].ToString(), strDsId, ref dtResult);
								}
							}
							catch (Exception ex)
							{
								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;
						case "sale_orders":
							try
							{
								DataRow drResult = dtResult.NewRow();
								DataSet ds_sale_order = new DataSet();
								get_sale_orders(strRouteId, ref ds_sale_order, drResult);
								
								// Customer tables are added to the same dataset whatever
								// get_sale_orders reported, but the combined set is merged only
								// when result_type is MSG.
								ObtenerPaqueteCliente(ref ds_sale_order);

								if (drResult["result_type"].ToString().Equals("MSG"))
								{
									AgregarResultadoDePaquetes(DsData, ds_sale_order, ref dtResult, strDsId, ref dsTemp,false);
								}
								else
								{
									AgregarResultadoDeErrorEnPaquete(new Exception(drResult["description"].ToString()), drCurrent["set_name"].ToString(), strDsId, ref dtResult);
								}
							}
							catch (Exception ex)
							{
								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;
						case "item_group":
							try
							{
								DataSet ds_item_group = new DataSet();
								ObtenerPaqueteGrupoProducto(ref ds_item_group);
								AgregarResultadoDePaquetes(DsData, ds_item_group, ref dtResult, strDsId, ref dsTemp,false);
							}
							catch (Exception ex)
							{
								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;
						case "price_list":
							try
							{
								DataSet ds_price_list = new DataSet();
								ObtenerPaqueteListaPrecio(ref ds_price_list);
								AgregarResultadoDePaquetes(DsData, ds_price_list, ref dtResult, strDsId, ref dsTemp,false);
							}
							catch (Exception ex)
							{
								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;
						case "filters":
							try
							{
								DataSet ds_filters = new DataSet();
								ObtenerPaqueteFiltros(ref ds_filters);
								AgregarResultadoDePaquetes(DsData, ds_filters, ref dtResult, strDsId, ref dsTemp,false);
							}
							catch (Exception ex)
							{
								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;
						case "privileges":
							try
							{
								DataSet ds_privileges = new DataSet();
								this.ObtenerPaquetePrivilegio(ref ds_privileges);
								AgregarResultadoDePaquetes(DsData, ds_privileges, ref dtResult, strDsId, ref dsTemp,false);
							}
							catch (Exception ex)
							{
								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;
						// Date, week and trip id are read from the device's first t_route row
						// before update_route and update_vehicle run, then copied into the fresh
						// server t_route. That table's status is forced to "1". An empty uploaded
						// t_route throws and gives an error row.
						case "route":
							try
							{
								DataSet ds_route = new DataSet();

								DateTime currDate = (DateTime) DsData.Tables["t_route"].Rows[0]["curr_date"];
								object currWeek = DsData.Tables["t_route"].Rows[0]["curr_week"];
								object strIdViaje = DsData.Tables["t_route"].Rows[0]["id_viaje"];


								update_route(DsData);
								update_vehicle(DsData);

								ObtenerPaqueteRuta(ref ds_route);

								ds_route.Tables["t_route"].Columns.Add("curr_date", typeof(DateTime));
								ds_route.Tables["t_route"].Columns.Add("id_viaje");

								ds_route.Tables["t_route"].Rows[0]["curr_date"] = currDate;
								// curr_week is assigned without being added, so the t_route table
								// from ObtenerPaqueteRuta must already have that column.
								ds_route.Tables["t_route"].Rows[0]["curr_week"] = currWeek;
								ds_route.Tables["t_route"].Rows[0]["id_viaje"] = strIdViaje;

								ds_route.Tables["t_route"].Rows[0]["status"] = "1";

								// The device's t_route must be removed before merging. If it
								// cannot be removed, an exception with the default message marks
								// the set as failed.
								if (DsData.Tables.CanRemove(DsData.Tables["t_route"]))
									DsData.Tables.Remove(DsData.Tables["t_route"]);
								else
									throw new Exception();

								AgregarResultadoDePaquetes(DsData, ds_route, ref dtResult, strDsId, ref dsTemp,false);
							}
							catch (Exception ex)
							{
								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;
						case "verificarEstadoFactura":
							try
							{
								DataSet ds_estado_factura = new DataSet();
								// This is the only builder that receives the uploaded DsData as
								// input.
								this.ObtenerPaqueteEstadoFactura(DsData, ref ds_estado_factura);
								AgregarResultadoDePaquetes(DsData, ds_estado_factura, ref dtResult, strDsId, ref dsTemp, false);
							}

							catch (Exception ex)
							{

								AgregarResultadoDeErrorEnPaquete(ex, drCurrent["set_name"].ToString(), strDsId, ref dtResult);
							}
							break;
					}
				}

				DBManager.Transaction.Commit(trx_log_id);
				// dtResult is added last, after every package table gathered in dsTemp.
				dsTemp.Tables.Add(dtResult);
				return zip_ds(dsTemp, strRouteId, strUserId);
			}
			catch (Exception e)
			{
				// Discards all database work from this sync. The reply carries only the ERR row
				// below.
				DBManager.Transaction.Rollback(trx_log_id);
				DataTable dtResult = CreateDtResult();

				DataRow drResult = dtResult.NewRow();
				drResult["result_type"] = "ERR";
				drResult["set_name"] = "error";
				drResult["description"] = e.Message;
				drResult["package_id"] = strDsId;
				// Marks the row with status "P", package_id set to the caller's strDsId, and
				// set_name "error".
				drResult["status"] = "P";
				drResult["date"] = DateTime.Now;
				dtResult.Rows.Add(drResult);

				DataSet dsTemp = new DataSet();
				dsTemp.Tables.Add(dtResult);

				return zip_ds(dsTemp, strRouteId, strUserId);
			}
		}
		/// <summary>
		/// Returns only the select list, with no SELECT keyword, for get_item. The #trim# tokens
		/// stay in the text as written. Every entry except the last ends with a comma, so a new
		/// column needs a comma before it. The std2 and pro_total columns are selected without
		/// #trim#.
		/// </summary>
		protected override string ObtenerCamposDeProducto()
		{
			StringBuilder sbSQL = new StringBuilder();

			sbSQL.Append("  #trim#(c.producto_id) item_id,");
			sbSQL.Append("  c.producto_dsc description,");
			sbSQL.Append("  c.producto_ldsc large_description,");
			sbSQL.Append("  #trim#(c.familia_id) family_id ,");
			sbSQL.Append("  #trim#(c.familia_dsc) family_dsc,");
			sbSQL.Append("  c.familia_ldsc family_ldsc,");
			sbSQL.Append("  #trim#(c.marca_id) brand_id,");
			sbSQL.Append("  #trim#(c.marca_dsc) brand_dsc,");
			sbSQL.Append("  #trim#(c.sabor_id) flavor_id,");
			sbSQL.Append("  #trim#(c.sabor_dsc) flavor_dsc,");
			sbSQL.Append("  c.std2_familia_id std2_family_id,");
			sbSQL.Append("  c.std2_familia_dsc std2_family_dsc,");
			sbSQL.Append("  c.std2_familia_ldsc std2_family_ldsc,");
			sbSQL.Append("  c.std2_marca_id std2_brand_id,");
			sbSQL.Append("  c.std2_marca_dsc std2_brand_dsc,");
			sbSQL.Append("  c.pro_total_id pro_total_id,");
			sbSQL.Append("  c.pro_total_dsc pro_total_dsc,");
			sbSQL.Append("  #trim#(c.stock_um) stock_um ");

			return sbSQL.ToString();
		}
		/// <summary>
		/// Adds two tables: prices by date for the inherited price list, and per-customer discounts
		/// for the route.
		/// </summary>
		protected override void ObtenerPaqueteListaPrecio(ref DataSet ds)
		{
			ds.Tables.Add(get_discount_price_x_date(this.UsuarioDb, this.IdListaPrecios, this.IdEmpresa, this.IdRuta));
			ds.Tables.Add(get_customer_discount(this.IdRuta));
		}
		/// <summary>
		/// Adds six tables in a fixed order, all keyed by the inherited company or route.
		/// </summary>
		protected override void ObtenerPaqueteFiltros(ref DataSet ds)
		{
			ds.Tables.Add(get_non_sale_reasons(this.IdEmpresa));
			ds.Tables.Add(get_print_x_route(this.IdRuta, this.IdEmpresa));

			ds.Tables.Add(get_business_type(this.IdEmpresa));
			ds.Tables.Add(ObtenerValidacionesFinDeDia());
			ds.Tables.Add(ObtenerFormatosDeImpresion());
			ds.Tables.Add(ObtenerConfiguraciones());
		}
		/// <summary>
		/// DarEmpresasXRuta is appended directly after the column name, so its text must begin with
		/// a comparison such as "=" or "in". DISTINCT drops identical rows that the join can
		/// repeat.
		/// </summary>
		protected override DataTable get_customers(string strRouteId, string strSystemCompanyId)
		{
			StringBuilder sbSQL = new StringBuilder();
			sbSQL.Append("   select distinct ");
			ObtenerColumnasCliente(ref sbSQL);
			sbSQL.Append("   from t_customers_x_t_route a, t_customer b");
			sbSQL.Append("   where a.customer_id = b.customer_id");
			sbSQL.Append("   and a.route_id = '" + EscaparSql(strRouteId) + "'");
			sbSQL.Append("   and a.system_company_Id " + this.DarEmpresasXRuta(strRouteId, strSystemCompanyId));
			sbSQL.Append("  and b.system_company_Id = a.system_company_Id ");
			return DBManager.GetDatatable(sbSQL.ToString(), false, "t_customer", -1);
		}
		protected override DataTable get_customers_x_route(string strRouteId, string strSystemCompanyId)
		{
			// Reads the role of the route's sales employee. When that role is "DEPANDROID", the
			// method returns an unnamed DataTable with no columns.
			DataTable role_id = DBManager.GetDatatable("SELECT ROLE_ID FROM T_ROUTE tr JOIN T_USER_X_T_SYSTEM_COMPANY tuxtsc ON tr.SALE_EMPLOYEE_ID = tuxtsc.USER_ID WHERE tr.ROUTE_ID = '" + EscaparSql(strRouteId) + "'", false, "t_role_id", -1);

			if (role_id.Rows.Count > 0 && role_id.Rows[0]["ROLE_ID"].ToString() == "DEPANDROID")
				return new DataTable();
			else
			{
				StringBuilder sbSQL = new StringBuilder();
				sbSQL.Append(" select");
				sbSQL.Append(" #trim#(customer_id) customer_id");
				sbSQL.Append(" , #trim#(route_id) route_id");
				sbSQL.Append(" , #trim#(system_company_Id) system_company_Id");
				sbSQL.Append(" , sync");
				sbSQL.Append(" , day_");
				sbSQL.Append(" , #trim#(week_) week_");
				sbSQL.Append(" , priority");
				sbSQL.Append(" , deactivate");
				sbSQL.Append(" , deactivate_comment");
				// attended is a constant 'N' on every row, not read from the table.
				sbSQL.Append(",'N' attended  ");
				sbSQL.Append(" from t_customers_x_t_route");
				sbSQL.Append(" where route_id ='");
				sbSQL.Append(EscaparSql(strRouteId));
				sbSQL.Append("'");
				sbSQL.Append(" and system_company_Id ");
				sbSQL.Append(this.DarEmpresasXRuta(strRouteId, strSystemCompanyId));

				return DBManager.GetDatatable(sbSQL.ToString(), false, "t_customers_x_t_route", -1);
			}
		}
		/// <summary>
		/// Reads every row of the company's esfa_producto with no filter. strDbUser is placed
		/// unquoted as the table qualifier.
		/// </summary>
		protected override DataTable get_item(string strDbUser, string strDiscountCode, string strLocationId, string strWarehouseId)
		{
			StringBuilder sbSQL = new StringBuilder();

			sbSQL.Append(" select");
			sbSQL.Append(ObtenerCamposDeProducto());
			sbSQL.Append(" from ");
			sbSQL.Append(strDbUser);
			sbSQL.Append(".esfa_producto c");

			return DBManager.GetDatatable(sbSQL.ToString(), false, "t_item", -1);
		}
		/// <summary>
		/// The inner join keeps only products with a row for this warehouse in
		/// esfa_producto_x_ubicacion. on_hand and initial_on_hand both start from qty, with NULL
		/// read as 0, and the committed, counted and order columns start at 0.
		/// </summary>
		protected override DataTable get_item_x_warehouse(string strWarehouseId, string strLocationId, string strUserId, string strRouteId, string strsystemCompanyId)
		{
				StringBuilder sbSQL = new StringBuilder();
				sbSQL.Append(" select");
				sbSQL.Append(" ep.producto_id item_id,");
				sbSQL.Append(" epxu.warehouse_id,");
				sbSQL.Append(" epxu.location_id,");
				sbSQL.Append(" '" + EscaparSql(strUserId) + "' user_id,");
				sbSQL.Append(" isnull(epxu.qty, 0) on_hand,");
				sbSQL.Append(" 0 is_commited,");
				sbSQL.Append(" 0 counted,");
				sbSQL.Append(" 0 on_order,");
				sbSQL.Append(" 0 on_hand2,");
				sbSQL.Append(" 0 is_commited2,");
				sbSQL.Append(" isnull(epxu.qty, 0) initial_on_hand");
				sbSQL.Append(" from");
				sbSQL.Append(" " + DBManager.GetUserDB(strsystemCompanyId, -1) + ".esfa_producto ep INNER JOIN");
				sbSQL.Append(" (select * from " + DBManager.GetUserDB(strsystemCompanyId, -1) + ".esfa_producto_x_ubicacion");
				sbSQL.Append(" WHERE warehouse_id = '" + EscaparSql(strWarehouseId) + "' ) epxu");
				sbSQL.Append(" ON ep.producto_id = epxu.part_id");

			return DBManager.GetDatatable(sbSQL.ToString(), false, "t_item_x_warehouse", -1);
		}
		/// <summary>
		/// Works from the inherited IdUsuarioRuta and IdEmpresa. If the user is not found, it
		/// returns silently and leaves dr untouched. Otherwise it adds four tables filtered by the
		/// user's vendedor_id, compared against the trimmed slp_code. dr is checked for null only
		/// after the tables are added, so a null dr still gets the data.
		/// </summary>
		protected override void get_sale_orders(string strRouteId, ref DataSet dsData, DataRow dr)
		{
			try
			{
				DataTable dtUser = DBManager.GetDatatable("select * from t_user where user_id = '" + EscaparSql(IdUsuarioRuta) + "'", false, "t_user", -1);

				if (dtUser.Rows.Count == 0)
					return;

				string Vendedor_ID = dtUser.Rows[0]["vendedor_id"].ToString();
				StringBuilder sbSQL = new StringBuilder();

				sbSQL.Append(" select doc_entry, system_company_Id, doc_num, doc_date, doc_due_date, card_code, card_name, address, ");
				sbSQL.Append(" doc_total, comments, series ");
				sbSQL.Append(" from " + DBManager.GetUserDB(IdEmpresa, -1) + ".t_sale_order_erp where RTRIM(LTRIM(slp_code)) = '" + EscaparSql(Vendedor_ID) + "' ");
				dsData.Tables.Add(DBManager.GetDatatable(sbSQL.ToString(), false, "t_sale_order_history", -1));

				sbSQL.Length = 0;
				sbSQL.Append(" select b.base_line, b.system_company_Id, b.doc_entry, b.item_code, b.description, b.quantity, b.price, b.line_total ");
				sbSQL.Append(" from " + DBManager.GetUserDB(IdEmpresa, -1) + ".t_sale_order_row_erp b ");
				sbSQL.Append(" where RTRIM(LTRIM(b.slp_code)) = '" + EscaparSql(Vendedor_ID) + "' ");
				dsData.Tables.Add(DBManager.GetDatatable(sbSQL.ToString(), false, "t_sale_order_history_row", -1));

				sbSQL = new StringBuilder();
				// Reshapes the same order headers into t_inventory_list columns: doc_date becomes
				// date_, card_code becomes user_id, card_name becomes user_name, doc_total as text
				// becomes serie_type, and series becomes serie_id, with sync set to 'N'.
				sbSQL.Append(" select doc_entry, system_company_Id, doc_num, doc_date date_, card_code user_id, card_name user_name, CAST(doc_total as varchar) serie_type, series serie_id, 'N' sync ");
				sbSQL.Append(" from " + DBManager.GetUserDB(IdEmpresa, -1) + ".t_sale_order_erp where RTRIM(LTRIM(slp_code)) = '" + EscaparSql(Vendedor_ID) + "' ");
				dsData.Tables.Add(DBManager.GetDatatable(sbSQL.ToString(), false, "t_inventory_list", -1));

				sbSQL.Length = 0;
				// system_company_Id on these rows comes from the AD application setting, not from
				// the order rows.
				sbSQL.Append(" select '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "' system_company_Id, b.doc_entry, b.item_code item_id, b.description item_desc, b.quantity qty_product, b.price erp, b.line_total sold_qty");
				sbSQL.Append(" from " + DBManager.GetUserDB(IdEmpresa, -1) + ".t_sale_order_row_erp b ");
				sbSQL.Append(" where RTRIM(LTRIM(b.slp_code)) = '" + EscaparSql(Vendedor_ID) + "' ");
				dsData.Tables.Add(DBManager.GetDatatable(sbSQL.ToString(), false, "t_inventory_list_detail", -1));

				if (dr == null)
					return;

				dr["result_type"] = "MSG";
				dr["description"] = "Proceso exitoso";
				dr["date"] = DateTime.Now;
			}
			catch (Exception e)
			{
				if (dr == null)
					return;

				dr["result_type"] = "ERR";
				dr["description"] = e.Message;
				dr["date"] = DateTime.Now;
			}
		}
		/// <summary>
		/// If the route's sales employee has the "DEPANDROID" role, this reports success with no
		/// tables and writes to dr without a null check, so that branch needs a row. If the user is
		/// missing, it returns with dr unset. Otherwise it adds invoices filtered by seller code,
		/// plus credit notes and open payments filtered by the route's customers.
		/// </summary>
		protected override void get_invoices(string strRouteId, ref DataSet dsData, DataRow dr)
		{
			try
			{
				DataTable role_id = DBManager.GetDatatable("SELECT ROLE_ID FROM T_ROUTE tr JOIN T_USER_X_T_SYSTEM_COMPANY tuxtsc ON tr.SALE_EMPLOYEE_ID = tuxtsc.USER_ID WHERE tr.ROUTE_ID = '" + EscaparSql(strRouteId) + "'", false, "t_role_id", -1);

				if (role_id.Rows.Count > 0 && role_id.Rows[0]["ROLE_ID"].ToString() == "DEPANDROID")
				{
					dr["result_type"] = "MSG";
					dr["description"] = "Proceso exitoso";
					dr["date"] = DateTime.Now;

					return;
				}

				DataTable dtUser = DBManager.GetDatatable("select * from t_user where user_id = '" + EscaparSql(IdUsuarioRuta) + "'", false, "t_user", -1);

				if (dtUser.Rows.Count == 0)
					return;

				string Vendedor_ID = dtUser.Rows[0]["vendedor_id"].ToString();
				StringBuilder sbSQL = new StringBuilder();

				sbSQL.Append(" select b.doc_entry, b.system_company_Id, b.doc_num, b.doc_type,  ");
				sbSQL.Append(" b.doc_date,   b.doc_due_date, b.card_code, b.card_name,   b.address, b.doc_total,  ");
				sbSQL.Append(" b.paid_to_date, b.ref1, 'ERP' as ref2, b.comments, b.slp_code, 'N' canceled, 'N' printed, ");
				// Every invoice arrives as not canceled, not printed, already synced and of series
				// type IN, with the discount and VAT fields at 0.
				sbSQL.Append(" b.series, 'Y' as sync, 'IN' as serie_type, 0 disc_sum, 0 vat_sum, 0 disc_percent ");
				sbSQL.Append(" from t_invoice_erp b ");
				sbSQL.Append(" WHERE b.SLP_CODE = '" + EscaparSql(Vendedor_ID) + "' ");
				dsData.Tables.Add(DBManager.GetDatatable(sbSQL.ToString(), false, "t_invoice", -1));

				sbSQL = new StringBuilder();
				// A NULL DOC_NUM arrives as 0.
				sbSQL.Append("SELECT A.DOC_ENTRY, ISNULL(A.DOC_NUM, 0) DOC_NUM, A.DOC_DATE, A.DOC_DUE_DATE, A.CARD_CODE, A.CARD_NAME, A.ADDRESS, A.VAT_SUM, A.NIT, 'N' CANCELED, ");
				sbSQL.Append(" A.DISC_SUM, A.DOC_TOTAL, A.PAID_TO_DATE, A.SLP_CODE, A.SERIES, A.COMMENTS, A.DOC_TOTAL_FC, DOC_STATUS, 'ERP' as REF2, REF1 ");
				sbSQL.Append(" FROM T_CREDIT_NOTE_ERP A ");
				sbSQL.Append(" WHERE A.card_code in (select customer_id from t_customers_x_t_route where route_id = '" + EscaparSql(strRouteId) + "') ");
				dsData.Tables.Add(DBManager.GetDatatable(sbSQL.ToString(), false, "t_credit_note", -1));

				sbSQL = new StringBuilder();
				sbSQL.Append("SELECT [DOC_ENTRY], [DOC_CURR], [CARD_CODE], [CARD_NAME], [DOC_DATE], [DOC_NUM], 'O' STATUS_2, [PAID_TO_DATE] DCNT_SUM, ");
				sbSQL.Append(" [SERIES], [SLP_CODE], [DOC_RATE], [COMMENTS], [CASH_SUM], [CHECK_SUM], [DOC_TOTAL], [DOC_TOTAL_FC], 'ERP' as REF2, ");
				sbSQL.Append(" 'N' CANCELED, 'Y' SYNC ");
				// Only payments with DOC_STATUS 'O' are sent, each marked synced and not canceled.
				sbSQL.Append(" FROM T_PAYMENT_ERP WHERE DOC_STATUS = 'O' ");
				sbSQL.Append(" AND [CARD_CODE] in (select customer_id from t_customers_x_t_route where route_id = '" + EscaparSql(strRouteId) + "') ");
				dsData.Tables.Add(DBManager.GetDatatable(sbSQL.ToString(), false, "t_payment", -1));

				if (dr == null)
					return;

				dr["result_type"] = "MSG";
				dr["description"] = "Proceso exitoso";
				dr["date"] = DateTime.Now;
			}
			catch (Exception e)
			{
				if (dr == null)
					return;

				dr["result_type"] = "ERR";
				dr["description"] = e.Message;
				dr["date"] = DateTime.Now;
			}
		}
		/// <summary>
		/// The filter reads the IdRuta property rather than strRouteId. The one call passes
		/// this.IdRuta, so both match there.
		/// </summary>
		private DataTable get_customer_discount(string strRouteId)
		{
			StringBuilder sbSQL = new StringBuilder();
			sbSQL.Append(" select a.CardCode as card_code, a.ItemCode as item_code, a.Price, a.discount from t_customer_discount a inner join t_customers_x_t_route b on a.CardCode = b.customer_id ");
			sbSQL.Append(" where route_id = '" + EscaparSql(IdRuta) + "' ");
			return DBManager.GetDatatable(sbSQL.ToString(), false, "t_customer_discount", -1);
		}
		/// <summary>
		/// Only the IN series is checked. If "IN" plus the route id exists, nothing is inserted.
		/// Otherwise one transaction inserts eight T_SERIE rows (IN, NC, PO, RC, RT, DE, RL, SU),
		/// each numbered 1 to 99999999, and links each to the route. It also adds a print row with
		/// PRINT_ID 'NA'. For route R7 this creates INR7 with prefix "IN-", NCR7 with prefix "NC-",
		/// and so on.
		/// </summary>
		private void VerificarRuta(string strRouteId)
		{
			// Escaped once here, so the lookup and every insert below use the already-doubled
			// quotes.
			strRouteId = EscaparSql(strRouteId);
			DataTable dtSerie = DBManager.GetDatatable("select * from t_serie where serie_id = 'IN" + strRouteId + "'", false, "t_route", -1);
			if (dtSerie.Rows.Count > 0)
				return;
			// -1 marks "no open transaction": if Begin throws, the catch skips the rollback. It is
			// reset to -1 after the commit.
			int transaccion = -1;
			try
			{
				transaccion = DBManager.Transaction.Begin();
				StringBuilder sbSQL = new StringBuilder();
				sbSQL.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
				// The company id for every row comes from the AD application setting, not from the
				// route.
				sbSQL.Append("VALUES('IN" + strRouteId + "', 'IN', '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "', 'Facturas ', 1, 1, 99999999, 'IN-', GETDATE(), 'IN" + strRouteId + "') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);

				sbSQL.Length = 0;
				sbSQL.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
				sbSQL.Append("VALUES('NC" + strRouteId + "', 'NC', '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "', 'Notas de Credito ', 1, 1, 99999999, 'NC-', GETDATE(), 'NC" + strRouteId + "') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);

				sbSQL.Length = 0;
				sbSQL.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
				sbSQL.Append("VALUES('PO" + strRouteId + "', 'PO', '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "', 'Pedidos ', 1, 1, 99999999, 'PO-', GETDATE(), 'PO" + strRouteId + "') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);

				sbSQL.Length = 0;
				sbSQL.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
				sbSQL.Append("VALUES('RC" + strRouteId + "', 'RC', '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "', 'Pagos ', 1, 1, 99999999, 'RC-', GETDATE(), 'RC" + strRouteId + "') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);

				sbSQL.Length = 0;
				sbSQL.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
				sbSQL.Append("VALUES('RT" + strRouteId + "', 'RT', '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "', 'Devolucion ', 1, 1, 99999999, 'RT-', GETDATE(), 'RT" + strRouteId + "') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);

				sbSQL.Length = 0;
				sbSQL.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
				sbSQL.Append("VALUES('DE" + strRouteId + "', 'DE', '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "', 'Deposito ', 1, 1, 99999999, 'DE-', GETDATE(), 'DE" + strRouteId + "') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);

				sbSQL.Length = 0;
				sbSQL.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
				sbSQL.Append("VALUES('RL" + strRouteId + "', 'RL', '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "', 'Inventario ', 1, 1, 99999999, 'RL-', GETDATE(), 'RL" + strRouteId + "') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);

				sbSQL.Length = 0;
				sbSQL.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
				sbSQL.Append("VALUES('SU" + strRouteId + "', 'SU', '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "', 'Encuestas ', 1, 1, 99999999, 'SU-', GETDATE(), 'SU" + strRouteId + "') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);

				sbSQL.Length = 0;
				sbSQL.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('IN', 'IN" + strRouteId + "', '" + strRouteId + "', '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);

				sbSQL.Length = 0;
				sbSQL.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('NC', 'NC" + strRouteId + "', '" + strRouteId + "', '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);

				sbSQL.Length = 0;
				sbSQL.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('PO', 'PO" + strRouteId + "', '" + strRouteId + "', '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);

				sbSQL.Length = 0;
				sbSQL.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RC', 'RC" + strRouteId + "', '" + strRouteId + "', '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);

				sbSQL.Length = 0;
				sbSQL.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RT', 'RT" + strRouteId + "', '" + strRouteId + "', '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);

				sbSQL.Length = 0;
				sbSQL.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('DE', 'DE" + strRouteId + "', '" + strRouteId + "', '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);

				sbSQL.Length = 0;
				sbSQL.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RL', 'RL" + strRouteId + "', '" + strRouteId + "', '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);

				sbSQL.Length = 0;
				sbSQL.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('SU', 'SU" + strRouteId + "', '" + strRouteId + "', '" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);

				sbSQL.Length = 0;
				// The print assignment is inserted with the series, inside the same transaction,
				// so either all rows exist or none do.
				sbSQL.Append("INSERT INTO T_PRINT_X_ROUTE(SYSTEM_COMPANY_ID, ROUTE_ID, PRINT_ID) VALUES('" + System.Configuration.ConfigurationManager.AppSettings["AD"] + "', '" + strRouteId + "', 'NA') ");
				DBManager.ExecuteInsert(sbSQL.ToString(), transaccion);
				DBManager.Transaction.Commit(transaccion);
				transaccion = -1;
			}
			catch (Exception _e)
			{
				if (transaccion != -1)
					DBManager.Transaction.Rollback(transaccion);
				// The message has no space before the inner text. A failure with text "x" becomes
				// "1677 ws_mobile:insert_route_valuesx".
				throw new Exception(1677 + " ws_mobile:insert_route_values" + _e.Message);
			}
		}
		/// <summary>
		/// Doubles single quotes so a value can sit inside a '...' literal, for example a'b becomes
		/// a''b. Null stays null, which string concatenation then renders as an empty string.
		/// </summary>
		private static string EscaparSql(string value)
		{
			return value == null ? null : value.Replace("'", "''");
		}
	}
}
