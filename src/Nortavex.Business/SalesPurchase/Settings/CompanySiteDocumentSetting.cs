/*
 * A document setting for a company site, returning "CompanySite" as its property-name prefix.
 */
using OblaTec.BW2Browser;
using Nortavex.ObjectModel;

namespace Nortavex.Business.SalesPurchase.Settings
{
    public class CompanySiteDocumentSetting : DocumentSettingBase
    {
        protected override string GetPropertyNamePrefix()
        {
            return "CompanySite";
        }
    }
}
