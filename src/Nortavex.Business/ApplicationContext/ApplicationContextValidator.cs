/*
 * Checks the running application context each time Validate is called: the session is checked
 * first, then password expiry. A dead session throws before the password is looked at. The expiry
 * check is skipped when the registry flag is off, when the authentication type starts with
 * "Certificates", or when the user's password never expires. The expiry date is the password date
 * plus the configured days (180 when the setting is 0 or less). Inside the warning window (14 days
 * when the setting is 0 or less) the user is prompted to change the password; once it has expired,
 * a change is forced.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using System;
using Nortavex.BW2Client.Extensions;
using Nortavex.Utils;


namespace Nortavex.Business.ApplicationContext
{
    public class ApplicationContextValidator : Nortavex.BW2Client.Extensions.IApplicationContextValidator
    {
        private const int DefaultPasswordExpirationDays = 180;
        private const int DefaultPasswordExpirationWarningDays = 14;
        private ISessionService sessionService;

        public ApplicationContextValidator(ISessionService sessionService)
        {
            this.sessionService = sessionService;
        }

        public virtual void Validate(IInteractive interactive, Portal portal)
        {

            CheckSession(interactive, portal);
            ValidatePasswordExpiration(interactive, portal);
        }


        /// <summary>
        /// The session service decides liveness from the portal's session GUID; a dead session
        /// throws a security exception that aborts Validate.
        /// </summary>
        private void CheckSession(IInteractive interactive, Portal portal)
        {
            if (!sessionService.IsSessionAlive(portal.SessionGuid))
            {
                throw new OblaTec.BW2Global.BW2SecurityException("Terminate user session");
            }
        }

        public virtual  void ValidatePasswordExpiration(IInteractive interactive, Portal portal)
        {
            if (!Constants.Security.Registry.IsPasswordCheckOnExpired.Value)
            {
                return;
            }

            if (!portal.Application.AuthenticationType.IsEmpty() &&
                portal.Application.AuthenticationType.StartsWith("Certificates"))
                return;

            if (Convert.ToBoolean(portal.User.GetPropertyValue("User_DoesPasswordNeverExpire")))
            {
                return;
            }

            int passwordExpiryDays = Constants.Security.Registry.PasswordExpirationDays.Value;

            if (passwordExpiryDays <= 0)
            {
                passwordExpiryDays = DefaultPasswordExpirationDays;
            }

            // Only the date part is used. Example: a password set 170 days ago with 180 expiry
            // days expires in 10 days; with a warning of 14 days, expiry minus 14 is 4 days ago,
            // so the check continues and 10 is shown in the prompt.
            var passwordSetDate = Convert.ToDateTime(portal.User.GetPropertyValue("User_PasswordDate")).Date;
            DateTime passwordExpirationDate = passwordSetDate.AddDays(passwordExpiryDays);

            int passwordWarningDays = Constants.Security.Registry.WarningPasswordExpirationDays.Value;

            if (passwordWarningDays <= 0)
            {
                passwordWarningDays = DefaultPasswordExpirationWarningDays;
            }

            // Returns when today is still before the warning window opens.
            if (passwordExpirationDate.AddDays(-passwordWarningDays) > DateTime.Today)
            {
                // Password expire warning should not be shown in advance.
                return;
            }

            TimeSpan days = (passwordExpirationDate - DateTime.Today);
            int numDaysUntillPasswordExpires = days.Days;

            // Negative means the expiry date has passed; on the expiry day itself the count is 0,
            // which goes to the warning branch.
            if (numDaysUntillPasswordExpires < 0)
            {
                interactive.ShowInformation(new ShowInformationInfo() { Title = "Security", Message = "PasswordExpired" });
                // Any dialog result other than OK throws, so an expired password cannot be kept by
                // closing the dialog.
                if (portal.CreateItem(Constants.Security.Objects.UserChangePassword.Guid).ShowDialog() != BusinessItem.BW2DialogResult.OK)
                {
                    throw new OblaTec.BW2Global.BW2SecurityException("PasswordExpired");
                }
            }
            else
            {
                // Answering No returns without opening the dialog. Otherwise the change dialog
                // opens, and its result is ignored, so the user continues either way.
                if (interactive.Ask(new AskInformationInfo<YesNoResult>()
                { Title = "Security", Message = string.Format(portal.Translation.GetTranslationText("WarningPasswordExpirationText"), numDaysUntillPasswordExpires), ButtonCaptions = new[] { "ChangePassword", "RemindLater" } }) == YesNoResult.No)
                {
                    return;
                }
                portal.CreateItem(Constants.Security.Objects.UserChangePassword.Guid).ShowDialog();
            }
        }
    }
}
