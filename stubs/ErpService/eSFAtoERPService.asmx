<%@ WebService Language="C#" Class="ErpStandIn.eSFAtoERPService" %>
// Stand-in for the ERP service (an outside server) that the web services call through
// EsfaServicio.eSFAtoERPService2.eSFAtoERPService. It answers RunSP from its arguments:
// "1|..." when the month and year are valid, "0|..." otherwise. Served by the start command.
using System.Web.Services;

namespace ErpStandIn
{
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    public class eSFAtoERPService : WebService
    {
        [WebMethod]
        public string RunSP(string condominio, string mes, int anio, bool ejecutar)
        {
            int m;
            if (string.IsNullOrEmpty(condominio) || !int.TryParse(mes, out m) || m < 1 || m > 12 || anio < 1900)
                return "0|Parametros no validos: " + condominio + " " + mes + "/" + anio;
            return "1|_SBO_SP_CalculosAsignacionesRubros " + (ejecutar ? "ejecutado" : "no ejecutado") + " para " + condominio + " " + mes + "/" + anio;
        }
    }
}
