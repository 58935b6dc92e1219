/*
 * Declares switching an account, an account contact or a personnel entry active or inactive as a
 * campaign target, inside a caller's DBScript.
 */
using OblaTec.BW2Browser.Database;

namespace Nortavex.Business.CRM.Projects.Campaigns
{
    public interface ICampaignTargetActivationService
    {
        void SetAccountActive(DBScript dbs, long accountId, bool isActive);
        void SetAccountContactActive(DBScript dbs, long accountContactId, bool isActive);
        void SetPersonnelActive(DBScript dbs, long personnelId, bool isActive);
    }
}
