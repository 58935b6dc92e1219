/*
 * Joins a sequence into one string with a char or string separator. Every overload ends in the
 * string-separator overload, which wraps String.Join. The selector overloads project each item
 * first.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Controls.Pivot.Extensions
{
    public static class StringExtensions
    {
        public static string Join<T>(this IEnumerable<T> source, char separator)
        {
            if (source == null) throw new ArgumentNullException(nameof(source));
            return source.Join(separator.ToString());
        }

        public static string Join<T>(this IEnumerable<T> source, string separator)
        {
            if (source == null) throw new ArgumentNullException(nameof(source));
            if (separator == null) throw new ArgumentNullException(nameof(separator));
            // String.Join calls ToString on each element and writes null elements as empty text,
            // so an empty source gives an empty string.
            return String.Join(separator, source);
        }

        public static string Join<TSource, TResult>(this IEnumerable<TSource> source, char separator,
            Func<TSource, TResult> selector)
        {
            if (source == null) throw new ArgumentNullException("source");
            // The projected sequence goes to the char overload, which turns the separator into a
            // string. A null selector makes Select throw.
            return source.Select(selector).Join(separator);
        }

        public static string Join<TSource, TResult>(this IEnumerable<TSource> source, string separator,
            Func<TSource, TResult> selector)
        {
            if (source == null) throw new ArgumentNullException("source");
            if (separator == null) throw new ArgumentNullException("separator");
            return source.Select(selector).Join(separator);
        }
    }
}
