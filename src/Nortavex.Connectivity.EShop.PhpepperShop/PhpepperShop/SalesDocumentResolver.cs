/*
 * Finds the id of a sales document from a shop key stored in a configurable column, limited to one
 * business object id. Deleted documents are skipped, and more than one live match is an error.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop
{
    #region Usings

    using System;
    using System.Diagnostics;
    using System.Text;
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Tools;
    using OblaTec.BW2Global;
    using OblaTec.BusinessSuite;

    #endregion

    internal class SalesDocumentResolver
    {
        #region Fields

        /// <summary>
        /// Inserted into both the SELECT and the WHERE text without quoting, so it must be a column
        /// of the two joined sales document tables.
        /// </summary>
        private string m_KeyColumnName;
        private long Boid;

        private static TraceSource ts = new TraceSource("Connectivity.EShop");

        #endregion

        #region Constructors

        /// <summary>
        /// An empty column name is rejected here, before any query can be built.
        /// </summary>
        public SalesDocumentResolver(string keyColumnName, long boid)
        {
            if (string.IsNullOrEmpty(keyColumnName))
            {
                throw new ArgumentException("Sales document key columns should be defined for Sales Document Resolver");
            }
            m_KeyColumnName = keyColumnName;
            Boid = boid;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Returns 0 when no rows match or every match is deleted. Returns the id of the one
        /// non-deleted match, and throws if a second non-deleted match turns up. With three rows,
        /// two of them deleted, it returns the live id and logs warnings.
        /// </summary>
        public long Resolve(Portal p, string key)
        {
            if (string.IsNullOrEmpty(key)) throw new ArgumentNullException("key");

            var sb = new StringBuilder();

            sb.Append("SELECT SalesDocument_ID, SalesDocument_Edit_Status_Dimension_ID, ").Append(m_KeyColumnName).AppendLine();
            sb.AppendLine("FROM terpSalesDocuments JOIN terpSalesDocuments2 ON SalesDocument_ID = SalesDocument2_ID");
            sb.Append("WHERE ").Append(m_KeyColumnName).Append(" = ");
            // The key is passed through CDBStr before it is appended as a string literal.
            sb.Append(BW2GlobalModule.CDBStr(key));
            sb.Append(" AND SalesDocument_BOID = ").Append(Boid);

            var table = p.GetTableNoCacheUpdate(sb.ToString());

            long result = 0;
            if (table.RowCount > 0)
            {
                var deletedStatusId = OblaTec.BusinessSuite.SalesPurchaseBase.DocumentEditStatus.ID.Deleted;
                for (int index = 0; index < table.RowCount; index++)
                {
                    // Read by position: column 1 is the edit status and column 0 is the document
                    // id, in the order of the SELECT list above.
                    var statusId = Convert.ToInt64(table.GetValue(index, 1));
                    if (deletedStatusId != statusId)
                    {
                        // A nonzero result means a live match was already found, so this is the
                        // second one.
                        if (result != 0)
                        {
                            var ex = new LocalizableException(null, "Found [{count}] sales documents by shop key [{key}]. At least two have status other than [Deleted].");
                            ex.LocalizableMessage.SetString("key", key);
                            ex.LocalizableMessage.SetInt32("count",table.RowCount);
                            throw ex;
                        }

                        result = Convert.ToInt64(table.GetValue(index, 0));
                    }
                    else
                    {
                        ts.TraceEvent(TraceEventType.Warning, 0, "Shop sales document key [{0}] has been resolved to an id of a deleted sales document. Ignoring the match....", key);
                    }
                }
                // Logged whenever more than one row matched, even if only one of them was live.
                if (table.RowCount > 1)
                {
                    ts.TraceEvent(TraceEventType.Warning, 0, "Shop sales document key [{0}] has been resolved to id [{1}]. There are [{2}] sales documents including deleted.", key, result, table.RowCount);
                }
            }
            return result;
        }

        public void Register(long accountId, long contactId, string key)
        {

        }

        #endregion
    }
}
