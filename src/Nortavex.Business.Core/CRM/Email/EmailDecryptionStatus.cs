namespace Nortavex.Business.CRM.Email
{
    /// <summary>
    /// Starting numbers for these statuses is under 64 as we are going to use the second byte in the MCM_mail table
    /// </summary>
    public enum EmailDecryptionStatus:byte
    {
        /// <summary>
        /// Kept below 64 so that the value fits into the part of the byte given to it in the mail
        /// table.
        /// </summary>
        None = 0,
        CanNotDecrypt = 1,
        Decrypted = 2,
        DecryptedInvalidCertificate = 3
    }
}
