/*
 * Obtains an eBilling username and password for one company and provider by showing a login dialog
 * item the first time GetCredentials is called. It keeps them as read-only SecureString values.
 * Later calls return the kept values without asking again, so the dialog appears once per instance
 * unless the user cancels.
 */
using System;
using System.Collections.Generic;
using System.Security;
using Nortavex.Connectivity.eBilling;

namespace Nortavex.Business.eBilling
{
    [Obsolete("CR 41494")]
    internal class PrimeCredentialsProvider : ICredentialsProvider
    {
        private SecureString username;
        private SecureString password;
        private Int64        m_companyID;
        private Int64        m_providerID;

        public PrimeCredentialsProvider(Int64 CompanyID, Int64 ProviderID)
        {
            this.username = null;
            this.password = null;
            this.m_companyID = CompanyID;
            this.m_providerID = ProviderID;
        }

        public Dictionary<string, object> GetCredentials()
        {
            // Both fields stay null until a dialog ends with OK, so a cancelled attempt leads to a
            // new dialog on the next call.
            if (this.username == null || this.password == null)
            {
                OblaTec.BW2Browser.BusinessObjects.BusinessItem bi = OblaTec.BW2Browser.Portal.CurrentInstance.CreateItem(
                    "13a31cc6-ba0b-49ba-95f5-7a07f228a5f9", false);
                bi.Properties["EBillServiceLoginForm_Company_ID"].Value = m_companyID;
                bi.Properties["EBillServiceLoginForm_EBillProvider_Dimension_ID"].Value = m_providerID;
                var result = bi.ShowDialog();

                if (result == OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK)
                {
                    var username = (string)bi.Properties["EBillServiceLoginForm_Username"].Value;
                    var password = (string)bi.Properties["EBillServiceLoginForm_Password"].Value;

                    this.username = new SecureString();
                    this.password = new SecureString();

                    foreach (char c in username)
                        this.username.AppendChar(c);

                    this.username.MakeReadOnly();

                    foreach (char c in password)
                        this.password.AppendChar(c);

                    this.password.MakeReadOnly();
                }
                // The item is closed whatever the result. Only Cancel returns null; any other
                // non-OK result falls through and returns a dictionary whose two values are null.
                bi.Close();
                if (result == OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.Cancel)
                {
                    return null;
                }
            }

            return new Dictionary<string, object> { { "username", this.username }, { "password", this.password } };
        }
    }
}
