/*
 * Loads the active companies that the sales-role template condition admits, keyed by company id,
 * and keeps the result on the instance so that only the first call queries the portal. Each
 * returned row becomes an EntityInfo holding its id and name.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.CRM.Activity;
using Nortavex.Controls.CompanySite;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Explorer.DesktopItemViews;
using Nortavex.Controls.Explorer.DesktopItemViews.ServiceManagement;
using Nortavex.ObjectModel;
using Nortavex.Previews;
using Nortavex.Utils;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers
{
    public class DesktopItemDataProvider
    {
        private readonly BusinessItem businessItem;
        /// <summary>
        /// Stays null until the first lookup finishes. An empty result is still a non-null
        /// dictionary, so it is cached as well.
        /// </summary>
        private IDictionary<int, EntityInfo> companies;
        public DesktopItemDataProvider(BusinessItem businessItem)
        {
            this.businessItem = businessItem;
        }

        public async Task<IDictionary<int, EntityInfo>> GetAvailableCompaniesForSalesRole()
        {
            // Later calls return the same dictionary object, so a change made through one caller
            // is seen by the next.
            return companies ?? (companies = await GetAvailableCompaniesForSalesRoleInternal());
        }

        private async Task<IDictionary<int, EntityInfo>> GetAvailableCompaniesForSalesRoleInternal()
        {
            const string sql = @"
                        SELECT 
                            Company_ID,
                            Company_Name
                        FROM terpCompanies
                        WHERE 
                            [{SQLTemplate.Company.WhereAllowROLE(ROLE = Sales)}] and 
                            Company_Active = 1";

            // The SQL holds a bracketed template token rather than a literal condition, so it
            // passes through ReplaceSQL before GetTableAsync runs it.
            var tbl = await businessItem.Portal.GetTableAsync((businessItem.ReplaceSQL(sql)));
            var dtRows = tbl.GetTableRows();
            var retDic = new Dictionary<int, EntityInfo>();
            dtRows.ToList().ForEach(x =>
            {
                var id = Convert.ToInt32(x["Company_ID"]);
                var name = x["Company_Name"].ToString();
                // Dictionary.Add throws on a repeated key, so two rows with the same Company_ID
                // make the lookup fail and nothing is cached.
                retDic.Add(id, new EntityInfo { Id = id, Name = name });
            });

            return retDic;
        }
    }
}
