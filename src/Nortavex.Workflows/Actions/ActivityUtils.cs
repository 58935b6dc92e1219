/*
 * Saves a business item through two database scripts run one after the other. The first writes the
 * item inside a transaction with cache updates and server events switched off; the second posts
 * one UpdateEvent for the item's ID and its business object's ID. When outerTransaction is true,
 * nothing is saved or posted here.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Workflows.Actions
{
    internal class ActivityUtils
    {
        public void SaveObject(BusinessItem item, bool outerTransaction)
        {
            if (!outerTransaction)
            {
                // Both IDs are read before the first script runs, so the event script never
                // touches the item after SaveAndCloseToDBScript.
                long id = item.ID;
                long objId = item.BusinessObject.ID;
                using (var dbss = Portal.CurrentInstance.CreateDBScript())
                {
                    // Cache update and server events are suppressed during the save, then a single
                    // UpdateEvent is posted separately.
                    dbss.AutomaticCacheUpdate = false;
                    dbss.SuppressServerEvents = true;
                    dbss.AddBeginTransaction();
                    dbss.AddCommitAllTransactionsOnExecute();
                    item.SaveAndCloseToDBScript(dbss, false);
                    dbss.Execute();
                }
                using (var dbs = Portal.CurrentInstance.CreateDBScript())
                {
                    dbs.AddBeginTransaction();
                    dbs.AddCommitAllTransactionsOnExecute();
                    Portal.CurrentInstance.PostServerEvent(dbs, OblaTec.BW2Global.ServerEventEnum.UpdateEvent, id, objId);
                    if (Portal.CurrentInstance.Application.Interactive)
                    {
                        Portal.CurrentInstance.Application.Invoke((System.Action)(() => dbs.Execute()), null);
                    }
                    else
                    {
                        dbs.Execute();
                    }
                }
            }
        }
    }
}
