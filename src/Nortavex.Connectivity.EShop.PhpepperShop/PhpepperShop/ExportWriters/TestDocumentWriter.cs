/*
 * Copies each portal document into a local folder under its remote name instead of uploading it;
 * the constructor creates the folder.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Infos;
using Nortavex.Connectivity.EShop.PhpepperShop.Documents;

namespace Nortavex.Connectivity.EShop.PhpepperShop.ExportWriters
{
    [SuppressMessage("Microsoft.Design", "CA1063:ImplementIDisposableCorrectly", Justification = "Sealed class, so no issue")]
    public class TestDocumentWriter : ExportDocumentWriter
    {
        private string m_Directory;

        public TestDocumentWriter(OblaTec.BW2Browser.Portal portal, string path)
            : base(portal)
        {
            // A null or empty path is rejected before any folder is created.
            if (string.IsNullOrEmpty(path))
            {
                throw new ArgumentException("path");
            }

            m_Directory = path;
            Directory.CreateDirectory(path);
        }

        public override bool Write(Document document, string remoteFileName)
        {
            var portalDocumentPath = GetPortalDocumentLocalPath(document);

            var filePath = Path.Combine(m_Directory, remoteFileName);
            // An existing file of the same name is overwritten, so Write always returns true and
            // every document counts as uploaded.
            File.Copy(portalDocumentPath, filePath, true);

            var attributes = File.GetAttributes(filePath);
            // The copy may keep the source's read-only flag; it is cleared so a later run can
            // overwrite the file, which File.Copy cannot do on a read-only target.
            if ((attributes & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
            {
                attributes = attributes & ~FileAttributes.ReadOnly;
                File.SetAttributes(filePath, attributes);
            }

            return true;
        }
    }
}
