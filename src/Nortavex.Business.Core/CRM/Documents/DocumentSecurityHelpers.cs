/*
 * Document access-security support. DocumentSecuritySettings pairs a private dimension id with
 * per-item entries and enforces that only the custom dimension may carry entries.
 * SecurityManageController does the UI work. In a multi-item action it shows a security wizard
 * once and replays the answer for the remaining items through ActionCallerInfo. It also adds one
 * toolbar menu per security entry type, and opens a multi-select browse offering only items not
 * yet assigned to a document.
 */
namespace Nortavex.Business.CRM.Documents;

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using Diag = System.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;
using Nortavex.Utils;

public class DocumentSecuritySettings
{
    public long PrivateDimensionId { get; private set; }

    public IEnumerable<ItemSecuritySetting> SecuritySettings { get; private set; }

    /// <summary>
    /// Sets the dimension with no per-item entries, which is allowed for any dimension id.
    /// </summary>
    public void SetSecurity(long privateDimensionId)
    {
        this.SetSecurity(privateDimensionId, Array.Empty<ItemSecuritySetting>());
    }

    public void SetSecurity(long privateDimensionId, IEnumerable<ItemSecuritySetting> securityItems)
    {
        // Entries are allowed only with the custom dimension. A null or empty sequence passes with
        // any id, while a non-empty one with any other id throws and leaves the previous values
        // unchanged.
        if (privateDimensionId != Constants.DocumentManagement.Dimensions.DocumentSecurityCustom.Id && securityItems != null && securityItems.Any())
        {
            throw new ArgumentException("Security settings are allowed only for custom private dimension id");
        }
        this.PrivateDimensionId = privateDimensionId;
        // Null is stored as an empty array, so readers can enumerate SecuritySettings after any
        // SetSecurity call.
        this.SecuritySettings = securityItems ?? Array.Empty<ItemSecuritySetting>();
    }
}

/// <summary>
/// One per-item security entry: the item's ItemId and ItemBOID, a type id, and write and delete
/// flags.
/// </summary>
public class ItemSecuritySetting
{
    public long ItemId { get; set; }

    public long ItemBOID { get; set; }

    public long TypeId { get; set; }

    public bool CanWrite { get; set; }

    public bool CanDelete { get; set; }
}

public class SecurityManageController
{
    private static readonly TraceSource ts = new TraceSource("Business.DocumentManagement");

    private readonly Portal portal;

    public SecurityManageController(Portal portal)
    {
        this.portal = portal;
    }

    /// <summary>
    /// On the first call of an action, opens the wizard prefilled from the document's private
    /// dimension. Cancelling records No in MultiActionAnswer and returns (0, empty). Confirming
    /// stores the chosen dimension and entries in ActionCallerInfo. Later calls of the same action
    /// return (0, empty) when the first was cancelled, and otherwise return the stored values
    /// without showing the dialog again.
    /// </summary>
    public (long PrivateDimensionId, List<ItemSecuritySetting>) GetSecuritySettings(BusinessItem businessItem, IEnumerable<ItemSecuritySetting> itemSecuritySettings)
    {
        if (businessItem.ActionCallerInfo.IsFirst)
        {
            var secBusItem = this.portal.CreateItem(Constants.DocumentManagement.Objects.DocumentSecurityWizard.Guid, false);
            try
            {
                secBusItem.Properties["Runtime_Private_Dimension_ID"].Value = businessItem.Properties["Document_Private_Dimension_ID"].Value;
                if (businessItem.Properties["Document_Private_Dimension_ID"].ValueAsInt64 == Constants.DocumentManagement.Dimensions.DocumentSecurityCustom.Id)
                {
                    // The current entries are passed as a new list, and only when the document
                    // already uses the custom dimension.
                    secBusItem.SetObject("ItemSecuritySettings", itemSecuritySettings.ToList());
                }
                // Any dialog result other than OK counts as cancel.
                if (secBusItem.ShowDialog() != BusinessItem.BW2DialogResult.OK)
                {
                    businessItem.ActionCallerInfo.MultiActionAnswer = MessageBoxButton.No;
                    return (0, new List<ItemSecuritySetting>());
                }

                var securSettings = (List<ItemSecuritySetting>)secBusItem.GetObject("ItemSecuritySettings");
                businessItem.ActionCallerInfo["Runtime_Private_Dimension_ID"] = secBusItem.Properties["Runtime_Private_Dimension_ID"].Value;
                businessItem.ActionCallerInfo["Runtime_SecSetting"] = securSettings;
                return (secBusItem.Properties["Runtime_Private_Dimension_ID"].ValueAsInt64, securSettings);
            }
            finally
            {
                // The wizard item is closed on every path, including returns and exceptions.
                BusinessItem.CloseItemIfOpen(secBusItem);
            }
        }

        if (businessItem.ActionCallerInfo.MultiActionAnswer == MessageBoxButton.No)
        {
            return (0, new List<ItemSecuritySetting>());
        }

        // The dimension stored at the confirmation step is cast back to long. A missing stored
        // list becomes an empty list.
        return ((long)businessItem.ActionCallerInfo["Runtime_Private_Dimension_ID"], (List<ItemSecuritySetting>)businessItem.ActionCallerInfo["Runtime_SecSetting"] ?? new List<ItemSecuritySetting>());
    }

    /// <summary>
    /// Fetches the cached ids of all security entry types and orders them by drop-down text. It
    /// then adds one toolbar cell group holding one menu item per type, keyed "Sec:" plus the id
    /// and enabled according to isSecurityEditable. Failures are logged, not thrown, and the result
    /// is always 0.
    /// </summary>
    public int AddSecuritySettingsActionsToToolbar(TreeGrid tg, Menus menus, bool isSecurityEditable)
    {
        try
        {
            var allsecCatIds = this.portal.Cache.GetCachedIDs(Constants.DocumentManagement.Objects.SecurityEntryType.Id);
            var orderedSecCatItemTexts = allsecCatIds.Select(c => this.portal.Cache.GetItemTextDropDown(c)).ToArray();
            // Sorts the id array in place by the matching texts. For example, ids [7, 3] with
            // texts ["b", "a"] become [3, 7].
            Array.Sort(orderedSecCatItemTexts, allsecCatIds);
            var menuGroupID = tg.ToolBar.AddCell(false);
            foreach (var secCatId in allsecCatIds)
            {
                var newItem = menus.Add("Sec:" + secCatId, this.portal.Cache.GetItemTextMedium(secCatId), this.portal.Cache.GetItemTextPictureName(secCatId), string.Empty);
                newItem.Enabled = isSecurityEditable;
                tg.ToolBar.Add(newItem, true, menuGroupID);
            }
        }
        catch (Exception ex)
        {
            ts.Error(ex, $"Error when adding the security settings grid menus");
        }
        return 0; //dummy
    }

    /// <summary>
    /// Resolves the business object to browse from the security type's custom item id field. Items
    /// already linked to the document with this type are excluded by a subquery, and the user picks
    /// from the rest. The chosen ids are returned only when the browse ends with OK; otherwise an
    /// empty array is returned.
    /// </summary>
    public long[] GetNewSecurityValues(long securityTypeId, long documentId, BusinessItem sourceDocument)
    {
        var BOId = this.portal.Cache.GetItemID(securityTypeId, "[{Dimension_Custom1_Item_ID}]");
        var whereClause = $"NOT [{{IDFIELD}}] IN (SELECT ItemSecuritySetting_Item_ID FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Related_Item_ID= {documentId} AND ItemSecuritySetting_Type_Dimension_ID= {securityTypeId})";
        try
        {
            var itemText = this.portal.Cache.GetItemText(securityTypeId, "[{Dimension_CustomText01}]");
            // Text equal to the placeholder itself is treated as unset. Any other non-empty text
            // is ANDed into the filter as raw SQL.
            if (!itemText.IsEmpty() && itemText != "[{Dimension_CustomText01}]")
            {
                whereClause += " AND (" + itemText + ")";
            }
        }
        catch (Exception ex)
        {
            // If the extra filter cannot be read, the error is logged and the browse runs with
            // only the exclusion clause.
            ts.Error(ex, "Error when getting the value of security setting");
        }

        // Starts as No, so only an explicit OK from the browse counts as a selection.
        var answerButton = MessageBoxButton.No;
        var ids = sourceDocument.BrowseMultiSelect(this.portal.GetItemGUIDbyID(BOId), whereClause, string.Empty, ref answerButton);
        if (answerButton != MessageBoxButton.OK)
        {
            return Array.Empty<long>();
        }
        return ids;
    }
}
