/*
 * Copies a create-event subscription's business object ID and user ID into a server event's
 * DataDictionary as decimal strings. On create and update the values come from the item's own
 * properties. On delete they are read from terpUserCreateEventSubscriptions by the deleted item's
 * ID. If that query returns null or anything other than one row, the delete handler fills nothing
 * and skips ReflectionInfo.InvokeBaseClass.
 */
using static OblaTec.BW2Browser.BusinessObjects.BusinessItem;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using OblaTec.BW2Global;

namespace Nortavex.Business.Common.ItemFollowing
{
    public class CreateObjectSubscription : BusinessSuiteBase
    {
        protected override void OnPostServerEvent(PostServerEventStructure se, ref bool cancel)
        {
            base.OnPostServerEvent(se, ref cancel);

            // Other event types leave the dictionary as the base handling left it.
            if (se.EventType != ServerEventEnum.CreateEvent && se.EventType != ServerEventEnum.UpdateEvent)
                return;

            se.DataDictionary["UserCreateEventSubscription_BusinessObject_ID"] = Properties["UserCreateEventSubscription_BusinessObject_ID"].ValueAsInt64.ToString();
            se.DataDictionary["UserCreateEventSubscription_User_ID"] = Properties["UserCreateEventSubscription_User_ID"].ValueAsInt64.ToString();
        }

        public static void OnPostServerDeleteEvent(PostServerEventStructure se)
        {
            var query = $@"SELECT UserCreateEventSubscription_BusinessObject_ID, UserCreateEventSubscription_User_ID 
FROM terpUserCreateEventSubscriptions 
WHERE UserCreateEventSubscription_ID = {se.Item_ID}";

            var table = se.Dbs.Portal.GetTableNoCacheUpdate(query);

            if (table == null || table.RowCount != 1)
            {
                return;
            }

            se.DataDictionary["UserCreateEventSubscription_BusinessObject_ID"] = table.GetValueAsInt64(0, "UserCreateEventSubscription_BusinessObject_ID").ToString();
            se.DataDictionary["UserCreateEventSubscription_User_ID"] = table.GetValueAsInt64(0, "UserCreateEventSubscription_User_ID").ToString();

            ReflectionInfo.InvokeBaseClass();
        }
    }
}
