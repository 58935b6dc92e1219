/*
 * Rebuilds a cube's base table in one transactional database script and then notifies the current
 * user. RefreshCube opens the cube, runs RefreshCubeData and sends a localized notification naming
 * the cube. It closes the cube in a finally block, whether or not any step throws.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using System.Net;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Business.Common
{
    internal class CubeRefreshService : ICubeRefreshService
    {
        /// <summary>
        /// 420000 ms is 7 minutes. It is applied both as the script's command timeout and as its
        /// own Timeout.
        /// </summary>
        private const int DbTimeoutMilliseconds = 420000;
        private readonly Portal portal;
        private readonly INotificationService notificationCenterService = ContainerFactory.GetItem<INotificationService>();

        public CubeRefreshService(Portal portal)
        {
            this.portal = portal;
        }

        public void RefreshCube(long cubeId)
        {
            Cube cube = null;
            try
            {
                cube = portal.OpenTypedItem<Cube>(cubeId, Constants.Common.Objects.Cube.Id);
                RefreshCubeData(cube);

                var subject = new LocalizableMessage("CubeRefreshedNotificationSubject");
                var msg = new LocalizableMessage("CubeRefreshed");
                // The description is preferred as the displayed name, and the cube name is used
                // only when the description is empty.
                msg.SetString("cubeName", cube.Properties["Cube_Description"].ValueAsString.IsEmpty()
                                              ? cube.Properties["Cube_Name"].ValueAsString
                                              : cube.Properties["Cube_Description"].ValueAsString);

                notificationCenterService.TryCreateCurrentUserNotification(
                    new NotificationParameters(ItemUniqueId.Empty, subject, msg));
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(cube);
            }
        }

        private void RefreshCubeData(Cube cube)
        {
            // The drop, create and last-refresh update are queued in this order in one script, so
            // the old table is dropped before the new one is created. Each generated statement
            // passes through ReplaceSQL first, and empty statements are skipped.
            using (var cmd = portal.CreateTransactionalDBScript())
            {
                cmd.AddCommandTimeout(DbTimeoutMilliseconds);
                cmd.Timeout = DbTimeoutMilliseconds;
                var sql = cube.GetBaseTableDropStatement();
                if (!string.IsNullOrEmpty(sql))
                {
                    sql = cube.ReplaceSQL(sql);
                    cmd.AddSQL(sql);
                }

                sql = cube.GetBaseTableCreateStatement();
                if (!string.IsNullOrEmpty(sql))
                {
                    sql = cube.ReplaceSQL(sql);
                    cmd.AddSQL(sql);
                    // The refresh date and user, and the server update event, are recorded only
                    // when a create statement exists.
                    cmd.AddSQL(
                        "UPDATE tbw2Cubes SET Cube_LastRefreshDate=GETDATE(), Cube_LastRefresh_User_ID=" + portal.User.ID + " WHERE Cube_ID=" + cube.ID);
                    cmd.Portal.PostServerEvent(cmd, ServerEventEnum.UpdateEvent, cube.ID, cube.BusinessObject.ID);
                }

                try
                {
                    cmd.Execute();
                }
                catch (BW2IOException e)
                {
                    // Only a BW2IOException that wraps a web timeout is logged to the portal
                    // trace.
                    if (e.InnerException is WebException webException && webException.Status == WebExceptionStatus.Timeout)
                    {
                        portal.Trace.Log("Building a pivot leads to a timeout error", this);
                    }
                }
            }
        }
    }
}
