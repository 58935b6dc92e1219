using System;

namespace Nortavex.Utils
{
    public static class ObjectExtensions
    {
        /// <summary>Runs the action on the value (callers reach it with ?. so a null value runs nothing).</summary>
        public static void Apply<T>(this T value, Action<T> action)
        {
            action(value);
        }
    }
}
