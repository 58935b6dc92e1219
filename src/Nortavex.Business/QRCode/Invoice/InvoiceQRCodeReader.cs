/*
 * Reads every QR code found in a PDF file and converts each into an InvoiceInfo. Each non-empty
 * payload from the barcode service is split into lines and passed to InvoiceQRCodeConverter.
 * Failures are collected rather than stopping the batch.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions.Barcode;
using Nortavex.Utils;

namespace Nortavex.Business.QRCode.Invoice
{
	internal class InvoiceQRCodeReader : IInvoiceQRCodeReader
	{
		private readonly IBarcodeService barcodeService;

		private readonly InvoiceQRCodeConverter invoiceQRCodeConverter;

		public InvoiceQRCodeReader(IBarcodeService barcodeService)
		{
			this.barcodeService = barcodeService;
			this.invoiceQRCodeConverter = new InvoiceQRCodeConverter();
		}

		public async Task<InvoiceQRCodeResult> Read(string source)
		{
			// Items starts as an empty list, so a caller gets an empty list rather than null when
			// nothing is decoded.
			var result = new InvoiceQRCodeResult
			{
				Items = Enumerable.Empty<InvoiceInfo>().ToList()
			};
			var qrData = await this.barcodeService.DecodeQRCodesFromPdfFile(source);
			if (qrData == null)
			{
				return result;
			}

			var exceptions = new List<Exception>();
			result.Items = qrData
				.Select(i =>
				{
					if (i.IsEmpty())
					{
						return null;
					}

					var lines = new List<string>();
					// StringReader.ReadLine accepts \r\n, \n or \r endings, so each payload line
					// becomes one list entry whatever the separator.
					using (var sr = new StringReader(i))
					{
						var line = sr.ReadLine();
						while (line != null)
						{
							lines.Add(line);
							line = sr.ReadLine();
						}
					}

					try
					{
						return this.invoiceQRCodeConverter.From(lines);
					}
					catch (Exception ex)
					{
						// The failing lines are attached under 'lines' so the aggregated exception
						// shows which payload failed, and the remaining payloads are still
						// converted.
						ex.Data.Add("lines", lines);
						exceptions.Add(ex);
						return null;
					}
				})
				.Where(i => i != null)
				.ToList();

			// ToList above has already run the Select, so the exceptions list is complete by this
			// check.
			if (exceptions.Count > 0)
			{
				result.Exception = new AggregateException(exceptions);
			}

			return result;
		}
	}
}
