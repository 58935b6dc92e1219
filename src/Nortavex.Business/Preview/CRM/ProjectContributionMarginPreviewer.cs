/*
 * Shows a project's contribution margin in a preview. CreateViewControl builds the control with
 * the background color and the portal's translations. GetModel resolves the stored SQL template
 * through DataProvider.GetSQL, runs it asynchronously and maps one row into revenue, third-party
 * and internal figures.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;
using Microsoft.VisualBasic;
using System;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Preview;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer;

namespace Nortavex.Business.Preview.CRM
{
    public class ProjectContributionMarginPreviewer : PreviewerBase<ProjectContributionMarginInfo, ProjectContributionMarginControl, ViewCustomInfo>
    {
        /// <summary>
        /// Set once in the constructor; it holds the template that GetModel resolves on every load.
        /// </summary>
        private readonly TemplateSQLInfo sql;

        protected override ProjectContributionMarginControl CreateViewControl(Color backColor)
        {
            var control = new ProjectContributionMarginControl();
            control.Init(backColor, DataProvider.Portal.Translation);
            return control;
        }

        protected override async Task<ProjectContributionMarginInfo> GetModel()
        {
            var templateSql = DataProvider.GetSQL(this.sql);
            // Only the first row is used, and no row gives null. The third-party block takes the
            // Creditors column as its invoices, together with the purchase credit notes and
            // purchase corrections.
            return (await DataProvider.GetTableAsync(templateSql))
                .GetTableRows()
                .Select(r => new ProjectContributionMarginInfo()
                    {
                        ProjectNumber = r["Project_Code"].ToString(),
                        ProjectName = r["Project_Name"].ToString(),
                        Revenue = new ProjectContributionMarginItemInfo()
                        {
                            Invoices = Convert.ToDecimal(r["Invoices"]),
                            CreditNotes = Convert.ToDecimal(r["SalesCreditNotes"]),
                            Corrections = Convert.ToDecimal(r["SalesCorrections"])
                        },
                        ThirdParty = new ProjectContributionMarginItemInfo()
                        {
                            Invoices = Convert.ToDecimal(r["Creditors"]),
                            CreditNotes = Convert.ToDecimal(r["PurchaseCreditNotes"]),
                            Corrections = Convert.ToDecimal(r["PurchaseCorrections"])
                        },
                        Internal = new ProjectContributionMarginInternalInfo()
                        {
                            Services = Convert.ToDecimal(r["Services"]),
                            Expenses = Convert.ToDecimal(r["Expenses"])
                        }
                    })
                .FirstOrDefault();

        }

        public ProjectContributionMarginPreviewer()
        {
            // DataProvider.GetSQL resolves the bracketed template reference, and @selectedItemId
            // limits the rows to the selected project's Project_ID.
            this.sql = new TemplateSQLInfo() { Text = @"
[{SQLTemplate.Projects.Reports.GrossMargin.Details}] 
WHERE Project_ID = @selectedItemId" };
        }
    }
}
