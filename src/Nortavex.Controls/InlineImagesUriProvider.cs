/*
 * Supplies URIs for HTML export. CSS URIs and most image URIs come from a DevExpress
 * DataStringUriProvider, while an image whose Uri starts with http, compared case-insensitively,
 * keeps that Uri unchanged.
 */
using System;
using DevExpress.Office.Services;
using DevExpress.Office.Services.Implementation;

namespace Nortavex.Controls {
    /// <summary>
    /// Embeds images as data strings in the generated Html. Internet image URIs
    /// are left unchanged.
    /// </summary>
    internal class InlineImagesUriProvider : IUriProvider {
        private IUriProvider m_DefaultProvider;

        public InlineImagesUriProvider() {
            m_DefaultProvider = new DataStringUriProvider();
        }

        public string CreateCssUri(string rootUri, string styleText, string relativeUri) {
            return m_DefaultProvider.CreateCssUri(rootUri, styleText, relativeUri);
        }

        /// <summary>
        /// The http prefix also matches https; a null image or a null Uri goes to the default
        /// provider.
        /// </summary>
        public string CreateImageUri(string rootUri, DevExpress.Office.Utils.OfficeImage image, string relativeUri) {
            if (image != null &&
                image.Uri != null &&
                image.Uri.StartsWith(Uri.UriSchemeHttp, StringComparison.InvariantCultureIgnoreCase)) {
                return image.Uri;
            }

            return m_DefaultProvider.CreateImageUri(rootUri, image, relativeUri);
        }
    }
}
