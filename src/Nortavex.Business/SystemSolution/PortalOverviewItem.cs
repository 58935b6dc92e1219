/*
 * Looks up the item GUID belonging to the portal-info record when the item is created, then on
 * layout hands it to the first form host among the host's controls as that form's static item
 * GUID.
 */
using System.Linq;

namespace Nortavex.Business.SystemSolution
{
    public class PortalOverviewItem : OblaTec.BW2Browser.BusinessObjects.BusinessItem
    {
        public string portalGuid;

        protected override void OnCreate()
        {
            base.OnCreate();

            string sql = @"
SELECT Item_Guid
FROM tbw2PortalInfo 
JOIN tbw2Items ON Item_ID = PortalInfo_ID";
            // The null-conditional call leaves portalGuid null when GetSQLValue returns null, and
            // that null is then passed on at layout.
            this.portalGuid = this.Portal.GetSQLValue(sql)?.ToString();
        }

        protected override void OnLayout()
        {
            base.OnLayout();

            var form = this.Host.GetControls().OfType<OblaTec.BW2Browser.Forms.FormHost>().FirstOrDefault();
            if (form is null)
            {
                // Without a form host there is nothing to receive the GUID, so layout ends here.
                return;
            }
            form.SetStaticItemGUID(this.portalGuid);
        }
    }
}
