/*
 * Builds a SOAP 1.1 envelope from alternating name/value arguments and posts it to an .asmx
 * endpoint of the local site. It returns the first element inside the response Body, which is
 * either the method's response or a soap:Fault. Result then takes the text of the <method>Result
 * element from that response.
 */
using System;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Xml.Linq;

namespace EsfaServicio.Tests
{
    /// <summary>Calls a web method of the running site as a handheld does: a SOAP 1.1 POST.</summary>
    static class Soap
    {
        static readonly XNamespace Env = "http://schemas.xmlsoap.org/soap/envelope/";
        static readonly XNamespace Tns = "http://tempuri.org/";
        static readonly HttpClient Http = new HttpClient { Timeout = TimeSpan.FromMinutes(5) };

        /// <summary>
        /// When HTTP_PORT is unset the site is expected on port 8080.
        /// </summary>
        public static string Site =>
            "http://127.0.0.1:" + (Environment.GetEnvironmentVariable("HTTP_PORT") ?? "8080") + "/";

        /// <summary>Posts the call and returns the response's body element (or the soap:Fault).</summary>
        public static XElement Call(string endpoint, string method, params object[] nameValues)
        {
            var call = new XElement(Tns + method);
            // Element i is a parameter name and i+1 its content, so an odd count runs past the
            // array on the last name and throws.
            for (int i = 0; i < nameValues.Length; i += 2)
                call.Add(new XElement(Tns + (string)nameValues[i], nameValues[i + 1]));
            var envelope = new XDocument(new XElement(Env + "Envelope", new XElement(Env + "Body", call)));
            var content = new StringContent(envelope.ToString(), Encoding.UTF8, "text/xml");
            // The SOAPAction is quoted and built from the same tempuri namespace as the elements.
            content.Headers.Add("SOAPAction", "\"http://tempuri.org/" + method + "\"");
            var response = Http.PostAsync(Site + endpoint + ".asmx", content).Result;
            // .Result blocks until the reply arrives; a reply that is not XML throws in Parse.
            var body = XDocument.Parse(response.Content.ReadAsStringAsync().Result).Root.Element(Env + "Body");
            return body.Elements().First();
        }

        /// <summary>The text of the method's Result element.</summary>
        public static string Result(string endpoint, string method, params object[] nameValues)
        {
            var response = Call(endpoint, method, nameValues);
            var result = response.Element(Tns + method + "Result");
            // A fault has no Result element, so the whole response XML becomes the exception
            // message.
            if (result == null) throw new Exception(response.ToString());
            return result.Value;
        }
    }
}
