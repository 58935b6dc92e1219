/*
 * Shows two anchor dialogs, each a business item created from a fixed item identifier: one names a
 * new anchor and one picks anchors to delete. Both methods load the caller's key/value pairs into
 * the dialog's Runtime_Anchors list, show it modally and read the outcome from other Runtime_
 * properties. Each method closes the item in a finally block on every path. When the inherited
 * IsInteractive flag is false, no dialog opens and a neutral result is returned.
 */
using System.Collections.Generic;

using Nortavex.Utils;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.BW2Client.Extensions
{
    internal class AnchorsInteractive : Interactive, IAnchorsInteractive
    {
        private const string AddItemGuid = "614711dc-4e6a-4879-8953-7d35e527dcac";
        private const string DeleteItemGuid = "6a7948d4-2cec-4616-93e5-6c2127cc2a82";

        public AnchorsInteractive(Portal portal)
            : base(portal)
        {
        }

        /// <summary>
        /// Returns null when not interactive or when the dialog ends with anything other than OK;
        /// otherwise returns the Runtime_AnchorName text. A null or empty anchors dictionary still
        /// opens the dialog, with an empty list.
        /// </summary>
        public string CreateAnchorName(IDictionary<string, string> anchors)
        {
            if (!IsInteractive)
            {
                return null;
            }

            var businessItem = Item.CreateItem(AddItemGuid, false);

            try
            {
                var items = new OblaTec.BW2Browser.Tools.ListItems(true);
                if (!anchors.IsEmpty())
                {
                    foreach (var anchor in anchors)
                    {
                        items.Add(new OblaTec.BW2Browser.Tools.ListItem(anchor.Key, anchor.Value, items));
                    }
                }

                // The list is assigned before ShowDialog so the dialog opens with the existing
                // anchors.
                businessItem.Properties["Runtime_Anchors"].ListItems = items;

                return businessItem.ShowDialog() != BusinessItem.BW2DialogResult.OK
                    ? null
                    : businessItem.Properties["Runtime_AnchorName"].ValueAsString;
            }
            finally
            {
                businessItem.AutoDispose = true;
                businessItem.Close();
            }
        }

        /// <summary>
        /// Returns an empty set when not interactive, when there are no anchors or when the dialog
        /// is cancelled; an empty dictionary opens no dialog.
        /// </summary>
        public HashSet<string> DeleteAnchors(IDictionary<string, string> anchors)
        {
            var result = new HashSet<string>();

            if (!IsInteractive)
            {
                return result;
            }

            if (anchors.IsEmpty())
            {
                return result;
            }

            var businessItem = Item.CreateItem(DeleteItemGuid, false);

            try
            {
                var items = new OblaTec.BW2Browser.Tools.ListItems(true);

                foreach (var anchor in anchors)
                {
                    items.Add(new OblaTec.BW2Browser.Tools.ListItem(anchor.Key, anchor.Value, items));
                }

                businessItem.Properties["Runtime_Anchors"].ListItems = items;

                if (businessItem.ShowDialog() != BusinessItem.BW2DialogResult.OK)
                {
                    return result;
                }

                var deletedAnchorsItems = businessItem.Properties["Runtime_DeletedAnchors"].ListItems;

                for (int i = 0; i < deletedAnchorsItems.Count; i++)
                {
                    // A HashSet returns a key listed twice only once; a key that is not a string
                    // is added as null.
                    result.Add(deletedAnchorsItems[i].Key as string);
                }

                return result;
            }
            finally
            {
                businessItem.AutoDispose = true;
                businessItem.Close();
            }
        }
    }
}
