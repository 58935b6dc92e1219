// Stand-in for Windows.Security.Credentials.UI (Windows Hello; no registry serves it): the members the parts call.
using System.Windows.Forms;
using Windows.Foundation;

namespace Windows.Security.Credentials.UI
{
    /// <summary>
    /// Asks the user to confirm with a message box; without a desktop there is no one to ask.
    /// </summary>
    public static class UserConsentVerifier
    {
        public static IAsyncOperation<UserConsentVerificationResult> RequestVerificationAsync(string message)
        {
            return new TaskAsyncOperation<UserConsentVerificationResult>(() =>
            {
                if (!SystemInformation.UserInteractive)
                {
                    return UserConsentVerificationResult.DeviceNotPresent;
                }

                return MessageBox.Show(message, "Windows Hello", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) == DialogResult.OK
                    ? UserConsentVerificationResult.Verified
                    : UserConsentVerificationResult.Canceled;
            });
        }
    }
}
