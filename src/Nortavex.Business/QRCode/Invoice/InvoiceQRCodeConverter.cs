/*
 * Converts a whole payment QR invoice between its list of lines and an InvoiceInfo, handing the
 * address, amount and reference blocks to smaller converters. GetInitActions turns the fixed line
 * layout into a map from the position of each block's last line to the action that parses it. It
 * builds that map from the header length and each sub-converter's Capacity. From checks the three
 * header lines, buffers later lines until a mapped position is reached, then feeds the buffered
 * lines to that action. To validates the data and emits the same layout in the same order, so its
 * output matches the positions From expects.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation;
using Nortavex.Utils;

namespace Nortavex.Business.QRCode.Invoice
{
	public class InvoiceQRCodeConverter : IInvoiceQRCodeConverter
	{
		private readonly AccountQRCodeConverter addressQRCodeConverter;

		private readonly AmountQRCodeConverter paymentAmountQRCodeConverter;

		private readonly PaymentReferenceQRCodeConverter paymentReferenceQRCodeConverter;

		/// <summary>
		/// Keyed by the 1-based position of a block's last line; each action receives every line
		/// collected since the previous key.
		/// </summary>
		private readonly IDictionary<int, Action<InvoiceInfo, IEnumerable<string>>> initActions;

		/// <summary>
		/// Contains on this array compares case-sensitively, so 'chf' is rejected.
		/// </summary>
		private readonly ICollection<string> validCurrencyCodes = new[] { "CHF", "EUR" };

		/// <summary>
		/// Initializes a new instance of the <see cref="InvoiceQRCodeConverter"/> class.
		/// </summary>
		public InvoiceQRCodeConverter()
		{
			this.addressQRCodeConverter = new AccountQRCodeConverter();
			this.paymentAmountQRCodeConverter = new AmountQRCodeConverter();
			this.paymentReferenceQRCodeConverter = new PaymentReferenceQRCodeConverter();
			// Must follow the sub-converter assignments, because building the map reads their
			// Capacity values.
			this.initActions = this.GetInitActions();
		}

		/// <summary>
		/// Gets the amount of elements.
		/// </summary>
		public int Capacity
		{
			get
			{
				// This is the last mapped position, the SecondParameter line, which is also the
				// full line count of an invoice.
				return this.initActions.Keys.Max();
			}
		}

		public InvoiceInfo From(IEnumerable<string> source)
		{
			// A source that IsEmpty reports as empty yields null rather than an exception.
			if (source.IsEmpty())
			{
				return null;
			}

			InvoiceInfo result = null;
			int count = 1;
			var header = this.GetHeader().ToList();
			var currentHostBuilder = new StringBuilder();
			var currentLines = new List<string>();
			foreach (var item in source)
			{
				if (count < header.Count)
				{
					currentHostBuilder.AppendLine(item);
					count++;
					continue;
				}

				if (count == header.Count)
				{
					currentHostBuilder.Append(item);
					var hostHeader = string.Join(Environment.NewLine, header);
					// The comparison is exact and ordinal, so a different version line or trailing
					// spaces on a header line throws ArgumentException.
					if (currentHostBuilder.ToString() != hostHeader)
					{
						throw new ArgumentException(
							"header",
							"The header must be the same with [" + hostHeader + "]");
					}

					currentHostBuilder.Clear();
					currentHostBuilder = null;

					// A source shorter than the header never reaches this point, so result stays
					// null, nothing is validated and null is returned.
					result = new InvoiceInfo();
					count++;
					continue;
				}

				currentLines.Add(item);
				if (!this.initActions.TryGetValue(count, out var action))
				{
					count++;
					continue;
				}

				// The slot after Message maps to null, so its trailer line is consumed without
				// being checked or stored.
				if (action != null)
				{
					action(result, currentLines);
				}

				// Clearing after each action starts the next block's buffer; lines past the last
				// key stay buffered and are ignored.
				currentLines.Clear();

				count++;
			}

			if (result != null)
			{
				// Only the creditor is checked on read. An empty or unknown tag line in the
				// creditor block leaves Creditor null, and this check then throws
				// ArgumentNullException.
				this.ValidateAccount(result.Creditor, "Creditor");
			}

			return result;
		}

		public IEnumerable<string> To(InvoiceInfo data)
		{
			// Being an iterator, this method runs nothing until enumeration starts, so validation
			// exceptions surface on the first MoveNext, not when To is called.
			this.Validate(data);

			foreach (var item in this.GetHeader())
			{
				yield return item;
			}

			yield return data.Iban;
			// Each address block yields seven values, nulls when the party is absent, which keeps
			// later fields at their mapped positions.
			foreach (var item in this.addressQRCodeConverter.To(data.Creditor))
			{
				yield return item;
			}

			foreach (var item in this.addressQRCodeConverter.To(data.UltimateCreditor))
			{
				yield return item;
			}

			foreach (var item in this.paymentAmountQRCodeConverter.To(data.Amount))
			{
				yield return item;
			}

			foreach (var item in this.addressQRCodeConverter.To(data.UltimateDebtor))
			{
				yield return item;
			}

			foreach (var item in this.paymentReferenceQRCodeConverter.To(data.Reference))
			{
				yield return item;
			}

			yield return data.Message;
			// This literal fills the slot that GetInitActions maps to null.
			yield return "EPD";
			yield return data.Information;
			yield return data.FirstParameter;
			yield return data.SecondParameter;
		}

		private IEnumerable<string> GetHeader()
		{
			yield return "SPC";
			yield return "0200";
			yield return "1";
		}

		private IDictionary<int, Action<InvoiceInfo, IEnumerable<string>>> GetInitActions()
		{
			// Walks the layout in write order, adding each block's size to get the position of its
			// last line. The header of 3 puts Iban at 4, the creditor ends at 4+7=11 and the
			// ultimate creditor at 18. The amount, debtor and reference sizes then come from their
			// converters.
			int count = 1;
			var result = new Dictionary<int, Action<InvoiceInfo, IEnumerable<string>>>();
			count += this.GetHeader().Count();
			result.Add(
				count,
				(item, infos) => item.Iban = infos.Single());

			count += this.addressQRCodeConverter.Capacity;
			result.Add(
				count,
				(item, infos) => item.Creditor = this.addressQRCodeConverter.From(infos, "Creditor"));

			count += this.addressQRCodeConverter.Capacity;
			result.Add(
				count,
				(item, infos) => item.UltimateCreditor = this.addressQRCodeConverter.From(infos, "UltimateCreditor"));

			count += this.paymentAmountQRCodeConverter.Capacity;
			result.Add(
				count,
				(item, infos) => item.Amount = this.paymentAmountQRCodeConverter.From(infos));

			count += this.addressQRCodeConverter.Capacity;
			result.Add(
				count,
				(item, infos) => item.UltimateDebtor = this.addressQRCodeConverter.From(infos, "UltimateDebtor"));

			count += this.paymentReferenceQRCodeConverter.Capacity;
			result.Add(
				count,
				(item, infos) => item.Reference = this.paymentReferenceQRCodeConverter.From(infos));

			// The remaining fields are one line each, so Single reads the one buffered line.
			count++;
			result.Add(
				count,
				(item, infos) => item.Message = infos.Single());

			count++;
			result.Add(
				count,
				null);

			count++;
			result.Add(
				count,
				(item, infos) => item.Information = infos.Single());

			count++;
			result.Add(
				count,
				(item, infos) => item.FirstParameter = infos.Single());

			count++;
			result.Add(
				count,
				(item, infos) => item.SecondParameter = infos.Single());

			return result;
		}

		private void Validate(InvoiceInfo data)
		{
			this.ValidateAccount(data.Creditor, "Creditor");
			this.ValidateAmount(data.Amount);
			// The ultimate debtor is optional: a null one or one whose IsEmpty is true skips the
			// check, because a null IsEmpty does not equal false.
			if (data.UltimateDebtor?.IsEmpty == false)
			{
				this.ValidateAccount(data.UltimateDebtor, "UltimateDebtor");
			}

			this.ValidateReference(data.Reference);
		}

		/// <summary>
		/// Checks run in order and stop at the first failure, and hostName becomes the exception's
		/// parameter name.
		/// </summary>
		private void ValidateAccount(AccountInfo source, string hostName)
		{
			if (source == null)
			{
				throw new ArgumentNullException(hostName);
			}

			if (source.Name.IsEmpty())
			{
				throw new ArgumentException(
					"Property [Name] is mandatory",
					hostName);
			}

			if (source.PostalAddress.CountryCode.IsEmpty())
			{
				throw new ArgumentException(
					"Property [Country] is mandatory",
					hostName);
			}

			if (source.PostalAddress.PostalCode.IsEmpty())
			{
				throw new ArgumentException(
					"Property [PostalCode] is mandatory",
					hostName);
			}

			// The postal code must start with a digit, so '8000' passes and 'CH-8000' is rejected.
			if (!char.IsDigit(source.PostalAddress.PostalCode[0]))
			{
				throw new ArgumentException(
					"Postal code should without a country code prefix: " + source.PostalAddress.PostalCode,
					hostName);
			}

			if (source.PostalAddress.CountryCode.Length != 2)
			{
				throw new ArgumentException(
					"Country code should be two-digit according to ISO 3166-1: " + source.PostalAddress.CountryCode,
					hostName);
			}

			// After the two-character check, RegionInfo must also accept the code; any exception
			// from its constructor is replaced by an ArgumentException.
			try
			{
				var _ = new RegionInfo(source.PostalAddress.CountryCode);
			}
			catch
			{
				throw new ArgumentException(
					"Country code cannot be resolved to a valid region name: " + source.PostalAddress.CountryCode,
					hostName);
			}
		}

		private void ValidateAmount(AmountInfo source)
		{
			if (source == null)
			{
				throw new ArgumentNullException("Amount");
			}

			// The accepted range is 0 through 1,000,000,000 inclusive.
			if (source.Value < 0M)
			{
				throw new ArgumentOutOfRangeException(
					"Amount",
					"Negative amount: " + $"{source.Value:f2}");
			}

			if (source.Value > 1_000_000_000M)
			{
				throw new ArgumentOutOfRangeException(
					"Amount",
					$"Maximum 12-digits permitted in amount, including decimal separators. Only: {source.Value:f2}");
			}

			// More than two decimals is detected by comparing with the rounded value: 10.505
			// fails, while 10.500 passes because decimal equality ignores trailing zeros.
			if (Decimal.Round(source.Value, 2) != source.Value)
			{
				throw new ArgumentOutOfRangeException(
					"Amount",
					$"Amount has more than two decimal places: {source.Value:f9}");
			}

			if (source.CurrencyCode.IsEmpty())
			{
				throw new ArgumentNullException(
					"Amount",
					"CurrencyCode is empty!");
			}

			if (!this.validCurrencyCodes.Contains(source.CurrencyCode))
			{
				throw new ArgumentOutOfRangeException(
					"Amount",
					$"Curreny {source.CurrencyCode} is not supported.");
			}
		}

		private void ValidateReference(PaymentReferenceInfo source)
		{
			if (source == null)
			{
				throw new ArgumentNullException("Reference");
			}

			// IsCreditor selects the SCOR check and otherwise the ISR check, with the validator
			// resolved from ContainerFactory on each call.
			if (!source.IsCreditor &&
				!ContainerFactory.GetItem<IIsrReferenceValidator>(null).IsCorrectReference(source.Number))
			{
				throw new ArgumentOutOfRangeException(
					"Reference",
					$"Is not ISR Number: {source.Number}");
			}
			else if (source.IsCreditor &&
				!ContainerFactory.GetItem<IScorReferenceValidator>(null).IsCorrectReference(source.Number))
			{
				throw new ArgumentOutOfRangeException(
					"Reference",
					$"Is not SCOR Number: {source.Number}");
			}
		}
	}
}
