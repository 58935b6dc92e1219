// Stand-in for DevExpress.Utils.Zip (no registry serves DevExpress): the files of a ZIP archive,
// each read into memory, through System.IO.Compression.
using System.Collections.ObjectModel;
using System.IO;
using System.IO.Compression;

namespace DevExpress.Utils.Zip
{
    public static class InternalZipArchive
    {
        /// <summary>Reads every file of the archive in the stream (the stream is left open).</summary>
        public static InternalZipFileCollection Open(Stream stream)
        {
            var files = new InternalZipFileCollection();
            using (var archive = new ZipArchive(stream, ZipArchiveMode.Read, true))
            {
                foreach (var entry in archive.Entries)
                {
                    if (entry.FullName.EndsWith("/"))
                    {
                        continue;
                    }

                    var data = new MemoryStream();
                    using (var entryStream = entry.Open())
                    {
                        entryStream.CopyTo(data);
                    }

                    data.Position = 0;
                    files.Add(new InternalZipFile(entry.FullName, data));
                }
            }

            return files;
        }
    }

    public class InternalZipFile
    {
        public InternalZipFile(string fileName, Stream fileDataStream)
        {
            FileName = fileName;
            FileDataStream = fileDataStream;
        }

        public string FileName { get; }

        public Stream FileDataStream { get; }
    }

    public class InternalZipFileCollection : Collection<InternalZipFile>
    {
    }
}
