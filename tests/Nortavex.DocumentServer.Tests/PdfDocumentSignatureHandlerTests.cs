/*
 * Covers the two-step flow of PdfDocumentSignatureHandler. PreparePdfForSigning returns a hash,
 * and a CMS made over that hash is handed to FinishSigning on the same handler instance, which
 * writes the signed file. The tests check the signature dictionary, the byte-range digest, the
 * embedded signature hex and the DSS certificate and CRL streams. They also check the error raised
 * when the signer's issuer certificate is absent from the signature. Keys, certificates, a
 * detached CMS with a fixed message digest and a one-file HTTP server are built locally for this.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using Nortavex.DocumentServer.DigitalSignature;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Asn1.Pkcs;
using X509Name = Org.BouncyCastle.Asn1.X509.X509Name;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Utilities.Collections;
using Org.BouncyCastle.X509;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;
using Xunit;
using Attribute = Org.BouncyCastle.Asn1.Cms.Attribute;

namespace Nortavex.DocumentServer.Tests
{
	public class PdfDocumentSignatureHandlerTests
	{
		/// <summary>
		/// Shared by every test as the signer data passed to PreparePdfForSigning.
		/// </summary>
		private static readonly SignatureData Signer = new SignatureData { Name = "Anna Muster", Reason = "Invoice", Location = "Bern", ContactInfo = "anna@example.org" };

		[Fact]
		public void Signed_document_holds_the_signature_over_the_prepared_hash_and_its_certificate_in_the_DSS()
		{
			using (var files = new TestFiles())
			{
				var key = NewKey();
				var certificate = NewCertificate("CN=Anna Muster", "CN=Anna Muster", key.Public, key.Private);
				string input = OnePagePdf(files), output = files.PathOf("signed.pdf");
				byte[] signature;

				// FinishSigning takes only the output path and signature, so it must run on the
				// handler that prepared the hash.
				using (var handler = new PdfDocumentSignatureHandler())
				{
					var hash = handler.PreparePdfForSigning(input, new ExternalSignerData(ExternalSignatureType.Pkcs7, 8000, null, null), Signer);
					// The self-signed certificate goes into the CMS, so the handler can find the
					// signer's certificate there.
					signature = SignHash(hash, key.Private, certificate);
					handler.FinishSigning(output, signature);

					var bytes = File.ReadAllBytes(output);
					using (var document = PdfReader.Open(output, PdfDocumentOpenMode.ReadOnly))
					{
						var field = document.Internals.Catalog.Elements.GetDictionary("/AcroForm").Elements.GetArray("/Fields").Elements.GetDictionary(0);
						var value = field.Elements.GetDictionary("/V");
						Assert.Equal("Anna Muster", value.Elements.GetString("/Name"));
						Assert.Equal("Bern", value.Elements.GetString("/Location"));

						// The digest of the bytes that the signature covers is still the hash that
						// was signed, after the DSS was added.
						var range = value.Elements.GetArray("/ByteRange");
						int gapStart = range.Elements.GetInteger(1), gapEnd = range.Elements.GetInteger(2);
						using (var sha = SHA256.Create())
						{
							sha.TransformBlock(bytes, 0, gapStart, null, 0);
							sha.TransformFinalBlock(bytes, gapEnd, range.Elements.GetInteger(3));
							Assert.Equal(hash, sha.Hash);
						}
						string contents = Encoding.ASCII.GetString(bytes, gapStart + 1, gapEnd - gapStart - 2);
						// BitConverter gives upper-case pairs split by dashes; with the dashes
						// removed the reserved contents must begin with the signature, and the
						// rest of the space follows it.
						Assert.StartsWith(BitConverter.ToString(signature).Replace("-", ""), contents);

						var certs = document.Internals.Catalog.Elements.GetDictionary("/DSS").Elements.GetArray("/Certs");
						// The first stream in the DSS /Certs array holds the DER bytes of the
						// signer certificate.
						Assert.Equal(certificate.GetEncoded(), certs.Elements.GetDictionary(0).Stream.Value);
					}
				}
			}
		}

		[Fact]
		public void Issuer_certificate_missing_from_the_signature_fails()
		{
			using (var files = new TestFiles())
			{
				var caKey = NewKey();
				var key = NewKey();
				// The certificate is issued under a CA name and signed with the CA key, but no CA
				// certificate is made, so the CMS carries only the leaf certificate.
				var certificate = NewCertificate("CN=Anna Muster", "CN=Test CA", key.Public, caKey.Private);
				string input = OnePagePdf(files);

				using (var handler = new PdfDocumentSignatureHandler())
				{
					var hash = handler.PreparePdfForSigning(input, new ExternalSignerData(ExternalSignatureType.Pkcs7, 8000, null, null), Signer);

					// FinishSigning is expected to throw with exactly this message when the issuer
					// certificate cannot be taken from the signature.
					var error = Assert.Throws<InvalidOperationException>(() => handler.FinishSigning(files.PathOf("signed.pdf"), SignHash(hash, key.Private, certificate)));
					Assert.Equal("Failed to load signature certificate from the signature.", error.Message);
				}
			}
		}

		[Fact]
		public void Revocation_lists_from_the_signer_data_go_into_the_DSS()
		{
			using (var files = new TestFiles())
			{
				var key = NewKey();
				var certificate = NewCertificate("CN=Anna Muster", "CN=Anna Muster", key.Public, key.Private);
				// An empty CRL issued by the self-signed certificate's own name and key, valid for
				// one day.
				var crlGenerator = new X509V2CrlGenerator();
				crlGenerator.SetIssuerDN(certificate.SubjectDN);
				crlGenerator.SetThisUpdate(DateTime.UtcNow);
				crlGenerator.SetNextUpdate(DateTime.UtcNow.AddDays(1));
				byte[] crl = crlGenerator.Generate(new Asn1SignatureFactory("SHA256WITHRSA", key.Private)).GetEncoded();
				string output = files.PathOf("signed.pdf");

				using (var server = new OneFileServer(crl))
				using (var handler = new PdfDocumentSignatureHandler())
				{
					// The only revocation URI points at the local server, which returns the CRL
					// bytes on every request.
					var signerData = new ExternalSignerData(ExternalSignatureType.PAdES, 8000, new List<Uri> { server.Address }, null);
					var hash = handler.PreparePdfForSigning(OnePagePdf(files), signerData, Signer);
					handler.FinishSigning(output, SignHash(hash, key.Private, certificate));
				}

				// The output is read only after the handler and server are disposed.
				using (var document = PdfReader.Open(output, PdfDocumentOpenMode.ReadOnly))
				{
					var crls = document.Internals.Catalog.Elements.GetDictionary("/DSS").Elements.GetArray("/CRLs");
					// The first DSS CRL stream must be the downloaded bytes unchanged.
					Assert.Equal(crl, crls.Elements.GetDictionary(0).Stream.Value);
				}
			}
		}

		/// <summary>
		/// Saves a blank one-page PDF into the test folder and returns its path.
		/// </summary>
		private static string OnePagePdf(TestFiles files)
		{
			var path = files.PathOf("input.pdf");
			using (var document = new PdfDocument())
			{
				document.AddPage();
				document.Save(path);
			}
			return path;
		}

		private static AsymmetricCipherKeyPair NewKey()
		{
			var generator = new RsaKeyPairGenerator();
			generator.Init(new KeyGenerationParameters(new SecureRandom(), 2048));
			return generator.GenerateKeyPair();
		}

		/// <summary>
		/// Signs with issuerKey, so passing the key pair's own private key gives a self-signed
		/// certificate.
		/// </summary>
		private static X509Certificate NewCertificate(string subject, string issuer, AsymmetricKeyParameter publicKey, AsymmetricKeyParameter issuerKey)
		{
			var generator = new X509V3CertificateGenerator();
			generator.SetSerialNumber(BigInteger.ValueOf(DateTime.UtcNow.Ticks));
			generator.SetSubjectDN(new X509Name(subject));
			generator.SetIssuerDN(new X509Name(issuer));
			generator.SetNotBefore(DateTime.UtcNow.AddDays(-1));
			generator.SetNotAfter(DateTime.UtcNow.AddYears(1));
			generator.SetPublicKey(publicKey);
			return generator.Generate(new Asn1SignatureFactory("SHA256WITHRSA", issuerKey));
		}

		/// <summary>What an external signer returns: a detached CMS whose message digest is the given hash.</summary>
		private static byte[] SignHash(byte[] hash, AsymmetricKeyParameter key, X509Certificate certificate)
		{
			// Replaces the default signed attributes with DigestAttributes, so the message digest
			// is the prepared hash and not the digest of the empty content below.
			var generator = new CmsSignedDataGenerator();
			generator.AddSignerInfoGenerator(new SignerInfoGeneratorBuilder()
				.WithSignedAttributeGenerator(new DigestAttributes(hash))
				.Build(new Asn1SignatureFactory("SHA256WITHRSA", key), certificate));
			// Only the signer certificate is put into the CMS.
			generator.AddCertificates(CollectionUtilities.CreateStore(new[] { certificate }));
			// Passing false leaves the empty content out, giving a detached signature.
			return generator.Generate(new CmsProcessableByteArray(new byte[0]), false).GetEncoded();
		}

		/// <summary>
		/// Returns a content type of data and a message digest of the given bytes; the parameters
		/// from the generator are ignored.
		/// </summary>
		private class DigestAttributes : CmsAttributeTableGenerator
		{
			private readonly byte[] digest;

			public DigestAttributes(byte[] digest) => this.digest = digest;

			public AttributeTable GetAttributes(IDictionary<CmsAttributeTableParameter, object> parameters)
			{
				var attributes = new Asn1EncodableVector
				{
					new Attribute(CmsAttributes.ContentType, new DerSet(PkcsObjectIdentifiers.Data)),
					new Attribute(CmsAttributes.MessageDigest, new DerSet(new DerOctetString(digest)))
				};
				return new AttributeTable(attributes);
			}
		}

		/// <summary>Serves one file over HTTP on 127.0.0.1 until disposed.</summary>
		private sealed class OneFileServer : IDisposable
		{
			private readonly HttpListener listener = new HttpListener();

			public OneFileServer(byte[] content)
			{
				// Binds port 0 to have the system pick a free port, reads it, and releases it for
				// the HttpListener.
				var probe = new TcpListener(IPAddress.Loopback, 0);
				probe.Start();
				int port = ((IPEndPoint)probe.LocalEndpoint).Port;
				probe.Stop();
				// The prefix is the server root, so the file name in the address is not needed to
				// match.
				Address = new Uri($"http://127.0.0.1:{port}/ca.crl");
				listener.Prefixes.Add($"http://127.0.0.1:{port}/");
				listener.Start();
				// Answers each request with the same bytes. GetContext throws once the listener is
				// closed, which ends the loop.
				Task.Run(() =>
				{
					while (listener.IsListening)
					{
						HttpListenerContext context;
						try { context = listener.GetContext(); } catch (Exception) { return; }
						context.Response.ContentType = "application/pkix-crl";
						context.Response.OutputStream.Write(content, 0, content.Length);
						context.Response.Close();
					}
				});
			}

			public Uri Address { get; }

			/// <summary>
			/// Closing the listener stops the background loop.
			/// </summary>
			public void Dispose() => listener.Close();
		}
	}
}
