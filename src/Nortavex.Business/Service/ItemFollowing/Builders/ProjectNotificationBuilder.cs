/*
 * Supplies the subject and watched status field for projects. The subject joins the project code
 * and name.
 */
namespace Nortavex.Business.Service.ItemFollowing.Builders
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Tools;
    using System;
    using System.Collections.Generic;
    using Nortavex.ObjectModel;

    internal class ProjectNotificationBuilder : NotificationBuilderBase
    {
        public ProjectNotificationBuilder(Portal portal)
            : base(portal)
        {
        }

        public override IEnumerable<string> GetNotifyOnChangePropertyNames()
        {
            yield return "Project_Status_Dimension_ID";
        }

        public override string GetSubject(ItemUniqueId itemId)
        {
            Table itemOverview =
                portal.GetTableNoCacheUpdate(
                    string.Format(@"SELECT Project_Code, Project_Name 
FROM terpProjects 
WHERE Project_ID = {0}", itemId.Id)
                    );
            if (itemOverview.RowCount == 0)
            {
                // Raised when no project has this ID.
                throw new ArgumentException("itemId");
            }
            // Example: code P-100 and name Launch give "P-100 - Launch".
            return itemOverview.GetValueAsString(0, "Project_Code") + " - " + itemOverview.GetValueAsString(0, "Project_Name");
        }
    }
}
