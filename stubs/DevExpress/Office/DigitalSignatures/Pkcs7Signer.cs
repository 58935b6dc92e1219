// Stand-in for DevExpress (no registry serves it): builds a detached PKCS#7/CMS signature for a
// digest made outside (e.g. a PDF's byte ranges) with the key and certificates of a PKCS#12 (.pfx)
// file. BouncyCastle reads the file and encodes the CMS structure.
using System;
using System.IO;
using System.Linq;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Cms;
using PkcsObjectIdentifiers = Org.BouncyCastle.Asn1.Pkcs.PkcsObjectIdentifiers;
using AlgorithmIdentifier = Org.BouncyCastle.Asn1.X509.AlgorithmIdentifier;
using Org.BouncyCastle.Asn1.X9;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using CmsAttribute = Org.BouncyCastle.Asn1.Cms.Attribute;

namespace DevExpress.Office.DigitalSignatures
{
	public class Pkcs7Signer
	{
		private readonly AsymmetricKeyParameter privateKey;
		private readonly X509CertificateEntry[] chain;

		/// <param name="pfxPath">PKCS#12 file holding the signer's private key and certificate chain.</param>
		public Pkcs7Signer(string pfxPath, string password)
		{
			var store = new Pkcs12StoreBuilder().Build();
			using (var stream = File.OpenRead(pfxPath))
				store.Load(stream, (password ?? string.Empty).ToCharArray());
			string alias = store.Aliases.Cast<string>().FirstOrDefault(store.IsKeyEntry)
				?? throw new ArgumentException($"'{pfxPath}' holds no private key.", nameof(pfxPath));
			privateKey = store.GetKey(alias).Key;
			chain = store.GetCertificateChain(alias) ?? new[] { store.GetCertificate(alias) };
		}

		/// <summary>
		/// Signs the digest: the CMS signed attributes carry it as the message digest, and the
		/// signer certificate with its chain is embedded.
		/// </summary>
		/// <param name="digest">Digest of the signed content, made with the algorithm of <paramref name="digestAlgorithmOid"/>.</param>
		public byte[] BuildSignature(byte[] digest, string digestAlgorithmOid)
		{
			if (digest == null || digest.Length == 0)
				throw new ArgumentException("No digest was given.", nameof(digest));

			var digestOid = new DerObjectIdentifier(digestAlgorithmOid);
			var digestAlgorithm = new AlgorithmIdentifier(digestOid, DerNull.Instance);
			var signerCertificate = chain[0].Certificate;

			var attributes = new Asn1EncodableVector
			{
				new CmsAttribute(CmsAttributes.ContentType, new DerSet(CmsObjectIdentifiers.Data)),
				new CmsAttribute(CmsAttributes.SigningTime, new DerSet(new Time(DateTime.UtcNow))),
				new CmsAttribute(CmsAttributes.MessageDigest, new DerSet(new DerOctetString(digest))),
			};
			var signedAttributes = new DerSet(attributes);

			bool ec = privateKey is ECPrivateKeyParameters;
			string digestName = DigestUtilities.GetAlgorithmName(digestOid);
			ISigner signer = SignerUtilities.GetSigner(digestName + (ec ? "withECDSA" : "withRSA"));
			signer.Init(true, privateKey);
			byte[] toSign = signedAttributes.GetEncoded(Asn1Encodable.Der);
			signer.BlockUpdate(toSign, 0, toSign.Length);
			byte[] signature = signer.GenerateSignature();

			AlgorithmIdentifier signatureAlgorithm = ec
				? new AlgorithmIdentifier(EcdsaOid(digestName))
				: new AlgorithmIdentifier(PkcsObjectIdentifiers.RsaEncryption, DerNull.Instance);

			var signerInfo = new SignerInfo(
				new SignerIdentifier(new IssuerAndSerialNumber(signerCertificate.IssuerDN, signerCertificate.SerialNumber)),
				digestAlgorithm,
				signedAttributes,
				signatureAlgorithm,
				new DerOctetString(signature),
				null);

			var certificates = new Asn1EncodableVector();
			foreach (var entry in chain)
				certificates.Add(entry.Certificate.CertificateStructure);

			var signedData = new SignedData(
				new DerSet(digestAlgorithm),
				new ContentInfo(CmsObjectIdentifiers.Data, null),
				new DerSet(certificates),
				null,
				new DerSet(signerInfo));
			return new ContentInfo(CmsObjectIdentifiers.SignedData, signedData).GetEncoded(Asn1Encodable.Der);
		}

		private static DerObjectIdentifier EcdsaOid(string digestName)
		{
			switch (digestName)
			{
				case "SHA-256": return X9ObjectIdentifiers.ECDsaWithSha256;
				case "SHA-384": return X9ObjectIdentifiers.ECDsaWithSha384;
				case "SHA-512": return X9ObjectIdentifiers.ECDsaWithSha512;
				default: throw new NotSupportedException($"No ECDSA signature algorithm for {digestName}.");
			}
		}
	}
}
