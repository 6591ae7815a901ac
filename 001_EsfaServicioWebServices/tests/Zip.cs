using System;
using System.Data;
using System.IO;
using GZipStream = System.IO.Compression.GZipStream;
using CompressionMode = System.IO.Compression.CompressionMode;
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

        /// <summary>Reads a package of the WsEsfa3 family (base64 of a gzip of the DataSet's XML); extraByte: the
        /// service sends its file with one byte more than the gzip (WsEsfa3Cr), which is left out.</summary>
        public static DataSet ReadGzip(string base64, bool extraByte = false)
        {
            var bytes = Convert.FromBase64String(base64);
            var ds = new DataSet();
            using (var gz = new GZipStream(new MemoryStream(bytes, 0, bytes.Length - (extraByte ? 1 : 0)), CompressionMode.Decompress))
                ds.ReadXml(gz);
            return ds;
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
