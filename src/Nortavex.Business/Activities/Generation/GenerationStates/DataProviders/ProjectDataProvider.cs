/*
 * Fills the provider from a project item. The project id serves as both the item id and the
 * project id, no employee is set, and the language is looked up from the contact or account only.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.Activities.Generation.GenerationStates.DataProviders
{
    public class ProjectDataProvider : DataProviderBase
    {
        public ProjectDataProvider(BusinessItem bi)
            : base(bi.Portal)
        {
            id = bi.Properties["Project_ID"].ValueAsInt64;
            accountId = bi.Properties["Project_Account_ID"].ValueAsInt64;
            accountContactId = bi.Properties["Project_AccountContact_ID"].ValueAsInt64;
            projectId = bi.Properties["Project_ID"].ValueAsInt64;
            languageId = CalculateLanguageId(accountId, accountContactId, 0);
        }
    }
}
