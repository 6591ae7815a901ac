// Stand-in for the third-party ComponentOne C1.C1Zip library (not served by NuGet).
// It keeps only the members the web services call and hands the zip work on to
// DotNetZip (Ionic.Zip). Zips written here use DotNetZip's default (PKZIP) encryption
// when Password is set, so DotNetZip reads them back with the same password and vice versa.
using System;
using System.IO;
using Ionic.Zip;

namespace C1.C1Zip
{
    /// <summary>A zip file on disk (Create/Open(path)) or read from a stream (Open(Stream)).</summary>
    public class C1ZipFile
    {
        private string _path;      // zip on disk, re-read for each operation (no file left locked)
        private byte[] _bytes;     // zip read from a stream
        private readonly C1ZipEntryCollection _entries;

        public C1ZipFile()
        {
            _entries = new C1ZipEntryCollection(this);
        }

        /// <summary>Password used for entries added and extracted from now on (null or empty: none).</summary>
        public string Password { get; set; }

        public C1ZipEntryCollection Entries
        {
            get { return _entries; }
        }

        /// <summary>Creates a new empty zip file at path (overwriting any file there) and opens it.</summary>
        public void Create(string path)
        {
            if (path == null) throw new ArgumentNullException("path");
            using (var zip = new ZipFile())
            {
                zip.Save(path);
            }
            _path = path;
            _bytes = null;
            _entries.Refresh();
        }

        /// <summary>Opens an existing zip file at path.</summary>
        public void Open(string path)
        {
            if (path == null) throw new ArgumentNullException("path");
            if (!File.Exists(path)) throw new FileNotFoundException("Zip file not found.", path);
            _path = path;
            _bytes = null;
            _entries.Refresh();
        }

        /// <summary>Opens a zip held in a stream, read from its current position to its end.</summary>
        public void Open(Stream stream)
        {
            if (stream == null) throw new ArgumentNullException("stream");
            using (var copy = new MemoryStream())
            {
                stream.CopyTo(copy);
                _bytes = copy.ToArray();
            }
            _path = null;
            _entries.Refresh();
        }

        internal ZipFile Load()
        {
            if (_path != null) return ZipFile.Read(_path);
            if (_bytes != null) return ZipFile.Read(new MemoryStream(_bytes, false));
            throw new InvalidOperationException("No zip file is open: call Create or Open first.");
        }

        internal void AddFile(string filePath)
        {
            if (filePath == null) throw new ArgumentNullException("filePath");
            if (_path == null)
                throw new InvalidOperationException("Entries can only be added to a zip file created or opened from a path.");
            using (var zip = ZipFile.Read(_path))
            {
                zip.Password = string.IsNullOrEmpty(Password) ? null : Password;
                // under its file name only, at the root of the zip; replaces an entry of the same name
                zip.UpdateFile(filePath, "");
                zip.Save();
            }
            _entries.Refresh();
        }

        internal void ExtractTo(ZipEntry entry, Stream output)
        {
            if (string.IsNullOrEmpty(Password))
                entry.Extract(output);
            else
                entry.ExtractWithPassword(output, Password);
        }

        internal void ExtractToFile(string entryName, string destPath)
        {
            if (destPath == null) throw new ArgumentNullException("destPath");
            using (var zip = Load())
            {
                var entry = zip[entryName];
                if (entry == null) throw new FileNotFoundException("Entry not found in zip.", entryName);
                string dir = Path.GetDirectoryName(Path.GetFullPath(destPath));
                if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);
                using (var output = new FileStream(destPath, FileMode.Create, FileAccess.Write))
                {
                    ExtractTo(entry, output);
                }
            }
        }

        internal Stream OpenEntryReader(string entryName)
        {
            using (var zip = Load())
            {
                var entry = zip[entryName];
                if (entry == null) throw new FileNotFoundException("Entry not found in zip.", entryName);
                var output = new MemoryStream();
                ExtractTo(entry, output);
                output.Position = 0;
                return output;
            }
        }
    }
}
