/*
 * Signs a PDF in three steps around an external signer. The handler prepares the file and returns
 * its digest, the signer turns the digest into a signature, and the handler writes the signed
 * output. The same handler instance carries the prepared document from step 1 to step 3, so all
 * three steps stay inside one using block. The duration of each stage is traced once signing
 * finishes.
 */
using System.Diagnostics;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using Nortavex.DocumentServer.DigitalSignature;

namespace Nortavex.DigitalSignature.ExternalSigner
{
    public class ExternalSigningService : IDigitalSigningService
    {
        private readonly IExternalSigner externalSigner;
        private readonly SignatureData signatureData;
        private static readonly TraceSource trace = new TraceSource("Portal.Documents.DigitalSignature");


        public ExternalSigningService(IExternalSigner externalSigner, SignatureData signatureData)
        {
            this.externalSigner = externalSigner;
            this.signatureData = signatureData;
        }

        public void SignPDF(string inputFilePath, string outputFilePath)
        {
            // The stopwatch is stopped and restarted but never reset, so the logged times are
            // cumulative. With 40 ms of preparation and 200 ms of signing, signTime shows 240 and
            // the last value covers all three stages.
            Stopwatch signatureStopwatch = Stopwatch.StartNew();
            long preparationTime, signTime;

            var signatureData = externalSigner.GetSignerData();

            using (var signatureHandler = new PdfDocumentSignatureHandler())
            {
                //Step 1: Prepare a pdf file for signing
                var pdfDigest = signatureHandler.PreparePdfForSigning(inputFilePath, signatureData, this.signatureData);

                signatureStopwatch.Stop();
                preparationTime = signatureStopwatch.ElapsedMilliseconds;
                signatureStopwatch.Start();
                //Step 2: Create Pkcs7 Signature
                var cAdESSignature = externalSigner.GetSignature(pdfDigest);
                signatureStopwatch.Stop();
                signTime = signatureStopwatch.ElapsedMilliseconds;
                signatureStopwatch.Start();
                //Step 3: Complete pdf file signing using created signature
                signatureHandler.FinishSigning(outputFilePath, cAdESSignature);
            }
            signatureStopwatch.Stop();

            trace.Information($"Signed [{inputFilePath}]: Prepared / created signature / finished in [{preparationTime}] / [{signTime}] / [{signatureStopwatch.ElapsedMilliseconds}] ms");
        }
    }
}
