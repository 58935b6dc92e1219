/*
 * Fetches an image by key and size from the portal's image store.
 */
using System.Drawing;

using OblaTec.BW2Browser;

namespace Nortavex.BW2Client.Extensions
{
    internal class PictureService : IPictureService
    {
        private Portal Portal { get; }

        public PictureService(Portal portal)
        {
            this.Portal = portal;
        }

        public Image GetPicture(string key, Size size)
        {
            return this.Portal.Images.GetImage(key, size);
        }
    }
}
