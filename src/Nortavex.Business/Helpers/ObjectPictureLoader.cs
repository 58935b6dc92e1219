/*
 * Loads an item's avatar picture and returns it as a bitmap at a requested size. The private
 * overload finds the top linked document for the item and role dimension (ordered by
 * Item_MutationDate, newest first), opens it and reads its file copy as raw bytes. The public
 * overload decodes those bytes, resizes them through the container's resizing service, and falls
 * back to the portal's placeholder image when there is no data or decoding fails. Failures are
 * logged to the shared trace source instead of being thrown.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Documents;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Helpers
{
    /// <summary>
    /// Load the pictures for objects
    /// </summary>
    public class ObjectPictureLoader : IObjectPictureLoader
    {
        private static readonly TraceSource ts = new TraceSource("LegacyTraceSource");

        /// <summary>
        /// Load the avatar
        /// </summary>
        private byte[] LoadAvatar(long itemId, long roleDimensionId)
        {
            // An item id of 0 skips the query entirely; the public overload then shows the
            // placeholder.
            if (itemId == 0)
                return null;

            try
            {
                // Convert.ToInt64 turns a null result into 0, which the check below treats as "no
                // document".
                var docId = Convert.ToInt64(Portal.CurrentInstance.GetSQLValue(
                    string.Format(@"SELECT TOP 1 Document_ID
FROM terpDocuments
JOIN terpDocumentsLinks ON Document_ID = DocumentLink_Document_ID
JOIN tbw2Items ON Item_ID = DocumentLink_ID
WHERE DocumentLink_Role_Dimension_ID = {0} AND DocumentLink_Item_ID = {1}
ORDER BY Item_MutationDate DESC",
                    roleDimensionId, itemId)));

                if (docId != 0)
                {
                    DocumentBase doc = null;

                    try
                    {
                        doc = (DocumentBase)Portal.CurrentInstance.OpenItem(docId,
                            BusinessItem.OpenStyle.Normal);

                        // The bytes come from the file path returned by GetDocumentCopy, so they
                        // are read before the finally block closes the document.
                        return File.ReadAllBytes(doc.GetDocumentCopy());
                    }
                    finally
                    {
                        if (doc != null && !doc.IsClosed)
                            doc.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors from the query, from opening the document or from reading the file all
                // end here, and the method returns null.
                ts.Error(ex, "Failed to load avatar data for item [{0}]", itemId);
            }

            return null;
        }

        /// <summary>
        /// Load the avatar image object for the given item id
        /// </summary>
        public Bitmap LoadAvatar(long itemId, long roleDimensionId, int avatarWidth, int avatarHeight)
        {
            var data = LoadAvatar(itemId, roleDimensionId);

            if (data == null)
                return new Bitmap(Portal.CurrentInstance.Images.GetImage("ContactPicturePlaceholder", new Size(avatarWidth, avatarHeight)));

            // create original image
            try
            {
                // The stream and the decoded bitmap are disposed when this block exits; the caller
                // receives the image that Resize returns.
                using (var ms = new MemoryStream(data))
                using (var bitmap = new Bitmap(ms))
                {
                    var service = Nortavex.ContainerFactory.GetItem<IPictureResizingService>(null);
                    return service.Resize(bitmap, avatarWidth, avatarHeight, PictureResizingMode.ResizeToTarget);
                }
            }
            catch (Exception ex)
            {
                ts.Error(ex, "Failed to draw/resize avatar for item [{0}]", itemId);

                // Drawing or resizing failed, so the placeholder is tried again at the same size.
                try
                {
                    return new Bitmap(Portal.CurrentInstance.Images.GetImage("ContactPicturePlaceholder", new Size(avatarWidth, avatarHeight)));
                }
                catch (Exception)
                {
                    // If the placeholder cannot be loaded either, the caller gets null and must
                    // handle a missing image.
                    ts.Error(ex, "Failed to load default avatar for item [{0}]", itemId);
                    return null;
                }
            }
        }
    }
}
