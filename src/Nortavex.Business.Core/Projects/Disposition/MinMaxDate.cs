/*
 * Mutable pair of DateTime fields, min and max; both default to DateTime.MinValue.
 */
using System;

namespace Nortavex.Business.Projects.Disposition
{
    public struct MinMaxDate
    {
        public DateTime min;
        public DateTime max;
    }
}
