/*
 * Fills the provider from an activity item's properties in the constructor. The language is looked
 * up from the first nonzero of contact, account and employee. The activity ids fall back to the
 * item's own id.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.Activities.Generation.GenerationStates.DataProviders
{
    public class ActivityDataProvider : DataProviderBase
    {
        /// <summary>
        /// Source activity ids read from the item, where 0 means not set and makes the getters
        /// return the item's own id.
        /// </summary>
        protected long sourceActivityActivityId, sourceActivityItemId;

        public ActivityDataProvider(BusinessItem bi)
            : base(bi.Portal)
        {
            id = bi.ID;
            accountId = bi.Properties["Activity_Account_ID"].ValueAsInt64;
            accountContactId = bi.Properties["Activity_AccountContact_ID"].ValueAsInt64;
            personnelId = bi.Properties["Activity_Personnel_ID"].ValueAsInt64;
            projectId = bi.Properties["Activity_Project_ID"].ValueAsInt64;
            sourceActivityItemId = bi.Properties["Activity_Item_ID"].ValueAsInt64;
            sourceActivityActivityId = bi.Properties["Activity_Activity_ID"].ValueAsInt64;

            languageId = CalculateLanguageId(accountId, accountContactId, personnelId);
        }

        public override long GetActivityId()
        {
            // For example, an item with id 42 and Activity_Activity_ID 0 returns 42, while
            // Activity_Activity_ID 17 returns 17.
            if (sourceActivityActivityId == 0)
            {
                return id;
            }
            return sourceActivityActivityId;
        }

        public override long GetActivityItemId()
        {
            if (sourceActivityItemId == 0)
            {
                return id;
            }
            return sourceActivityItemId;
        }
    }
}
