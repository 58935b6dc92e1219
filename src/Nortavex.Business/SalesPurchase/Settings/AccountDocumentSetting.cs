/*
 * A document setting tied to an account. It supplies the "Account" prefix and re-evaluates the
 * payment part report state whenever its account id changes.
 */
using OblaTec.BW2Browser;
using Nortavex.ObjectModel;

namespace Nortavex.Business.SalesPurchase.Settings
{
    public class AccountDocumentSetting : DocumentSettingBase
    {
        protected override string GetPropertyNamePrefix()
        {
            return "Account";
        }

        protected override void OnPropertyChanged(OblaTec.BW2Browser.BusinessObjects.BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);
            if (sender.Name.Equals("AccountDocumentSetting_Account_ID"))
            {
                SetPaymentPartReportPropertyState();
            }
        }

        /// <summary>
        /// A parent that has the property decides directly: true when its no-report flag is false.
        /// Without one, account id 0 gives false. Any other id reads the flag from terpAccounts and
        /// negates it, so a stored 1 gives false.
        /// </summary>
        protected override bool ParentAllowsPaymentPartReport()
        {
            return Parent != null && Parent.Properties.Exists("Account_Sales_DepSlip_NoReport") ?
                !Parent.Properties["Account_Sales_DepSlip_NoReport"].ValueAsBoolean :
                Properties["AccountDocumentSetting_Account_ID"].ValueAsInt64 == 0 ? false :
                !System.Convert.ToBoolean(Portal.GetSQLValue("SELECT Account_Sales_DepSlip_NoReport FROM terpAccounts WHERE Account_ID = " +
                        Properties["AccountDocumentSetting_Account_ID"].ValueAsInt64));
        }
    }
}
