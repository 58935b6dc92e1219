/*
 * Declares reading an item's language number by unique id or by id, and its culture by unique id.
 */
using Nortavex.ObjectModel;
using System.Globalization;

namespace Nortavex.Business.Common
{
	public interface ILanguageService
	{
		int GetItemLanguageNumber(ItemUniqueId uniqueId);

		int GetItemLanguageNumber(long id);

		CultureInfo GetItemCulture(ItemUniqueId uniqueId);
	}
}
