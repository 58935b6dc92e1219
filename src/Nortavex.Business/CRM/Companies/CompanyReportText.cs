/*
 * On creation, links a new company report text to its parent company and disables the translation
 * wizard menu entry.
 */
using System.Web;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Database;
using static Nortavex.Business.Constants;
using Nortavex.CPortalIntegration;
using Nortavex.ObjectModel;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.CRM.Companies
{
    public class CompanyReportText : BusinessSuiteBase
    {

        protected override void OnCreate()
        {
            base.OnCreate();

            // Only new items whose parent is still open and has a Company_ID property take the
            // parent's ID.
            if (ID == 0 && !Parent.IsClosed && Parent.Properties.Exists("Company_ID"))
            {
                Properties["CompanyReportText_Company_ID"].Value = Parent.ID;
            }

            var translationWizardItem = Menus.FindMenuItem("TranslationWizard");

            // The menu entry may be missing, so it is disabled only when found.
            if (translationWizardItem != null)
                translationWizardItem.Enabled = false;
        }
    }
}
