/*
 * Fills the provider from a support case item: the item's own id and the case's account, contact,
 * assigned employee and project. The language is looked up from the first nonzero of contact,
 * account and assigned employee.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.Activities.Generation.GenerationStates.DataProviders
{
    public class SupportRequestDataProvider : DataProviderBase
    {
        public SupportRequestDataProvider(BusinessItem bi)
            : base(bi.Portal)
        {
            id = bi.ID;

            accountId = bi.Properties["Case_Account_ID"].ValueAsInt64;
            accountContactId = bi.Properties["Case_AccountContact_ID"].ValueAsInt64;
            personnelId = bi.Properties["Case_AssignedTo_Personnel_ID"].ValueAsInt64;
            projectId = bi.Properties["Case_Project_ID"].ValueAsInt64;

            languageId = CalculateLanguageId(accountId, accountContactId, personnelId);
        }
    }
}
