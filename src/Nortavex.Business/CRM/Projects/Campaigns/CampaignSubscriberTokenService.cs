/*
 * Issues a random token for a campaign subscriber item and stores it with the item id, the item's
 * target type and an expiry date in one transactional script. It then returns a server URL that
 * carries the token.
 */
using System;

using OblaTec.BW2Browser;

using static Nortavex.Business.Constants.VNextIntegration;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Business.CRM.Projects.Campaigns
{
    public class CampaignSubscriberTokenService
    {
        /// <summary>
        /// Tokens expire this many days after creation, counted from local time through
        /// DateTime.Now.
        /// </summary>
        private const int TokenValidityInDays = 7;

        private readonly Portal portal;

        public CampaignSubscriberTokenService(Portal portal)
        {
            this.portal = portal;
        }

        public string CreateUrl(ItemUniqueId targetItemUniqueId)
        {
            var token = Guid.NewGuid();

            using (var db = portal.CreateTransactionalDBScript())
            {
                // Parameters @1 to @4 map in order to the token text, the item id, the target type
                // converted from the item's Boid, and the expiry. The row is executed before the
                // URL is built, so a throw here returns no link.
                db.AddSQL(@"INSERT INTO terpCampaignSubscriberTokens (CampaignSubscriberToken_Guid, CampaignSubscriberToken_Item_ID, CampaignSubscriberToken_SubscriberType, CampaignSubscriberToken_ExpirationDate)
VALUES (@1, @2, @3, @4)", token.ToString(), targetItemUniqueId.Id, (int)targetItemUniqueId.Boid.ConvertRelatedItemToCampaignTargetType(), DateTime.Now.AddDays(TokenValidityInDays));
                db.Execute();
            }

            // The path ends with the Guid's default text, e.g. newsletters/auth/ followed by 36
            // hyphenated hex characters.
            return UrlHelper.Combine(Registry.ServerBaseAddress.Value, $"newsletters/auth/{token}");
        }
    }
}
