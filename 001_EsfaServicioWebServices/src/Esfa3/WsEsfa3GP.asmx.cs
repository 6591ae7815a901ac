/*
 * Builds the first data download for a handheld route and returns it zipped. It looks up the
 * user's route, company, price list, warehouse, location and supervisor, checks the device
 * licence, and stores those ids in inherited properties. The package builders then read those
 * properties while they fill one shared DataSet, all inside a first transaction. A second
 * transaction ties the device to the route in T_ROUTE. If anything fails, ObtenerRutaInicial turns
 * the exception into a zipped one-row ERR result, so the caller always gets bytes back.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Data;
using System.Globalization;
using System.Threading;
using System.Text;
using EsfaServicio.WebServices.Esfa3;
using System.Data.OleDb;
using C1.C1Zip;
using System.Timers;
using EsfaServicio.Criptografia;


namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// Descripción breve de WsEsfa3
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3GP : WsEsfa3
    {

        /// <summary>
        /// Entry point for the initial download, and it does not let an exception escape. On
        /// failure it returns a DataSet with one result row: result_type "ERR", the exception
        /// message, package_id "-1" and the current time. That DataSet is zipped under the name
        /// "ERR" where a successful call would use the route id.
        /// </summary>
        protected override byte[] ObtenerRutaInicial(string strUserId, string strPassword, string strHhId)
        {

            try
            {

                return ObtenerRuta(strUserId, strPassword, strHhId);

            }
            catch (Exception ex)
            {


                // CreateDtResult is inherited, and the table it returns must have the result_type,
                // description, package_id and date columns filled below.
                DataTable dt = CreateDtResult();

                DataSet dsResult = new DataSet();

                DataRow row = dt.NewRow();
                row["result_type"] = "ERR";
                row["description"] = ex.Message;
                row["package_id"] = "-1";
                row["date"] = DateTime.Now;
                dt.Rows.Add(row);

                dsResult.Tables.Add(dt);

                return zip_ds(dsResult, "ERR", strUserId);

            }


        }



        /// <summary>
        /// strError names the step that is running, and every rethrow puts it in front of the
        /// message. For example, get_customers failing inside the customer package gives
        /// "get_customers &lt;msg&gt;" from ObtenerPaqueteCliente. This method then turns that into
        /// "obtenerPaqueteCliente get_customers &lt;msg&gt;".
        /// </summary>
        private byte[] ObtenerRuta(string strUserId, string strPassword, string strHhId)
        {
            // Sets the request thread's culture to es-GT, so any culture-sensitive formatting or
            // parsing later on this thread uses that culture.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-GT");
            int trId = this.DBManager.Transaction.Begin();

            IDbCommand cmd = this.DBManager[trId].CreateCommand();
            cmd.CommandTimeout = 1200;


            // Inherited download timestamp, set before any package is built.
            DatFechaRuta = DateTime.Now;
            DataSet ds = new DataSet();

            string strRouteId;
            string strError = "";
            // Becomes true once the first transaction is committed, so the outer catch rolls back
            // trId only while it is still open.
            bool blnPrimeraConfirmada = false;

            try
            {

                strError = "get_route_values";
                //obtener informacion de la ruta a cargar
                string strSupervisorId, systemCompanyId, priceListId, warehouseId, location;
                // strUserId is passed by ref, so get_route_values may change it before it is
                // stored in IdUsuarioRuta.
                get_route_values(ref strUserId, out strRouteId, out systemCompanyId, out priceListId, out warehouseId, out location, out strSupervisorId);

                // The encrypted device id is checked against the company and route before any
                // package is read. If VerificaLicencia throws, the outer catch rolls back and
                // nothing is built.
                EsfaServicio.Criptografia.CriptografiaServicio objEncryp = new CriptografiaServicio();
                string strEncryptedKey = objEncryp.Encriptar(strHhId);
                objEncryp.VerificaLicencia(strEncryptedKey, systemCompanyId, strRouteId);

                StringBuilder sb = new StringBuilder();
                // Cleared so that a failure in GetUserDB is reported with no step name in front.
                strError = "";

                string strDBUser = this.DBManager.GetUserDB(systemCompanyId);
                // These inherited properties are the state the package builders share (for
                // example, ObtenerPaqueteProducto reads IdBodega, Ubicacion, UsuarioDb and
                // IdListaPrecios), so they must be set before the first builder runs.
                IdBodega = warehouseId;
                IdEmpresa = systemCompanyId;
                IdListaPrecios = priceListId;
                IdRuta = strRouteId;
                IdUsuarioRuta = strUserId;
                Ubicacion = location;
                UsuarioDb = strDBUser;
                IdSupervisor = strSupervisorId;


                strError = "obtenerPaqueteProducto";
                // Builders run in this order. ObtenerPaquetePrivilegio adds
                // t_user_x_t_system_company and t_user only if an earlier builder has not already
                // added tables with those names.
                ObtenerPaqueteProducto(ref ds);


                strError = "obtenerPaqueteCliente";
                ObtenerPaqueteCliente(ref ds);


                strError = "obtenerPaqueteEncuesta";
                ObtenerPaqueteEncuesta(ref ds);


                strError = "ObtenerPaqueteSerie";
                ObtenerPaqueteSerie(ref ds);


                strError = "ObtenerPaqueteFinanza";
                ObtenerPaqueteFinanza(ref ds);

                strError = "ObtenerPaqueteGrupoProducto";
                ObtenerPaqueteGrupoProducto(ref ds);

                strError = "ObtenerPaqueteListaPrecio";
                ObtenerPaqueteListaPrecio(ref ds);


                strError = "obtenerPaqueteFiltros";
                ObtenerPaqueteFiltros(ref ds);



                strError = "obtenerPaquetePrivilegio";
                ObtenerPaquetePrivilegio(ref ds);

                strError = "obtenerPaqueteRuta";
                ObtenerPaqueteRuta(ref ds);

                //T_CONFIG por ruta
                strError = "obtenerPaqueteConfiguraciones";
                ObtenerPaqueteConfiguraciones(ref ds);

                // From here on only the second transaction can be rolled back; the packages
                // already read stay in ds.
                this.DBManager.Transaction.Commit(trId);
                blnPrimeraConfirmada = true;

                strError = "Me.DBManager.Transaction.Begin()";
                int trId2 = this.DBManager.Transaction.Begin();

               
                try
                {
                    // Returns 1 only when the route belongs to the company and its HH_ID is either
                    // null or already this device. Example: HH_ID null gives "1", and the update
                    // below claims the route. HH_ID set to another device gives no row, so the
                    // check throws "Este Dispositivo no coincide con esta Ruta".
                    sb.Append("select  1  from T_ROUTE  rut ");
                    sb.Append("where rut.ROUTE_ID ='");
                    sb.Append(EscaparTexto(strRouteId));
                    sb.Append("' ");
                    sb.Append("and system_company_Id = '");
                    sb.Append(EscaparTexto(systemCompanyId));
                    sb.Append("' ");
                    sb.Append("and (HH_ID is null or HH_ID ='");
                    sb.Append(EscaparTexto(strHhId));
                    sb.Append("') ");
                    if (this.DBManager.GetString(sb.ToString(), trId2) == "1")
                    {

                        // Empties the builder so the update text does not follow on from the
                        // select text.
                        sb.Length = 0;
                        sb.Append("update T_ROUTE ");
                        sb.Append("set HH_ID  =  '");
                        sb.Append(EscaparTexto(strHhId));
                        sb.Append("'");
                        sb.Append("where ROUTE_ID ='");
                        sb.Append(EscaparTexto(strRouteId));
                        sb.Append("' ");
                        sb.Append("and system_company_Id = '");
                        sb.Append(EscaparTexto(systemCompanyId));
                        sb.Append("' ");
                        strError = "update T_ROUTE ";

                        // Exactly one updated row counts as success; any other count rolls back
                        // and reports "Acceso Denegado!".
                        if (this.DBManager.ExecuteUpdate(sb.ToString(), trId2) != 1)
                            throw new Exception("Acceso Denegado!");
                    }
                    else
                    {
                        throw new Exception("Este Dispositivo no coincide con esta Ruta");

                    }


                    this.DBManager.Transaction.Commit(trId2);

                }
                catch (Exception exCommit)
                {
                    // Rolls back only the device claim, then rethrows with the step name. The
                    // outer catch adds strError again, so the text becomes "update T_ROUTE  update
                    // T_ROUTE  Acceso Denegado!".
                    this.DBManager.Transaction.Rollback(trId2);
                    throw new Exception(strError + " " + exCommit.Message);

                }

            }
            catch (Exception ex)
            {
                if (!blnPrimeraConfirmada)
                    this.DBManager.Transaction.Rollback(trId);
                throw new Exception(strError + " " + ex.Message);
            }

            // Reached only after both transactions commit, and the route id becomes the package
            // name.
            return zip_ds(ds, strRouteId, strUserId);

        }

        /// <summary>
        /// Doubles every single quote so the value stays inside one SQL string literal; for
        /// example, O'Neil becomes O''Neil. Null stays null, and StringBuilder.Append(null) then
        /// adds nothing.
        /// </summary>
        private static string EscaparTexto(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }


        /// <summary>
        /// Adds the privilege and role tables, then the user-company and user tables only when ds
        /// has no table with those names yet. DataTableCollection.Add throws when a name is already
        /// used.
        /// </summary>
        protected override void ObtenerPaquetePrivilegio(ref DataSet ds)
        {
            ds.Tables.Add(get_privileges());
            ds.Tables.Add(get_priv_role(IdUsuarioRuta, IdSupervisor, IdEmpresa));
            if (!ds.Tables.Contains("t_user_x_t_system_company"))
                ds.Tables.Add(get_user_x_company(IdUsuarioRuta, IdSupervisor, IdEmpresa));

            if (!ds.Tables.Contains("t_user"))
                ds.Tables.Add(get_users(IdUsuarioRuta));
        }

        /// <summary>
        /// Product package: stock per warehouse, items, equipment cards, then the bill of
        /// materials, which adds its own tables to ds. A failure is rethrown with the name of the
        /// failing step in front.
        /// </summary>
        protected override void ObtenerPaqueteProducto(ref DataSet ds)
        {
            string strError = string.Empty;
            try
            {


                strError = "get_item_x_warehouse";
                ds.Tables.Add(get_item_x_warehouse(IdBodega, Ubicacion, IdUsuarioRuta, IdRuta, IdEmpresa));

                strError = "get_item";
                ds.Tables.Add(get_item(UsuarioDb, IdListaPrecios, Ubicacion, IdBodega));

                strError = "get_equipment_card";
                ds.Tables.Add(get_equipment_card(IdRuta));


                strError = "get_bill_of_materials";
                get_bill_of_materials(ref ds);



            }
            catch (Exception ex)
            {
                throw new Exception(strError + " " + ex.Message);
            }

        }

        /// <summary>
        /// Customer package: route-customer links, customers, payment types per customer and
        /// activities, added in that order. A failure is rethrown with the step name in front, for
        /// example "getActivities".
        /// </summary>
        protected override void ObtenerPaqueteCliente(ref DataSet ds)
        {


            string strError = string.Empty;
            try
            {


                strError = "get_customers_x_route";
                ds.Tables.Add(get_customers_x_route(IdRuta, IdEmpresa));

                strError = "get_customers";
                ds.Tables.Add(get_customers(IdRuta, IdEmpresa));

                strError = "DarTiposDePagoPorCliente";
                ds.Tables.Add(DarTiposDePagoPorCliente(IdRuta, IdEmpresa));

                strError = "getActivities";
                ds.Tables.Add(get_activities(IdRuta));



            }
            catch (Exception ex)
            {
                throw new Exception(strError + " " + ex.Message);
            }



        }

    }
}
