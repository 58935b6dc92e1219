using System.IO;
using System.Threading.Tasks;

namespace Nortavex.Utils
{
    /// <summary>
    /// Reads a whole text file or stream (encoding detected from its byte order mark, UTF-8
    /// otherwise), as the HTML template service loads its templates.
    /// </summary>
    public static class ReadAllTextExtensions
    {
        public static async Task<string> ReadAllTextAsync(this string path)
        {
            using (var reader = new StreamReader(path))
            {
                return await reader.ReadToEndAsync().ConfigureAwait(false);
            }
        }

        public static async Task<string> ReadAllTextAsync(this Stream stream)
        {
            using (var reader = new StreamReader(stream))
            {
                return await reader.ReadToEndAsync().ConfigureAwait(false);
            }
        }
    }
}
