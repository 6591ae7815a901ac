using System;
using System.Data;
using System.IO;
using Ionic.Zip;

namespace EsfaServicio.Tests
{
    /// <summary>The zipped DataSets the services exchange with a device.</summary>
    static class Zip
    {
        public const string Password = "<ZIP_PASSWORD>";

        /// <summary>Reads the DataSet of a package the site returned (base64 of the zip).</summary>
        public static DataSet Read(string base64, string password = Password)
        {
            using (var zip = ZipFile.Read(new MemoryStream(Convert.FromBase64String(base64))))
            {
                var entry = zip[0];
                entry.Password = password;
                var ms = new MemoryStream();
                entry.Extract(ms);
                ms.Position = 0;
                var ds = new DataSet();
                ds.ReadXml(ms);
                return ds;
            }
        }

        /// <summary>A DataSet zipped as a device sends it, as base64.</summary>
        public static string Write(DataSet ds, string entryName = "package.xml", string password = Password)
        {
            var xml = new MemoryStream();
            ds.WriteXml(xml, XmlWriteMode.WriteSchema);
            var zip = new ZipFile { Password = password };
            zip.AddEntry(entryName, xml.ToArray());
            var output = new MemoryStream();
            zip.Save(output);
            return Convert.ToBase64String(output.ToArray());
        }
    }
}
