/*
 * Declares setting a business item's email relations from an email address.
 */
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.EmailAccountInfos
{
    public interface IEmailRelationService
    {
        void SetEmailRelations(BusinessItem bi, string emailAddress);
    }
}
