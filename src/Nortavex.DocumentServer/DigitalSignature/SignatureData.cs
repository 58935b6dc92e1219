namespace Nortavex.DocumentServer.DigitalSignature
{
    /// <summary>
    /// Values are copied onto the signature in PreparePdfForSigning; null leaves that entry unset.
    /// </summary>
    public class SignatureData
    {
        /// <summary>
        /// Gets or sets the name of the signer.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the reason for signing the document.
        /// </summary>
        public string Reason { get; set; }

        /// <summary>
        /// Gets or sets the location of where the document has been signed.
        /// </summary>
        public string Location { get; set; }

        /// <summary>
        /// Gets or sets the signer contact information.
        /// </summary>
        public string ContactInfo { get; set; }
    }
}
