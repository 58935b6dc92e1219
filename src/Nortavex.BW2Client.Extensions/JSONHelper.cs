/*
 * Extension methods that turn any object into JSON text and back with Newtonsoft.Json, mapping
 * null input to null and blank text to the type's default value.
 */
using Newtonsoft.Json;

namespace Nortavex.BW2Client.Extensions
{
    public static class JSONHelper
    {
        public static string JsonSerialize(this object source)
        {
            if (source == null)
            {
                return null;
            }

            return JsonConvert.SerializeObject(source);
        }

        public static TResult JsonDeserialize<TResult>(this string source)
        {
            if (string.IsNullOrWhiteSpace(source))
            {
                return default;
            }

            return JsonConvert.DeserializeObject<TResult>(source);
        }
    }
}
