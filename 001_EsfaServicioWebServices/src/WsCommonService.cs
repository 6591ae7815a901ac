/*
 * Builds SQL text listing the company IDs a user may see: an ID other than SYS-0000001 (compared
 * after trimming) yields just itself, while SYS-0000001 yields IDs read from company tables.
 * Values are quote-escaped before concatenation.
 */
using Cytenor.Application.eSFA.Bizz;
using System;
using System.Web;
using System.Web.Configuration;
using System.Web.Security;
using System.Web.Services;
using System.Web.UI;

namespace EsfaServicio.WebServices
{
    /// <summary>
    /// Summary description for WsCommonService
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsCommonService : BizzBase
    {
        /// <summary>
        /// UNION drops duplicates, so an idEmpresa already linked to the route appears once; a null
        /// idEmpresa throws at Trim before any SQL is built.
        /// </summary>
        protected string ObtenerEmpresasXRuta(string idRuta, string idEmpresa)
        {
            //  Cuando el usuario es el Admin General
            if (!idEmpresa.Trim().Equals("SYS-0000001"))
                return "Select  '" + EscaparSql(idEmpresa) + "'  SYSTEM_COMPANY_ID";
            else
                return "Select SYSTEM_COMPANY_ID  From T_SYSTEM_COMPANY_X_ROUTE  Where  ROUTE_ID = '" + EscaparSql(idRuta) + "'  union Select  '" + EscaparSql(idEmpresa) + "'  SYSTEM_COMPANY_ID";
        }

        protected string ObtenerEmpresasXUsuario(string idEmpresa)
        {
            if (!idEmpresa.Trim().Equals("SYS-0000001"))
                return "'" + EscaparSql(idEmpresa) + "'";
            else
                return " SELECT SYSTEM_COMPANY_ID FROM T_SYSTEM_COMPANY";
        }

        private static string EscaparSql(string valor)
        {
            // Doubles single quotes so O'Neil becomes O''Neil inside the literal; null stays null
            // and concatenates as empty text.
            return valor == null ? null : valor.Replace("'", "''");
        }
    }
}
