/*
 * Looks up and stores standard accounting-entry texts tied to a debit/credit financial-account
 * pair. Reads go through the portal cache: each cached ID of the standard-text object is filtered
 * by the account IDs stored on it, mapped to its caption text and de-duplicated. The two-account
 * overload needs both sides to match, while the one-account overload accepts a match on either
 * side. Saving first asks the database whether the same caption already exists for the pair in the
 * current user's language, and creates a new item only if it does not.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static Nortavex.Business.Constants.Finance.Objects;

namespace Nortavex.Business.Finance
{
	public class FinancialDocumentTextService : IFinancialDocumentTextService
	{
		/// <summary>
		/// Debit is stored in the Custom2 column and credit in Custom1; item properties, the SQL in
		/// TextExists and the cache lookups all rely on this pairing.
		/// </summary>
		private const string DebitFinancialAccountPropertyName = "Dimension_Custom2_Item_ID";
		private const string CreditFinancialAccountPropertyName = "Dimension_Custom1_Item_ID";

		/// <summary>
		/// Bracketed forms of the same columns, as the cache's GetItemID expects them.
		/// </summary>
		private const string DebitFinancialAccountCachePropertyName = "[{Dimension_Custom2_Item_ID}]";
		private const string CreditFinancialAccountCachePropertyName = "[{Dimension_Custom1_Item_ID}]";

		private Portal Portal { get; }

		public FinancialDocumentTextService(Portal portal)
		{
			Portal = portal;
		}


		/// <summary>
		/// A zero ID on either side throws. The work runs synchronously and Task.FromResult only
		/// wraps the list. Two items with the same caption for the pair yield one string, because
		/// of Distinct.
		/// </summary>
		public async Task<IEnumerable<string>> GetTextsAsync(long debitFinancialAccountId, long creditFinancialAccountId)
		{
			if (debitFinancialAccountId == 0 || creditFinancialAccountId == 0)
			{
				throw new ArgumentException("Credit and debit account should be defined");
			}

			return await Task.FromResult(Portal.Cache.GetCachedIDs(AccountingEntryStandardText.Id)
				.Where(id => debitFinancialAccountId == GetTextDebitFinancialAccountId(id) && creditFinancialAccountId == GetTextCreditFinancialAccountId(id))
				.Select(id => Portal.Cache.GetItemText(id, string.Empty))
				.Distinct()
				.ToList()
			);
		}

		/// <summary>
		/// Returns texts where the account appears on either the debit or the credit side,
		/// de-duplicated by caption.
		/// </summary>
		public async Task<IEnumerable<string>> GetTextsAsync(long financialAccountId)
		{
			if (financialAccountId == 0)
			{
				throw new ArgumentException(nameof(financialAccountId));
			}

			return await Task.FromResult(Portal.Cache.GetCachedIDs(AccountingEntryStandardText.Id)
				.Where(id => financialAccountId == GetTextDebitFinancialAccountId(id) || financialAccountId == GetTextCreditFinancialAccountId(id))
				.Select(id => Portal.Cache.GetItemText(id, string.Empty))
				.Distinct()
				.ToList()
			);
		}

		/// <summary>
		/// Returns false without saving when TextExists finds the same caption for the pair;
		/// otherwise returns the result of SaveAndClose.
		/// </summary>
		public async Task<bool> SaveTextAsync(string text, long debitFinancialAccountId, long creditFinancialAccountId)
		{
			if (TextExists(text, debitFinancialAccountId, creditFinancialAccountId))
			{
				return false;
			}
			
			var standardText = Portal.CreateItem(AccountingEntryStandardText.Guid, false);

			standardText.Properties[DebitFinancialAccountPropertyName].Value = debitFinancialAccountId;
			standardText.Properties[CreditFinancialAccountPropertyName].Value = creditFinancialAccountId;
			// The caption column is chosen by the current language number padded to two digits, so
			// language 3 writes Caption_Caption03.
			standardText.Properties[$"Caption_Caption{Portal.User.CurrentLanguageNumber:00}"].Value = text;

			return await Task.FromResult(standardText.SaveAndClose());

		}

		/// <summary>
		/// ISNULL turns an unset account column into 0, so passing 0 matches texts that have no
		/// account on that side. The text is quoted through CDBStr before it is spliced into the
		/// query, and any count above zero means the text exists.
		/// </summary>
		public bool TextExists(string text, long debitFinancialAccountId, long creditFinancialAccountId)
		{
			var query = $@"SELECT COUNT(*)
FROM terpDimensions
JOIN terpCaptions ON terpDimensions.Dimension_ID = terpCaptions.Caption_ID
WHERE Dimension_BOID = {AccountingEntryStandardText.Id}
AND ISNULL(terpDimensions.{CreditFinancialAccountPropertyName}, 0) = {creditFinancialAccountId}
AND ISNULL(terpDimensions.{DebitFinancialAccountPropertyName}, 0) = {debitFinancialAccountId}
AND terpCaptions.Caption_Caption{Portal.User.CurrentLanguageNumber:00} = {BW2GlobalModule.CDBStr(text)}";

			return Convert.ToInt32(Portal.GetSQLValue(query)) > 0;
		}

		private long GetTextDebitFinancialAccountId(long textId)
		{
			return Portal.Cache.GetItemID(textId, DebitFinancialAccountCachePropertyName);
		}

		private long GetTextCreditFinancialAccountId(long textId)
		{
			return Portal.Cache.GetItemID(textId, CreditFinancialAccountCachePropertyName);
		}
	}
}
