// Stand-in for the third-party ComponentOne C1.C1Zip library (not served by NuGet);
// the work is handed on to DotNetZip (Ionic.Zip). See C1ZipFile.cs.
using System.IO;

namespace C1.C1Zip
{
    /// <summary>One entry of a C1ZipFile.</summary>
    public class C1ZipEntry
    {
        private readonly C1ZipFile _owner;
        private readonly string _fileName;

        internal C1ZipEntry(C1ZipFile owner, string fileName)
        {
            _owner = owner;
            _fileName = fileName;
        }

        /// <summary>The entry's name inside the zip.</summary>
        public string FileName
        {
            get { return _fileName; }
        }

        /// <summary>Extracts the entry to the file destPath, decrypted with the zip file's current Password.</summary>
        public void Extract(string destPath)
        {
            _owner.ExtractToFile(_fileName, destPath);
        }

        /// <summary>A stream over the entry's decompressed (and decrypted) content.</summary>
        public Stream OpenReader()
        {
            return _owner.OpenEntryReader(_fileName);
        }
    }
}
