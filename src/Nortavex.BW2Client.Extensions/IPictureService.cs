using System.Drawing;

namespace Nortavex.BW2Client.Extensions
{
    /// <summary>
    /// Provides a functionality for getting pictures
    /// </summary>
    public interface IPictureService
    {
        /// <summary>
        /// Get a picture by a specified key
        /// </summary>
        /// <param name="key">Key that identifies a table, column and unique ID. Different other sources depending on a key. In example [tbw2Files:File_ID:498:File_Picture]</param>
        /// <param name="size">Requested size of an image</param>
        /// <returns>Image. Return null if no picture exists for a specified key.</returns>
        Image GetPicture(string key, Size size);
    }
}
