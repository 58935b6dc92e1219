/*
 * Finds the desktop item for one business object. Init stores the business item. GetDesktopItem
 * then flattens categories, groups and navigation items, picks the first item whose
 * BusinessObjectId equals the subclass's id, and lets the subclass build the result from it.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.Controls.Explorer;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers;

/// <summary>
/// Base class for <see cref="DesktopItem"/> controller.
/// </summary>
/// <typeparam name="TViewInfo">Type of view infoirmation.</typeparam>
internal abstract class DesktopItemBaseController<TViewInfo> : IDesktopItemController<TViewInfo>
	where TViewInfo : DesktopItemViewInfo
{
	#region Properties

	/// <summary>
	/// Gets business item.
	/// </summary>
	protected OblaTec.BW2Browser.BusinessObjects.BusinessItem BusinessItem { get; private set; }

	/// <summary>
	/// Gets identifier of the business object.
	/// </summary>
	protected abstract long BusinessObjectId { get; }

	#endregion

	#region Methods

	/// <summary>
	/// The data provider is unused here, and overrides can read it.
	/// </summary>
	public virtual async Task<IDesktopItemController<TViewInfo>> Init(
		OblaTec.BW2Browser.BusinessObjects.BusinessItem businessItem,
		DesktopItemDataProvider dataProvider)
	{
		this.BusinessItem = businessItem;
		return await Task.FromResult(this);
	}

	public DesktopItemInfo GetDesktopItem(System.Collections.Generic.IEnumerable<MainMenuCategoryInfo> categories)
	{
		// Taking the first match means that when ids are duplicated, the earliest category and
		// group wins.
		var item = categories
			.SelectMany(category => category.Groups, (category, groupInfo) => new { category, groupInfo })
			.SelectMany(a => a.groupInfo.Items, (a, item) => new { a, item })
			.Where(a => a.item.BusinessObjectId == this.BusinessObjectId)
			.Select(a => a.item)
			.FirstOrDefault();

		// When nothing matches, including when the categories are empty, the result is null and
		// the subclass is not called.
		if (item == null)
			return null;

		return this.GetDesktopItem(item);
	}

	protected abstract DesktopItemInfo GetDesktopItem(NavigationItemInfo navigationItem);

	#endregion
}
