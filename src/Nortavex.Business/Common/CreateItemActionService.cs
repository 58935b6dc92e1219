/*
 * Creates a new item from an existing one, shows it and, when an action key is given, records the
 * action in the application's history. Failures are traced and turned into a null result instead
 * of being thrown to the caller.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using Nortavex.Utils;

namespace Nortavex.Business.Common
{
    public class CreateItemActionService : ICreateItemActionService
    {
        private readonly Portal portal;

        public CreateItemActionService(Portal portal)
        {
            this.portal = portal;
        }

        public BusinessItem InvokeAction(BusinessItem calledItem, string creatingObjectGuid, Table defaultValuesTable, string actionTextKey, DBScript dbs = null)
        {
            BusinessItem createdItem;
            try
            {
                // Any exception from CreateItem is traced and the caller gets null; a null result
                // from CreateItem is returned as null without showing anything.
                createdItem = calledItem.CreateItem(creatingObjectGuid, defaultValuesTable, dbs);
            }
            catch (Exception ex)
            {
                portal.Trace.BW2Trace(ex);
                return null;
            }

            if (createdItem != null)
            {
                try
                {
                    createdItem.Show();
                    LogActionHistory(calledItem, createdItem, actionTextKey);
                }
                catch (Exception ex)
                {
                    // If showing or logging fails, the item that was already created is closed
                    // before null is returned, so it does not stay open.
                    BusinessItem.CloseItemIfOpen(createdItem);
                    portal.Trace.BW2Trace(ex);
                    return null;
                }
            }

            return createdItem;
        }
        private void LogActionHistory(BusinessItem calledItem, BusinessItem createdItem, string actionTextKey)
        {
            // No history entry is written when the key is empty; otherwise the entry records the
            // calling item's ID and host together with the key.
            if (actionTextKey.IsEmpty()) return;

            var actionHistoryInfo = new ActionHistoryInfo()
            {
                ItemID = calledItem.ID,
                Key = actionTextKey,
                RefHost = calledItem.Host
            };
            calledItem.Application.AddItemCreatedByAction(createdItem, new[] { actionHistoryInfo });
        }
    }
}
