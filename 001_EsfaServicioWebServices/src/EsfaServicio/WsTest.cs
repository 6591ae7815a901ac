/*
 * Exposes one SOAP web method that hands a condo, month and year, plus a true flag, to the RunSP
 * call of an eSFAtoERPService proxy and returns its string unchanged, after raising the proxy
 * timeout to ten minutes.
 */
using System;
using System.ComponentModel.Design;
using System.Web;
using System.Web.Configuration;
using System.Web.Services;

namespace EsfaServicio
{
    /// <summary>
    /// Descripción breve de WsTest
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsTest : System.Web.Services.WebService
    {
        [WebMethod]
        public string HelloWorld(string condo, string mes, int year)
        {
            //****************************************
            // CARGAR TIMEOUT 
            //****************************************

            var binding = new System.ServiceModel.WSHttpBinding();
            // new TimeSpan(00, 10, 00) reads as hours, minutes, seconds, so each of these four
            // timeouts is ten minutes.
            binding.OpenTimeout = new TimeSpan(00, 10, 00);
            binding.CloseTimeout = new TimeSpan(00, 10, 00);
            binding.SendTimeout = new TimeSpan(00, 10, 00);
            binding.ReceiveTimeout = new TimeSpan(00, 10, 00);
            //****************************************

            eSFAtoERPService2.eSFAtoERPService eSFA = new eSFAtoERPService2.eSFAtoERPService();
            // 10 * 60 * 1000 = 600000 milliseconds, the same ten minutes, so a long RunSP is not
            // cut off sooner.
            eSFA.Timeout = 10 * 60 * 1000;

            string result = eSFA.RunSP(condo, mes, year, true);

            return result;
        }
    }
}
