/*
 * Flattens the explorer's category, group and item tree into one list of search entries and passes
 * it, with the search caption, to a view resolved from the container.
 */
using OblaTec.BW2Browser;
using System.Collections.Generic;
using Nortavex.Controls.Explorer;

namespace Nortavex.Business.Common.Explorer
{
    /// <summary>
    /// Provides methods to build the search view in the portal.
    /// </summary>
    internal class SearchController : ISearchController
    {
        /// <summary>
        /// Reads data to display.
        /// </summary>
        /// <param name="interactive">Portal interactive.</param>
        /// <param name="explorerController">Explorer view controller.</param>
        /// <param name="caption">Search text.</param>
        /// <returns>Search view.</returns>
        public ISearchView GetView(
            IInteractive interactive,
            IExplorerController explorerController,
            string caption)
        {
            // Entries are added depth-first, with each category followed by its groups and each
            // group followed by its items. ParentCaption is unset for categories, the category
            // text for groups, and "Category - Group" for items. For example, category "Sales"
            // with group "Orders" gives its items "Sales - Orders".
            IList<SearchItem> items = new List<SearchItem>();

            foreach (var category in explorerController.Categories)
            {
                items.Add(new SearchItem { ViewId = category.Id, Caption = category.Text });
                foreach (var group in category.Groups)
                {
                    items.Add(new SearchItem { ViewId = group.Id, Caption = group.Text, ParentCaption = category.Text });
                    foreach (var item in group.Items)
                    {
                        items.Add(
                            new SearchItem
                            {
                                ViewId = item.Id,
                                Caption = item.Text,
                                ParentCaption = $"{category.Text} - {group.Text}"
                            });
                    }
                }
            }

            // The caption is passed unchanged together with the full list; no filtering by the
            // search text happens in this method.
            var result = ContainerFactory.GetItem<ISearchView>();
            result.Init(caption, items);
            return result;
        }
    }
}
