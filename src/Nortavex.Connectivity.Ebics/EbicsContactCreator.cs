/*
 * Builds an EBICS contact from caller-supplied settings and returns it serialized as text.
 * CreateContact first writes a password-protected key file into the temporary directory. It then
 * checks that HostId, UserId and PartnerId each have 1 to 35 characters, that the URL is HTTPS,
 * and that the security codes are among those the chosen version supports. Next it fills the
 * contact, switches its medium to a void medium that keeps the key file name as its ID, and saves
 * it through a memory stream. SecureStringToString supplies the plain password the key file needs.
 */
using System;
using System.IO;
using System.Security;
using System.Security.Cryptography.X509Certificates;
using System.Runtime.InteropServices;

using Subsembly.EBICS;
using Subsembly.Crypto;

namespace Nortavex.Connectivity.Ebics
{
    /// <summary>
    /// Plain settings bag read once by CreateContact; nothing here is validated until that method
    /// runs.
    /// </summary>
    public class EbicsContactCreatorParams
    {
        public string ContactName;
        public string TemporaryFilesDirectoryPath;
        public string Filename;
        public SecureString Password;
        public string HostId;
        public string UriString;
        public string UserId;
        public string PartnerId;
        public PrimeEbicsVersion EbicsVersion;
        public PrimeEbicsSecurityCode AuthenticationVersion;
        public PrimeEbicsSecurityCode EncryptionVersion;
        public PrimeEbicsSecurityCode SignatureVersion;
    }

    internal static class EbicsContactUtils
    {
        public static string CreateContact(EbicsContactCreatorParams contactParams)
        {
            // These casts keep the numeric value, so each Prime enum member must carry the same
            // number as its library counterpart or the wrong version or code is used.
            var version = (EbicsVersion)contactParams.EbicsVersion;
            var authenticationVersion = (EbicsSecurityCode)contactParams.AuthenticationVersion;
            var encryptionVersion = (EbicsSecurityCode)contactParams.EncryptionVersion;
            var signatureVersion = (EbicsSecurityCode)contactParams.SignatureVersion;

            var contact = new EbicsContact(version);
            if (!Directory.Exists(contactParams.TemporaryFilesDirectoryPath))
                Directory.CreateDirectory(contactParams.TemporaryFilesDirectoryPath);
            // Filename serves both as the key file's name inside the directory and as the
            // contact's security-medium ID.
            var tempFilePath = Path.Combine(contactParams.TemporaryFilesDirectoryPath, contactParams.Filename);
            IEbicsSecurityMedium securityMedium = new EbicsSecurityMediumFileSMB();
            contact.SecurityMediumType = EbicsSecurityMediumType.SMFileSMB;
            contact.SecurityMediumID = contactParams.Filename;
            contact.SecurityMediumClassName = securityMedium.GetType().FullName;
            // The key file is written before any parameter is validated, so a HostId, URL, ID or
            // code rejected below still leaves the file in the directory.
            if (!securityMedium.Create(tempFilePath, SecureStringToString(contactParams.Password)))
                throw new Exception($"EbicsWizard_CreateKeyFileFailed {contact.SecurityMediumID}");
            securityMedium.Release();

            // PROPERTY Contact.HostID;
            if (contactParams.HostId == string.Empty || contactParams.HostId.Length > 35)
                throw new ArgumentException("EbicsWizardHostInfo_BadHostID");
            // PROPERTY Contact.HostURL;
            Uri uri = null;
            // A malformed or relative string raises UriFormatException, which is swallowed so uri
            // stays null and the next check reports it; an address with scheme http parses but
            // fails the scheme test.
            try { uri = new Uri(contactParams.UriString); } catch (UriFormatException) { }
            if (uri == null || uri.Scheme != Uri.UriSchemeHttps)
                throw new ArgumentException("EbicsWizardHostInfo_BadURL");
            // PROPERTY Contact.UserID;
            if (contactParams.UserId == string.Empty || contactParams.UserId.Length > 35)
                throw new ArgumentException("EbicsWizardUserInfo_BadUserID");
            // PROPERTY Contact.PartnerID;
            if (contactParams.PartnerId == string.Empty || contactParams.PartnerId.Length > 35)
                throw new ArgumentException("EbicsWizardUserInfo_BadPartnerID");

            // security codes
            // validate version, authentication, signer and encryption
            var codes = EbicsVersionConverter.GetSupportedSecurityCodes(version);
            // Each check passes only if the requested code shares at least one bit with both the
            // version's supported codes and the fixed mask for that key kind; a code with no bit
            // inside the mask gives zero and is rejected.
            if (((int)codes & 0x300 & (int)authenticationVersion) == 0)
                throw new ArgumentException("Unsupported authenticationVersion");
            if (((int)codes & 0x30000 & (int)encryptionVersion) == 0)
                throw new ArgumentException("Unsupported encryptionVersion");
            if (((int)codes & 0x7 & (int)signatureVersion) == 0)
                throw new ArgumentException("Unsupported signatureVersion");

            // populate Contact and persist it
            contact.BeginUpdate();
            contact.ContactName = contactParams.ContactName;
            contact.HostID = contactParams.HostId;
            // The raw string is stored rather than the parsed Uri, so the saved URL is exactly
            // what the caller passed.
            contact.HostURL = contactParams.UriString;
            contact.Version = version;
            contact.AuthenticationVersion = authenticationVersion;
            contact.EncryptionVersion = encryptionVersion;
            contact.SignatureVersion = signatureVersion;
            contact.UserID = contactParams.UserId;
            contact.PartnerID = contactParams.PartnerId;
            contact.EndUpdate();
            // replace contact security medium - from our local to EbicsSecurityMediumVoid
            ReplaceContactSecurityMedium(contact);

            // save contact to the XML and return it we use MemoryStream to prevent save contact twice
            using (var contactStream = new MemoryStream())
            {
                // Saving happens after ReplaceContactSecurityMedium, so the contact at this point
                // carries the SMVoid medium type and class name.
                contact.Save(contactStream, version);
                // Writing leaves the position at the end of the stream; without the reset
                // ReadToEnd would return an empty string.
                contactStream.Position = 0;

                // Disposing the reader also closes the memory stream, and the outer using then
                // disposes it again, which MemoryStream tolerates.
                using (var streamReader = new StreamReader(contactStream))
                {
                    return streamReader.ReadToEnd();
                }
            }
        }

        /// <summary>
        /// Copies the secure string into an unmanaged Unicode buffer, reads that into an ordinary
        /// managed string, and zeroes and frees the buffer in finally even if reading throws; the
        /// returned string itself stays in managed memory.
        /// </summary>
        public static string SecureStringToString(SecureString value)
        {
            IntPtr valuePtr = IntPtr.Zero;
            try
            {
                valuePtr = Marshal.SecureStringToGlobalAllocUnicode(value);
                return Marshal.PtrToStringUni(valuePtr);
            }
            finally
            {
                Marshal.ZeroFreeGlobalAllocUnicode(valuePtr);
            }
        }

        #region Private Methods

        /// <summary>
        /// Keeps the key file name as SecurityMediumID while switching type and class name to the
        /// void medium; Create receives that ID as both medium ID and password, and a false result
        /// throws with the ID in the message.
        /// </summary>
        private static void ReplaceContactSecurityMedium(EbicsContact aContact)
        {
            var fileMedium = aContact.SecurityMediumID;
            var medium = new EbicsSecurityMediumVoid(aContact);
            aContact.SecurityMediumType = EbicsSecurityMediumType.SMVoid;
            aContact.SecurityMediumID = fileMedium;
            aContact.SecurityMediumClassName = medium.GetType().FullName;
            if (!medium.Create(aContact.SecurityMediumID, aContact.SecurityMediumID))
                throw new Exception($"EbicsWizard_CreateEbicsSecurityMediumVoidFailed {aContact.SecurityMediumID}");
        }

        #endregion
    }
}
