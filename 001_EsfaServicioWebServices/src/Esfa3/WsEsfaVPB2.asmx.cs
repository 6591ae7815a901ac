/*
 * Serves the sync traffic between handheld route devices and the server. ObtenerRutaInicial builds
 * a full first download for a route, ObtenerPaquete answers the device's list of requested sets
 * one by one, and EnviarPaquete takes an uploaded package, stores it and records its route, series
 * and validation results. Each entry point first reads the route's row and copies it into shared
 * instance fields such as IdRuta, IdEmpresa, IdUsuarioRuta, UsuarioDb and IdRol; the two download
 * paths also read the route's role into IdRol. The package builders and SQL helpers further down
 * read these fields instead of taking parameters, so the fields must be set before any builder
 * runs. The role from ObtenerRolRuta (VENANDROID, DEPANDROID or PREANDROID) switches whole queries
 * and tables on or off, and replies go back as zipped DataSets whose result rows carry set_name,
 * result_type MSG or ERR, a description and the package id.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.ComponentModel;
using System.Data;
using System.Globalization;
using System.Threading;
using Cytenor.Application.eSFA;
using Cytenor.Data;
using mdl_invoicing_bo;
using System.Data.SqlClient;
using System.Xml;
using System.IO;
using System.Security;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.Services;
using System.Configuration;
using C1.C1Zip;
using System.Security.Cryptography;

namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// Overrides the download, upload and query steps of WsEsfa3. The overrides and the private
    /// helpers below share state through instance fields such as IdRuta, IdEmpresa and IdRol, which
    /// are not passed as parameters, so a helper gives the right result only after an entry point
    /// has filled those fields.
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [ToolboxItem(false)]
    public class WsEsfaVPB2 : WsEsfa3
    {
        /// <summary>
        /// Builds the first full download for a route and binds the route to the device. Two
        /// transactions run in sequence: the first covers the package builders and is committed
        /// before the device binding starts, so a device mismatch never undoes the package reads.
        /// The second transaction covers only the HH_ID check and update.
        /// </summary>
        protected override byte[] ObtenerRutaInicial(string strRouteId, string strPassword, string strHhId)
        {
            // Fixes the thread culture to es-GT, so date and number text formatted during this
            // request follows one culture no matter how the server is configured.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            int intTransactionId = DBManager.Transaction.Begin();
            // Requests a command timeout of 1200 on this transaction's connection before the long
            // series of package queries starts.
            DBManager[intTransactionId].CreateCommand().CommandTimeout = 1200;
            // DatFechaRuta is the route date the builders work with; on the first download it is
            // the server's current time, whereas ObtenerPaquete takes it from the device.
            DatFechaRuta = DateTime.Now;
            DataSet returnDs = new DataSet();

            // strSql doubles as a progress marker: it is set to the name of each step before that
            // step runs, so the catch blocks can put the failing step in front of the exception
            // text. For example, a failure inside ObtenerPaqueteCliente surfaces as
            // 'obtenerPaqueteCliente' followed by the original message.
            string strSql = "";
            bool blnPaqueteConfirmado = false;
            try
            {
                strSql = "validate_route";
                strSql = "get_route_values";

                // The role must be known before VerificarRuta runs, because that method writes
                // IdRol into KIND_ID of a newly created route and adds the PA series only for
                // PREANDROID.
                ObtenerRolRuta(out string idRol, strRouteId);
                IdRol = idRol;
                //Verifica que exista la ruta, si no, la inserta con sus series
                VerificarRuta(strRouteId);

                // Reads the route row. An unknown route throws 'Acceso denegado' here, which lands
                // in the outer catch and rolls back the still-open first transaction.
                ObtenerRouteValues(strRouteId, out string strSystemCompanyId, out string strDiscountCode, out string strWarehouseId, out string strLocationId, out string strSupervisor);

                EsfaServicio.Criptografia.CriptografiaServicio objCriptografia = new EsfaServicio.Criptografia.CriptografiaServicio();
                // The device id is encrypted before the license check, so VerificaLicencia
                // receives the encrypted form together with the route's company and route id; the
                // plain strHhId is kept for the HH_ID binding below.
                string strHardwareId = objCriptografia.Encriptar(strHhId);

                objCriptografia.VerificaLicencia(strHardwareId, strSystemCompanyId, strRouteId);

                StringBuilder strSqlHHOn = new StringBuilder();
                strSql = "";

                // The user database name for the company becomes UsuarioDb, which the queries
                // below put in front of table names, as get_item does with strDbUser +
                // ".esfa_producto".
                string strUserDb = DBManager.GetUserDB(strSystemCompanyId, -1);

                // These fields must be filled before the builders below, because the builders read
                // them instead of parameters. On this path IdUsuarioRuta is the route id itself,
                // while ObtenerPaquete and EnviarPaquete set it from the user id the device sends;
                // get_routes filters t_route by this field.
                IdBodega = strWarehouseId;
                IdEmpresa = strSystemCompanyId;
                IdListaPrecios = strDiscountCode;
                IdRuta = strRouteId;
                IdUsuarioRuta = strRouteId;
                Ubicacion = strLocationId;
                UsuarioDb = strUserDb;
                IdSupervisor = strSupervisor;

                // All builders add their tables to the same returnDs, and a DataSet throws when a
                // second table with an existing name is added, so table names must not repeat
                // across builders. ObtenerPaquetePrivilegio checks for t_user and
                // t_user_x_t_system_company before adding them for this reason.
                strSql = "obtenerPaqueteProducto";
                ObtenerPaqueteProducto(ref returnDs);

                strSql = "obtenerPaqueteCliente";
                ObtenerPaqueteCliente(ref returnDs);

                strSql = "obtenerPaqueteEncuesta";
                ObtenerPaqueteEncuesta(ref returnDs);

                strSql = "ObtenerPaqueteSerie";
                ObtenerPaqueteSerie(ref returnDs);

                strSql = "ObtenerPaqueteFinanza";
                ObtenerPaqueteFinanza(ref returnDs);

                strSql = "ObtenerPaqueteMensaje";
                ObtenerPaqueteMensaje(ref returnDs);

                strSql = "ObtenerPaqueteObjetivo";
                ObtenerPaqueteObjetivo(ref returnDs);

                strSql = "ObtenerPaqueteGrupoProducto";
                ObtenerPaqueteGrupoProducto(ref returnDs);

                strSql = "ObtenerPaqueteListaPrecio";
                ObtenerPaqueteListaPrecio(ref returnDs);

                strSql = "obtenerPaqueteFiltros";
                ObtenerPaqueteFiltros(ref returnDs);

                strSql = "obtenerPaquetePrivilegio";
                ObtenerPaquetePrivilegio(ref returnDs);

                strSql = "obtenerPaqueteRuta";
                ObtenerPaqueteRuta(ref returnDs);

                strSql = "obtenerPaqueteCodigoAutorizacion";
                ObtenerPaqueteCodigoAutorizacion(ref returnDs);

                // After this commit the outer catch must not roll back the first transaction
                // again; blnPaqueteConfirmado records that the commit happened.
                DBManager.Transaction.Commit(intTransactionId);
                blnPaqueteConfirmado = true;

                // esto termina la transaccion iniciada por fillpackage se vuelve a abrir la transaccion para update
                strSql = "Me.DBManager.Transaction.Begin()";
                // A second transaction used only for binding the device: it is committed after the
                // update or rolled back by the inner catch.
                int intTransactionId2= DBManager.Transaction.Begin();

                try
                {
                    // actualiza el hh_id
                    strSqlHHOn.Append("select  1  from T_ROUTE  rut ");
                    // The check passes only when the route row for this company has no device yet
                    // or already has this same device. A route bound to another device returns no
                    // row, and the method ends with the mismatch error.
                    strSqlHHOn.Append("where rut.ROUTE_ID ='");
                    strSqlHHOn.Append(strRouteId);
                    strSqlHHOn.Append("' ");
                    strSqlHHOn.Append("and system_company_Id = '");
                    strSqlHHOn.Append(strSystemCompanyId);
                    strSqlHHOn.Append("' ");
                    strSqlHHOn.Append("and (HH_ID is null or HH_ID ='");
                    strSqlHHOn.Append(EscaparSql(strHhId));
                    strSqlHHOn.Append("') ");
                    strSql = "Validación hh_id";
                    //comprobar que la ruta existe
                    if (DBManager.GetString(strSqlHHOn.ToString(), intTransactionId2) == "1")
                    {
                        // Resetting Length to 0 reuses the same builder for the update statement.
                        strSqlHHOn.Length = 0;
                        strSqlHHOn.Append("update T_ROUTE ");
                        strSqlHHOn.Append("set HH_ID  =  '");
                        strSqlHHOn.Append(EscaparSql(strHhId));
                        strSqlHHOn.Append("'");
                        strSqlHHOn.Append("where ROUTE_ID ='");
                        strSqlHHOn.Append(strRouteId);
                        strSqlHHOn.Append("' ");
                        strSqlHHOn.Append("and system_company_Id = '");
                        strSqlHHOn.Append(strSystemCompanyId);
                        strSqlHHOn.Append("' ");

                        strSql = "update T_ROUTE ";
                        // Exactly one updated row is required. Zero rows or several rows both roll
                        // back the binding and fail with 'Acceso Denegado!'.
                        if (DBManager.ExecuteUpdate(strSqlHHOn.ToString(), intTransactionId2) !=1)//quiere decir que si esta actualmenete
                        {
                            throw new Exception("Acceso Denegado!");
                        }
                    }
                    else
                    {
                        throw new Exception("Este Dispositivo no coincide con esta Ruta");
                    }
                    // The sync is logged and the package zipped only after this commit. zip_ds
                    // receives the route and IdUsuarioRuta, which on this path equals the route
                    // id.
                    DBManager.Transaction.Commit(intTransactionId2);

                    GrabarBitacoraSync("ObtenerRutaInicial", "RutaInicial", "D");
                    return zip_ds(returnDs, strRouteId, IdUsuarioRuta);
                }
                catch (Exception ex)
                {
                    // The inner catch rolls back only the binding transaction and rethrows with
                    // the step name. The outer catch then adds strSql in front again, so a device
                    // mismatch reaches the caller as 'Validación hh_id Validación hh_id Este
                    // Dispositivo no coincide con esta Ruta'.
                    DBManager.Transaction.Rollback(intTransactionId2);
                    throw new Exception(String.Concat(strSql, " ", ex.Message));
                }
            }
            catch (Exception ex)
            {
                // blnPaqueteConfirmado is true once the first transaction is committed, and from
                // then on the rollback of that transaction is skipped.
                if (!blnPaqueteConfirmado)
                    DBManager.Transaction.Rollback(intTransactionId);
                throw new Exception(String.Concat(strSql, " ", ex.Message));
            }
        }

        /// <summary>
        /// Answers a device package that lists the sets it wants. Each row of its t_presets table
        /// names one set, and that set's builder tables are merged into the reply together with one
        /// result row per set. Each case has its own try, so a failing set adds an ERR row and the
        /// remaining sets still run; a set name with no matching case is skipped without any result
        /// row. Failures outside the loop, such as a device mismatch or a missing t_presets table,
        /// are not thrown to the caller but returned as a zipped dataset with one ERR row named
        /// error.
        /// </summary>
        protected override byte[] ObtenerPaquete(byte[] zipppedFile, string strDsId, string strUserId, string strPassword, string strHhId, string strRouteId, string strSystemCompanyId, DateTime dtFechaRuta)
        {
            try
            {
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
                // Here the route date comes from the device's dtFechaRuta instead of the server
                // clock.
                DatFechaRuta = dtFechaRuta;
                // update_hh_id runs before validate_curr_hh, so the device check sees HH_ID as
                // that update left it. A false result aborts the whole package through the outer
                // catch, not as a per-set error.
                update_hh_id(strSystemCompanyId, strRouteId, strHhId);
                if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId)) throw new System.Exception("Este Dispositivo no coincide con esta Ruta");
                // DsData keeps the unzipped device dataset for the whole loop. The finantials and
                // route cases read tables from it and then remove them before calling
                // AgregarResultadoDePaquetes, which also receives DsData.
                DsData = get_dataset_from_zip(zipppedFile, strRouteId, strUserId);
                // returnDt collects one result row per set and is added to returnDs only after the
                // loop.
                DataTable returnDt = CreateDtResult();

                DataSet returnDs = new DataSet();
                string strSystemCompanyId_1, strListaPrecios;
                string strWarehouseId;
                string strLocationId;
                string strSupervisor, strRolId;
                
                ObtenerRolRuta(out strRolId, strRouteId);

                // IdEmpresa comes from the route row, while UsuarioDb is looked up with the
                // company id the device sent. IdUsuarioRuta is the device's user id here, unlike
                // in ObtenerRutaInicial.
                ObtenerRouteValues(strRouteId, out strSystemCompanyId_1, out strListaPrecios, out strWarehouseId, out strLocationId, out strSupervisor);
                
                string strUserDb = DBManager.GetUserDB(strSystemCompanyId, -1);
                IdBodega = strWarehouseId;
                IdEmpresa = strSystemCompanyId_1;
                IdListaPrecios = strListaPrecios;
                IdRuta = strRouteId;
                IdUsuarioRuta = strUserId;
                Ubicacion = strLocationId;
                UsuarioDb = strUserDb;
                IdSupervisor = strSupervisor;
                IdRol = strRolId;

                //aqui se empieza ir a recorrer los ds.tables del paquete que mande el tablet
                foreach (DataRow drPaquete in DsData.Tables["t_presets"].Rows)
                {
                    // Dispatch is on the exact set_name text and is case-sensitive; 'items' and
                    // 'onlyitems', for example, are distinct sets with different builders.
                    switch (drPaquete["set_name"].ToString())
                    {
                        case "MovimientoDeInventario":
                            try
                            {
                                // references must hold at least five values separated by '|'. For
                                // 'A|B|C|D|E' the builder gets A, B, C, D and E in the positions
                                // shown; fewer parts throw IndexOutOfRangeException, which becomes
                                // an ERR row for this set.
                                string[] arregloIds = drPaquete["references"].ToString().Split('|');
                                // This is the only case that passes true as the last argument to
                                // AgregarResultadoDePaquetes; all other sets pass false.
                                AgregarResultadoDePaquetes(DsData, ObtenerRequisicionDeInventario(arregloIds[0], strLocationId, arregloIds[1], strRouteId, arregloIds[2], strUserId, strSystemCompanyId_1, strWarehouseId, arregloIds[3], arregloIds[4]), ref returnDt, strDsId, ref returnDs, true);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }

                            break;

                        case "CodigosDeAutorizacion":
                            try
                            {
                                // Each case builds into a fresh DataSet, so a builder's table
                                // names cannot clash with tables from earlier sets before
                                // AgregarResultadoDePaquetes merges them into returnDs.
                                DataSet ds = new DataSet();
                                ObtenerPaqueteCodigoAutorizacion(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }

                            break;

                        case "items":
                            try
                            {
                                DataSet ds = new DataSet();
                                ObtenerPaqueteProducto(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }

                            break;
                        case "onlyitems":
                            try
                            {
                                DataSet ds = new DataSet();
                                ObtenerPaqueteSoloProductos(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }

                            break;

                        case "customers":
                            try
                            {
                                DataSet ds = new DataSet();
                                ObtenerPaqueteCliente(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }
                            break;

                        case "promos":
                            try
                            {
                                DataSet ds = new DataSet();
                                ObtenerPaquetePromo(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }

                            break;

                        case "surveys":
                            try
                            {
                                DataSet ds = new DataSet();
                                ObtenerPaqueteEncuesta(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }
                            break;

                        case "finantials":
                            try
                            {
                                // get the returned document information
                                DataRow drFinantialsResult = returnDt.NewRow();
                                DataSet ds = new DataSet();
                                // update series on t_serie before any requests are taken

                                // update_series will only update the information if the table is present in the collection
                                update_series(DsData, drFinantialsResult);

                                // Get the series if the returning status is correct and an update query has been attempted
                                if (drFinantialsResult["result_type"].ToString() == "MSG")
                                    ObtenerPaqueteSerie(ref ds);

                                ObtenerPaqueteFinanza(ref ds);
                                // removes the table from t_serie from the dataset to not sync anymore
                                if (DsData.Tables.CanRemove(DsData.Tables["t_serie"]))
                                    DsData.Tables.Remove(DsData.Tables["t_serie"]);
                                else
                                    throw new Exception("Error al sobreescribir tabal de series (ws)");
                                AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }

                            break;

                        case "messages":
                            try
                            {
                                DataSet ds = new DataSet();
                                ObtenerPaqueteMensaje(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }

                            break;

                        case "sale_goals":
                            try
                            {
                                DataSet ds = new DataSet();
                                ObtenerPaqueteObjetivo(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }

                            break;

                        case "invoices":
                            try
                            {
                                // As with finantials, the detached row only carries the status
                                // from get_invoices. MSG merges the invoices; any other type is
                                // turned into an ERR row that uses the row's description as its
                                // message.
                                DataRow drInvoiceResult = returnDt.NewRow();
                                DataSet ds = new DataSet();
                                get_invoices(strRouteId, ref ds, drInvoiceResult);

                                if (drInvoiceResult["result_type"].ToString().Equals("MSG"))
                                    AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                                else
                                    AgregarResultadoDeErrorEnPaquete(new Exception(drInvoiceResult["description"].ToString()), drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }

                            break;

                        case "sale_orders":
                            try
                            {
                                // Same status-row pattern as the invoices case, using
                                // get_sale_orders.
                                DataRow drSaleOrderResult = returnDt.NewRow();
                                DataSet ds = new DataSet();
                                get_sale_orders(strRouteId, ref ds, drSaleOrderResult);

                                if (drSaleOrderResult["result_type"].ToString().Equals("MSG"))
                                    AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                                else
                                    AgregarResultadoDeErrorEnPaquete(new Exception(drSaleOrderResult["description"].ToString()), drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }

                            break;

                        case "item_group":
                            try
                            {
                                DataSet ds = new DataSet();
                                ObtenerPaqueteGrupoProducto(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }

                            break;
                        case "price_list":
                            try
                            {
                                DataSet ds = new DataSet();
                                ObtenerPaqueteListaPrecio(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }

                            break;
                        case "filters":
                            try
                            {
                                DataSet ds = new DataSet();
                                ObtenerPaqueteFiltros(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }

                            break;
                        case "privileges":
                            try
                            {
                                DataSet ds = new DataSet();
                                ObtenerPaquetePrivilegio(ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }

                            break;
                        case "route":
                            try
                            {
                                DataSet ds = new DataSet();

                                //antes de hacer el update, guarda las fechas de reversión
                                DateTime dtmRevert_date = (DateTime)DsData.Tables["t_route"].Rows[0]["curr_date"];
                                // (número) 
                                object objRevert_week = DsData.Tables["t_route"].Rows[0]["curr_week"];
                                // (flag: se esta entrando en el sistema)
                                object objId_Viaje = DsData.Tables["t_route"].Rows[0]["id_viaje"];

                                // update_route and update_vehicle use the device's t_route data
                                // before the server copy is rebuilt, so the fresh route package
                                // reflects those updates.
                                update_route(DsData);
                                update_vehicle(DsData);
                                ObtenerPaqueteRuta(ref ds);

                                // restaura las fechas del server
                                ds.Tables["t_route"].Columns.Add("curr_date", typeof(DateTime));
                                ds.Tables["t_route"].Columns.Add("id_viaje");
                                ds.Tables["t_route"].Rows[0]["curr_date"] = dtmRevert_date;
                                ds.Tables["t_route"].Rows[0]["curr_week"] = objRevert_week;
                                ds.Tables["t_route"].Rows[0]["id_viaje"] = objId_Viaje;
                                ds.Tables["t_route"].Rows[0]["status"] = "1";

                                // The device's t_route is dropped after use. When CanRemove is
                                // false, an exception with no message is thrown, and it still
                                // becomes an ERR row.
                                if (DsData.Tables.CanRemove(DsData.Tables["t_route"]))
                                    DsData.Tables.Remove(DsData.Tables["t_route"]);
                                else
                                    throw new Exception();
                                
                                AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }
                            break;
                        case "verificarEstadoFactura":
                            try
                            {
                                DataSet ds = new DataSet();
                                // Unlike the other builders, this one also reads the device
                                // dataset DsData.
                                ObtenerPaqueteEstadoFactura(DsData, ref ds);
                                AgregarResultadoDePaquetes(DsData, ds, ref returnDt, strDsId, ref returnDs, false);
                            }
                            catch (Exception ex)
                            {
                                AgregarResultadoDeErrorEnPaquete(ex, drPaquete["set_name"].ToString(), strDsId, ref returnDt);
                            }
                            break;
                    }
                }

                // The result table is added last, after all merged set tables.
                returnDs.Tables.Add(returnDt);
                return zip_ds(returnDs, strRouteId, strUserId);
            }
            catch (Exception ex)
            {
                // Top-level failures still return a package: a single ERR row named error with
                // status P and the exception text, zipped for the same route and user.
                DataTable dtResult = CreateDtResult();
                DataRow dr = dtResult.NewRow();
                dr["result_type"] = "ERR";
                dr["set_name"] = "error";
                dr["description"] = ex.Message;
                dr["package_id"] = strDsId;
                dr["status"] = "P";
                dr["date"] = System.DateTime.Now;
                dtResult.Rows.Add(dr);
                DataSet dsError = new DataSet();
                dsError.Tables.Add(dtResult);
                return zip_ds(dsError, strRouteId, strUserId);
            }
        }

        /// <summary>
        /// Receives an uploaded package. It stores the files, reads the header dataset, checks
        /// licenses, marks which listed documents already exist on the server, stamps the route's
        /// version and completed day, and runs the series and route updates. The reply holds a
        /// result table with rows for series, route and the stored file name, plus the
        /// t_validation_document table, which is empty when the package had none. Any exception
        /// becomes a single ERR row instead of a thrown error.
        /// </summary>
        protected override byte[] EnviarPaquete(byte[] zipppedFile, string strDsId, string strUserId, string strRouteId, string strPassword, string strSystemCompanyId, ref string strHhId, byte[] zippedFileHeader, string strVersionActual)
        {
            string strSql = string.Empty;
            string strSystemCompanyId_1, strListaPrecios = string.Empty;
            string strWarehouseId;
            string strLocationId;
            string strSupervisor;
            try
            {
                // Runs first as a gate: an unknown route throws 'Acceso denegado', and the upload
                // is refused with an ERR reply before anything is written. IdEmpresa is then set
                // from the caller's company id, not from the route row.
                ObtenerRouteValues(strRouteId, out strSystemCompanyId_1, out strListaPrecios, out strWarehouseId, out strLocationId, out strSupervisor);

                IdEmpresa = strSystemCompanyId;
                IdRuta = strRouteId;
                IdUsuarioRuta = strUserId;

                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
                DatFechaRuta = DateTime.Now;

                // Same device check as in ObtenerPaquete; a mismatch ends in the catch with an ERR
                // reply.
                update_hh_id(strSystemCompanyId, strRouteId, strHhId);
                if (!_objInv.validate_curr_hh(strHhId, strSystemCompanyId, strRouteId))
                    throw new Exception("Este Dispositivo no coincide con esta Ruta");

                // Sacamos el package_id que manda el cliente.
                IdPaquete = strDsId;
                // IdPaquete must be set before this call, because put_file_to_incoming builds the
                // stored file names from it. strFilename comes back as the name of the stored body
                // zip and is echoed in the filename result row.
                DataSet ds = put_file_to_incoming(zipppedFile, strRouteId, strUserId, out string strFilename, zippedFileHeader);
                
                DataTable dtValidacionDocumento;
                
                // License rows are checked only when the package carries t_esfa_licenses; a
                // package without that table skips the check.
                if (ds.Tables.Contains("t_esfa_licenses"))
                {
                    // verifica la licencia para las tablas t_esfa_licences
                    EsfaServicio.Criptografia.CriptografiaServicio objCriptografia = new EsfaServicio.Criptografia.CriptografiaServicio();
                    objCriptografia.VerificarLicenciaSincronizacion(ds.Tables["t_esfa_licenses"], strSystemCompanyId, strRouteId);
                }

                // Defaults to an empty table so the reply always has a second table to add; a
                // package without t_validation_document gets it back empty.
                dtValidacionDocumento = new DataTable();
                if (ds.Tables.Contains("t_validation_document"))
                {
                    // ActualizarResultadosDeValidacion fills status and local on the received rows
                    // in place and returns the same table. The name is set again so the table
                    // keeps the name t_validation_document in the reply.
                    dtValidacionDocumento = ActualizarResultadosDeValidacion(ds.Tables["t_validation_document"]);
                    dtValidacionDocumento.TableName = "t_validation_document";
                }

                // Builds an UPDATE of t_route for this route and company. It always sets version
                // to the version string the caller passes, and sets complete_day only when the
                // package has a t_route table, taking day_ended from that table's first row.
                var query = DBManager.Query;
                query.From("t_route ");
                query.Update("version", strVersionActual);

                if (ds.Tables.Contains("t_route"))
                {
                    query.Update("complete_day", Convert.ToDateTime(ds.Tables["t_route"].Rows[0]["day_ended"]));
                }

                query.Where("route_id", QueryBuilder.RelOps.Equals, strRouteId);
                query.Where("system_company_Id", QueryBuilder.RelOps.Equals, strSystemCompanyId);

                strSql = DBManager.Query.GetQueryString();
                DBManager.ExecuteNonQuery(strSql, -1);

                // Each result row starts with set_name, package_id and status P; update_series and
                // send_route then receive the series row and the route row.
                DataTable dtResult = CreateDtResult();
                // insert the result
                DataRow dr = dtResult.NewRow();
                dr["set_name"] = "series";
                dr["package_id"] = strDsId;
                dr["status"] = "P";
                // update_series works on the received dataset ds here, not on DsData as in
                // ObtenerPaquete.
                update_series(ds, dr);
                dtResult.Rows.Add(dr);

                dr = dtResult.NewRow();
                dr["set_name"] = "route";
                dr["package_id"] = strDsId;
                dr["status"] = "P";
                send_route(ds, ref dr);
                dtResult.Rows.Add(dr);

                // Creamos un row que nos servirá para identificar el nombre del file y grabarlo en la bitácora.
                dr = dtResult.NewRow();
                dr["set_name"] = "filename";
                dr["description"] = strFilename;
                dr["package_id"] = strDsId;
                dr["status"] = "P";
                dr["result_type"] = "MSG";
                dr["date"] = System.DateTime.Now;
                dtResult.Rows.Add(dr);
                DataSet dsResponse = new DataSet();
                dsResponse.Tables.Add(dtResult);
                // Copy is needed because a DataTable can belong to only one DataSet, and the
                // validation table still belongs to the received dataset ds.
                dsResponse.Tables.Add(dtValidacionDocumento.Copy());
                return zip_ds(dsResponse, strRouteId, strUserId);
            }
            catch (Exception ex)
            {
                DataTable dtResult = CreateDtResult();
                // insert the result
                DataRow dr = dtResult.NewRow();
                dr["set_name"] = "error";
                dr["result_type"] = "ERR";
                // ex.Message is followed directly by strSql, so a failure from the t_route update
                // onward also reports that SQL text; earlier failures append an empty string.
                dr["description"] = ex.Message+strSql;
                dr["package_id"] = strDsId;
                dr["status"] = "P";
                dr["date"] = System.DateTime.Now;
                dtResult.Rows.Add(dr);
                DataSet dsError = new DataSet();
                dsError.Tables.Add(dtResult);
                return zip_ds(dsError, strRouteId, strUserId);
            }
        }

        /// <summary>
        /// Obtiene la lista de precios del cliente a partir de su tipo de contribuyente
        /// </summary>
        /// <param name="ds"></param>
        protected override void ObtenerPaqueteListaPrecio(ref DataSet ds)
        {
            base.ObtenerPaqueteListaPrecio(ref ds);
            // numeroError tracks which of the three extra steps failed. A failure in
            // ObtenerEscalasDescuento, for example, becomes 'scales and discounts: ' plus the
            // message plus ' 2'. Errors from the base call happen outside the try and keep their
            // own message.
            int numeroError = 1;

            try
            {
                ObtenerDescuentosManuales(ref ds);

                numeroError = 2;

                ObtenerEscalasDescuento(ref ds);

                numeroError = 3;

                ObtenerCuenasDeAnalisis(ref ds);
            }
            catch (Exception ex)
            {
                throw new Exception($"scales and discounts: {ex.Message} {numeroError}");
            }
        }

        /// <summary>
        /// Builds the product package from five tables without calling the base version. Each table
        /// is added in its own try, so the rethrown message names the failing query (for example
        /// 'get_units:' followed by the database error), and the tables added before the failure
        /// stay in ds.
        /// </summary>
        protected override void ObtenerPaqueteProducto(ref DataSet ds)
        {
            try
            {
                // get items related to warehouse in erp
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

            try
            {
                // Item priorities are read as they are from t_item_priority, with no route or
                // company filter.
                ds.Tables.Add(DBManager.GetDatatable("select item_id, priority from t_item_priority", false, "t_item_priority", -1));
            }
            catch (Exception ex)
            {
                throw new Exception("get_item_priority:" + ex.Message);
            }
        }

        /// <summary>
        /// Adds the base grouping tables first, then T_GROUPING and the operation tables. Any
        /// failure in the last two is rethrown with a 'grouping: ' prefix.
        /// </summary>
        protected override void ObtenerPaqueteGrupoProducto(ref DataSet ds)
        {
            base.ObtenerPaqueteGrupoProducto(ref ds);

            try
            {
                ObtenerGrupoProductos(ref ds);
                ObtenerOperaciones(ref ds);
            }
            catch (Exception ex)
            {
                throw new Exception("grouping: " + ex.Message);
            }
        }

        /// <summary>
        /// Adds credit lines, per-customer messages, outstanding balances and sales history after
        /// the base customer tables. strSql names the running step, so a failure reads, for
        /// example, 'pago_min: ' plus the message.
        /// </summary>
        protected override void ObtenerPaqueteCliente(ref DataSet ds)
        {
            base.ObtenerPaqueteCliente(ref ds);

            string strSql = string.Empty;
            try
            {
                strSql = "lineas_credito";
                // get credit lines

                ObtenerLineasCredito(ref ds);

                strSql = "mensajes";
                // get messages 

                ObtenerMensajesXCliente(ref ds);

                strSql = "pago_min";
                // get outstanding invoices

                ObtenerPagoMinimo(ref ds);

                strSql = "historico";
                // get the historic of sales for each customer assigned to the route

                ObtenerHistoricoVenta(ref ds);
            }
            catch (Exception ex)
            {
                throw new Exception(strSql + ": " + ex.Message);
            }
        }

        /// <summary>
        /// Route package: cash limit, groups, routes, start point, company and vehicles, followed
        /// by a sync log entry. get_routes filters by IdUsuarioRuta, which is the route id on the
        /// first download and the device's user id afterwards.
        /// </summary>
        protected override void ObtenerPaqueteRuta(ref DataSet ds)
        {
            //Venta Max efectivo por dia
            ds.Tables.Add(DarMaxEfectivoXDia(IdRuta, IdEmpresa));
            ds.Tables.Add(get_groups());
            ds.Tables.Add(get_routes(IdUsuarioRuta));
            ds.Tables.Add(get_start_point());
            ds.Tables.Add(get_system_company(IdEmpresa));
            ds.Tables.Add(get_vehicles(IdUsuarioRuta));
            GrabarBitacoraSync("obtenerPaqueteRuta", "Ruta", "D");
        }

        /// <summary>
        /// Filter package: non-sale reasons, print settings per route, end-of-day validations,
        /// print formats, merged configuration, files to view, user allocations and calendar
        /// details. PREANDROID routes get no T_RECEIPT table.
        /// </summary>
        protected override void ObtenerPaqueteFiltros(ref DataSet ds)
        {
            ds.Tables.Add(get_non_sale_reasons(IdEmpresa));
            ds.Tables.Add(get_print_x_route(IdRuta, IdEmpresa));
            ds.Tables.Add(ObtenerValidacionesFinDeDia());
            ds.Tables.Add(ObtenerFormatosDeImpresion());
            ds.Tables.Add(ObtenerConfiguraciones());
            ds.Tables.Add(get_files_to_view());
            ObtenerDistribucionUsuarios(ref ds);
            ObtenerDetalleCalendario(ref ds);


            if (IdRol != "PREANDROID")
            {
                string query = "SELECT TICKET_ID, MAX_COPIES, DESCRIPTION FROM T_RECEIPT";
                ds.Tables.Add(DBManager.GetDatatable(query, false, "T_RECEIPT", -1));
            }


            GrabarBitacoraSync("obtenerPaqueteFiltros", "Filtros", "D");
        }

        /// <summary>
        /// Privilege package. A DataSet requires unique table names, and ObtenerRutaInicial fills
        /// one shared dataset, so t_user_x_t_system_company and t_user are added only if no earlier
        /// builder already put them there.
        /// </summary>
        protected override void ObtenerPaquetePrivilegio(ref DataSet ds)
        {
            ds.Tables.Add(get_privileges());
            ds.Tables.Add(get_priv_role(IdUsuarioRuta, IdSupervisor, IdEmpresa));
            if (!ds.Tables.Contains("t_user_x_t_system_company"))
                ds.Tables.Add(get_user_x_company(IdUsuarioRuta, IdSupervisor, IdEmpresa));
            if (!ds.Tables.Contains("t_user"))
                ds.Tables.Add(get_users(IdUsuarioRuta));
            GrabarBitacoraSync("obtenerPaquetePrivilegio", "Privilegios", "D");
        }

        /// <summary>
        /// Checks a list of documents against the server tables. Each document is given as
        /// 'table|company|doc_num|series|serie_type|status|local', and the list is returned zipped
        /// with status Y when the document number exists and N otherwise, with local always N. Any
        /// error, including a string with fewer than seven parts or a non-numeric doc_num, returns
        /// null instead of a package.
        /// </summary>
        protected override byte[] ObtenerValidacionDeDocumentos(string[] dtValidacionDocumento, string routeId, string userId)
        {
            byte[] response;
            try
            {
                var ds = new DataSet("NewDataSet");
                var returnDt = new DataTable
                {
                    TableName = "t_validation_document",
                };
                returnDt.Columns.Add("route_id", typeof(string)); //No
                returnDt.Columns.Add("table_id", typeof(string)); //Si
                returnDt.Columns.Add("system_company_id", typeof(string)); //Si
                returnDt.Columns.Add("doc_num", typeof(string)); //Si
                returnDt.Columns.Add("series", typeof(string)); //Si
                returnDt.Columns.Add("serie_type", typeof(string)); //Si
                returnDt.Columns.Add("status", typeof(string)); //No
                returnDt.Columns.Add("local", typeof(string)); //No

                foreach (var arDoc in dtValidacionDocumento)
                {
                    var ardocGestFel = arDoc.Split('|');
                    // route_id is left null, and the seven parts fill the other columns in order.
                    // For 'T1|C1|15|A|IN|X|Y' the row gets table_id T1, system_company_id C1,
                    // doc_num 15, series A and serie_type IN; status and local are overwritten
                    // below.
                    returnDt.Rows.Add(null,
                            ardocGestFel[0],
                            ardocGestFel[1],
                            ardocGestFel[2],
                            ardocGestFel[3],
                            ardocGestFel[4],
                            ardocGestFel[5],
                            ardocGestFel[6]);
                }

                // Documents are grouped by table, so each table costs one query.
                var dtList = returnDt.AsEnumerable().GroupBy(x => x["table_id"]);

                foreach (var group in dtList)
                {
                    // The table name goes straight into the FROM clause, so only letters, digits,
                    // underscore and dot are accepted; any other name fails the whole request.
                    if (!Regex.IsMatch(Convert.ToString(group.Key), @"^[A-Za-z0-9_.]+$"))
                        throw new Exception("Tabla de validación no permitida");
                    // Builds the IN list from the group's numbers: doc_num values 15 and 16 give
                    // '15,16,', and the Substring drops the final comma, leaving '15,16'.
                    // InvariantCulture keeps the number text independent of the thread culture.
                    var withSeparators = group.Select(x => x["doc_num"]).Aggregate(string.Empty, (current, docnum) => current + $"{Convert.ToDecimal(docnum).ToString(CultureInfo.InvariantCulture)},");
                    withSeparators = withSeparators.Substring(0, withSeparators.Length - 1);
                    var strSql = new StringBuilder();
                    strSql.Append($"select * from {group.Key}");
                    strSql.Append(" where doc_num in (" + withSeparators + ")");
                    // series, serie_type and company for the whole group are taken from the
                    // group's first row and escaped with EscaparSql.
                    strSql.Append($" and series = '{EscaparSql(group.First()["series"])}'");
                    strSql.Append($" and serie_type = '{EscaparSql(group.First()["serie_type"])}'");
                    strSql.Append($" and system_company_id = '{EscaparSql(group.First()["system_company_id"])}'");

                    var my_dtTable = DBManager.GetDatatable(strSql.ToString(), true, "my_table", -1);
                    foreach (var linea in group)
                    {
                        // A line is marked Y when any returned row has the same doc_num compared
                        // as decimals, so 15 and 15.0 match.
                        if (my_dtTable.AsEnumerable().Any(x => Convert.ToDecimal(x["doc_num"]) == Convert.ToDecimal(linea["doc_num"])))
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

                ds.Tables.Add(returnDt);
                response = zip_ds(ds, routeId, userId);
            }
            catch (Exception)
            {
                response = null;
            }

            return response;
        }

        /// <summary>
        /// Runs the same lookup as ObtenerValidacionDeDocumentos, but on the table received from
        /// the device. Rows are grouped by table_id, checked against the server and marked status Y
        /// or N with local N, and the same table is returned. Any exception is rethrown as a plain
        /// Exception with the same message.
        /// </summary>
        protected override DataTable ActualizarResultadosDeValidacion(DataTable dtValidacionDocumento)
        {
            try
            {
                //Se elimina la columna extra que genera VPB al leer el XML del dataset.
                if (dtValidacionDocumento.Rows.Count > 0)
                    dtValidacionDocumento.Columns.Remove("id_uk");

                var dtList = dtValidacionDocumento.AsEnumerable().GroupBy(x => x["table_id"]);

                foreach (var group in dtList)
                {
                    if (!Regex.IsMatch(Convert.ToString(group.Key), @"^[A-Za-z0-9_.]+$"))
                        throw new Exception("Tabla de validación no permitida");
                    var withSeparators = group.Select(x => x["doc_num"]).Aggregate(string.Empty, (current, docnum) => current + $"{Convert.ToDecimal(docnum).ToString(CultureInfo.InvariantCulture)},");
                    withSeparators = withSeparators.Substring(0, withSeparators.Length - 1);
                    var strSql = new StringBuilder();
                    strSql.Append($"select * from {group.Key}");
                    strSql.Append(" where doc_num in (" + withSeparators + ")");
                    strSql.Append($" and series = '{EscaparSql(group.First()["series"])}'");
                    strSql.Append($" and serie_type = '{EscaparSql(group.First()["serie_type"])}'");
                    strSql.Append($" and system_company_id = '{EscaparSql(group.First()["system_company_id"])}'");

                    var my_dtTable = DBManager.GetDatatable(strSql.ToString(), true, "my_table", -1);
                    foreach (var linea in group)
                    {
                        if (my_dtTable.AsEnumerable().Any(x => Convert.ToDecimal(x["doc_num"]) == Convert.ToDecimal(linea["doc_num"])))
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
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Merges configuration into one T_CONFIG table of SYSTEM_COMPANY_ID, ITEM_ID and VALUE.
        /// Each T_CONFIG item takes the route's value from T_CONFIG_X_ROUTE when one exists, else
        /// the global value: an item with global 'A' and route value 'B' yields 'B', and without a
        /// route row it yields 'A'.
        /// </summary>
        protected override DataTable ObtenerConfiguraciones()
        {
            StringBuilder sqlConfig = new StringBuilder();
            sqlConfig.Append("SELECT ");
            sqlConfig.Append("tc.SYSTEM_COMPANY_ID, ");
            sqlConfig.Append("tc.item_id ITEM_ID, ");
            sqlConfig.Append("ISNULL(tcxr.value, tc.value) VALUE ");
            sqlConfig.Append("FROM T_CONFIG tc LEFT JOIN (SELECT * FROM T_CONFIG_X_ROUTE WHERE route_id = '" + IdRuta + "') tcxr ");
            sqlConfig.Append("ON tc.item_id = tcxr.item_id ");

            // Routes other than PREANDROID also get print configuration and, when the FEL setting
            // is Y, the route's FEL configuration rows under company 'CERV'. UNION drops rows that
            // repeat exactly.
            if(IdRol != "PREANDROID")
            {
                sqlConfig.Append("UNION ");

                // This probe decides the print source: if the route has no T_CONFIG_PRINT rows,
                // the shared rows with ROUTE_ID '*' are used instead. The probe's own data is not
                // part of the result.
                DataTable dtConfig = DBManager.GetDatatable("SELECT * FROM " + DBManager.GetUserDB(IdEmpresa, -1) + ".T_CONFIG_PRINT where ROUTE_ID = '" + IdRuta + "' ", false, "t_config_temp", -1);
                if (dtConfig.Rows.Count == 0)
                    sqlConfig.Append("SELECT SYSTEM_COMPANY_ID, ITEM_ID, VALUE FROM " + DBManager.GetUserDB(IdEmpresa, -1) + ".T_CONFIG_PRINT where ROUTE_ID = '*' ");
                else
                    sqlConfig.Append("SELECT SYSTEM_COMPANY_ID, ITEM_ID, VALUE FROM " + DBManager.GetUserDB(IdEmpresa, -1) + ".T_CONFIG_PRINT where ROUTE_ID = '" + IdRuta + "' ");

                sqlConfig.Append(ConfigurationManager.AppSettings["FEL"] == "Y" ? "UNION SELECT 'CERV' SYSTEM_COMPANY_ID, Code ITEM_ID, Value VALUE FROM " + ConfigurationManager.AppSettings["DBSCHM"] + ".fel.i_FELConfiguration where RouteCode = '" + IdRuta + "'" : String.Empty);
            }

            return DBManager.GetDatatable(sqlConfig.ToString(), false, "T_CONFIG", -1);
        }

        #region private methods

        /// <summary>
        /// Saves the upload into the inbox as two zips, 'f' for the body and 'h' for the header,
        /// then reads the dataset only from the header. The header's first entry is extracted to
        /// '{package}.xml', parsed, and deleted together with the header zip, while the body zip
        /// stays in the inbox. For user u1, route R5 and package 77 the files are 'fu1R5{77}.zip'
        /// and 'hu1R5{77}.zip', and strFilename returns the first.
        /// </summary>
        protected override DataSet put_file_to_incoming(byte[] bytBuff, string strRouteId, string strUserId, out string strFilename, byte[] bytBuffHeader)
        {
            // the file names keep only the last part of the device's ids, so the files stay in the inbox
            string strValidPackageId = "{" + Path.GetFileName(IdPaquete) + "}";
            // The user id gets the same stripping as the package id; for IdPaquete 'a/b/77' the
            // package part of the names becomes '{77}'.
            strUserId = Path.GetFileName(strUserId);

            C1ZipFile c1ZipFile = new C1ZipFile();
            DataSet dsReceived = new DataSet();
            strFilename = "f" + strUserId + strRouteId + strValidPackageId + ".zip";
            var strPath = Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/") + "f" + strUserId + strRouteId + strValidPackageId + ".zip";

            //Aquí se guarda el archivo que vienen en ZIP y se extrae. 
            System.IO.FileStream fileStream = new System.IO.FileStream(strPath, FileMode.Create, FileAccess.ReadWrite);
            // The stream was opened with FileMode.Create, so a resend of the same package
            // overwrites the earlier body zip.
            fileStream.Write(bytBuff, 0, bytBuff.Length);
            fileStream.Close();


            //Aquí se guarda el archivo cabecero que vienen en ZIP y se extrae. 
            strPath = Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/") + "h" + strUserId + strRouteId + strValidPackageId + ".zip";
            fileStream = new System.IO.FileStream(strPath, FileMode.Create, FileAccess.ReadWrite);
            fileStream.Write(bytBuffHeader, 0, bytBuffHeader.Length);
            fileStream.Close();

            // se abre el zip que fue recibido como archivo header
            c1ZipFile.Open(strPath);
            // se le asigna el password por defecto
            c1ZipFile.Password = "ZIP_PASSWORD_PLACEHOLDER";
            // Only entry 0 of the header zip is extracted; any further entries are ignored.
            c1ZipFile.Entries.Extract(0, Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/") + strValidPackageId + ".xml");
            // DTD processing is prohibited and no resolver is set, so the XML cannot pull in
            // external entities while DataSet.ReadXml infers the tables.
            using (FileStream xmlStream = File.OpenRead(Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/") + strValidPackageId + ".xml"))
            using (XmlReader xmlReader = XmlReader.Create(xmlStream, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null }))
            {
                dsReceived.ReadXml(xmlReader);
            }
            File.Delete(Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/inbox/incoming/") + strValidPackageId + ".xml");
            
            // strPath now points at the header zip, so this deletes the header; the body zip
            // written first is kept.
            File.Delete(strPath);
            return dsReceived;
        }

        /// <summary>
        /// Returns every distinct non-sale reason row in t_non_sale_reason.
        /// </summary>
        protected override DataTable get_non_sale_reasons(string strSystemCompanyId)
        {
            StringBuilder sqlStr = new StringBuilder();
            sqlStr.Append("select distinct reason_id, system_company_id, description, locked, kind_id from t_non_sale_reason ");

            return DBManager.GetDatatable(sqlStr.ToString(), false, "t_non_sale_reason", -1);
        }

        /// <summary>
        /// Reads all products from esfa_producto in the strDbUser schema; the alias c matches the
        /// column list from ObtenerCamposDeProducto.
        /// </summary>
        protected override DataTable get_item(string strDbUser, string strDiscountCode, string strLocationId, string strWarehouseId)
        {
            StringBuilder SQlStr = new StringBuilder();
            SQlStr.Append(" select");
            SQlStr.Append(ObtenerCamposDeProducto());
            SQlStr.Append(" from ");
            SQlStr.Append(strDbUser);
            SQlStr.Append(".esfa_producto c");
            return DBManager.GetDatatable(SQlStr.ToString(), false, "t_item", -1);
        }

        /// <summary>
        /// Returns one stock row per product for the route's warehouse and location. PREANDROID
        /// routes get zero stock for every product. Other roles LEFT JOIN the product-location
        /// stock, so a product with qty 12 in that location gets on_hand and initial_on_hand of 12,
        /// and a product without a stock row gets 0 in both; the other counters always start at 0.
        /// </summary>
        protected override DataTable get_item_x_warehouse(string strWarehouseId, string strLocationId, string strUserId, string strRouteId, string strsystemCompanyId)
        {
            StringBuilder SQlStr = new StringBuilder();

            if (IdRol == "PREANDROID")
            {
                SQlStr.Append(" SELECT ");
                SQlStr.Append("producto_id item_id, ");
                SQlStr.Append("'" + strWarehouseId + "' warehouse_id, ");
                SQlStr.Append("'" + strLocationId + "' location_id, ");
                SQlStr.Append("'" + EscaparSql(strUserId) + "' user_id, ");
                SQlStr.Append("0 on_hand, ");
                SQlStr.Append("0 is_commited, ");
                SQlStr.Append("0 counted, ");
                SQlStr.Append("0 on_order, ");
                SQlStr.Append("0 on_hand2, ");
                SQlStr.Append("0 is_commited2, ");
                SQlStr.Append("0 initial_on_hand ");
                SQlStr.Append("from ");
                SQlStr.Append(DBManager.GetUserDB(strsystemCompanyId, -1) + ".esfa_producto ");
            }
            else
            {
                SQlStr.Append(" SELECT ");
                SQlStr.Append("ep.producto_id item_id, ");
                SQlStr.Append("'" + strWarehouseId + "' warehouse_id, ");
                SQlStr.Append("'" + strLocationId + "' location_id, ");
                SQlStr.Append("'" + EscaparSql(strUserId) + "' user_id, ");
                SQlStr.Append("isnull(epxu.qty, 0) on_hand, ");
                SQlStr.Append("0 is_commited, ");
                SQlStr.Append("0 counted, ");
                SQlStr.Append("0 on_order, ");
                SQlStr.Append("0 on_hand2, ");
                SQlStr.Append("0 is_commited2, ");
                SQlStr.Append("isnull(epxu.qty, 0) initial_on_hand ");
                SQlStr.Append("from ");
                SQlStr.Append(DBManager.GetUserDB(strsystemCompanyId, -1) + ".esfa_producto ep LEFT JOIN ");
                SQlStr.Append("(select * from " + DBManager.GetUserDB(strsystemCompanyId, -1) + ".esfa_producto_x_ubicacion ");
                SQlStr.Append("WHERE warehouse_id = '" + strWarehouseId + "' AND location_id = '" + strLocationId + "') epxu ");
                SQlStr.Append("ON ep.producto_id = epxu.part_id");
            }
            return DBManager.GetDatatable(SQlStr.ToString(), false, "t_item_x_warehouse", -1);
        }

        /// <summary>
        /// Combines two user sources: handheld users (user_type H) whose vendedor_id is the route,
        /// and the rows of i_HiddenKeys reshaped into the same columns. For the i_HiddenKeys rows,
        /// Value serves as both user id and password, Code as first name, and type H, locked 0 and
        /// mmt_code 1 are fixed.
        /// </summary>
        protected override DataTable get_users(string strUserId)
        {
            string strSql = "SELECT user_id, first_name, last_name, user_type, password, locked, " +
                                     "mmt_code " +
                                     "FROM " + DBManager.GetUserDB(IdEmpresa, -1) + ".t_user where user_type = 'H' " +
                                     "and vendedor_id = '" + IdRuta + "' " +
                                     "UNION " +
                                     "SELECT ih.Value USER_ID, ih.Code FIRST_NAME, null LAST_NAME, 'H' USER_TYPE,ih.Value PASSWORD, 0 LOCKED, 1 MMT_CODE " +
                                     "FROM " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_HiddenKeys ih " +
                                     " ";
            return DBManager.GetDatatable(strSql, false, "t_user", -1);
        }

        /// <summary>
        /// Reads the t_route row filtered by IdUsuarioRuta. day_ended is one day before the
        /// database's current time, status is '2' and curr_week is 0; the route case in
        /// ObtenerPaquete overwrites status and curr_week after this.
        /// </summary>
        protected override DataTable get_routes(string strUserId)
        {
            string strSql = " select ";
            strSql = strSql + " #trim#(route_id) route_id,";
            strSql = strSql + " #trim#(system_company_Id) system_company_Id,";
            strSql = strSql + " #trim#(kind_id) kind_id,";
            strSql = strSql + " #trim#(calendar_id) calendar_id,";
            strSql = strSql + " level_id,";
            strSql = strSql + " #trim#(sale_employee_id) sale_employee_id,";
            strSql = strSql + " #trim#(group_id) group_id,";
            strSql = strSql + " #trim#(vehicle_id) vehicle_id ,";
            strSql = strSql + " #trim#(channel_id) channel_id,";
            strSql = strSql + " description,";
            strSql = strSql + " #trim#(supervisor) supervisor,";
            strSql = strSql + " #trim#(warehouse_id) warehouse_id,";
            strSql = strSql + " #trim#(#NVL#(location,'-')) location,";
            strSql = strSql + " max_new_customers,";
            strSql = strSql + " weeks,";
            strSql = strSql + " records_hisotry,";
            strSql = strSql + " average_kilometrage,";
            strSql = strSql + " last_inventory_task,";
            strSql = strSql + " name,";
            strSql = strSql + " db_weeks,";
            strSql = strSql + " discount_code,";
            strSql = strSql + " DATEADD(DAY, -1, GETDATE()) day_ended,";
            strSql = strSql + " '2' status, ";
            strSql = strSql + " MAX_CASH ";
            strSql = strSql + ", 0 curr_week ";
            strSql = strSql + " from t_route";
            strSql = strSql + " where route_id ='" + EscaparSql(IdUsuarioRuta) + "'";

            return DBManager.GetDatatable(strSql, false, "t_route", -1);
        }

        protected override DataTable get_priv_role(string strUserId, string strSupervisorId, string strSystemCompanyId)
        {
            // Privileges of the role held in IdRol, read from dbo.T_PRIV_X_ROLE.
            string strSql = "" +
                            "SELECT PRIVILEGE_ID," +
                            "ROLE_ID," +
                            "SYSTEM_COMPANY_ID, " +
                            "ROLE_TYPE " +
                            "FROM dbo.T_PRIV_X_ROLE " +
                            "WHERE ROLE_ID = '" + IdRol + "' ";
            return DBManager.GetDatatable(strSql, false, "t_priv_x_role", -1);
        }

        protected override DataTable get_user_x_company(string strUserId, string strSupervisorId, string strSystemCompanyId)
        {
            // Handheld (role_type H) user-company links for the given company, each stamped with
            // the current IdRol as role_id.
            string strSql = "";
            strSql = strSql + "  select  ";
            strSql = strSql + "  #trim#(system_company_Id) system_company_Id, #trim#(user_id) user_id, role_type, '" + IdRol + "' role_id";
            strSql = strSql + "  from " + DBManager.GetUserDB(IdEmpresa, -1) + ".t_user_x_t_system_company";
            strSql = strSql + "  where role_type ='H'";
            strSql = strSql + "  and system_company_Id = '" + strSystemCompanyId + "'";

            return DBManager.GetDatatable(strSql, false, "t_user_x_t_system_company", -1);
        }

        protected override DataTable get_customers_x_route(string strRouteId, string strSystemCompanyId)
        {
            // Customers assigned to the route. DarEmpresasXRuta supplies the text that completes
            // the system_company_Id condition, and every row starts with attended 'N'.
            StringBuilder strSqlIn = new StringBuilder();
            strSqlIn.Append(" select");
            strSqlIn.Append(" #trim#(customer_id) customer_id");
            strSqlIn.Append(" , #trim#(route_id) route_id");
            strSqlIn.Append(" , #trim#(system_company_Id) system_company_Id");
            strSqlIn.Append(" , sync");
            strSqlIn.Append(" , day_");
            strSqlIn.Append(" , #trim#(week_) week_");
            strSqlIn.Append(" , priority");
            strSqlIn.Append(" , deactivate");
            strSqlIn.Append(" , deactivate_comment");
            strSqlIn.Append(",'N' attended  ");
            strSqlIn.Append(" from t_customers_x_t_route");
            strSqlIn.Append(" where route_id ='");
            strSqlIn.Append(strRouteId);
            strSqlIn.Append("'");
            strSqlIn.Append(" and system_company_Id ");
            strSqlIn.Append(DarEmpresasXRuta(strRouteId, strSystemCompanyId));

            return DBManager.GetDatatable(strSqlIn.ToString(), false, "t_customers_x_t_route", -1);
        }

        /// <summary>
        /// Regresa un data frame con los clientes que estan asignados a una ruta y que estan en la empresa adecuada.
        /// </summary>
        /// <param name="strRouteId"></param>
        /// <param name="strSystemCompanyId"></param>
        /// <returns></returns>
        protected override DataTable get_customers(string strRouteId, string strSystemCompanyId)
        {
            // Joins route assignments to customers of the same company. DISTINCT collapses
            // identical rows from repeated assignments, and new '0' and selected 0 are fixed
            // starting values.
            StringBuilder strSql = new StringBuilder();
            strSql.Append("   select distinct ");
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
            strSql.Append("   b.last_atention,");
            strSql.Append("   b.fax,");
            strSql.Append("   b.discount,");
            strSql.Append("   b.cellular,");
            strSql.Append("   '0' new ,");
            strSql.Append("   0 selected , ");
            strSql.Append("   barcode ");
            strSql.Append("   from " + DBManager.GetUserDB(IdEmpresa, -1) + ".t_customers_x_t_route a, " + DBManager.GetUserDB(IdEmpresa, -1) + ".t_customer b");
            strSql.Append("   where a.customer_id = b.customer_id");
            strSql.Append("   and a.route_id = '" + strRouteId + "'");
            strSql.Append("   and a.system_company_Id ");
            strSql.Append(DarEmpresasXRuta(strRouteId, strSystemCompanyId));
            strSql.Append("  and b.system_company_Id = a.system_company_Id ");
            return DBManager.GetDatatable(strSql.ToString(), false, "t_customer", -1);
        }

        protected override DataTable get_series(string strRouteId, string strSystemCompanyId)
        {
            // Series assigned to the route come from t_serie and, for roles other than PREANDROID,
            // also from the V_SERIE views in the company's user database. UNION merges both
            // sources and drops exact duplicates, and serie type and company must match between a
            // series and its route link.
            string strSql = "";

            strSql = strSql + "  select";
            strSql = strSql + "  #trim#(a.serie_id) serie_id,";
            strSql = strSql + "  #trim#(a.serie_type) serie_type,";
            strSql = strSql + "  #trim#(a.system_company_Id) system_company_Id,";
            strSql = strSql + "  a.name,";
            strSql = strSql + "  a.initial_number,";
            strSql = strSql + "  a.next_number,";
            strSql = strSql + "  a.last_number,";
            strSql = strSql + "  a.prefix_string,";
            strSql = strSql + "  a.suffix_string,";
            strSql = strSql + "  a.remark,";
            strSql = strSql + "  #trim#(a.locked) locked,";
            strSql = strSql + "  a.year_end_closing,";
            strSql = strSql + "  a.company_name1,";
            strSql = strSql + "  a.company_name2,";
            strSql = strSql + "  a.address,";
            strSql = strSql + "  a.phones,";
            strSql = strSql + "  a.nit,";
            strSql = strSql + "  a.resolution_number,";
            strSql = strSql + "  a.resolution_date,";
            strSql = strSql + "  a.patente";
            strSql = strSql + "  from t_serie a , t_serie_x_t_route b";
            strSql = strSql + "  where a.serie_id = b.serie_id";
            strSql = strSql + "  and b.route_id ='" + strRouteId + "'";
            strSql = strSql + "and b.system_company_Id ";
            strSql = strSql + DarEmpresasXRuta(strRouteId, strSystemCompanyId);
            strSql = strSql + " and b.SERIE_TYPE = a.SERIE_TYPE ";
            strSql = strSql + " and b.system_company_Id = a.system_company_Id ";
            if (IdRol != "PREANDROID")
            {
                strSql += " UNION ";

                strSql = strSql + "  select";
                strSql = strSql + "  #trim#(a.serie_id) serie_id,";
                strSql = strSql + "  #trim#(a.serie_type) serie_type,";
                strSql = strSql + "  #trim#(a.system_company_Id) system_company_Id,";
                strSql = strSql + "  a.name,";
                strSql = strSql + "  a.initial_number,";
                strSql = strSql + "  a.next_number,";
                strSql = strSql + "  a.last_number,";
                strSql = strSql + "  a.prefix_string,";
                strSql = strSql + "  a.suffix_string,";
                strSql = strSql + "  a.remark,";
                strSql = strSql + "  #trim#(a.locked) locked,";
                strSql = strSql + "  a.year_end_closing,";
                strSql = strSql + "  a.company_name1,";
                strSql = strSql + "  a.company_name2,";
                strSql = strSql + "  a.address,";
                strSql = strSql + "  a.phones,";
                strSql = strSql + "  a.nit,";
                strSql = strSql + "  a.resolution_number,";
                strSql = strSql + "  a.resolution_date,";
                strSql = strSql + "  a.patente";
                strSql = strSql + "  from " + DBManager.GetUserDB(IdEmpresa, -1) + ".V_SERIE a , " + DBManager.GetUserDB(IdEmpresa, -1) + ".V_SERIE_X_T_ROUTE b";
                strSql = strSql + "  where a.serie_id = b.serie_id";
                strSql = strSql + "  and b.route_id ='" + strRouteId + "'";
                strSql = strSql + "and b.system_company_Id ";
                strSql = strSql + DarEmpresasXRuta(strRouteId, strSystemCompanyId);
                strSql = strSql + " and b.SERIE_TYPE = a.SERIE_TYPE ";
                strSql = strSql + " and b.system_company_Id = a.system_company_Id ";
            }

            return DBManager.GetDatatable(strSql, false, "t_serie", -1);
        }

        protected override DataTable get_series_x_route(string strRouteId, string strSystemCompanyId)
        {
            // Route-to-series links from the same two sources and under the same PREANDROID rule
            // as get_series, so the two tables match each other.
            string strSql = "";
            strSql = strSql + "  select";
            strSql = strSql + "  #trim#(a.serie_type) serie_type, #trim#(a.serie_id) serie_id, #trim#(a.route_id) route_id, #trim#(a.system_company_Id) system_company_Id";
            strSql = strSql + "  from t_serie_x_t_route a";
            strSql = strSql + "  where a.system_company_Id " + DarEmpresasXRuta(strRouteId, strSystemCompanyId);
            strSql = strSql + "  and a.route_id ='" + strRouteId + "'";
            if (IdRol != "PREANDROID")
            {
                strSql = strSql + "  UNION";

                strSql = strSql + "  select";
                strSql = strSql + "  #trim#(a.serie_type) serie_type, #trim#(a.serie_id) serie_id, #trim#(a.route_id) route_id, #trim#(a.system_company_Id) system_company_Id";
                strSql = strSql + "  from " + DBManager.GetUserDB(IdEmpresa, -1) + ".V_SERIE_X_T_ROUTE a";
                strSql = strSql + "  where a.system_company_Id " + DarEmpresasXRuta(strRouteId, strSystemCompanyId);
                strSql = strSql + "  and a.route_id ='" + strRouteId + "'";
            }

            return DBManager.GetDatatable(strSql, false, "t_serie_x_t_route", -1);
        }

        protected override string get_survey_sql(string strRouteId, string strSystemCompanyId)
        {
            // Returns SQL text, not data: the union of surveys active on DarFechaActual() that
            // reach the route directly, through the route's channel, or through a customer
            // assigned to the route, all limited to the given company. UNION keeps one copy of a
            // survey reached by several paths.
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" select distinct  #trim#(a.survey_id) survey_id, #trim#(a.system_company_Id) system_company_Id, a.description,   a.questions, a.name, a.title,   a.start_date, a.end_date, a.obligatory from t_survey a, t_survey_x_t_route b ");
            strSql.Append(" where a.survey_id = b.survey_id");
            strSql.Append(" and a.system_company_Id = b.system_company_Id");
            strSql.Append(" and  " + DarFechaActual() + " between a.start_date and a.end_date ");
            strSql.Append(" and b.route_id ='");
            strSql.Append(strRouteId);
            strSql.Append("'");
            strSql.Append(" and b.system_company_Id ='");
            strSql.Append(strSystemCompanyId);
            strSql.Append("'");
            strSql.Append(" union ");
            strSql.Append(" select distinct #trim#(a.survey_id) survey_id, #trim#(a.system_company_Id) system_company_Id, a.description,   a.questions, a.name, a.title,   a.start_date, a.end_date, a.obligatory from t_survey a, t_survey_x_t_channel b , t_route  c");
            strSql.Append(" where a.survey_id = b.survey_id");
            strSql.Append(" and a.system_company_Id  = b.system_company_Id");
            strSql.Append(" and a.system_company_Id = c.system_company_Id");
            strSql.Append(" and  " + DarFechaActual() + " between a.start_date and a.end_date ");
            strSql.Append(" and b.channel_id = c.channel_id");
            strSql.Append(" and c.route_id = '");
            strSql.Append(strRouteId);
            strSql.Append("'");
            strSql.Append(" and c.system_company_Id ='");
            strSql.Append(strSystemCompanyId);
            strSql.Append("'");
            strSql.Append(" union ");
            strSql.Append(" select distinct #trim#(a.survey_id) survey_id, #trim#(a.system_company_Id) system_company_Id, a.description,   a.questions, a.name, a.title,   a.start_date, a.end_date, a.obligatory  from t_survey a, t_survey_x_customer b, t_customers_x_t_route c");
            strSql.Append(" where " );
            strSql.Append(" a.survey_id  = b.survey_id");
            strSql.Append(" and a.system_company_Id=  b.system_company_Id");
            strSql.Append(" and  " + DarFechaActual() + " between a.start_date and a.end_date ");
            strSql.Append(" and b.customer_id = c.customer_id");
            strSql.Append(" and b.system_company_Id = c.system_company_Id");
            strSql.Append(" and c.route_id = '");
            strSql.Append(strRouteId);
            strSql.Append("'");
            strSql.Append(" and c.system_company_Id ='");
            strSql.Append(strSystemCompanyId);
            strSql.Append("'");

            return strSql.ToString();
        }

        protected override string DarListasDePrecio(string strIdListaPrecio, string strIdRuta, string strIdEmpresa)
        {
            // Collects the price lists a route can need and returns them as a SQL IN list: lists
            // from analysis accounts and from customers on the route's visit sequence, plus the
            // route's own list. For lists 5 and 7 and route list 3, the result is "('5','7','3')"
            // in whatever order the query returns.
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" SELECT DISTINCT * FROM (");
            strSql.Append(" SELECT CAST(ippldaa.PriceListCode AS VARCHAR(20)) AS price_list");
            strSql.Append(" FROM " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_VisitSequence ic");
            strSql.Append(" JOIN " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_prc_PriceListDetailAnalysisAcount ippldaa");
            strSql.Append(" ON ic.CustomerCode = ippldaa.CustomerCode");
            strSql.Append(" WHERE ic.RouteCode = '" + strIdRuta + "'");
            strSql.Append(" UNION");
            strSql.Append(" SELECT CAST(ic.PriceListCode AS VARCHAR(20)) AS price_list");
            strSql.Append(" FROM " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_Customers ic");
            strSql.Append(" JOIN " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_VisitSequence ivs");
            strSql.Append(" ON ic.Code = ivs.CustomerCode");
            strSql.Append(" WHERE ivs.RouteCode = '" + strIdRuta + "'");
            strSql.Append(" UNION");
            strSql.Append(" SELECT '" + strIdListaPrecio + "' AS price_list) a");

            DataTable dtListaPrecio = DBManager.GetDatatable(strSql.ToString(), false, "t_price_list", -1);

            strSql.Length = 0;
            strSql.Append("(");

            foreach (DataRow r in dtListaPrecio.Rows)
            {
                strSql.Append("'");
                strSql.Append(r["price_list"]);
                strSql.Append("'");
                strSql.Append(",");
            }

            // The last UNION branch always yields a row, so the list is never empty, and cutting
            // one character always removes a trailing comma rather than the opening parenthesis.
            strSql.Length = strSql.Length - 1;
            strSql.Append(")");

            return strSql.ToString();
        }

        protected override string ObtenerCamposDeProducto()
        {
            // Column list for esfa_producto under alias c, renaming the Spanish source columns to
            // English names such as item_id, family_id and brand_id.
            StringBuilder strSql = new StringBuilder();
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
            strSql.Append("  #trim#(c.stock_um) stock_um, ");
            strSql.Append("  #trim#(c.cod_envase) cod_envase, ");
            strSql.Append("  #trim#(c.cod_caja) cod_caja, ");
            strSql.Append("  #trim#(c.credit_line) credit_line ");

            return strSql.ToString();
        }

        /// <summary>
        /// Records a route's end of day and returns 'MSG|...' or 'ERR|...' text instead of
        /// throwing. First, every secondary route allocated to this main route in t_user_allocation
        /// must already have its own end-of-day row for the same date; the first one missing
        /// returns an ERR naming it. Then an existing row for the route and date only gets regdate
        /// refreshed, and otherwise a new row is inserted with the invoice, sales order and receipt
        /// totals.
        /// </summary>
        protected override string NotificarFinDia(string ruta, int fechaAnio, int fechaMes, int fechaDia, int totalFac, int totalPed, int totalTrasladosRec)
        {
            var dtBuscarRutaAux = DBManager.GetDatatable("select * from t_user_allocation where main_user_id = '" + EscaparSql(ruta) + "'", false, "dt1", -1);
            if (dtBuscarRutaAux.Rows.Count > 0)
            {
                foreach (DataRow dr in dtBuscarRutaAux.Rows)
                {
                    // The date is sent as day-month-year text padded to two digits: fechaDia 5 and
                    // fechaMes 3 give '05-03-' followed by the year, which is passed to
                    // #STRING_TO_DATE# with #string_to_date_format#.
                    var dsDatosFinDeRutaAux = DBManager.GetDatatable($"select * from t_endday_x_route where route_id = '{dr["secondary_user_id"]}' and date_ended = " +
                        $"#STRING_TO_DATE#('{System.Convert.ToString(fechaDia).PadLeft(2, '0')}-{System.Convert.ToString(fechaMes).PadLeft(2, '0')}-{fechaAnio}',#string_to_date_format#)", false, "dt3", -1);
                    if (dsDatosFinDeRutaAux.Rows.Count == 0) { return $"ERR|La ruta Auxiliar '{dr["secondary_user_id"]}' no tiene registro de fin de dia"; }
                }
            }

            var strSqlF = new StringBuilder();
            int intTransactionIdF = DBManager.Transaction.Begin();
            try
            {
                DBManager[intTransactionIdF].CreateCommand().CommandTimeout = 120;

                // IF EXISTS ... ELSE makes one statement that either updates or inserts, so two
                // calls for the same date keep a single row holding the totals from the first
                // call.
                strSqlF.Append(" IF EXISTS (select 1 from T_ENDDAY_X_ROUTE ");
                strSqlF.Append(" where route_id = '" + EscaparSql(ruta) + "' and ");
                strSqlF.Append(" date_ended = #STRING_TO_DATE#('" + Convert.ToString(fechaDia).PadLeft(2, Convert.ToChar("0")) + "-" + Convert.ToString(fechaMes).PadLeft(2, Convert.ToChar("0")) + "-" + fechaAnio.ToString() + "',#string_to_date_format#) ) ");

                strSqlF.Append(" BEGIN ");

                strSqlF.Append(" update  T_ENDDAY_X_ROUTE set regdate=getdate() ");
                strSqlF.Append(" where route_id = '" + EscaparSql(ruta) + "' and ");
                strSqlF.Append(" date_ended = #STRING_TO_DATE#('" + Convert.ToString(fechaDia).PadLeft(2, Convert.ToChar("0")) + "-" + Convert.ToString(fechaMes).PadLeft(2, Convert.ToChar("0")) + "-" + fechaAnio.ToString() + "',#string_to_date_format#)  ");
                strSqlF.Append(" END ");
                strSqlF.Append(" ELSE ");
                strSqlF.Append(" BEGIN ");

                strSqlF.Append(" insert into  ");
                strSqlF.Append("T_ENDDAY_X_ROUTE (ROUTE_ID, DATE_ENDED, TOTAL_INVOICES, TOTAL_SALESORD, TOTAL_INVRECEIPTS) values ");
                strSqlF.Append(" ('" + EscaparSql(ruta) + "', ");
                strSqlF.Append("#STRING_TO_DATE#('" + Convert.ToString(fechaDia).PadLeft(2, Convert.ToChar("0")) + "-" + Convert.ToString(fechaMes).PadLeft(2, Convert.ToChar("0")) + "-" + fechaAnio.ToString() + "',#string_to_date_format#) , ");
                strSqlF.Append(totalFac.ToString() + ", ");
                strSqlF.Append(totalPed.ToString() + ", ");
                strSqlF.Append(totalTrasladosRec.ToString() + ") ");

                strSqlF.Append(" END ");
                // A positive affected-row count is success; otherwise the transaction is still
                // committed and ERR is returned. Exceptions roll back and return their message
                // after 'ERR|'.
                if (DBManager.ExecuteUpdate(strSqlF.ToString(), -1) > 0)
                {
                    DBManager.Transaction.Commit(intTransactionIdF);
                    return "MSG|Proceso exitoso";
                }
                else
                {
                    DBManager.Transaction.Commit(intTransactionIdF);
                    return "ERR|no se logró insertar ";
                }
            }
            catch (Exception ex)
            {
                DBManager.Transaction.Rollback(intTransactionIdF);
                return "ERR|" + ex.Message;
            }

        }
        #endregion
        #region funciones específicas

        private static string EscaparSql(object valor)
        {
            // Doubles every single quote so the value can sit inside a quoted SQL literal: a'b
            // becomes a''b. A null value yields an empty string through Convert.ToString(object).
            return Convert.ToString(valor).Replace("'", "''");
        }

        /// <summary>
        /// Creates a route that is not yet in t_route, with default values and its own document
        /// series, all in one transaction. An existing route returns at once and nothing is
        /// changed. The method relies on IdRol already being set, because it goes into KIND_ID and
        /// decides whether the PA series is added.
        /// </summary>
        private void VerificarRuta(string strRouteId)
        {
            string strSql = "select * from t_route where route_id = '" + strRouteId + "'";
            var dtTestRoute = DBManager.GetDatatable(strSql, false, "t_route", -1);

            if (dtTestRoute.Rows.Count > 0)
                return;

            int transaccion = -1;
            try
            {
                transaccion = DBManager.Transaction.Begin();
                var strSqlT = new StringBuilder();

                /* INSERT ROUTE */
                strSqlT.Append("INSERT INTO dbo.T_ROUTE(ROUTE_ID, SYSTEM_COMPANY_ID, KIND_ID, CALENDAR_ID, LEVEL_ID, SALE_EMPLOYEE_ID, GROUP_ID, CHANNEL_ID, DESCRIPTION, SUPERVISOR, WAREHOUSE_ID ");
                strSqlT.Append(", LOCATION, MAX_NEW_CUSTOMERS, WEEKS, RECORDS_HISOTRY, AVERAGE_KILOMETRAGE, LAST_INVENTORY_TASK, NAME, DB_WEEKS, DISCOUNT_CODE, HH_ID, VERSION, MAX_CASH) ");
                strSqlT.Append("VALUES( ");
                // Most text columns take the route id itself: for route R5, the sale employee,
                // supervisor, warehouse, location and name are all 'R5', and the description is
                // 'Ruta eSFA R5'. HH_ID starts null, so the first device can bind in
                // ObtenerRutaInicial.
                strSqlT.Append("'" + strRouteId + "' ");                /* ROUTE_ID */
                strSqlT.Append(", 'CERV' ");                             /* SYSTEM_COMPANY_ID */
                strSqlT.Append(", '" + IdRol + "' ");              /* KIND_ID */
                strSqlT.Append(", 'CALENDAR' ");         /* CALENDAR_ID */
                strSqlT.Append(", 0 ");   /* LEVEL_ID */
                strSqlT.Append(", '" + strRouteId + "' ");                   /* SALE_EMPLOYEE_ID */
                strSqlT.Append(", '1' ");               /* GROUP_ID */
                strSqlT.Append(", 'CH001' ");                      /* CHANNEL_ID */
                strSqlT.Append(", 'Ruta eSFA " + strRouteId + "' ");      /* DESCRIPTION */
                strSqlT.Append(", '" + strRouteId + "' ");               /* SUPERVISOR */
                strSqlT.Append(", '" + strRouteId + "' ");                     /* WAREHOUSE_ID */
                strSqlT.Append(", '" + strRouteId + "' ");                           /* LOCATION */
                strSqlT.Append(", 0 ");                          /* MAX_NEW_CUSTOMERS */
                strSqlT.Append(", 0 ");                                      /* WEEKS */
                strSqlT.Append(", 0 ");                            /* RECORDS_HISTORY */
                strSqlT.Append(", 0 ");                       /* AVERAGE_KILOMETRAGE */
                strSqlT.Append(", GETDATE() ");                                        /* LAST_INVENTORY_TASK */
                strSqlT.Append(", '" + strRouteId + "' ");                 /* NAME */
                strSqlT.Append(", 0 ");                /* DB_WEEKS */
                strSqlT.Append(", '0' ");                        /* DISCOUNT_CODE */
                strSqlT.Append(", null ");                      /* HH_ID */
                strSqlT.Append(", '' ");                      /* VERSION */
                strSqlT.Append(", 0 ) ");                      /* MAX_CASH */

                DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                strSqlT.Length = 0;

                /* INSERT SERIE */
                strSqlT.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strSqlT.Append("VALUES('IN" + strRouteId + "', 'IN', 'CERV', 'Facturas ', 1, 1, 999999999, 'IN" + strRouteId + "-', GETDATE(), 'IN" + strRouteId + "') ");
                DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                strSqlT.Length = 0;

                strSqlT.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strSqlT.Append("VALUES('RT" + strRouteId + "', 'RT', 'CERV', 'Canjes ', 1, 1, 999999999, 'RT" + strRouteId + "-', GETDATE(), 'RT" + strRouteId + "') ");
                DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                strSqlT.Length = 0;

                strSqlT.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strSqlT.Append("VALUES('PO" + strRouteId + "', 'PO', 'CERV', 'Pedidos ', 1, 1, 999999999, 'PO" + strRouteId + "-', GETDATE(), 'PO" + strRouteId + "') ");
                DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                strSqlT.Length = 0;


                strSqlT.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strSqlT.Append("VALUES('RC" + strRouteId + "', 'RC', 'CERV', 'Pagos ', 1, 1, 999999999, 'RC" + strRouteId + "-', GETDATE(), 'RC" + strRouteId + "') ");
                DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                strSqlT.Length = 0;

                strSqlT.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strSqlT.Append("VALUES('DE" + strRouteId + "', 'DE', 'CERV', 'Deposito ', 1, 1, 999999999, 'DE" + strRouteId + "-', GETDATE(), 'DE" + strRouteId + "') ");
                DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                strSqlT.Length = 0;

                strSqlT.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strSqlT.Append("VALUES('RL" + strRouteId + "', 'RL', 'CERV', 'Inventario ', 1, 1, 999999999, 'RL" + strRouteId + "-', GETDATE(), 'RL" + strRouteId + "') ");
                DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                strSqlT.Length = 0;

                strSqlT.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                strSqlT.Append("VALUES('SU" + strRouteId + "', 'SU', 'CERV', 'Encuestas ', 1, 1, 999999999, 'SU" + strRouteId + "-', GETDATE(), 'SU" + strRouteId + "') ");
                DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                strSqlT.Length = 0;

                /* INSERT SERIE X ROUTE */
                strSqlT.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('IN', 'IN" + strRouteId + "', '" + strRouteId + "', 'CERV') ");
                DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                strSqlT.Length = 0;

                strSqlT.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RT', 'RT" + strRouteId + "', '" + strRouteId + "', 'CERV') ");
                DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                strSqlT.Length = 0;

                strSqlT.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('PO', 'PO" + strRouteId + "', '" + strRouteId + "', 'CERV') ");
                DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                strSqlT.Length = 0;

                strSqlT.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RC', 'RC" + strRouteId + "', '" + strRouteId + "', 'CERV') ");
                DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                strSqlT.Length = 0;

                strSqlT.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('DE', 'DE" + strRouteId + "', '" + strRouteId + "', 'CERV') ");
                DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                strSqlT.Length = 0;

                strSqlT.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('RL', 'RL" + strRouteId + "', '" + strRouteId + "', 'CERV') ");
                DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                strSqlT.Length = 0;

                strSqlT.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('SU', 'SU" + strRouteId + "', '" + strRouteId + "', 'CERV') ");
                DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                strSqlT.Length = 0;

                /* INSERT INTO T_PRINT_X_ROUTE */
                strSqlT.Append("INSERT INTO T_PRINT_X_ROUTE(SYSTEM_COMPANY_ID, ROUTE_ID, PRINT_ID) VALUES('CERV', '" + strRouteId + "', 'NA') ");
                DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                strSqlT.Length = 0;

                // PREANDROID routes get an eighth series, PA, together with its route link.
                if(IdRol == "PREANDROID")
                {
                    strSqlT.Append("INSERT into T_SERIE(SERIE_ID, SERIE_TYPE, SYSTEM_COMPANY_ID, NAME, INITIAL_NUMBER, NEXT_NUMBER, LAST_NUMBER, PREFIX_STRING, CREATE_DATE, SERIE) ");
                    strSqlT.Append("VALUES('PA" + strRouteId + "', 'PA', 'CERV', 'Pago Minimo ', 1, 1, 999999999, 'PA" + strRouteId + "-', GETDATE(), 'PA" + strRouteId + "') ");
                    DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                    strSqlT.Length = 0;

                    strSqlT.Append("INSERT INTO T_SERIE_X_T_ROUTE(SERIE_TYPE, SERIE_ID, ROUTE_ID, SYSTEM_COMPANY_ID) VALUES('PA', 'PA" + strRouteId + "', '" + strRouteId + "', 'CERV') ");
                    DBManager.ExecuteInsert(strSqlT.ToString(), transaccion);
                }
                DBManager.Transaction.Commit(transaccion);
                // Resetting transaccion to -1 after the commit tells the catch there is nothing
                // left to roll back; a failure before that point rolls back every insert for this
                // route.
                transaccion = -1;
            }
            catch (Exception ex)
            {
                if (transaccion != -1)
                    DBManager.Transaction.Rollback(transaccion);
                throw new Exception(1677 + " ws_mobile:insert_route_values" + ex.Message);
            }
        }

        /// <summary>
        /// Reads a route's company, discount code, warehouse, location and supervisor from t_route,
        /// matching route_id case-insensitively by upper-casing both sides. No row throws 'Acceso
        /// denegado', and with several matches only the first is used. Null columns all end as
        /// empty strings.
        /// </summary>
        private void ObtenerRouteValues(string strRouteId, out string strSystemCompanyId, out string strDiscountCode, out string strWarehouseId, out string strLocationId, out string strSupervisor)
        {
            string strSql = " select route_id, system_company_Id, discount_code,warehouse_id,location, supervisor ,sale_employee_id from t_route where upper(route_id) = '" + EscaparSql(strRouteId.ToUpper()) + "'";
            DataTable dtRoute = DBManager.GetDatatable(strSql, false, "t_route", -1);

            if (dtRoute.Rows.Count <= 0)
                throw new Exception(1676 + "ws_mobile:get_route_values " + "Acceso denegado");

            strSystemCompanyId = dtRoute.Rows[0]["system_company_Id"].ToString();
            strDiscountCode = base.check_db_null(dtRoute.Rows[0]["discount_code"], "").ToString();
            strWarehouseId = base.check_db_null(dtRoute.Rows[0]["warehouse_id"], "").ToString();
            strLocationId = base.check_db_null(dtRoute.Rows[0]["location"], "").ToString();
            strSupervisor = base.check_db_null(dtRoute.Rows[0]["supervisor"], "").ToString();
        }

        /// <summary>
        /// Derives the route's role from three configuration sources. The route must exist in
        /// i_Users. If it is in i_RutasGeneradas, ModalidadRuta 'eSFA' gives VENANDROID, 'eSFA_D'
        /// gives DEPANDROID and any other value throws; if it is not there, the route must be in
        /// t_RoutesToGenerate and becomes PREANDROID, and otherwise it throws. Only the first
        /// i_RutasGeneradas row counts.
        /// </summary>
        private void ObtenerRolRuta(out string strRoleId, string strRouteId)
        {
            string strSql = "select * from " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_Users where RouteCode = '" + EscaparSql(strRouteId) + "'";
            DataTable dt = DBManager.GetDatatable(strSql, false, "t_route", -1);

            if (dt.Rows.Count <= 0)
                throw new Exception(1678 + " ws_mobile:validate_route" + "acceso denegado!");



            strSql = "select * from " + ConfigurationManager.AppSettings["DBSCHMFAC"] + ".dbo.i_RutasGeneradas where RouteCode = '" + EscaparSql(strRouteId) + "'";
            var dtFacturacion = DBManager.GetDatatable(strSql, false, "rutas_generadas", -1);

            if (dtFacturacion.Rows.Count > 0)
            {
                object valoresSwitch = dtFacturacion.Rows[0]["ModalidadRuta"];
                // A switch on an object with string cases matches only string values equal to
                // them, so DBNull or any other type falls to default and throws.
                switch (valoresSwitch)
                {
                    case "eSFA":
                        strRoleId = "VENANDROID";
                        break;

                    case "eSFA_D":
                        strRoleId = "DEPANDROID";
                        break;

                    default:
                        throw new Exception(1676 + "ws_mobile:get_route_role " + "La ruta no existe en la configuracion i_RutasGeneradas para eSFA");
                }
            }
            else
            {

                strSql = "select RouteCode from " + ConfigurationManager.AppSettings["DBSCHMPRE"] + ".dbo.t_RoutesToGenerate where RouteCode = '" + EscaparSql(strRouteId) + "'";
                var dtPreventa = DBManager.GetDatatable(strSql, false, "t_route_3", -1);
                if (dtPreventa.Rows.Count <= 0) throw new Exception(1676 + "ws_mobile:get_route_role " + "La ruta no existe en la configuracion RoutesToGenerate");
                strRoleId = "PREANDROID";
            }

        }

        private void ObtenerCuenasDeAnalisis(ref DataSet ds)
        {
            // All analysis-account rows, mapping customer and product line to a price list, with
            // no route filter.
            string strSql = "SELECT CustomerCode CUSTOMER_ID, CodeLine PRODUCT_LINE, PriceListCode PRICE_LIST FROM " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_prc_PriceListDetailAnalysisAcount ";

            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_ANALYSIS_ACCOUNT", -1));
        }

        /// <summary>
        /// Fills three tables. T_ADJUSTMENT_RANGE holds unexpired adjustment ranges with a positive
        /// Value for customers on the route's visit sequence other than customer 0, joined to their
        /// headline and detail. T_ADJUSTMENT_ITEM treats each such positive Value as a price list
        /// code and lists that list's product prices, and T_POLICY adds all policy names.
        /// </summary>
        private void ObtenerEscalasDescuento(ref DataSet ds)
        {
            string strSql = "SELECT a.AdjustmentCode POLICY_ID, a.Value DISCOUNT_CODE, a.CustomerCode CUSTOMER_ID, a.InitialQuantity INITIAL_QTY, a.FinalQuantity FINAL_QTY, "
                       + "b.CalcBase PRIORITY, b.Manual MANUAL, ipad.SaleGroupCode GROUP_ID, b.INDICATOR FROM "
                       + "(SELECT * FROM " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_prc_AdjustmentRange ipar "
                       +"WHERE ipar.CustomerCode IN (SELECT ivs.CustomerCode FROM " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_VisitSequence ivs "
                       + "WHERE ivs.RouteCode = '" + IdRuta + "' AND ivs.CustomerCode <> 0 GROUP BY ivs.CustomerCode) "
                       + "AND ipar.Value > 0 AND ipar.FinalDate >= GETDATE()) a JOIN "
                       + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_prc_AdjustmentHeadLine b on a.AdjustmentCode = b.Code "
                       + "JOIN " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_prc_AdjustmentDetail ipad ON ipad.AdjustmentCode = a.AdjustmentCode AND ipad.SubListCode = a.SubListCode ";


            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_ADJUSTMENT_RANGE", -1));
            
            // cross apply with the WHERE on PriceListCode acts as an inner join: a range Value of
            // 40 pulls in every product priced in list 40.
            strSql = "SELECT a.Value DISCOUNT_CODE, ippld.ProductCode ITEM_ID, ippld.Price PRICE FROM "
                       + "(SELECT distinct ipar.Value value FROM " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_prc_AdjustmentRange ipar "
                       + "WHERE ipar.CustomerCode IN (SELECT ivs.CustomerCode FROM " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_VisitSequence ivs "
                       + "WHERE ivs.RouteCode = '" + IdRuta + "' AND ivs.CustomerCode<> 0 GROUP BY ivs.CustomerCode) "
                       + "AND ipar.Value > 0 AND ipar.FinalDate >= GETDATE()) a "
                       + "cross apply " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_prc_PriceListDetail ippld where a.value = ippld.PriceListCode ";

            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_ADJUSTMENT_ITEM", -1));
            
            strSql = "SELECT POLICY_ID, NAME FROM T_POLICY";

            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_POLICY", -1));
        }
        
        private void ObtenerDescuentosManuales(ref DataSet ds)
        {
            // Takes the unexpired ranges whose Value is below 0, for the route's visit customers,
            // with their headline and detail, into T_DISCOUNT_SCALE_X_CUSTOMER. These are the
            // negative-Value counterpart of the ranges in ObtenerEscalasDescuento; unlike that
            // query, this one does not exclude customer 0.
            var strSql = "SELECT pr.AdjustmentCode POLICY_ID, ipad.SaleGroupCode GROUP_ID, ipahl.CalcBase PRIORITY, ipahl.INDICATOR, pr.InitialQuantity INITIAL_QTY, " +
                                "pr.FinalQuantity FINAL_QTY, pr.Value VALUE, ipahl.Manual MANUAL, pr.CustomerCode CUSTOMER_ID FROM (" +
                                "SELECT * FROM " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_prc_AdjustmentRange ipar " +
                                "WHERE ipar.CustomerCode IN (SELECT ivs.CustomerCode FROM " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_VisitSequence ivs " +
                                "WHERE ivs.RouteCode = '" + IdRuta + "' GROUP BY ivs.CustomerCode) AND ipar.Value < 0 AND ipar.FinalDate >= GETDATE()) pr " +
                                "JOIN " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_prc_AdjustmentHeadLine ipahl ON pr.AdjustmentCode = ipahl.Code " +
                                "JOIN " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_prc_AdjustmentDetail ipad ON ipad.AdjustmentCode = pr.AdjustmentCode AND ipad.SubListCode = pr.SubListCode ";
            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_DISCOUNT_SCALE_X_CUSTOMER", -1));
        }
        private void ObtenerGrupoProductos(ref DataSet ds)
        {
            // All item-to-group links from T_GROUPING.
            var strSql = "SELECT ITEM_ID, GROUP_ID FROM T_GROUPING";
            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_GROUPING", -1));
        }

        private void ObtenerOperaciones(ref DataSet ds)
        {
            // Adds the operation catalogue, customer operations, exchange reasons, operation
            // details and consignment plans for every role; DEPANDROID routes also get their
            // dispatch tables.
            var strSql = "SELECT OPERATION_ID, DESCRIPTION, MESSAGE, SHOW_MESSAGE, TICKET_ID, OPERATION_TYPE FROM T_OPERATION";
            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_OPERATION", -1));

            strSql = "SELECT CARD_CODE, OPERATION_TYPE, LOCATION, ACCOUNT_CODE, ORDER_TYPE FROM T_OPERATION_X_CUSTOMER";
            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_OPERATION_X_CUSTOMER", -1));

            strSql = "SELECT OPERATION_ID, REASON_ID, DESCRIPTION FROM T_OPERATION_EXCHANGE_REASON";
            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_OPERATION_EXCHANGE_REASON", -1));

            strSql = "SELECT ITEM_ID, OPERATION_ID, DESCRIPTION , LARGE_DESCRIPTION, FAMILY_ID, FAMILY_DSC, BRAND_ID, BRAND_DSC, FLAVOR_ID, FLAVOR_DSC, STOCK_UM, SERIAL , CREDIT_LINE, IS_RETURNABLE, PRESENTATION, CONVERTED_UNIT, CONTAINER_ID, BOX_ID FROM T_OPERATIONS_DETAIL";
            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_OPERATIONS_DETAIL", -1));

            strSql = "SELECT CONSIGNMENT_CODE, CUSTOMER_ID, EXPIRATION_DATE FROM " + DBManager.GetUserDB(IdEmpresa, -1) + ".T_CONSIGNMENT_PLAN ";
            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_CONSIGNMENT_PLAN", -1));

            strSql = "SELECT CONSIGNMENT_CODE, ITEM_ID, UNITS FROM " + DBManager.GetUserDB(IdEmpresa, -1) + ".T_CONSIGNMENT_PLAN_DETAIL ";
            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_CONSIGNMENT_PLAN_DETAIL", -1));

            if (IdRol == "DEPANDROID")
            {
                // Each dispatch query unions regular operations with minimum-payment ones, limited
                // to customers assigned to the route and to rows for this route. MIN_PYM is 'N'
                // for the first branch and 'Y' for the second, and every row starts as LOCAL 'N',
                // STATUS 'O', CANCELED 'N' and SYNC 'N'.
                strSql = "SELECT CUSTOMER_ID, OPERATION_ID, OPERATION_TYPE, NAME, ROUTE_ID, DESCRIPTION, PARENT_ID, TOTAL, SUB_TOTAL, TOTAL_TAX, TOTAL_ADJ, TYPE, 'DEPANDROID' AS ROUTE_TYPE, 'N' AS LOCAL, 'O' AS STATUS, 'N' AS CANCELED, 'N' AS MIN_PYM, 'N' AS SYNC FROM " + DBManager.GetUserDB(IdEmpresa, -1) + ".T_DISPATCH_OPERATION_X_CUSTOMER where customer_id IN (SELECT customer_id FROM T_CUSTOMERS_X_T_ROUTE tcxtr WHERE tcxtr.ROUTE_ID = '" + IdRuta + "') and route_id = '" + IdRuta + "' " +
                    "UNION " +
                    "SELECT CUSTOMER_ID, OPERATION_ID, OPERATION_TYPE, NAME, ROUTE_ID, DESCRIPTION, PARENT_ID, TOTAL, SUB_TOTAL, TOTAL_TAX, TOTAL_ADJ, TYPE, 'DEPANDROID' AS ROUTE_TYPE, 'N' AS LOCAL, 'O' AS STATUS, 'N' AS CANCELED, 'Y' AS MIN_PYM, 'N' AS SYNC FROM " + DBManager.GetUserDB(IdEmpresa, -1) + ".T_DISPATCH_MIN_PAYMENT where customer_id IN (SELECT customer_id FROM T_CUSTOMERS_X_T_ROUTE tcxtr WHERE tcxtr.ROUTE_ID = '" + IdRuta + "') and route_id = '" + IdRuta + "' ";
                ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_DISPATCH_OPERATION_X_CUSTOMER", -1));

                // Regular detail rows have no credit line, so the first branch fills CREDIT_LINE
                // with NULL to match the columns of the minimum-payment branch.
                strSql = "SELECT CUSTOMER_ID, OPERATION_ID, ITEM_ID, QUANTITY, PRICE, PROMO_CODE, BASE_PRICE, DISCOUNT, BONUS, RETURN_REASON_CODE, TYPE, NULL as CREDIT_LINE FROM " + DBManager.GetUserDB(IdEmpresa, -1) + ".T_DISPATCH_OPERATION_DETAIL where customer_id IN (SELECT customer_id FROM T_CUSTOMERS_X_T_ROUTE tcxtr WHERE tcxtr.ROUTE_ID = '" + IdRuta + "') and route_id = '" + IdRuta + "' " +
                    "UNION " +
                    "SELECT CUSTOMER_ID, OPERATION_ID, ITEM_ID, QUANTITY, PRICE, PROMO_CODE, BASE_PRICE, DISCOUNT, BONUS, RETURN_REASON_CODE, TYPE, CREDIT_LINE FROM " + DBManager.GetUserDB(IdEmpresa, -1) + ".T_DISPATCH_MIN_PAYMENT_DETAIL where customer_id IN (SELECT customer_id FROM T_CUSTOMERS_X_T_ROUTE tcxtr WHERE tcxtr.ROUTE_ID = '" + IdRuta + "') and route_id = '" + IdRuta + "' ";
                ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_DISPATCH_OPERATION_DETAIL", -1));

                strSql = "SELECT OPERATION_ID, DESCRIPTION, VALUE FROM " + DBManager.GetUserDB(IdEmpresa, -1) + ".T_DISPATCH_INFORMATION ";
                ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_DISPATCH_INFORMATION", -1));
            }
        }

        private void ObtenerLineasCredito(ref DataSet ds)
        {
            // Returns the credit line catalogue and every customer's limit and balance without a
            // filter, plus credit messages only for customers on the route's visit sequence.
            string strSql = "SELECT CREDIT_LINE, DESCRIPTION FROM T_CREDIT_LINE";

            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_CREDIT_LINE", -1));


            strSql = "SELECT CARD_CODE, CREDIT_LINE, CREDIT_LIMIT, BALANCE FROM T_CREDIT_LINE_X_CUSTOMER";


            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_CREDIT_LINE_X_CUSTOMER", -1));
            // COLLATE Latin1_General_CI_AS gives the visit-sequence codes a fixed collation for
            // the IN test against CUSTOMER_ID; SQL Server rejects such a comparison when the two
            // sides have conflicting collations.
            strSql = "SELECT CUSTOMER_ID, ROUTE_ID, OPERATION_TYPE, CODE, DESCRIPTION FROM dbo.T_CREDIT_MESSAGES_X_CUSTOMER WHERE CUSTOMER_ID IN (SELECT ivs.CustomerCode COLLATE Latin1_General_CI_AS FROM " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_VisitSequence ivs "
                     + "WHERE ivs.RouteCode = '" + IdRuta + "' GROUP BY ivs.CustomerCode)";
            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_CREDIT_MESSAGES_X_CUSTOMER", -1));
        }

        private void ObtenerMensajesXCliente(ref DataSet ds)
        {
            // The route's customer messages; the table reaches the dataset as T_MESSAGE, not under
            // its source name.
            string strSql = "SELECT CUSTOMER_ID, MESSAGE_ID, TEXT, ROUTE_ID FROM T_MESSAGE_X_CUSTOMER WHERE ROUTE_ID = '" + IdRuta + "'";

            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_MESSAGE", -1));
        }

        private void ObtenerPagoMinimo(ref DataSet ds)
        {
            // Outstanding balances for customers assigned to the route, returned as
            // T_CUSTOMER_BALANCE.
            string strSql = "SELECT CUSTOMER_ID, DOCUMENT, INV_DATE, EXP_DATE, BALANCE, DEFAULT_DAYS, SEQUENCE, DESCRIPTION, BALANCE_DIFF, CREDIT_LINE, PERCENTAGE FROM t_customer_balance where customer_id IN (SELECT customer_id FROM T_CUSTOMERS_X_T_ROUTE tcxtr WHERE tcxtr.ROUTE_ID = '" + IdRuta + "') ";
            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_CUSTOMER_BALANCE", -1));
        }

        private void ObtenerDetalleCalendario(ref DataSet ds)
        {
            // Every calendar detail row, with no filter.
            string strSql = "SELECT DAY_, SYSTEM_COMPANY_ID, CALENDAR_ID, COMMENT_2, JMP_DAY FROM T_CALENDAR_DETAIL";
            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_CALENDAR_DETAIL", -1));
        }

        private void ObtenerHistoricoVenta(ref DataSet ds)
        {
            // Sales history headers and product lines for the route's visit customers other than
            // 0. Both queries alias doc_entry as series, so header and line rows of the same
            // document share a series value.
            var strSql = "SELECT system_company_id, card_code, doc_entry series, doc_date, doc_type, comments, doc_status, doc_total FROM " +
                DBManager.GetUserDB(IdEmpresa, -1) + ".T_SALE_HISTORY where card_code in " +
                  "  (SELECT ivs.CustomerCode FROM " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_VisitSequence ivs " +
                  "  WHERE ivs.RouteCode = '" + IdRuta + "' AND ivs.CustomerCode <> 0 GROUP BY ivs.CustomerCode) ";

            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "t_sale_order_history", -1));

            strSql = "SELECT doc_entry series, item_code, quantity, line_total FROM " + DBManager.GetUserDB(IdEmpresa, -1) + ".T_SALE_HISTORY_PRODUCTS where card_code in " +
                     "  (SELECT ivs.CustomerCode FROM " + ConfigurationManager.AppSettings["DBSCHM"] + ".dbo.i_VisitSequence ivs " +
                   "  WHERE ivs.RouteCode = '" + IdRuta + "' AND ivs.CustomerCode <> 0 GROUP BY ivs.CustomerCode) ";

            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "t_sale_order_history_row", -1));
        }

        private void ObtenerDistribucionUsuarios(ref DataSet ds)
        {
            // Secondary users allocated to this route as main user; NotificarFinDia checks the
            // same table before closing a day.
            var strSql = "SELECT MAIN_USER_ID, SECONDARY_USER_ID FROM T_USER_ALLOCATION WHERE MAIN_USER_ID = '" + IdRuta + "'";

            ds.Tables.Add(DBManager.GetDatatable(strSql, false, "T_USER_ALLOCATION", -1));
        }
        #endregion
    }
}
