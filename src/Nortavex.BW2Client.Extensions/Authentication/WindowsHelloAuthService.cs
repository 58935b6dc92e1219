/*
 * Links Windows Hello key credentials to portal users. Registration creates a key named after the
 * current user and stores its public key in tbw2UserPasskeys with this machine's name, and
 * unregistering deletes those rows. GetWindowsHelloCredential opens the key, fetches a base64
 * challenge through WindowsHelloAuthenticationMessage, has Windows Hello sign it and returns the
 * signature with the public key. Each call that may show a Windows Hello prompt is followed by
 * SetFocusOnVerifyCredentialProcess, which blocks while the prompt is pending, and only then is
 * the operation awaited.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using System;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices.WindowsRuntime;
using System.Threading;
using System.Threading.Tasks;
using Windows.Foundation;
using Windows.Security.Credentials;
using Windows.Security.Credentials.UI;
using Windows.Security.Cryptography;
using Windows.Storage.Streams;
using Interaction = Microsoft.VisualBasic.Interaction;

namespace Nortavex.BW2Client.Extensions.Authentication
{
    public class WindowsHelloAuthService : IWindowsHelloAuthService
    {
        private readonly Portal portal;

        public WindowsHelloAuthService(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Checks platform support first, so a machine without Windows Hello fails with
        /// NotSupportedException before any prompt appears; the public key buffer is copied to a
        /// byte array for storage.
        /// </summary>
        public async Task RegisterWindowsHelloAsync()
        {
            if (!await KeyCredentialManager.IsSupportedAsync())
            {
                throw new NotSupportedException("The Windows Hello service is not configured on computer");
            }

            var credential = await CreatePassportKeyCredentialAsync(portal.User.Name);
            var publicKeyCredential = credential.RetrievePublicKey() ?? throw new Exception("Unable to register Windows Hello");

            this.SavePublicKey(portal.User.ID, publicKeyCredential.ToArray(), Environment.MachineName);
        }

        /// <summary>
        /// Removing another user's passkeys needs a SaaS administrator and deletes that user's rows
        /// for every machine, while removing one's own deletes only this machine's row. The
        /// permission check throws before Execute, so nothing is deleted.
        /// </summary>
        public void UnRegisterWindowsHello(long userId)
        {
            using (var script = portal.CreateTransactionalDBScript())
            {
                if (userId != portal.User.ID)
                {
                    if (portal.User.IsPortalSaaSAdministrator)
                    {
                        script.AddSQL("DELETE FROM tbw2UserPasskeys WHERE UserPasskey_User_ID = @1", userId);
                    }
                    else
                    {
                        throw new InvalidOperationException("No deactivate permission");
                    }
                }
                else
                {
                    script.AddSQL("DELETE FROM tbw2UserPasskeys WHERE UserPasskey_User_ID = @1 AND UserPasskey_ComputerName = @2", userId, Environment.MachineName);
                }
                
                script.Execute();
            }
        }

        /// <summary>
        /// Needs a key credential created earlier under the same user name on this machine; every
        /// failing step throws, so a returned value always holds a signature over the challenge the
        /// server just issued.
        /// </summary>
        public async Task<WindowsHelloCredential> GetWindowsHelloCredential(string userName)
        {
            var userPasskey = KeyCredentialManager.OpenAsync(userName);
            var openKeyCredentialResult = await userPasskey;

            if (openKeyCredentialResult.Status != KeyCredentialStatus.Success)
            {
                throw new Exception("Something went wrong. Please try again");
            }

            var userKeyCredential = openKeyCredentialResult.Credential;

            // Retrieve challenge
            var windowsHelloAuthentication = new WindowsHelloAuthenticationMessage(this.portal, userName, Environment.MachineName);

            // Any transport error is rethrown as a plain Exception that keeps only the original
            // message text.
            try
            {
                windowsHelloAuthentication.Request();
            }
            catch (Exception ex)
            {
                throw new Exception("Failed to create a login challenge. Error:" + ex.Message);
            }

            var challenge = windowsHelloAuthentication.Challenge;
            var publicKeyBuffer = userKeyCredential.RetrievePublicKey().ToArray();

            // The message leaves Challenge unset when the server answers with an empty string,
            // which is caught here.
            if (string.IsNullOrEmpty(challenge))
            {
                throw new Exception("The server could not return the challenge . Please try again");
            }

            // The challenge arrives as base64 text and is decoded to raw bytes for signing; the
            // signature is encoded back to base64 below.
            var challengeBuffer = CryptographicBuffer.DecodeFromBase64String(challenge);

            // The signing prompt starts as soon as the operation is created, so focusing runs
            // before the await.
            IAsyncOperation<KeyCredentialOperationResult> signTask = userKeyCredential.RequestSignAsync(challengeBuffer);
            SetFocusOnVerifyCredentialProcess(signTask);

            var result = await signTask;

            if (result.Status != KeyCredentialStatus.Success)
            {
                throw new Exception("Failed to log in via WindowsHello");
            }

            var signatureBuffer = result.Result;

            return new WindowsHelloCredential
            {
                UserName = userName,
                ComputerName = Environment.MachineName,
                SignatureBuffer = CryptographicBuffer.EncodeToBase64String(signatureBuffer),
                PublicKey = publicKeyBuffer
            };
        }

        /// <summary>
        /// Returns the registration and last-login dates from the first row for this user and
        /// machine, or null when no passkey is registered here.
        /// </summary>
        public (DateTime, DateTime)? GetCreationAndLastUsedDates(long userId)
        {
            var windowsHelloCredentialTable = portal.GetTableNoCacheUpdate($"SELECT UserPasskey_RegistrationDate, UserPasskey_LastLoginDate FROM tbw2UserPasskeys WHERE UserPasskey_User_ID = {userId} AND UserPasskey_ComputerName = {BW2GlobalModule.CDBStr(Environment.MachineName)}");

            if (windowsHelloCredentialTable.RowCount > 0)
            {
                return (windowsHelloCredentialTable.GetValueAsDateTime(0, "UserPasskey_RegistrationDate"), windowsHelloCredentialTable.GetValueAsDateTime(0, "UserPasskey_LastLoginDate"));
            }

            return null;
        }

        private async Task<KeyCredential> CreatePassportKeyCredentialAsync(string userName)
        {
            // FailIfExists makes Windows report an existing key instead of replacing it; that
            // status is then checked against the database to tell a real duplicate from a key that
            // exists only in Windows.
            var keyCredentialOp = KeyCredentialManager.RequestCreateAsync(userName, KeyCredentialCreationOption.FailIfExists);
            SetFocusOnVerifyCredentialProcess(keyCredentialOp);

            var keyCredentialRetrievalResult = await keyCredentialOp;

            if (keyCredentialRetrievalResult.Status == KeyCredentialStatus.Success)
            {
                return keyCredentialRetrievalResult.Credential;
            }

            if (keyCredentialRetrievalResult.Status == KeyCredentialStatus.CredentialAlreadyExists)
            {
                // A non-null result means this user already has a row for this machine, so
                // registration is refused.
                var credentialOwnerTable = portal.GetSQLValue($"SELECT UserPasskey_ID FROM tbw2UserPasskeys WHERE UserPasskey_User_ID = {portal.User.ID} AND UserPasskey_ComputerName = {BW2GlobalModule.CDBStr(Environment.MachineName)}");

                if (credentialOwnerTable != null)
                {
                    throw new Exception("The Windows Hello already registered. Status:" + keyCredentialRetrievalResult.Status);
                }

                // When Windows holds a key but the database has no row, the user confirms through
                // Windows Hello, and the existing key is reopened and returned so its public key
                // is stored again.
                var message = string.Format(portal.Translation.GetTranslationText("AppInfoOnPasskeySave"), userName);

                IAsyncOperation<UserConsentVerificationResult> credentialOp = UserConsentVerifier.RequestVerificationAsync(message);
                SetFocusOnVerifyCredentialProcess(credentialOp);

                UserConsentVerificationResult credentialResult = await credentialOp;

                if (!credentialResult.Equals(UserConsentVerificationResult.Verified))
                {
                    throw new Exception("Error verifying Windows hello credentials. Status:" + keyCredentialRetrievalResult.Status);
                }

                var userPasskey = KeyCredentialManager.OpenAsync(userName);
                var retrieveKeyCredentialResult = await userPasskey;
                return retrieveKeyCredentialResult.Credential;
            }

            if (keyCredentialRetrievalResult.Status == KeyCredentialStatus.NotFound)
            {
                throw new Exception("The Windows Hello service is not configured on computer. Status: " + keyCredentialRetrievalResult.Status);
            }

            if (keyCredentialRetrievalResult.Status == KeyCredentialStatus.UnknownError)
            {
                throw new Exception("The key credential could not be created. Please try again. Status: " + keyCredentialRetrievalResult.Status);
            }

            if (keyCredentialRetrievalResult.Status == KeyCredentialStatus.SecurityDeviceLocked)
            {
                throw new Exception("The key credential could not be created. The security device was locked. Status: " + keyCredentialRetrievalResult.Status);
            }

            // Any other status, such as the user cancelling the prompt, ends here with null.
            return null;
        }

        /// <summary>
        /// Inserts one row with no expiration date; the registration date comes from the database
        /// server's clock through GETDATE, and the last-login date is not set here.
        /// </summary>
        private void SavePublicKey(long userID, byte[] publicKey, string computerName)
        {
            using (var script = portal.CreateTransactionalDBScript())
            {
                script.AddSQL("INSERT INTO tbw2UserPasskeys (UserPasskey_User_ID, UserPasskey_PublicKey, UserPasskey_ComputerName, UserPasskey_ExpirationDate, UserPasskey_RegistrationDate)\r\nVALUES (@1,  @2, @3, NULL, GETDATE())", userID, publicKey, computerName);
                script.Execute();
            }
        }

        /// <summary>
        /// Blocks the caller for up to about a minute, bringing the Windows credential prompt to
        /// the front every 300 ms until the operation leaves the Started state.
        /// </summary>
        private void SetFocusOnVerifyCredentialProcess(IAsyncInfo asyncAction)
        {
            //Signature form needs to appear above all
            // so we scan through all the process and set focus on signature form
            Thread.Sleep(200);
            var until = DateTime.Now.AddMinutes(1);
            // The broker process is looked up once, after the 200 ms pause; if it is not running
            // yet, process stays null and the loop only waits for the operation to finish or the
            // minute to pass.
            var process = Process.GetProcesses().SingleOrDefault(c => c.ProcessName == "CredentialUIBroker");
            while (until > DateTime.Now && asyncAction.Status == AsyncStatus.Started)
            {
                Thread.Sleep(300);

                if (process != null)
                {
                    // Activation errors are ignored, so a failed focus attempt never ends the wait
                    // loop.
                    try
                    {
                        //give focus to the form 
                        Interaction.AppActivate(process.MainWindowTitle);
                    }
                    catch { }
                }
            }
        }
    }
}
