// Stand-in for the third-party ComponentOne C1.C1Zip library (not served by NuGet);
// the work is handed on to DotNetZip (Ionic.Zip). See C1ZipFile.cs.
using System.Collections;
using System.Collections.Generic;

namespace C1.C1Zip
{
    /// <summary>The entries of a C1ZipFile, in the zip's order.</summary>
    public class C1ZipEntryCollection : IEnumerable<C1ZipEntry>
    {
        private readonly C1ZipFile _owner;
        private readonly List<C1ZipEntry> _list = new List<C1ZipEntry>();

        internal C1ZipEntryCollection(C1ZipFile owner)
        {
            _owner = owner;
        }

        internal void Refresh()
        {
            _list.Clear();
            using (var zip = _owner.Load())
            {
                foreach (var e in zip.Entries)
                    _list.Add(new C1ZipEntry(_owner, e.FileName));
            }
        }

        public C1ZipEntry this[int index]
        {
            get { return _list[index]; }
        }

        /// <summary>Adds the file at filePath under its file name and saves the zip (with Password if set).</summary>
        public void Add(string filePath)
        {
            _owner.AddFile(filePath);
        }

        /// <summary>Extracts the entry at index to the file destPath (decrypted with Password if set).</summary>
        public void Extract(int index, string destPath)
        {
            _list[index].Extract(destPath);
        }

        public IEnumerator<C1ZipEntry> GetEnumerator()
        {
            // a copy, so the collection may change while it is walked
            return new List<C1ZipEntry>(_list).GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
