using System.Collections;

namespace Nortavex.Utils
{
    /// <summary>
    /// Sequence helpers.
    /// </summary>
    public static class EnumerableExtensions
    {
        /// <summary>
        /// True for null or a sequence without elements (arrays, lists, collections...).
        /// </summary>
        public static bool IsEmpty(this IEnumerable source)
        {
            if (source == null)
            {
                return true;
            }

            if (source is ICollection collection)
            {
                return collection.Count == 0;
            }

            var enumerator = source.GetEnumerator();
            try
            {
                return !enumerator.MoveNext();
            }
            finally
            {
                (enumerator as System.IDisposable)?.Dispose();
            }
        }
    }
}
