/*
 * Copies an item assignment subscription's business object ID, property name and user ID into a
 * server event's DataDictionary. IDs go in as decimal strings and the property name as stored.
 * Create and update events take the values from the item's properties, while delete events read
 * them from terpUserItemAssignmentSubscriptions by the deleted item's ID. Unless exactly one row
 * comes back, the delete handler fills nothing and skips ReflectionInfo.InvokeBaseClass.
 */
using static OblaTec.BW2Browser.BusinessObjects.BusinessItem;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using OblaTec.BW2Global;

namespace Nortavex.Business.Common.ItemFollowing
{
    public class ItemAssignmentSubscription : BusinessSuiteBase
    {
        protected override void OnPostServerEvent(PostServerEventStructure se, ref bool cancel)
        {
            base.OnPostServerEvent(se, ref cancel);

            // This runs after base handling; only create and update events get the three values.
            if (se.EventType != ServerEventEnum.CreateEvent && se.EventType != ServerEventEnum.UpdateEvent)
                return;

            se.DataDictionary["UserItemAssignmentSubscription_Item_BusinessObject_ID"] = Properties["UserItemAssignmentSubscription_Item_BusinessObject_ID"].ValueAsInt64.ToString();
            se.DataDictionary["UserItemAssignmentSubscription_Item_PropertyName"] = Properties["UserItemAssignmentSubscription_Item_PropertyName"].ValueAsString;
            se.DataDictionary["UserItemAssignmentSubscription_User_ID"] = Properties["UserItemAssignmentSubscription_User_ID"].ValueAsInt64.ToString();
        }

        public static void OnPostServerDeleteEvent(PostServerEventStructure se)
        {
            var query = $@"SELECT UserItemAssignmentSubscription_Item_BusinessObject_ID, UserItemAssignmentSubscription_Item_PropertyName, UserItemAssignmentSubscription_User_ID 
FROM terpUserItemAssignmentSubscriptions 
WHERE UserItemAssignmentSubscription_ID = {se.Item_ID}";

            var table = se.Dbs.Portal.GetTableNoCacheUpdate(query);

            // A null table or any row count other than one stops here, before the dictionary is
            // touched.
            if (table == null || table.RowCount != 1)
            {
                return;
            }

            se.DataDictionary["UserItemAssignmentSubscription_Item_BusinessObject_ID"] = table.GetValueAsInt64(0, "UserItemAssignmentSubscription_Item_BusinessObject_ID").ToString();
            se.DataDictionary["UserItemAssignmentSubscription_Item_PropertyName"] = table.GetValueAsString(0, "UserItemAssignmentSubscription_Item_PropertyName");
            se.DataDictionary["UserItemAssignmentSubscription_User_ID"] = table.GetValueAsInt64(0, "UserItemAssignmentSubscription_User_ID").ToString();

            ReflectionInfo.InvokeBaseClass();
        }
    }
}
