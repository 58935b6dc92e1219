using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BusinessSuite.Sales.Documents;

namespace Nortavex.Business.Sales.Contracts
{
    /// <summary>
    /// Asks for confirmation and generates the collective invoices of the selected contracts as a
    /// background process of the calling item.
    /// </summary>
    public class ContractInvoiceGenerationWizard : InvoiceGenerationWizard
    {
        public ContractInvoiceGenerationWizard(BusinessItem parent)
            : base(parent)
        {
        }

        public void GenerateWithProgressItem(long[] salesDocumentIds, ICollectiveSalesDocumentGrouping grouping, ContractCollectiveInvoiceGenerator generator)
        {
            // Groups are built once and used both for the confirmation counts and for generation.
            var groups = grouping.GroupSalesDocument(salesDocumentIds).ToList();

            // The placeholders get the number of contracts and of invoices.
            if (Parent.MsgBox(string.Format(Parent.GetCaptionByKey("ConfirmCollectiveInvoiceGenerationQuestion"), groups.Sum(x => x.Count), groups.Count),
                    "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo) == MessageBoxButton.Yes)
            {
                ExecuteWithProgressItem((cancellationToken, progressChange) => generator.Generate(groups, cancellationToken, progressChange));
            }
        }
    }
}
