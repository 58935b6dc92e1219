/*
 * Looks for stored data that exceeds a quota and turns each hit into a translated message. Check
 * builds one UNION query covering the portal-wide quota, the current user's activity and document
 * quotas, and team activity quotas. It runs the query asynchronously and hands the rows to
 * GetCheckResult, which classifies each row by its item ID. A portal quota of zero or less
 * switches off every check, including the user and team checks.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Common;

namespace Nortavex.Business.Common
{
    internal class DBQuoteChecker
    {
        private readonly Portal portal;

        public DBQuoteChecker(Portal portal)
        {
            this.portal = portal;
        }

        public async Task<IEnumerable<DBQuoteCheckInfo>> Check()
        {
            var portalDbQuota = Registry.DBQuote.Value;
            if (portalDbQuota <= 0)
            {
                return Enumerable.Empty<DBQuoteCheckInfo>();
            }

            // Each branch compares the stored length divided by 1000 with a quota, so a length of
            // 5,500,000 gives 5500, which exceeds a quota of 5000. A quota of 0 disables the user
            // and team branches. The team branch fires already at equality (>=), while the other
            // branches need strictly more.
            var sql = new StringBuilder($@"
SELECT DBLength_Item_ID, DBLength_Key, DBLength_Length, {portalDbQuota} AS DBQuota 
FROM twofDBLengths
WHERE DBLength_Item_ID IS NULL AND DBLength_Length / 1000 > {portalDbQuota}
UNION
SELECT DBLength_Item_ID, DBLength_Key, DBLength_Length, Personnel_ActivitiesQuota AS DBQuota 
FROM twofDBLengths
JOIN terpPersonnels ON Personnel_ID = DBLength_Item_ID
WHERE 
    DBLength_Item_ID = {portal.User.ID} AND 
    DBLength_Length / 1000 > Personnel_ActivitiesQuota AND 
    Personnel_ActivitiesQuota <> 0 AND 
    DBLength_Key = {(int)UserDBQuotaTypes.Activities}
UNION
SELECT DBLength_Item_ID, DBLength_Key, DBLength_Length, Personnel_DocumentsQuota AS DBQuota 
FROM twofDBLengths
JOIN terpPersonnels ON Personnel_ID = DBLength_Item_ID
WHERE 
    DBLength_Item_ID = {portal.User.ID} AND 
    DBLength_Length / 1000 > Personnel_DocumentsQuota AND 
    Personnel_DocumentsQuota <> 0 AND
    DBLength_Key = {(int)UserDBQuotaTypes.Documents}
UNION
SELECT DBLength_Item_ID, DBLength_Key, DBLength_Length, Team_ActivitiesQuota AS DBQuota 
FROM twofDBLengths
JOIN terpTeams ON Team_ID = DBLength_Item_ID
WHERE DBLength_Length / 1000 >= Team_ActivitiesQuota AND Team_ActivitiesQuota <> 0");

            // The filter is appended to the end of the last branch's WHERE, so it narrows only the
            // team rows. Non-admins see just the teams whose Team_Personnel_ID is their own ID;
            // admins see all teams.
            if (!portal.User.IsAdmin)
            {
                sql.Append($" AND Team_ID IN (SELECT Team_ID FROM terpTeams WHERE Team_Personnel_ID = {portal.User.ID})");
            }

            var result = await portal.GetTableAsync(sql.ToString());
            // A null table and an empty table both mean nothing is over quota.
            if (result is null || result.RowCount <= 0)
            {
                return Enumerable.Empty<DBQuoteCheckInfo>();
            }

            return GetCheckResult(result.GetTableRows());
        }

        private IEnumerable<DBQuoteCheckInfo> GetCheckResult(IEnumerable<ITableRow> rows)
        {
            // Because this is an iterator, it runs only when the caller enumerates the result, so
            // the translation lookups and the exception below happen then, not inside Check.
            foreach (var row in rows)
            {
                var id = Convert.ToInt64(row["DBLength_Item_ID"]);
                var quota = Convert.ToInt32(row["DBQuota"]);
                // Size is reported in the same thousand-unit as the quota, and dividing by 1000.0
                // keeps the fraction.
                var size = Convert.ToInt32(row["DBLength_Length"]) / 1000.0;

                // Rows are told apart by item ID: the current user's ID means a personal quota,
                // chosen by DBLength_Key; any other non-zero ID is a team; 0 is the portal-wide
                // row.
                if (id == portal.User.ID)
                {
                    var quotaType = (UserDBQuotaTypes)row["DBLength_Key"];
                    var checkResult = new DBQuoteCheckInfo();
                    switch (quotaType)
                    {
                        case UserDBQuotaTypes.Activities:
                            checkResult.Key = "UserDBQuotaActivitiesOverMax";
                            break;

                        case UserDBQuotaTypes.Documents:
                            checkResult.Key = "UserDBQuotaDocumentsOverMax";
                            break;

                        default:
                            throw new ArgumentOutOfRangeException(nameof(quotaType), $"Invalid user db length type." +
                                $"Allowed are activity and document quotas." +
                                $"Found: {quotaType}");
                    }
                    // The translated text receives the quota as {0} and the size as {1}. The team
                    // and portal branches below follow the same pattern, except that for teams the
                    // team name comes first.
                    checkResult.Message = string.Format(portal.Translation.GetTranslationText(checkResult.Key), quota, size);
                    yield return checkResult;
                }
                else if (id != 0)
                {
                    var teamName = portal.Cache.GetItemTextMedium(id);
                    var checkResult = new DBQuoteCheckInfo()
                    {
                        Key = "TeamDBQuotaActivitiesOverMax"
                    };
                    checkResult.Message = string.Format(portal.Translation.GetTranslationText(checkResult.Key), teamName, quota, size);
                    yield return checkResult;
                }
                else
                {
                    var checkResult = new DBQuoteCheckInfo()
                    {
                        Key = "PortalDBQuoteOverMax"
                    };
                    checkResult.Message = string.Format(portal.Translation.GetTranslationText(checkResult.Key), quota, size);
                    yield return checkResult;
                }
            }
        }
    }

    /// <summary>
    /// Holds the result of one quota check: the translation key that matched and the message
    /// formatted from it.
    /// </summary>
    internal class DBQuoteCheckInfo
    {
        public string Key { get; set; }

        public string Message { get; set; }
    }
}
