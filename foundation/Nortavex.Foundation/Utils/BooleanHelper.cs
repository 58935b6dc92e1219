using System.Linq;

namespace Nortavex.Utils
{
    public static class BooleanHelper
    {
        /// <summary>True when exactly one of the values is true.</summary>
        public static bool OnlyOneIsTrue(params bool[] values)
        {
            return values.Count(v => v) == 1;
        }
    }
}
