/*
 * Signs a small HTML mail with S/MIME and verifies it twice. CreateCertificate makes a self-signed
 * RSA certificate with its private key through BouncyCastle. The mocked account service returns
 * that certificate for account 7, and the mocked certificate service knows its thumbprint as
 * certificate 3; both are registered in ContainerFactory before SmimeHelper runs. The untouched
 * signed bytes verify as signed, while the same bytes with the price changed verify as signed and
 * tampered.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using MailBee.Mime;
using Moq;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.CRM.Email;
using Nortavex.Connectivity.Mime.Mail;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Xunit;

namespace Nortavex.Connectivity.Mime.Tests
{
	public class SmimeTests
	{
		private const long AccountId = 7;

		/// <summary>A self-signed certificate with its private key for <paramref name="email"/>.</summary>
		private static X509Certificate2 CreateCertificate(string email)
		{
			var random = new SecureRandom();
			var keyGenerator = new RsaKeyPairGenerator();
			// A 2048-bit RSA key pair drawn from a secure random source.
			keyGenerator.Init(new KeyGenerationParameters(random, 2048));
			var keys = keyGenerator.GenerateKeyPair();
			// Issuer and subject are the same name, which makes the certificate self-signed. The
			// address also goes into the subject alternative name as an RFC 822 name.
			var name = new X509Name("CN=Anna, E=" + email);
			var generator = new X509V3CertificateGenerator();
			// A random 64-bit probable prime serves as the serial number.
			generator.SetSerialNumber(BigInteger.ProbablePrime(64, random));
			generator.SetIssuerDN(name);
			generator.SetSubjectDN(name);
			// Valid from one day back to one year ahead of now.
			generator.SetNotBefore(DateTime.UtcNow.AddDays(-1));
			generator.SetNotAfter(DateTime.UtcNow.AddYears(1));
			generator.SetPublicKey(keys.Public);
			generator.AddExtension(X509Extensions.SubjectAlternativeName, false, new GeneralNames(new GeneralName(GeneralName.Rfc822Name, email)));
			var certificate = generator.Generate(new Asn1SignatureFactory("SHA256WithRSA", keys.Private, random));

			// Key and certificate go into a password-protected PKCS#12 store, which
			// X509Certificate2 loads with an exportable private key.
			var store = new Pkcs12StoreBuilder().Build();
			store.SetKeyEntry("key", new AsymmetricKeyEntry(keys.Private), new[] { new X509CertificateEntry(certificate) });
			using (var pfx = new System.IO.MemoryStream())
			{
				store.Save(pfx, "pw".ToCharArray(), random);
				return new X509Certificate2(pfx.ToArray(), "pw", X509KeyStorageFlags.Exportable);
			}
		}

		[Fact]
		public void Sign_MessageVerifiesAsSigned_AndAChangedBodyAsTampered()
		{
			var certificate = CreateCertificate("anna@example.test");
			var accountCertificates = new Mock<IEmailAccountCertificateService>();
			accountCertificates.Setup(x => x.GetCertificateWithTrustChain(AccountId))
				.Returns(new EmailAccountCertificate(new X509Certificate2Collection(certificate)));
			var knownCertificates = new Mock<IEmailCertificateService>();
			knownCertificates.Setup(x => x.GetCertificateMetadataByThumbprint(certificate.Thumbprint))
				.Returns(new EmailCertificateMetadata { Id = 3, Active = true });
			// Registers both mocks in the container the helper's services are resolved from.
			ContainerFactory.RegisterInstance(x => accountCertificates.Object);
			ContainerFactory.RegisterInstance(x => knownCertificates.Object);

			var helper = new SmimeHelper(null);
			var message = new MailMessage { Subject = "Offer", BodyHtmlText = "<p>Price: 100</p>" };
			message.From.AsString = "Anna <anna@example.test>";
			message.To.AsString = "bob@example.test";
			// Signs for the account and takes the raw bytes, which are then loaded as a received
			// mail.
			var raw = helper.Sign(message, AccountId).GetMessageRawData();

			var received = new MailMessage();
			received.LoadMessage(raw);
			var result = helper.DecryptAndVerify(received, AccountId);
			Assert.Equal(DigitalSignatureStatus.Signed, result.SignatureStatus);
			Assert.Equal(EmailDecryptionStatus.None, result.DecryptionStatus);
			Assert.Equal(3, result.CertificateData.Id);
			Assert.Equal("<p>Price: 100</p>", result.Message.BodyHtmlText);

			var changed = new MailMessage();
			// Changes the body in the raw bytes. The signature still parses but no longer matches,
			// so both flags are set.
			changed.LoadMessage(Encoding.ASCII.GetBytes(Encoding.ASCII.GetString(raw).Replace("Price: 100", "Price: 900")));
			Assert.Equal(DigitalSignatureStatus.Signed | DigitalSignatureStatus.MessageTampered, helper.DecryptAndVerify(changed, AccountId).SignatureStatus);
		}
	}
}
