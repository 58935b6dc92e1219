using System.Collections.Generic;
using DevExpress.Office.Utils;
using System.IO;
using System;
using DevExpress.Office.Services;

namespace Nortavex.Controls {
    /// <summary>
    /// Provides an image URI for a DevExpress rich text editor. The images are stored on the
    /// file system.
    /// </summary>
    internal class SaveImagesToFilesUriProvider : IUriProvider {

        /// <summary>
        /// A temporary directory where the images will be stored
        /// </summary>
        public const string ImageDirectoryName = "Temp_files";

        /// <summary>
        /// The absolute base path, where the <see cref="ImageDirectoryName"/> will be appended
        /// </summary>
        private string m_Path;

        /// <summary>
        /// Add the png suffix to the file name?
        /// </summary>
        private readonly bool m_appendPng;

        /// <summary>
        /// List of all image paths relative to the HTML preview generator temp directory
        /// </summary>
        private List<string> m_FileRelativePaths;

        /// <summary>Throw an exception if accessing image paths</summary>
        private bool m_DoNotWriteImagesToDisk;

        /// <summary>
        /// Create a new uri provider that stores attachment files relative to a given base path
        /// <see cref="ImageDirectoryName"/>
        /// </summary>
        /// <param name="path">base path relative to which the files will be stored</param>
        /// <param name="appendPng">When writing images to disk, should it save them as *.png files
        /// instead of trying to identify the correct format?</param>
        public SaveImagesToFilesUriProvider(string path, bool appendPng = true) {
            m_Path = path;
            m_appendPng = appendPng;
            m_FileRelativePaths = new List<string>();
        }

        /// <summary>
        /// Unavailable if <see cref="m_DoNotWriteImagesToDisk"/> is true.
        /// </summary>
        public IList<string> ImageRelativePaths {
            get {
                if (m_DoNotWriteImagesToDisk)
                    throw new InvalidOperationException("Provider operates in memory. File paths are not defined.");
                return m_FileRelativePaths;
            }
        }

        /// <summary>
        /// Reads the files back into memory and returns the images as pairs of
        /// filename/binary data
        /// </summary>
        public Dictionary<string, byte[]> GetImages() {
            // Keys are bare file names, so a file listed twice is read only once and the first
            // entry wins. Files that cannot be read are left out instead of failing the preview.
            var files = new Dictionary<string, byte[]>();
            foreach (var uri in m_FileRelativePaths) {
                var filename = Path.GetFileName(uri);
                if (!files.ContainsKey(filename)) {
                    try {
                        // The path resolves to m_Path\Temp_files\name. Disposing the image
                        // releases the lock GDI+ holds on the file, so the temp folder can be
                        // deleted later.
                        using (var bitmap = System.Drawing.Image.FromFile(Path.Combine(m_Path, uri))) {
                            using (var mem = new MemoryStream()) {
                                // The image is re-saved in the file's own format, which is PNG for
                                // files written by this class.
                                bitmap.Save(mem, bitmap.RawFormat);
                                mem.Position = 0;
                                var data = new byte[(int) mem.Length];
                                mem.Read(data, 0, (int) mem.Length);
                                files.Add(filename, data);
                            }
                        }
                    } catch (OutOfMemoryException) {
                        // The image file may have become corrupted or not actually contained image data. We should not
                        // try to load that file, otherwise we'd fill the log with useless exception messages whenever
                        // we try to generate a preview.
                        // Either case should just result in no image being embedded. This is not a problem to the user.
                    } catch (Exception) {
                        // The image file may have become corrupted or not actually contained image data. We should not
                        // try to load that file, otherwise we'd fill the log with useless exception messages whenever
                        // we try to generate a preview.
                        // Either case should just result in no image being embedded. This is not a problem to the user.
                    }
                }
            }
            return files;
        }

        /// <summary>
        /// Returns empty string. Temp files should not contain CSS.
        /// </summary>
        public string CreateCssUri(string rootUri, string styleText, string relativeUri) {
            return string.Empty;
        }


        public string CreateImageUri(string rootUri, OfficeImage image, string relativeUri) {
            try {
                if (string.IsNullOrEmpty(image.Uri))
                    return GetLocalUri(image);
                else {
                    if (image.Uri.StartsWith(Uri.UriSchemeHttp, StringComparison.InvariantCultureIgnoreCase))
                        return image.Uri;
                    else
                        return GetLocalUri(image);
                }
            } catch {
                return "";
            }
        }

        /// <summary>
        /// Returns an URI for the image. Internet URIs will be returned as-is. Non-Internet URIs will
        /// be mapped into a temp file, whose URI will be returned.
        /// </summary>
        /// <param name="image">The image from the document</param>
        /// <returns>The mapped URI to a file or the image's Internet URI</returns>
        private string GetLocalUri(OfficeImage image) {
            var hiddenDir = Path.Combine(m_Path, ImageDirectoryName);
            string imageUri = null;
            // data: URIs and empty URIs give no usable file name. Otherwise only the last path
            // segment is kept, so "C:\x\pic.png" becomes "pic.png".
            if (!string.IsNullOrEmpty(image.Uri) && !image.Uri.StartsWith("data:image")) imageUri = Path.GetFileName(image.Uri);
            // A file with that name already in the temp folder is reused. Otherwise the image is
            // written under a new GUID name.
            if (string.IsNullOrEmpty(imageUri) || !File.Exists(Path.Combine(hiddenDir, imageUri))) {
                if (!Directory.Exists(hiddenDir))
                    Directory.CreateDirectory(hiddenDir);
                imageUri = Guid.NewGuid().ToString();
                // Only the extension depends on m_appendPng. The bytes are always PNG-encoded.
                if (m_appendPng)
                    imageUri += ".png";
                image.NativeImage.Save(Path.Combine(hiddenDir, imageUri), System.Drawing.Imaging.ImageFormat.Png);
            }
            // The relative form, such as "Temp_files\<guid>.png", is the prefix
            // EmbeddedPictureUriStreamProvider matches on. Every call is recorded, reused files
            // included, so the list can hold duplicates.
            var relativeUri = Path.Combine(ImageDirectoryName, imageUri);
            m_FileRelativePaths.Add(relativeUri);
            return relativeUri;
        }
    }
}
