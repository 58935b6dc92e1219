/*
 * Sorts documents to dun into invoices, matched by business object id, and all other documents,
 * then builds the groups that each become one dunning notice. Invoices get either one group each
 * or one shared group, depending on a registry setting. Other documents are then attached to
 * groups that already hold a document of the same debtor relation. If there are no invoices the
 * result is empty, so other documents are never dunned on their own.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using static Nortavex.Business.Constants.Sales;
using static Nortavex.Business.Constants.Sales.Objects;

namespace Nortavex.Business.Finance.Dunning
{
    /// <summary>
    /// Groups documents to dun for dunning
    /// </summary>
    public class DunningGrouping : IDunningGrouping
    {
        /// <see cref="IDunningGrouping.GroupDocumentsToDun(System.Collections.Generic.IEnumerable{DocumentToDun})" />
        public IEnumerable<DocumentsToDunGroup> GroupDocumentsToDun(IEnumerable<DocumentToDun> documentsToDun)
        {
            var result = new List<DocumentsToDunGroup>();
            var invoiceReminders = new List<DocumentToDun>();
            var otherDocuments = new List<DocumentToDun>();
            foreach (var document in documentsToDun)
            {
                if (document.DocumentBoid == Invoice.Id)
                {
                    invoiceReminders.Add(document);
                }
                else
                {
                    otherDocuments.Add(document);
                }
            }
            // With no invoice there is no group for other documents to join, so the empty list is
            // returned and they are dropped.
            if (!invoiceReminders.Any())
            {
                return result;
            }

            if (Registry.CreateOneReminderPerInvoice.Value)
            {
                foreach (var document in invoiceReminders)
                {
                    var group = new DocumentsToDunGroup();
                    group.AddLine(document);
                    result.Add(group);
                }
            }
            else
            {
                // The group is added to the result before it is filled; the list holds a reference
                // to it, so the lines added afterwards still appear.
                var group = new DocumentsToDunGroup();
                result.Add(group);
                foreach (var document in invoiceReminders)
                {
                    group.AddLine(document);
                }
            }

            foreach (var line in otherDocuments)
            {
                // The debtor relation guids are compared case-insensitively, and the document
                // joins only the first matching group. Example: with one group per invoice and two
                // invoices for one debtor, a third document for that debtor goes only into the
                // first invoice's group. A document whose debtor matches no group gets a null from
                // FirstOrDefault, and the null-conditional call drops it.
                result.FirstOrDefault(group => group.Any(doc => string.Equals(doc.DebtorRelationGuid, line.DebtorRelationGuid, StringComparison.InvariantCultureIgnoreCase))
                )?.AddLine(line);
            }
            return result;
        }
    }
}
