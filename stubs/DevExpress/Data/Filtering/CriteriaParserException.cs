// Stand-in for DevExpress criteria (no registry serves it): the members the parts call.
using System;

namespace DevExpress.Data.Filtering
{
    /// <summary>
    /// A criteria text that is not valid in the criteria language.
    /// </summary>
    public class CriteriaParserException : Exception
    {
        public CriteriaParserException(string message)
            : base(message)
        {
        }
    }
}
