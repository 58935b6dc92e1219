/*
 * Fills the provider fields from a sales document's properties in the constructor. The language id
 * is taken straight from the document instead of being derived from the contact, account or
 * employee. The business item type is reached through a namespace alias.
 */
using BW2Browser = OblaTec.BW2Browser;
using BusinessObjects = OblaTec.BW2Browser.BusinessObjects;

using Nortavex.Business.Common;
using OblaTec.BusinessSuite.Documents;

namespace Nortavex.Business.Activities.Generation.GenerationStates.DataProviders
{
    public class SalesDocumentDataProvider : DataProviderBase
    {
        public SalesDocumentDataProvider(BW2Browser.BusinessObjects.BusinessItem bi)
            : base(bi.Portal)
        {
            id = bi.Properties["SalesDocument_ID"].ValueAsInt64;
            accountId = bi.Properties["SalesDocument_Account_ID"].ValueAsInt64;
            accountContactId = bi.Properties["SalesDocument_AccountContact_ID"].ValueAsInt64;
            personnelId = bi.Properties["SalesDocument_Personnel_ID"].ValueAsInt64;
            projectId = bi.Properties["SalesDocument_Project_ID"].ValueAsInt64;
            languageId = bi.Properties["SalesDocument_Language_Dimension_ID"].ValueAsInt64;
        }
    }
}
