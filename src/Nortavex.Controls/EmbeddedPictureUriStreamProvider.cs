using System.Collections.Generic;
using System.Drawing;
using System.IO;
using DevExpress.Office.Services;

namespace Nortavex.Controls {
    /// <summary>
    /// Resolves image URIs that are embedded in the Html text into file
    /// streams.
    /// </summary>
    internal class EmbeddedPictureUriStreamProvider : IUriStreamProvider {
        private Dictionary<string, byte[]> m_Pictures;
        public EmbeddedPictureUriStreamProvider(Dictionary<string, byte[]> pictures) {
            m_Pictures = pictures;
        }

        public Stream GetStream(string url) {
            if (url.StartsWith(SaveImagesToFilesUriProvider.ImageDirectoryName)) {
                // The +1 skips the path separator, so "Temp_files\a.png" gives the key "a.png".
                // This matches the file-name keys that GetImages produces.
                var name = url.Substring(SaveImagesToFilesUriProvider.ImageDirectoryName.Length + 1);
                // Missing, null or empty entries give null. A returned stream goes to the caller
                // and is not disposed here.
                if (m_Pictures.ContainsKey(name) && m_Pictures[name] != null && m_Pictures[name].Length > 0) {
                    var result = new MemoryStream();
                    // make sure to convert the image data, it may contain a corrupted ColorPalette in the .NET
                    // representation.
                    using (var img = Image.FromStream(new MemoryStream(m_Pictures[name])))
                        img.Save(result, img.RawFormat);
                    result.Seek(0, SeekOrigin.Begin);
                    return result;
                }
            }
            return null;
        }
    }
}
