/*
 * Converts one party's address block in a payment QR code between seven text lines and an
 * AccountInfo. From reads the first line as an address-type tag: 'S' picks the structured table
 * and 'K' the combined one. It then hands each later line to the action keyed by that line's
 * position. To always writes the structured form in the same seven positions, so its output reads
 * back through the 'S' table. Capacity exposes the block size so the invoice converter can work
 * out where each block starts and ends.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Common;
using Nortavex.Utils;

namespace Nortavex.Business.QRCode.Invoice
{
	/// <summary>
	/// QR-Code converter for accounts with version 2.
	/// </summary>
	public class AccountQRCodeConverter
	{
		/// <summary>
		/// Structured actions.
		/// </summary>
		private readonly IDictionary<int, Action<AccountInfo, string, string>> structuredActions =
			new Dictionary<int, Action<AccountInfo, string, string>>
			{
				{ 2, (item, info, hostName) => item.Name = info },
				{ 3, (item, info, hostName) => item.PostalAddress.Street = info },
				{ 4, (item, info, hostName) => item.PostalAddress.HouseNumber = info },
				{ 5, (item, info, hostName) => item.PostalAddress.PostalCode = info },
				{ 6, (item, info, hostName) => item.PostalAddress.City = info },
				{ 7, (item, info, hostName) => item.PostalAddress.CountryCode = info },
			};

		/// <summary>
		/// Combined actions.
		/// </summary>
		private readonly IDictionary<int, Action<AccountInfo, string, string>> combinedActions =
			new Dictionary<int, Action<AccountInfo, string, string>>
			{
				{ 2, (item, info, hostName) => item.Name = info },
				{ 3, (item, info, hostName) =>
					{
						// Any failure while splitting, including a null line, is rethrown as
						// ArgumentException with hostName as the parameter name, so the caller can
						// tell which party's block was malformed.
						try
						{
							var address = StreetAndHouseNameParser.SplitHouseNumber(info);
							item.PostalAddress.Street = address.Item1;
							item.PostalAddress.HouseNumber = address.Item2;
						}
						catch (Exception error)
						{
							throw new ArgumentException(
								"There is invalid format of address Street and HouseNumber: " + info, hostName, error);
						}
					}
				},
				{ 4, (item, info, hostName) =>
					{
						try
						{
							// The line is split on spaces with empty entries dropped, so '8000
							// Zürich West' gives PostalCode '8000' and City 'Zürich West',
							// rejoined with single spaces.
							var addressParts = info.Split(
								new[] { ' ' },
								StringSplitOptions.RemoveEmptyEntries);
							// A blank or whitespace-only line leaves both PostalCode and City
							// unset instead of failing.
							if(addressParts.Any())
							{
								item.PostalAddress.PostalCode = addressParts.First();
								item.PostalAddress.City = string.Join(" ", addressParts.Skip(1));
							}
						}
						catch (Exception error)
						{
							throw new ArgumentException(
								"There is invalid format of address PostalCode and City: " + info, hostName, error);
						}
					}
				},
				{ 5, (item, info, hostName) => { } },
				{ 6, (item, info, hostName) => { } },
				{ 7, (item, info, hostName) => item.PostalAddress.CountryCode = info },
			};

		/// <summary>
		/// Map of the converters.
		/// </summary>
		private readonly IDictionary<string, IDictionary<int, Action<AccountInfo, string, string>>> initActions;

		/// <summary>
		/// Initializes a new instance of the <see cref="AccountQRCodeConverter"/> class.
		/// </summary>
		public AccountQRCodeConverter()
		{
			// Maps a block's first line to its positional table; only 'S' and 'K' are recognised,
			// and the default dictionary comparer matches them case-sensitively.
			this.initActions = new Dictionary<string, IDictionary<int, Action<AccountInfo, string, string>>>
			{
				{ "S", this.structuredActions },
				{ "K", this.combinedActions },
			};
		}

		/// <summary>
		/// Gets the amount of elements.
		/// </summary>
		public int Capacity
		{
			get
			{
				// This is 7, the highest position in the structured table. The combined table uses
				// the same keys, so one value sizes both layouts.
				return this.structuredActions.Keys.Max();
			}
		}

		/// <summary>
		/// Reads account information from the source collection with lines.
		/// </summary>
		/// <param name="source">Source with lines.</param>
		/// <param name="hostName">Host of current account.</param>
		/// <returns>Account information.</returns>
		public AccountInfo From(IEnumerable<string> source, string hostName)
		{
			// Stays null when the tag line is empty or unknown, so a block without an account
			// gives the caller null.
			AccountInfo result = null;

			int count = 1;
			IDictionary<int, Action<AccountInfo, string, string>> actions = null;
			// count is the 1-based position of the current line, and actions is chosen from the
			// first line and reused for the rest of the block.
			foreach (var p in source)
			{
				if (count == 1)
				{
					if (p.IsEmpty())
					{
						return result;
					}

					if (!this.initActions.TryGetValue(p, out actions))
					{
						return result;
					}

					result = new AccountInfo();
					count++;
					continue;
				}

				// Positions past 7 have no entry, so a block longer than seven lines makes the
				// indexer throw KeyNotFoundException.
				var action = actions[count];
				action(result, p, hostName);
				
				count++;
			}

			return result;
		}

		/// <summary>
		/// Return the list of lines from the data.
		/// </summary>
		/// <param name="data">Account information.</param>
		/// <returns>Lines collection.</returns>
		public IEnumerable<string> To(AccountInfo data)
		{
			// Seven values are always produced, all null when data is null, so an absent party
			// still fills its seven slots and later blocks keep their positions.
			yield return data != null ? "S" : null;
			// Each text field is transliterated, converted to ISO 8859-1 and stripped of control
			// characters before truncation, so the length limit (70 here) applies to the final
			// text.
			yield return data?.Name.ReplaceDiacritics()
				.ToISO8859_1()
				.RemoveControlChars(true)
				.TruncateTo(70, false);

			yield return data?.PostalAddress.Street.ReplaceDiacritics()
				.ToISO8859_1()
				.RemoveControlChars(true)
				.TruncateTo(70, false);

			yield return data?.PostalAddress.HouseNumber.ReplaceDiacritics()
				.ToISO8859_1()
				.RemoveControlChars(true)
				.TruncateTo(16, false);

			yield return data?.PostalAddress.EffectivePostalCode.ReplaceDiacritics()
				.ToISO8859_1()
				.RemoveControlChars(true)
				.TruncateTo(16, false);

			yield return data?.PostalAddress.EffectiveCity.ReplaceDiacritics()
				.ToISO8859_1()
				.RemoveControlChars(true)
				.TruncateTo(35, false);

			// The country code is written as is, without the text pipeline or a length limit.
			yield return data?.PostalAddress.CountryCode;
		}
	}
}
