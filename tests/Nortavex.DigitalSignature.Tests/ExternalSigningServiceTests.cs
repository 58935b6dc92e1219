/*
 * Signs a one-page PDF with a freshly made self-signed certificate through ExternalSigningService
 * and TestCertificateSigner. It then checks the signature dictionary entries and verifies the
 * embedded CMS against the byte ranges it covers. A second test checks that the mock service
 * copies the input unchanged. Each test instance makes its own temporary folder and switches the
 * working directory to it, and Dispose restores the directory and deletes the folder.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using Nortavex.DigitalSignature.ExternalSigner;
using Nortavex.DocumentServer.DigitalSignature;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Cms;
using ContentInfo = Org.BouncyCastle.Asn1.Cms.ContentInfo;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;
using Xunit;
using X509Name = Org.BouncyCastle.Asn1.X509.X509Name;

namespace Nortavex.DigitalSignature.Tests
{
	public class ExternalSigningServiceTests : IDisposable
	{
		/// <summary>
		/// A unique folder per test instance, so tests never share files.
		/// </summary>
		private readonly string folder = Path.Combine(Path.GetTempPath(), "signature-tests-" + Guid.NewGuid().ToString("N"));
		/// <summary>
		/// Kept so Dispose can put the process working directory back.
		/// </summary>
		private readonly string previousDirectory = Environment.CurrentDirectory;

		public ExternalSigningServiceTests()
		{
			Directory.CreateDirectory(folder);
			// The test certificate signer reads test.pfx from the working directory.
			Environment.CurrentDirectory = folder;
		}

		[Fact]
		public void Test_certificate_signs_the_pdf_with_a_valid_signature_and_the_configured_signer_data()
		{
			// Writes test.pfx into the working folder and returns the certificate later used for
			// verification.
			var certificate = WriteTestPfx();
			string input = Path.Combine(folder, "in.pdf"), output = Path.Combine(folder, "out.pdf");
			using (var document = new PdfDocument())
			{
				document.AddPage();
				document.Save(input);
			}
			// ContactInfo is null so the test can check that the key is left out of the signature
			// dictionary.
			var signatureData = new SignatureData { Name = "Anna Muster", Reason = "Contract", Location = "Bern", ContactInfo = null };

			new ExternalSigningService(new TestCertificateSigner(), signatureData).SignPDF(input, output);

			byte[] bytes = File.ReadAllBytes(output);
			using (var document = PdfReader.Open(output, PdfDocumentOpenMode.ReadOnly))
			{
				// Reads the /V dictionary of the first form field in the AcroForm.
				var value = document.Internals.Catalog.Elements.GetDictionary("/AcroForm").Elements.GetArray("/Fields").Elements.GetDictionary(0).Elements.GetDictionary("/V");
				Assert.Equal("/adbe.pkcs7.detached", value.Elements.GetName("/SubFilter"));
				Assert.Equal("Anna Muster", value.Elements.GetString("/Name"));
				Assert.Equal("Contract", value.Elements.GetString("/Reason"));
				Assert.Equal("Bern", value.Elements.GetString("/Location"));
				Assert.False(value.Elements.ContainsKey("/ContactInfo"));

				var range = value.Elements.GetArray("/ByteRange");
				// The byte range is first offset, first length, second offset, second length. With
				// the first offset 0, the first length is where the gap starts, for example [0,
				// 1000, 9002, 500] signs bytes 0 to 999 and 9002 to 9501.
				int gapStart = range.Elements.GetInteger(1), gapEnd = range.Elements.GetInteger(2);
				var signed = bytes.Take(gapStart).Concat(bytes.Skip(gapEnd).Take(range.Elements.GetInteger(3))).ToArray();
				// The reserved space holds the DER signature followed by zero padding.
				string hex = Encoding.ASCII.GetString(bytes, gapStart + 1, gapEnd - gapStart - 2);
				ContentInfo contentInfo;
				// ReadObject decodes only the first DER object, so the trailing zero padding is
				// ignored.
				using (var asn1 = new Asn1InputStream(Hex(hex)))
					contentInfo = ContentInfo.GetInstance(asn1.ReadObject());
				// Treats the signed byte ranges as the detached content, so Verify checks the
				// signature against exactly those bytes.
				var cms = new CmsSignedData(new CmsProcessableByteArray(signed), contentInfo);
				var signer = cms.GetSignerInfos().GetSigners().Single();
				Assert.True(signer.Verify(certificate));
			}
		}

		[Fact]
		public void Mock_service_copies_the_file_unsigned()
		{
			string input = Path.Combine(folder, "in.pdf"), output = Path.Combine(folder, "out.pdf");
			File.WriteAllBytes(input, new byte[] { 1, 2, 3 });
			// The output is filled with other bytes first, so the test shows that it is
			// overwritten.
			File.WriteAllBytes(output, new byte[] { 9 });

			new MockDigitalSigningService().SignPDF(input, output);

			Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(output));
		}

		/// <summary>
		/// Makes a 2048-bit RSA key and a self-signed certificate valid from one day ago for a
		/// year, stores both as one key entry in a PKCS#12 file named test.pfx, and returns the
		/// certificate.
		/// </summary>
		private X509Certificate WriteTestPfx()
		{
			var keyGenerator = new RsaKeyPairGenerator();
			keyGenerator.Init(new KeyGenerationParameters(new SecureRandom(), 2048));
			AsymmetricCipherKeyPair key = keyGenerator.GenerateKeyPair();
			var generator = new X509V3CertificateGenerator();
			generator.SetSerialNumber(BigInteger.ValueOf(DateTime.UtcNow.Ticks));
			generator.SetSubjectDN(new X509Name("CN=Test Signer"));
			generator.SetIssuerDN(new X509Name("CN=Test Signer"));
			generator.SetNotBefore(DateTime.UtcNow.AddDays(-1));
			generator.SetNotAfter(DateTime.UtcNow.AddYears(1));
			generator.SetPublicKey(key.Public);
			var certificate = generator.Generate(new Asn1SignatureFactory("SHA256WITHRSA", key.Private));

			var store = new Pkcs12StoreBuilder().Build();
			var entry = new X509CertificateEntry(certificate);
			store.SetKeyEntry("signer", new AsymmetricKeyEntry(key.Private), new[] { entry });
			using (var stream = File.Create(Path.Combine(folder, "test.pfx")))
				store.Save(stream, "1234".ToCharArray(), new SecureRandom());
			return certificate;
		}

		/// <summary>
		/// Turns each pair of hex digits into one byte; an odd trailing digit is dropped.
		/// </summary>
		private static byte[] Hex(string hex)
		{
			var bytes = new byte[hex.Length / 2];
			for (int i = 0; i < bytes.Length; i++)
				bytes[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
			return bytes;
		}

		/// <summary>
		/// Restores the working directory before deleting the folder. An IOException on delete is
		/// swallowed so cleanup never fails the test.
		/// </summary>
		public void Dispose()
		{
			Environment.CurrentDirectory = previousDirectory;
			try { Directory.Delete(folder, true); } catch (IOException) { }
		}
	}
}
