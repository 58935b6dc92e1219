/*
 * Finds the team mailbox to send a sales or purchase document from. It loads the document settings
 * for the document's object type, account, company and site, then takes the delivery email account
 * from them. It returns that account's team id and address, or (0, null) when no team sender
 * applies.
 */
using System;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BusinessSuite.SalesPurchaseBase.Documents;
using static Nortavex.Business.Constants.Organization;

namespace Nortavex.Business.SalesPurchase.ItemEmails
{
    public class EmailSenderTeam
    {
        private readonly Portal portal;

        public EmailSenderTeam(Portal portal)
        {
            this.portal = portal;
        }

        public async Task<(long teamId, string from)> GetSenderTeamEmail(DocumentBase item)
        {
            var documentSettingsLoader = new DocumentSettingsLoader(portal);
            var documentSetting = await documentSettingsLoader.LoadAsync(item.UniqueId.Boid, item.AccountId,
                item.CompanyId, item.CompanySiteId);
            var senderEmailId = documentSetting.DeliveryEmailAccountId;
            if (senderEmailId != 0)
            {
                var senderEmail = portal.Cache.GetItemText(senderEmailId, "[{EmailAccount_Email}]");
                if (!string.IsNullOrEmpty(senderEmail))
                {
                    var senderTeamId = portal.Cache.GetItemID(senderEmailId, "[{EmailAccount_Item_ID}]");
                    // An email account whose owner is not a team throws instead of falling back to
                    // (0, null).
                    if (portal.GetItemBOID(senderTeamId) != Constants.Organization.Objects.Team.Id)
                    {
                        throw new InvalidOperationException($"Sender email [{senderEmail}] should be a team email");
                    }

                    // Service users may send from any team account. Other users may send only from
                    // teams they belong to; otherwise the result is (0, null).
                    if (portal.User.IsServiceUser || portal.User.IsTeamMember(senderTeamId))
                    {
                        return (senderTeamId, senderEmail);
                    }
                }
            }

            return (0, null);
        }
    }
}
