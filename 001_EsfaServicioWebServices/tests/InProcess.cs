using System;
using System.Configuration;
using System.IO;
using System.Reflection;
using System.Web;

namespace EsfaServicio.Tests
{
    /// <summary>
    /// Runs a service class in this process, for what lies behind the licence check (the
    /// package builders): gives it the request context a web service expects.
    /// </summary>
    static class InProcess
    {
        public static void Context()
        {
            HttpContext.Current = new HttpContext(
                new HttpRequest("WsEsfaMobile38.asmx", "http://127.0.0.1/WsEsfaMobile38.asmx", ""),
                new HttpResponse(new StringWriter()));
            // Under Mono a request context turns ConfigurationManager over to the web configuration,
            // which has no host outside the site: read this assembly's app.config again.
            var system = Activator.CreateInstance(typeof(ConfigurationManager).Assembly.GetType("System.Configuration.ClientConfigurationSystem"), true);
            typeof(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, system);
        }
    }
}
