/*
 * Builds the initial route download for a handheld device. ObtenerRutaInicial calls ObtenerRuta,
 * which does the rest of the work. ObtenerRuta checks the user against the Active Directory domain
 * named in the AD app setting, loads the route's properties, verifies the device license and
 * stores the route, company, warehouse and user values on the instance. It then fills one DataSet
 * through the package hooks in a fixed order and zips it. The package overrides here read those
 * instance values, so they only give meaningful results after ObtenerRuta has set them; after the
 * data transaction commits, a second transaction binds the device id to the route, and
 * EnviarImagenesCliente separately stores up to three customer photos as JPEG files and records
 * their paths.
 */
using System;
using System.Linq;
using System.Text;
using System.Data;
using System.Web.Services; 
using System.Configuration;
using System.DirectoryServices.AccountManagement;
using System.Drawing;

namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// Route-download service variant that inherits the package pipeline of WsEsfa3 and replaces
    /// the finance, filter, series, privilege and route hooks.
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3Velvario : WsEsfa3
    {
        /// <summary>
        /// The finance package carries only the tax table.
        /// </summary>
        protected override void ObtenerPaqueteFinanza(ref DataSet ds)
        {
            ds.Tables.Add(get_taxes());
        }

        /// <summary>
        /// Adds five filter tables in this order; the no-sale reasons and print settings are scoped
        /// by IdEmpresa and IdRuta, which ObtenerRuta assigns before it calls this hook.
        /// </summary>
        protected override void ObtenerPaqueteFiltros(ref DataSet ds)
        {
            ds.Tables.Add(get_non_sale_reasons(this.IdEmpresa));
            ds.Tables.Add(get_print_x_route(this.IdRuta, this.IdEmpresa));
            ds.Tables.Add(ObtenerValidacionesFinDeDia());
            ds.Tables.Add(ObtenerFormatosDeImpresion());
            ds.Tables.Add(ObtenerConfiguraciones());
        }

        protected override void ObtenerPaqueteSerie(ref DataSet ds)
        {
            string lstrFuncion = String.Empty;
            // Obtenemos las series de las facturas
            try
            {
                // The step name is set before delegating to the base series package, so any
                // failure reaches the caller as a new exception whose text is 'get_series '
                // followed by the original message.
                lstrFuncion = "get_series";
                base.ObtenerPaqueteSerie(ref ds);
               
            }
            catch (Exception oException)
            {
                throw new Exception(lstrFuncion + " " + oException.Message);
            }
        }

        protected override void ObtenerPaquetePrivilegio(ref DataSet ds)
        {
            string lstrFuncion = String.Empty;

            // Obtenemos los datos de privilegios de la ruta
            try
            {
                lstrFuncion = "get_privileges";

                ds.Tables.Add(this.get_privileges());
                ds.Tables.Add(this.get_priv_role(this.IdUsuarioRuta, this.IdSupervisor, this.IdEmpresa));
                // The privilege and route packages both need the user and user-company tables, and
                // each adds them only when a table with that name is absent, because a DataSet
                // refuses two tables with the same name. ObtenerRuta runs this package first.
                if (!ds.Tables.Contains("t_user_x_t_system_company"))
                    ds.Tables.Add(this.get_user_x_company(this.IdUsuarioRuta, this.IdSupervisor, this.IdEmpresa));
                if (!ds.Tables.Contains("t_user"))
                    ds.Tables.Add(this.get_users(this.IdUsuarioRuta));
                
            }
            catch (Exception oException)
            {
                throw new Exception(lstrFuncion + " " + oException.Message);
            }
        }

        protected override void ObtenerPaqueteRuta(ref DataSet ds)
        {
            string lstrFuncion = String.Empty;

            try
            {
                lstrFuncion = "get_route";
                             

                ds.Tables.Add(this.get_routes(this.IdUsuarioRuta));
                ds.Tables.Add(this.get_system_company(this.IdEmpresa));
                // Inside ObtenerRuta this hook runs after the privilege package, so these checks
                // only add the user tables when this hook runs on a set that lacks them.
                if (!ds.Tables.Contains("t_user"))
                    ds.Tables.Add(this.get_users(this.IdUsuarioRuta));
                if (!ds.Tables.Contains("t_user_x_t_system_company"))
                    ds.Tables.Add(this.get_user_x_company(this.IdUsuarioRuta, this.IdSupervisor, this.IdEmpresa));


            }
            catch (Exception oException)
            {
                throw new Exception(lstrFuncion + " " + oException.Message);
            }
        }
           
        /// <summary>
        /// Never lets an exception escape. Any failure becomes a one-row result table with
        /// result_type ERR, the exception text, package_id -1 and the current time, zipped with
        /// 'ERR' where a route id is normally passed.
        /// </summary>
        protected override byte[] ObtenerRutaInicial(String strUserId, String strPassword, String strHhId)
        {
            try
            {
                return ObtenerRuta(strUserId, strPassword, strHhId);
            }
            catch (Exception oException)
            {

                DataTable dt = this.CreateDtResult();
                DataSet ds = new DataSet();
                DataRow dr = dt.NewRow();

                dr["result_type"] = "ERR";
                dr["description"] = oException.Message;
                dr["package_id"] = "-1";
                dr["date"] = DateTime.Now;

                dt.Rows.Add(dr);
                ds.Tables.Add(dt);

                return this.zip_ds(ds, "ERR", strUserId);
            }
        }

        private byte[] ObtenerRuta(String strUserId, String strPassword, String strHhId)
        {
            // Sets the request thread's culture to es-GT before any data is read, so
            // culture-sensitive formatting in later steps follows that culture.
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-GT");
            // Iniciamos la transacción.
            int iConnectionId = this.DBManager.Transaction.Begin();
            this.DBManager[iConnectionId].CreateCommand().CommandTimeout = 1200; // 20 minutos
            
            // Timestamp for this download, taken once before any package is built.
            DatFechaRuta = DateTime.Now;

            // instanciamos nuestro dataset
            DataSet ds = new DataSet();

            String lstrRouteId;
            // Tracks whether the first transaction has committed. The outer catch rolls that
            // transaction back only while it is still open, because failures in the device-binding
            // step happen after the commit.
            Boolean lblnCommit = false;
            #region Obtención de las propiedades de la ruta
            String strFuncion = "";
            try
            {
                Boolean lblnAllow;
                String lstrEmpresa, lstrBodega, lstrListaPrecios, lstrUbicacion, lstrSupervisor;
                
                // Obtenemos el dominio desde el web config
                // para la autenticación del usuario
                String strDomain = System.Configuration.ConfigurationManager.AppSettings["AD"];
                // Validamos la autenticación del usuario de Windows 
                using (PrincipalContext oContext = new PrincipalContext(ContextType.Domain,
                                                                 strDomain))
                {
                    // Negotiate lets the domain choose Kerberos or NTLM. A false result is turned
                    // into an access-denied exception below, which the outer catch handles by
                    // rolling back.
                    lblnAllow = oContext.ValidateCredentials(strUserId, strPassword, ContextOptions.Negotiate);
                }
                // Si el resultado de la autenticación es falso lanzamos una excepción.
                if (!lblnAllow) throw new Exception("WsEsfa: Acceso denegado");

                // From here on, the step name in strFuncion prefixes any error message, so the
                // caller sees which stage failed.
                strFuncion = "get_route_values";

                // Obtenemos las propiedades de la ruta 
                this.get_route_values(ref strUserId, out lstrRouteId, out lstrEmpresa, out lstrListaPrecios, out lstrBodega, out lstrUbicacion, out lstrSupervisor);

                // Encriptamos el identificador del dispositivo y verificamos la licencia
                EsfaServicio.Criptografia.CriptografiaServicio sEnc = new EsfaServicio.Criptografia.CriptografiaServicio();
                
                // The license check receives the encrypted device id, while the T_ROUTE binding
                // further down compares and stores the plain strHhId. If the check throws, the
                // outer catch rolls back before any package is built.
                String StrhhId = sEnc.Encriptar(strHhId);
                sEnc.VerificaLicencia(StrhhId, lstrEmpresa, lstrRouteId);
    
                System.Text.StringBuilder sbSql = new System.Text.StringBuilder();
                // Cleared so that an error while resolving the user database carries no step
                // prefix.
                strFuncion = "";

                // Obtenemos la base de datos asociada al usuario 
                // en caso de que esa columna posea datos en la tabla
                String USER_DB = this.DBManager.GetUserDB(lstrEmpresa, -1);
                // These instance fields are the shared state read by the package hooks below and
                // by the base class, so they are assigned before ObtenerPaqueteSerie runs.
                this.IdBodega = lstrBodega;
                this.IdEmpresa = lstrEmpresa;
                this.IdListaPrecios = lstrListaPrecios;
                this.IdRuta = lstrRouteId;
                this.IdUsuarioRuta = strUserId;
                this.Ubicacion = lstrUbicacion;
                this.UsuarioDb = USER_DB;
                this.IdSupervisor = lstrSupervisor;
                            
                #endregion

                #region obtenemos el paquete de series
                // Packages are built in this order: series, privileges, route, configurations,
                // filters. Because privileges come before route, the shared user tables are added
                // by the privilege package.
                strFuncion = "ObtenerPaqueteSerie";
                this.ObtenerPaqueteSerie(ref ds);
                #endregion

                #region Paquete de Privilegios

                strFuncion = "obtenerPaquetePrivilegio";
                ObtenerPaquetePrivilegio(ref ds);

                #endregion
            
                #region Obtenemos el paquete de la ruta  
		
		
		
                strFuncion = "obtenerPaqueteRuta";
                this.ObtenerPaqueteRuta(ref ds);
                
             
                #endregion
			     
                #region Obtenemos los otros paquetes              		

                strFuncion = "obtenerPaqueteConfiguraciones";
                this.ObtenerPaqueteConfiguraciones(ref ds);

                strFuncion = "ObtenerPaqueteFiltros";
                this.ObtenerPaqueteFiltros(ref ds);
                #endregion

               
                // Finalizamos la transaccion 
                this.DBManager.Transaction.Commit(iConnectionId);
                lblnCommit = true;

                // The device binding runs in a separate transaction. The package data is already
                // committed, so a device mismatch here rolls back only the binding, and the outer
                // catch skips its own rollback.
                strFuncion = "Me.DBManager.Transaction.Begin()";
                // Le asignamos a este proceso la id de hardware
                int iConnectionId2 = this.DBManager.Transaction.Begin();
                
                try
                {
                    sbSql.Append("select  1  from T_ROUTE  rut ");
                    sbSql.Append("where rut.ROUTE_ID ='");
                    sbSql.Append(lstrRouteId);
                    sbSql.Append("' ");
                    sbSql.Append("and system_company_Id = '");
                    sbSql.Append(lstrEmpresa);
                    sbSql.Append("' ");
                    sbSql.Append("and (HH_ID is null or HH_ID ='");
                    sbSql.Append(EscaparSql(strHhId));
                    sbSql.Append("') ");

                    // The probe returns '1' only when the route exists for the company and is
                    // either unbound (HH_ID null) or already bound to this device. Example: a
                    // first login from device D1 binds D1; a later login from D2 finds HH_ID = D1,
                    // gets no row and fails with the mismatch message.
                    if (this.DBManager.GetString(sbSql.ToString(), iConnectionId2) == "1")
                    {
                        // Limpiamos el Stringbuilder 
                        sbSql.Length = 0;

                        sbSql.Append("update T_ROUTE ");
                        sbSql.Append("set HH_ID  =  '");
                        sbSql.Append(EscaparSql(strHhId));
                        sbSql.Append("'");
                        sbSql.Append("where ROUTE_ID ='");
                        sbSql.Append(lstrRouteId);
                        sbSql.Append("' ");
                        sbSql.Append("and system_company_Id = '");
                        sbSql.Append(lstrEmpresa);
                        sbSql.Append("' ");
                        strFuncion = "update T_ROUTE ";
                        // Exactly one row must change; zero or several updated rows are reported
                        // as access denied and then rolled back.
                        if (this.DBManager.ExecuteUpdate(sbSql.ToString(), iConnectionId2) != 1)
                        {
                            throw new Exception("Acceso Denegado!");
                        }
                       
                    }
                    else
                    {
                        throw new Exception("Este Dispositivo no coincide con esta Ruta");
                    }
                    
                    this.DBManager.Transaction.Commit(iConnectionId2);

                }
                catch (Exception oException)
                {
                    this.DBManager.Transaction.Rollback(iConnectionId2);
                    // Adds the step name and rethrows; the outer catch prefixes strFuncion again,
                    // so the final message contains it twice.
                    throw new Exception(strFuncion + " " + oException.Message);
                }
                
            }
            catch (Exception oException)
            {
                if (!lblnCommit) this.DBManager.Transaction.Rollback(iConnectionId);
                throw new Exception(strFuncion + " " + oException.Message);
            }

            // This line is reached only after both transactions have committed.
            return this.zip_ds(ds, lstrRouteId, strUserId);
        } //end function

        /// <summary>
        /// Returns a status string instead of throwing: 'Proceso exitoso (ws)' on success, or 'ERR:
        /// ' plus the message. The writes are not in a transaction, so a failure after the delete
        /// leaves earlier inserts and saved files in place.
        /// </summary>
        protected override string EnviarImagenesCliente(string customer, byte[] img1, byte[] img2, byte[] img3)
        {
            try
            {
                string dir = this.Server.MapPath("//" + ConfigurationManager.AppSettings["MapPath"] + "/ctrimgs");
                if (!System.IO.Directory.Exists(dir))
                    System.IO.Directory.CreateDirectory(dir);

                // All three paths are validated before the delete, so an invalid customer id fails
                // without touching the existing rows.
                string ruta1 = RutaImagenCliente(dir, customer, 1);
                string ruta2 = RutaImagenCliente(dir, customer, 2);
                string ruta3 = RutaImagenCliente(dir, customer, 3);

                // Existing path rows for the customer are removed first, then one row is inserted
                // for each non-null image. A null image leaves no row, but any file already on
                // disk for that slot is not deleted.
                this.DBManager.ExecuteDelete("delete from t_image_x_customer where customer_id = '" + EscaparSql(customer) + "'");

                if (img1 != null)
                {
                    // Decodes the bytes in any format System.Drawing can read and re-encodes them
                    // as JPEG; bytes that cannot be decoded throw and are reported as ERR.
                    using (System.Drawing.Image image = System.Drawing.Image.FromStream(new System.IO.MemoryStream(img1)))
                        image.Save(ruta1, System.Drawing.Imaging.ImageFormat.Jpeg);
                    this.DBManager.ExecuteInsert("insert into t_image_x_customer values ('" + EscaparSql(customer) + "', '" + EscaparSql(ruta1) + "')");
                }

                if (img2 != null)
                {
                    using (System.Drawing.Image image = System.Drawing.Image.FromStream(new System.IO.MemoryStream(img2)))
                        image.Save(ruta2, System.Drawing.Imaging.ImageFormat.Jpeg);
                    this.DBManager.ExecuteInsert("insert into t_image_x_customer values ('" + EscaparSql(customer) + "', '" + EscaparSql(ruta2) + "')");
                }

                if (img3 != null)
                {
                    using (System.Drawing.Image image = System.Drawing.Image.FromStream(new System.IO.MemoryStream(img3)))
                        image.Save(ruta3, System.Drawing.Imaging.ImageFormat.Jpeg);
                    this.DBManager.ExecuteInsert("insert into t_image_x_customer values ('" + EscaparSql(customer) + "', '" + EscaparSql(ruta3) + "')");
                }
                
                return "Proceso exitoso (ws)";
            }
            catch (Exception oException)
            {
                return "ERR: " + oException.Message;
            }
        }

        // Arma la ruta de la imagen del cliente y verifica que quede dentro de la carpeta de imágenes
        private static string RutaImagenCliente(string dir, string customer, int numero)
        {
            // The file name is customer_number.jpg; for example, customer C1 and slot 2 give
            // dir\C1_2.jpg.
            string ruta = System.IO.Path.Combine(dir, customer + "_" + numero + ".jpg");
            // GetFullPath resolves '..' segments. The trailing separator is added so that a
            // sibling folder such as ctrimgs2 does not pass the prefix test. Example: customer
            // '..\x' resolves to the parent folder and throws ArgumentException.
            string baseDir = System.IO.Path.GetFullPath(dir).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;
            if (!System.IO.Path.GetFullPath(ruta).StartsWith(baseDir, StringComparison.OrdinalIgnoreCase))
                throw new ArgumentException("Cliente no válido", "customer");
            return ruta;
        }

        // Duplica las comillas simples de un valor que se inserta en una sentencia SQL
        private static string EscaparSql(string valor)
        {
            // Null stays null; O'Brien becomes O''Brien.
            return valor == null ? null : valor.Replace("'", "''");
        }

   }
}
