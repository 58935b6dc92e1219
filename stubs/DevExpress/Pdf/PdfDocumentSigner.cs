// Stand-in for DevExpress (no registry serves it): adds signature fields with a deferred
// signature, lists signature fields and adds the Document Security Store (DSS: certificates, CRLs,
// OCSP responses for long-term validation) as an incremental update that keeps existing
// signatures valid. PDFsharp reads and writes the objects; BouncyCastle reads the CMS signature.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using DevExpress.Office.DigitalSignatures;
using DevExpress.Pdf.Native;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.X509;
using PdfSharp.Pdf;
using PdfSharp.Pdf.Advanced;
using PdfSharp.Pdf.IO;
using SharpDocument = PdfSharp.Pdf.PdfDocument;

namespace DevExpress.Pdf
{
	public class PdfDocumentSigner : IDisposable
	{
		private const string ByteRangePlaceholder = "[0 1000000000 1000000000 1000000000]";

		private byte[] content;

		public PdfDocumentSigner(string path)
		{
			content = File.ReadAllBytes(path);
		}

		public PdfDocumentSigner(Stream stream)
		{
			using (var buffer = new MemoryStream())
			{
				stream.CopyTo(buffer);
				content = buffer.ToArray();
			}
		}

		/// <summary>
		/// Adds a signature field with an empty signature of the reserved size and returns the
		/// signer that holds the document's digest.
		/// </summary>
		public PdfDeferredSigner SignDeferred(PdfDeferredSignatureBuilder builder)
		{
			var signerInfo = builder.SignerInfo;
			byte[] prepared;
			using (var document = Open(PdfDocumentOpenMode.Modify))
			{
				int pageIndex = builder.FieldInfo.PageNumber - 1;
				if (pageIndex < 0 || pageIndex >= document.PageCount)
					throw new ArgumentOutOfRangeException(nameof(builder), $"The document has no page {builder.FieldInfo.PageNumber}.");
				var page = document.Pages[pageIndex];
				var catalog = document.Internals.Catalog;

				var acroForm = catalog.Elements.GetDictionary("/AcroForm");
				if (acroForm == null)
				{
					acroForm = new PdfDictionary(document);
					document.Internals.AddObject(acroForm);
					catalog.Elements.SetReference("/AcroForm", acroForm);
				}
				var fields = acroForm.Elements.GetArray("/Fields");
				if (fields == null)
				{
					fields = new PdfArray(document);
					acroForm.Elements["/Fields"] = fields;
				}
				acroForm.Elements.SetInteger("/SigFlags", 3);

				bool timestamp = signerInfo.Type == PdfSignatureType.Timestamp;
				var signature = new PdfDictionary(document);
				signature.Elements.SetName("/Type", timestamp ? "/DocTimeStamp" : "/Sig");
				signature.Elements.SetName("/Filter", "/Adobe.PPKLite");
				signature.Elements.SetName("/SubFilter", SubFilter(signerInfo.Type));
				signature.Elements["/ByteRange"] = new PdfLiteral(ByteRangePlaceholder);
				signature.Elements["/Contents"] = new PdfLiteral("<" + new string('0', signerInfo.SignatureSize * 2) + ">");
				if (!timestamp)
				{
					signature.Elements.SetDateTime("/M", DateTime.Now);
					SetText(signature, "/Name", builder.Name);
					SetText(signature, "/Reason", builder.Reason);
					SetText(signature, "/Location", builder.Location);
					SetText(signature, "/ContactInfo", builder.ContactInfo);
				}
				document.Internals.AddObject(signature);

				var bounds = builder.FieldInfo.SignatureBounds ?? new PdfRectangle(0, 0, 0, 0);
				var appearance = new PdfDictionary(document);
				appearance.Elements.SetName("/Type", "/XObject");
				appearance.Elements.SetName("/Subtype", "/Form");
				appearance.Elements["/BBox"] = new PdfLiteral(FormattableString.Invariant($"[0 0 {bounds.Width} {bounds.Height}]"));
				appearance.CreateStream(new byte[0]);
				document.Internals.AddObject(appearance);

				var existingNames = new HashSet<string>(FieldNames(document, true));
				int number = 1;
				while (existingNames.Contains("Signature" + number))
					number++;

				var field = new PdfDictionary(document);
				field.Elements.SetName("/Type", "/Annot");
				field.Elements.SetName("/Subtype", "/Widget");
				field.Elements.SetName("/FT", "/Sig");
				field.Elements["/T"] = new PdfString("Signature" + number);
				field.Elements.SetInteger("/F", 132);
				field.Elements["/Rect"] = new PdfLiteral(FormattableString.Invariant($"[{bounds.Left} {bounds.Bottom} {bounds.Right} {bounds.Top}]"));
				field.Elements.SetReference("/P", page);
				field.Elements.SetReference("/V", signature);
				var ap = new PdfDictionary(document);
				ap.Elements.SetReference("/N", appearance);
				field.Elements["/AP"] = ap;
				document.Internals.AddObject(field);

				fields.Elements.Add(field.Reference);
				var annots = page.Elements.GetArray("/Annots");
				if (annots == null)
				{
					annots = new PdfArray(document);
					page.Elements["/Annots"] = annots;
				}
				annots.Elements.Add(field.Reference);

				using (var output = new MemoryStream())
				{
					// PDFsharp writes the whole document anew here, unlike DevExpress, which adds
					// the signature field as an incremental update appended to the bytes it read.
					document.Save(output, false);
					prepared = output.ToArray();
				}
			}

			string text = Encoding.GetEncoding("ISO-8859-1").GetString(prepared);
			int rangeAt = text.LastIndexOf(ByteRangePlaceholder, StringComparison.Ordinal);
			int contentsStart = text.IndexOf("<" + new string('0', signerInfo.SignatureSize * 2) + ">", rangeAt, StringComparison.Ordinal);
			if (rangeAt < 0 || contentsStart < 0)
				contentsStart = text.LastIndexOf("<" + new string('0', signerInfo.SignatureSize * 2) + ">", StringComparison.Ordinal);
			if (rangeAt < 0 || contentsStart < 0)
				throw new InvalidOperationException("The signature placeholders were not found in the prepared document.");
			int contentsEnd = contentsStart + signerInfo.SignatureSize * 2 + 2;

			string byteRange = FormattableString.Invariant($"[0 {contentsStart} {contentsEnd} {prepared.Length - contentsEnd}]");
			byteRange = byteRange.PadRight(ByteRangePlaceholder.Length);
			Encoding.ASCII.GetBytes(byteRange, 0, byteRange.Length, prepared, rangeAt);

			byte[] hash;
			using (var algorithm = CreateHashAlgorithm(signerInfo.HashAlgorithm))
			{
				algorithm.TransformBlock(prepared, 0, contentsStart, null, 0);
				algorithm.TransformFinalBlock(prepared, contentsEnd, prepared.Length - contentsEnd);
				hash = algorithm.Hash;
			}
			return new PdfDeferredSigner(prepared, contentsStart, contentsEnd, hash);
		}

		/// <param name="includeUnsignedFields">false lists only fields that hold a signature.</param>
		public IEnumerable<string> GetSignatureFieldNames(bool includeUnsignedFields)
		{
			using (var document = Open(PdfDocumentOpenMode.ReadOnly))
				return FieldNames(document, includeUnsignedFields);
		}

		/// <summary>
		/// Adds the certificate chain of the field's signature, its CRLs and its OCSP response to
		/// the Document Security Store. Certificates that the signature lacks are asked of the
		/// store provider.
		/// </summary>
		public void AddToDss(string signatureFieldName, ICrlClient crlClient, IOcspClient ocspClient, ICertificateStoreProvider certificateStoreProvider)
		{
			using (var document = Open(PdfDocumentOpenMode.ReadOnly))
			{
				var field = FindField(document, signatureFieldName)
					?? throw new ArgumentException($"The document has no signed field '{signatureFieldName}'.", nameof(signatureFieldName));
				var cms = ReadSignature(field.Elements.GetDictionary("/V"));

				var certificates = cms.GetCertificates().EnumerateMatches(null).ToList();
				var signerId = cms.GetSignerInfos().GetSigners().First().SignerID;
				var signer = certificates.FirstOrDefault(c => signerId.Match(c))
					?? throw new InvalidOperationException("The signature holds no signer certificate.");

				var chain = new List<X509Certificate> { signer };
				var current = signer;
				while (!current.IssuerDN.Equivalent(current.SubjectDN) && chain.Count < 16)
				{
					var issuer = certificates.FirstOrDefault(c => c.SubjectDN.Equivalent(current.IssuerDN));
					if (issuer == null)
					{
						var encoded = certificateStoreProvider.GetCertificate(current.IssuerDN.GetEncoded());
						if (encoded == null)
							break;
						issuer = new X509CertificateParser().ReadCertificate(encoded);
					}
					chain.Add(issuer);
					current = issuer;
				}

				byte[] signerBytes = signer.GetEncoded();
				byte[] issuerBytes = chain.Count > 1 ? chain[1].GetEncoded() : (signer.IssuerDN.Equivalent(signer.SubjectDN) ? signerBytes : null);
				var crls = issuerBytes != null && crlClient != null ? crlClient.GetEncodedCrls(signerBytes, issuerBytes) : new List<byte[]>();
				var ocsp = issuerBytes != null ? ocspClient?.GetEncodedOcspResponse(signerBytes, issuerBytes) : null;

				var catalog = document.Internals.Catalog;
				var oldDss = catalog.Elements.GetDictionary("/DSS");
				var written = new List<PdfObject>();
				var dss = new PdfDictionary(document);
				dss.Elements.SetName("/Type", "/DSS");
				AddStreams(document, dss, oldDss, "/Certs", chain.Select(c => c.GetEncoded()), written);
				AddStreams(document, dss, oldDss, "/CRLs", crls, written);
				AddStreams(document, dss, oldDss, "/OCSPs", ocsp == null ? new byte[0][] : new[] { ocsp }, written);
				document.Internals.AddObject(dss);
				written.Add(dss);
				catalog.Elements.SetReference("/DSS", dss);
				written.Add(catalog);

				content = PdfIncrementalUpdate.Append(content, document, written);
			}
		}

		public void SaveDocument(string path)
		{
			File.WriteAllBytes(path, content);
		}

		/// <summary>
		/// Does nothing in this stub, since the document is held only as a byte array; DevExpress
		/// releases the document the signer holds.
		/// </summary>
		public void Dispose()
		{
		}

		private SharpDocument Open(PdfDocumentOpenMode mode)
		{
			return PdfReader.Open(new MemoryStream(content, false), mode);
		}

		private static string SubFilter(PdfSignatureType type)
		{
			switch (type)
			{
				case PdfSignatureType.Pkcs7: return "/adbe.pkcs7.detached";
				case PdfSignatureType.PAdES: return "/ETSI.CAdES.detached";
				case PdfSignatureType.Timestamp: return "/ETSI.RFC3161";
				default: throw new ArgumentOutOfRangeException(nameof(type));
			}
		}

		/// <summary>
		/// Only SHA256 is accepted in this stub and any other value throws, unlike DevExpress,
		/// which also signs with the other SHA-2 digests such as SHA384 and SHA512.
		/// </summary>
		private static HashAlgorithm CreateHashAlgorithm(HashAlgorithmType type)
		{
			switch (type)
			{
				case HashAlgorithmType.SHA256: return SHA256.Create();
				default: throw new ArgumentOutOfRangeException(nameof(type));
			}
		}

		private static void SetText(PdfDictionary dictionary, string key, string value)
		{
			if (value != null)
				dictionary.Elements["/" + key.TrimStart('/')] = new PdfString(value, PdfStringEncoding.Unicode);
		}

		private static List<string> FieldNames(SharpDocument document, bool includeUnsigned)
		{
			var result = new List<string>();
			foreach (var entry in SignatureFields(document))
				if (includeUnsigned || entry.Value.Elements.ContainsKey("/V"))
					result.Add(entry.Key);
			return result;
		}

		private static PdfDictionary FindField(SharpDocument document, string name)
		{
			return SignatureFields(document).Where(f => f.Key == name && f.Value.Elements.ContainsKey("/V")).Select(f => f.Value).FirstOrDefault();
		}

		/// <summary>Signature fields by full name, in the order of the form.</summary>
		private static List<KeyValuePair<string, PdfDictionary>> SignatureFields(SharpDocument document)
		{
			var result = new List<KeyValuePair<string, PdfDictionary>>();
			var fields = document.Internals.Catalog.Elements.GetDictionary("/AcroForm")?.Elements.GetArray("/Fields");
			if (fields != null)
				CollectFields(fields, null, null, result);
			return result;
		}

		private static void CollectFields(PdfArray fields, string parentName, string parentType, List<KeyValuePair<string, PdfDictionary>> result)
		{
			for (int i = 0; i < fields.Elements.Count; i++)
			{
				var field = fields.Elements.GetDictionary(i);
				if (field == null)
					continue;
				string partial = field.Elements.GetString("/T");
				string name = string.IsNullOrEmpty(partial) ? parentName : (parentName == null ? partial : parentName + "." + partial);
				string type = field.Elements.GetName("/FT");
				if (string.IsNullOrEmpty(type))
					type = parentType;
				var kids = field.Elements.GetArray("/Kids");
				if (kids != null && kids.Elements.Count > 0 && !string.IsNullOrEmpty(partial))
					CollectFields(kids, name, type, result);
				else if (type == "/Sig" && name != null)
					result.Add(new KeyValuePair<string, PdfDictionary>(name, field));
			}
		}

		private CmsSignedData ReadSignature(PdfDictionary signature)
		{
			// The signature is read from the file bytes in the gap that /ByteRange leaves out.
			var range = signature.Elements.GetArray("/ByteRange");
			int start = range.Elements.GetInteger(0) + range.Elements.GetInteger(1);
			int end = range.Elements.GetInteger(2);
			string hex = Encoding.ASCII.GetString(content, start, end - start).Trim().TrimStart('<').TrimEnd('>');
			var bytes = new byte[hex.Length / 2];
			for (int i = 0; i < bytes.Length; i++)
				bytes[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
			using (var input = new Asn1InputStream(bytes))
				return new CmsSignedData(Org.BouncyCastle.Asn1.Cms.ContentInfo.GetInstance(input.ReadObject()));
		}

		private static void AddStreams(SharpDocument document, PdfDictionary dss, PdfDictionary oldDss, string key, IEnumerable<byte[]> items, List<PdfObject> written)
		{
			var array = new PdfArray(document);
			var old = oldDss?.Elements.GetArray(key);
			if (old != null)
				foreach (var item in old.Elements)
					array.Elements.Add(item);
			foreach (var data in items)
			{
				var stream = new PdfDictionary(document);
				stream.CreateStream(data);
				document.Internals.AddObject(stream);
				written.Add(stream);
				array.Elements.Add(stream.Reference);
			}
			if (array.Elements.Count > 0)
				dss.Elements[key] = array;
		}
	}
}
