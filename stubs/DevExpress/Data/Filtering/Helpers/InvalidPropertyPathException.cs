// Stand-in for DevExpress criteria (no registry serves it): the members the parts call.
using System;

namespace DevExpress.Data.Filtering.Helpers
{
    /// <summary>
    /// A criteria names a property the evaluated type does not have.
    /// </summary>
    public class InvalidPropertyPathException : Exception
    {
        public InvalidPropertyPathException(string propertyName)
            : base("Can't find property '" + propertyName + "'")
        {
        }
    }
}
