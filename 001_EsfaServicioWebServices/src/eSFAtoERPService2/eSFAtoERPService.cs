using System.Configuration;
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;

namespace EsfaServicio.eSFAtoERPService2
{
    /// <summary>
    /// SOAP client proxy of the ERP service (eSFAtoERPService). Its address is the appSetting
    /// "eSFAtoERPService".
    /// </summary>
    [WebServiceBinding(Name = "eSFAtoERPServiceSoap", Namespace = "http://tempuri.org/")]
    public class eSFAtoERPService : SoapHttpClientProtocol
    {
        public eSFAtoERPService()
        {
            Url = ConfigurationManager.AppSettings["eSFAtoERPService"];
        }

        /// <summary>Runs the ERP's allocation procedure for a condominium and month; answers "code|message".</summary>
        [SoapDocumentMethod("http://tempuri.org/RunSP", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string RunSP(string condominio, string mes, int anio, bool ejecutar)
        {
            return (string)Invoke("RunSP", new object[] { condominio, mes, anio, ejecutar })[0];
        }
    }
}
