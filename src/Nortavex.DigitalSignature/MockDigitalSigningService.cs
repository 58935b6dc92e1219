/*
 * Stands in for a real signer by copying the input PDF unchanged to the output path, overwriting
 * any existing file.
 */
using System.Diagnostics;
using System.IO;
using Nortavex.Diagnostics;

namespace Nortavex.DigitalSignature
{
    public class MockDigitalSigningService : IDigitalSigningService
    {
        public static TraceSource ts;

        public void SignPDF(string inputFilePath, string outputFilePath)
        {
            File.Copy(inputFilePath, outputFilePath, overwrite: true);
        }
    }
}
