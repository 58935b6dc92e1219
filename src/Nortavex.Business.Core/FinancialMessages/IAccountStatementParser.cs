using System.Xml.Linq;
using Nortavex.Business.Finance.CashManagement;

namespace Nortavex.Business.FinancialMessages
{
    /// <summary>
    /// A reader of one version of a bank statement format: says whether a file is of its
    /// version, then loads it and gives its header and rows.
    /// </summary>
    public interface IAccountStatementParser : IAccountStatement
    {
        /// <summary>
        /// Whether the document is of the format and version this parser reads.
        /// </summary>
        bool IsSuitable(XDocument source);

        /// <summary>
        /// Loads the statement text; throws when it cannot be read.
        /// </summary>
        void Init(string xmlData);
    }
}
