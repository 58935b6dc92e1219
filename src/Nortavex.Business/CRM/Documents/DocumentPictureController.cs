/*
 * Lets the user pick an image document and returns it loaded as an Image. The picker offers only
 * documents whose type matches the listed image extensions. The chosen document item is opened,
 * its file is copied to a temporary path and the image is loaded from there. The temp copy is then
 * removed and the item closed on every path. Null is returned when the picker is cancelled or
 * returns ID 0.
 */
using System.Drawing;
using System.IO;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using static Nortavex.Business.Constants;
using Nortavex.Controls;
using Image = System.Drawing.Image;

namespace Nortavex.Business.CRM.Documents
{
    /// <summary>
    /// Manages document picture.
    /// </summary>
    internal class DocumentPictureController : IDocumentPictureController
    {
        private readonly Portal portal;
        /// <summary>
        /// Matches Document_Type exactly against dotted extensions, so only these six values
        /// qualify.
        /// </summary>
        private const string pictureSqlFilter = "Document_Type IN ('.jpg', '.jpeg', '.gif', '.png', '.tif', '.bmp')";

        public DocumentPictureController(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Interacts with user and returns selected image.
        /// </summary>
        /// <param name="interactive">User interface.</param>
        public Image SelectPicture(IInteractive interactive)
        {
            Image selectedImage = default(Image);

            long selectedId = 0;
            if (!interactive.TrySelectItem(Constants.DocumentManagement.Objects.Document.Guid, ref selectedId, pictureSqlFilter))
                return selectedImage;

            if (selectedId == 0)
                return selectedImage;

            var bi = portal.OpenItem(selectedId, BusinessItem.OpenStyle.Normal, null);

            try
            {
                // The opened item is treated as an AttachmentItem, whose copy supplies a temporary
                // file path.
                var tempFactsheetFilename = (bi as AttachmentItem).GetDocumentCopy();

                try
                {
                    selectedImage = Image.FromFile(tempFactsheetFilename);
                }
                finally
                {
                    if (File.Exists(tempFactsheetFilename))
                    {
                        try
                        {
                            // A failed delete is ignored, so the loaded image is still returned.
                            File.Delete(tempFactsheetFilename);
                        }
                        catch
                        {
                            //ignore
                        }
                    }
                }

                return selectedImage;
            }
            finally
            {
                // Runs after loading, even when the copy or the load throws.
                bi.Close();
            }
        }
    }
}
