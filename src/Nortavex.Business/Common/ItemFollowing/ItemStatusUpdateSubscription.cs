/*
 * Copies an item status subscription's item ID, item business object ID and user ID into a server
 * event's DataDictionary as decimal strings. The keys for the item ID and user ID are the ones
 * ItemStatusSubscriptionCache reads. Create and update events take the values from the item's
 * properties. Delete events read them from terpUserItemStatusEventSubscriptions by the deleted
 * item's ID.
 */
using static OblaTec.BW2Browser.BusinessObjects.BusinessItem;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using OblaTec.BW2Global;

namespace Nortavex.Business.Common.ItemFollowing
{
    public class ItemStatusUpdateSubscription : BusinessSuiteBase
    {
        protected override void OnPostServerEvent(PostServerEventStructure se, ref bool cancel)
        {
            base.OnPostServerEvent(se, ref cancel);

            // Other event types keep the dictionary as the base handling left it.
            if (se.EventType != ServerEventEnum.CreateEvent && se.EventType != ServerEventEnum.UpdateEvent)
                return;

            se.DataDictionary["UserItemStatusEventSubscription_Item_ID"] = Properties["UserItemStatusEventSubscription_Item_ID"].ValueAsInt64.ToString();
            se.DataDictionary["UserItemStatusEventSubscription_Item_BOID"] = Properties["UserItemStatusEventSubscription_Item_BOID"].ValueAsInt64.ToString();
            se.DataDictionary["UserItemStatusEventSubscription_User_ID"] = Properties["UserItemStatusEventSubscription_User_ID"].ValueAsInt64.ToString();
        }

        public static void OnPostServerDeleteEvent(PostServerEventStructure se)
        {
            var query = $@"SELECT UserItemStatusEventSubscription_Item_ID, UserItemStatusEventSubscription_Item_BOID, UserItemStatusEventSubscription_User_ID 
FROM terpUserItemStatusEventSubscriptions 
WHERE UserItemStatusEventSubscription_ID = {se.Item_ID}";

            var table = se.Dbs.Portal.GetTableNoCacheUpdate(query);

            // Unless exactly one row comes back, the delete handler stops here: the dictionary
            // stays unfilled and ReflectionInfo.InvokeBaseClass is not called.
            if (table == null || table.RowCount != 1)
            {
                return;
            }

            se.DataDictionary["UserItemStatusEventSubscription_Item_ID"] = table.GetValueAsInt64(0, "UserItemStatusEventSubscription_Item_ID").ToString();
            se.DataDictionary["UserItemStatusEventSubscription_Item_BOID"] = table.GetValueAsInt64(0, "UserItemStatusEventSubscription_Item_BOID").ToString();
            se.DataDictionary["UserItemStatusEventSubscription_User_ID"] = table.GetValueAsInt64(0, "UserItemStatusEventSubscription_User_ID").ToString();

            ReflectionInfo.InvokeBaseClass();
        }
    }
}
