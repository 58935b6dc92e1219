using System;
using System.Collections.Generic;

namespace Nortavex.Utils
{
    /// <summary>
    /// Image file helpers.
    /// </summary>
    public static class ImageHelper
    {
        private static readonly HashSet<string> ImageExtensions = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "bmp", "dib", "gif", "jpg", "jpeg", "jpe", "jfif", "png", "tif", "tiff", "ico", "emf", "wmf",
        };

        /// <summary>
        /// True for the extension (with or without its dot) of an image file that
        /// System.Drawing can load.
        /// </summary>
        public static bool IsImageFileExtension(string extension)
        {
            if (string.IsNullOrEmpty(extension))
            {
                return false;
            }

            return ImageExtensions.Contains(extension.TrimStart('.'));
        }
    }
}
