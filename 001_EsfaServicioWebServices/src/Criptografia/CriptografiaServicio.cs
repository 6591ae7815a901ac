using System;
using System.Data;
using System.Security.Cryptography;
using System.Text;

namespace EsfaServicio.Criptografia
{
    /// <summary>
    /// Encrypts device ids and passwords, and checks a device's licence for a route: a licence
    /// is a row of T_ESFA_LICENSES for the company, the route and the encrypted device id that
    /// has not expired. A device without one is refused.
    /// </summary>
    public class CriptografiaServicio
    {
        /// <summary>The device id as its licence key: SHA-256 of its UTF-8 bytes, upper-case hex.</summary>
        public string Encriptar(string texto)
        {
            using (var sha = SHA256.Create())
            {
                var sb = new StringBuilder();
                foreach (byte b in sha.ComputeHash(Encoding.UTF8.GetBytes(texto ?? "")))
                    sb.Append(b.ToString("X2"));
                return sb.ToString();
            }
        }

        /// <summary>A password as T_USER.PASSWORD stores it (cls_helper.Encrypt with the product's key).</summary>
        public string Encrypt_old(string texto)
        {
            return Cytenor.cls_helper.Encrypt(texto, Cytenor.cls_helper.encrypt_key);
        }

        /// <summary>Throws unless the encrypted device id holds a licence for the company and route.</summary>
        public void VerificaLicencia(string idEncriptado, string idEmpresa, string idRuta)
        {
            var db = new Cytenor.Application.eSFA.Data.DBManager();
            using (IDbConnection cn = db.Factory.GetConnection())
            {
                cn.Open();
                IDbCommand cmd = db.Factory.GetCommand(
                    "SELECT COUNT(*) FROM T_ESFA_LICENSES WHERE SYSTEM_COMPANY_ID = @company AND ROUTE_ID = @route" +
                    " AND LICENSE_KEY = @key AND EXPIRATION_DATE >= getdate()", cn);
                AddParameter(db, cmd, "@company", idEmpresa);
                AddParameter(db, cmd, "@route", idRuta);
                AddParameter(db, cmd, "@key", idEncriptado);
                if (Convert.ToInt32(cmd.ExecuteScalar()) == 0)
                    throw new Exception("Licencia no valida para el dispositivo en la ruta " + idRuta);
            }
        }

        /// <summary>Throws unless every licence the device sends (t_esfa_licenses.license_key) is valid for the company and route.</summary>
        public void VerificarLicenciaSincronizacion(DataTable licencias, string idEmpresa, string idRuta)
        {
            if (licencias == null || licencias.Rows.Count == 0)
                throw new Exception("Licencia no valida para el dispositivo en la ruta " + idRuta);
            foreach (DataRow licencia in licencias.Rows)
                VerificaLicencia(Convert.ToString(licencia["license_key"]), idEmpresa, idRuta);
        }

        /// <summary>Throws unless the encrypted device id holds a licence for the company and route.</summary>
        public void VerificarLicenciaSincronizacion(string idEncriptado, string idEmpresa, string idRuta)
        {
            VerificaLicencia(idEncriptado, idEmpresa, idRuta);
        }

        private static void AddParameter(Cytenor.Data.DBManager db, IDbCommand cmd, string name, string value)
        {
            IDataParameter p = db.Factory.GetParameter();
            p.ParameterName = name;
            p.Value = (object)value ?? DBNull.Value;
            cmd.Parameters.Add(p);
        }
    }
}
