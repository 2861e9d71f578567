// Replacement for ComponentOne's C1.C1Zip (a paid library that is not served), with just the
// members 003's frmSync calls, handing on to System.IO.Compression.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;

namespace C1.C1Zip
{
    public class C1ZipFile
    {
        ZipArchive _zip;

        public C1ZipFile() { }

        /// <summary>Opens an existing zip file.</summary>
        public C1ZipFile(string fileName)
        {
            _zip = ZipFile.Open(fileName, ZipArchiveMode.Read);
        }

        /// <summary>Starts a new, empty zip file.</summary>
        public void Create(string fileName)
        {
            _zip = ZipFile.Open(fileName, ZipArchiveMode.Create);
        }

        public C1ZipEntryCollection Entries { get { return new C1ZipEntryCollection(_zip); } }

        public void Close()
        {
            if (_zip != null) _zip.Dispose();
            _zip = null;
        }
    }

    public class C1ZipEntry
    {
        public C1ZipEntry(string fileName) { FileName = fileName; }
        public string FileName { get; private set; }
    }

    public class C1ZipEntryCollection : IEnumerable<C1ZipEntry>
    {
        readonly ZipArchive _zip;
        internal C1ZipEntryCollection(ZipArchive zip) { _zip = zip; }

        /// <summary>Writes the named entry to a file, making its folder and replacing an older copy.</summary>
        public void Extract(string entryName, string destFileName)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(destFileName));
            _zip.GetEntry(entryName).ExtractToFile(destFileName, true);
        }

        /// <summary>Adds a file under its own name.</summary>
        public void Add(string fileName)
        {
            _zip.CreateEntryFromFile(fileName, Path.GetFileName(fileName.Replace('\\', '/')));
        }

        public IEnumerator<C1ZipEntry> GetEnumerator()
        {
            return _zip.Entries.Where(e => e.Name != "").Select(e => new C1ZipEntry(e.FullName)).ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }
}
