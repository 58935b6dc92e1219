/*
 * Fills the provider fields from a purchase document's properties in the constructor. Unlike the
 * activity and project providers, the language id is read directly from the document rather than
 * looked up from the contact, account or employee.
 */
using OblaTec.BusinessSuite.Documents;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.Activities.Generation.GenerationStates.DataProviders
{
    public class PurchaseDocumentDataProvider : DataProviderBase
    {
        public PurchaseDocumentDataProvider(BusinessItem bi)
            : base(bi.Portal)
        {
            id = bi.Properties["PurchaseDocument_ID"].ValueAsInt64;
            accountId = bi.Properties["PurchaseDocument_Account_ID"].ValueAsInt64;
            accountContactId = bi.Properties["PurchaseDocument_AccountContact_ID"].ValueAsInt64;
            personnelId = bi.Properties["PurchaseDocument_Personnel_ID"].ValueAsInt64;
            projectId = bi.Properties["PurchaseDocument_Project_ID"].ValueAsInt64;
            languageId = bi.Properties["PurchaseDocument_Language_Dimension_ID"].ValueAsInt64;
        }
    }
}
