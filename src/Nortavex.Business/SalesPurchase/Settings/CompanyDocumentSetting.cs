/*
 * A document setting for a company, returning "Company" as its property-name prefix.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.ObjectModel;

namespace Nortavex.Business.SalesPurchase.Settings
{
    public class CompanyDocumentSetting : DocumentSettingBase
    {
        protected override string GetPropertyNamePrefix()
        {
            return "Company";
        }
    }
}
