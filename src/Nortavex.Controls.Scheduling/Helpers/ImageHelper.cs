/*
 * Builds the image list for a print preview toolbar. It looks up each name in a fixed array
 * through the portal's image store and adds the results in order, so each name's position in the
 * array becomes its image index.
 */
using OblaTec.BW2Browser;
using System.Windows.Forms;

namespace Nortavex.Controls.Helpers
{
    public static class ImageHelper
    {
        public static ImageList CreatePrintPreviewImageList(Portal portal)
        {
            ImageList res = new ImageList();
            // Repeated names, such as the several empty entries, still take their own slots.
            // Removing or moving any entry shifts the index of every entry after it.
            var images = new[] {
                "GenPrintWithSettings",
                "printall",
                "AdmSettings",
                "GenFind",
                "Zoom_Plus",
                "Zoom_Minus",
                "AdmSettingsColor",
                "first",
                "Navigate-Back",
                "Navigate-Forward",
                "last",
                "Page_Multiple",
                "AdmSettingsColor",
                "GenClose",
                "empty",
                "GenHeaderFooter",
                "GenHand",
                "ClbDocumentMailSend",
                "ClbDocumentSaveAs",
                "empty",
                "GenSearch",
                "GenWatermark",
                "empty",
                "grid",
                "folder_open",
                "folder_saveto",
                "GenScale",
                "empty",
            };
            foreach (var image in images)
            {
                res.Images.Add(portal.Images.GetImage(image));
            }

            return res;
        }

    }
}
