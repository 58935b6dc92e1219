namespace Nortavex.DigitalSignature
{
    /// <summary>
    /// Digital signing service enables to digitally sign documents (PDF).
    /// </summary>
    public interface IDigitalSigningService
    {
        /// <summary>
        /// Signs given PDF file.
        /// </summary>
        /// <param name="inputFilePath">PDF file path</param>
        /// <param name="outputFilePath">signed PDF file ouptut path</param>
        void SignPDF(string inputFilePath, string outputFilePath);
    }
}
