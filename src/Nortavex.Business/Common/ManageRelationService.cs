/*
 * Adds or removes relations between the selected records and a set of values chosen through a
 * control data provider, driven by a colon-separated action key. ItemRelationActionInvoke resolves
 * the record ids first, saving a new caller if needed. It then picks a provider, asks it for the
 * values and routes to the add or remove path. When no provider is found for the first record, the
 * calling business item stands in, and relations are written directly through business items and a
 * relation table named in configuration. Otherwise each record's own provider handles the change.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Nortavex.ObjectModel;
using Nortavex.Utils;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.BusinessObjects.SharedActions;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.Common;

public class ManageRelationService : IManageRelationService
{
    /// <summary>
    /// Used for id and GUID lookups, configuration, translations, SQL queries and opening items;
    /// every method depends on it.
    /// </summary>
    private readonly Portal portal;

    public ManageRelationService(Portal portal)
    {
        this.portal = portal;
    }

    public void ItemRelationActionInvoke(ActionMenuItem actionMenuItem)
    {
        // Resolved first because the provider lookup below uses the first id, which must already
        // be a saved, non-zero id.
        var relatedItemIds = GetRelatedItemIds(actionMenuItem);
        // The key must have four segments; segment 1 is the action, and the deconstruction binds
        // segment 2 to callingGuid and segment 3 to relationObjectGuid by position.
        var (action, callingGuid, relationObjectGuid) = ProcessActionKey(actionMenuItem.Key);
        var processWithBusinessItem = false;
        // The provider is looked up by the first record's business object GUID and id; a null
        // result switches everything below to the business-item path.
        var controller = ContainerFactory.GetItem<IControlDataProviderFactory>()
            .GetControlDataProvider(
            portal.GetItemGUIDbyID(actionMenuItem.ActionCallerInfo.RelatedItemBOIDRange[0]), relatedItemIds[0]);
        if (controller == null)
        {
            processWithBusinessItem = true;
            controller = actionMenuItem.ActionCallerInfo.GetCallingBusinessItem(false);
        }

        // Values are requested with callingGuid; a null result ends the action without any change.
        var values = GetValues(actionMenuItem, relatedItemIds, controller, callingGuid);

        if (values == null)
        {
            return;
        }

        // Any action segment other than add or remove does nothing once the values have been
        // fetched.
        if (action == "add")
        {
            // Extra properties stored on the parent menu item are written with each new relation;
            // when the entry is null an empty dictionary is used.
            var additionalProps = (Dictionary<string, object>?)actionMenuItem.Parent["AdditionalProperties"] ?? [];
            SaveRelations(relatedItemIds, values, relationObjectGuid, callingGuid, additionalProps, processWithBusinessItem);
        }
        else if (action == "remove")
        {
            RemoveRelation(relatedItemIds, controller, values, relationObjectGuid, callingGuid, processWithBusinessItem);
        }
    }

    /// <summary>
    /// Returns the caller's related ids, replacing a lone 0 (an unsaved caller) with the id
    /// obtained by saving it. It throws if any id is still 0, e.g. [0] for a caller that is not
    /// new, or [4, 0].
    /// </summary>
    private long[] GetRelatedItemIds(ActionMenuItem actionMenuItem)
    {
        var relatedItemIds = actionMenuItem.ActionCallerInfo.RelatedItemIDRange;
        if (relatedItemIds.Length == 1 && relatedItemIds[0] == 0)
        {
            var callingItem = actionMenuItem.ActionCallerInfo.GetCallingControlDataProvider(false);
            relatedItemIds[0] = TrySaveAndGetIdForNewItem(callingItem);
        }

        if (relatedItemIds.Any(c => c == 0))
        {
            throw new ArgumentException("Item relations can be created only if all ids are valid");
        }

        return relatedItemIds;
    }

    /// <summary>
    /// Saves a new item and returns its assigned id; for an item that is not new it returns 0,
    /// which GetRelatedItemIds then rejects.
    /// </summary>
    private long TrySaveAndGetIdForNewItem(IControlDataProvider callingItem)
    {
        if (callingItem.IsNew)
        {
            try
            {
                callingItem.Save();
            }
            catch
            {
                // On a failed save the user sees a translated message, and the original exception
                // still propagates.
                callingItem.GetInteractive<IInteractive>().ShowInformation(new ShowInformationInfo
                {
                    Message = portal.Translation.GetTranslationText("SettingRelationForUnsavedItemError")
                });
                throw;
            }
            
            return callingItem.ID;
        }

        return 0;
    }

    /// <summary>
    /// Splits the key on ':' and returns segments 1, 2 and 3; any count other than four segments
    /// throws. E.g. "k:add:g1:g2" gives ("add", "g1", "g2").
    /// </summary>
    private (string action, string relationObjectGuid, string callingGuid) ProcessActionKey(string actionMenuItemKey)
    {
        var keyInfos = actionMenuItemKey.Split(':');
        if (keyInfos.Length != 4)
        {
            throw new ArgumentException("Couldn't process the action key");
        }

        return (keyInfos[1], keyInfos[2], keyInfos[3]);
    }

    /// <summary>
    /// Pairs each id with the business object id at the same index of RelatedItemBOIDRange, so both
    /// ranges must line up, and lets the provider return the chosen values or null.
    /// </summary>
    private long[]? GetValues(ActionMenuItem actionMenuItem, long[] relatedItemIdRange, IControlDataProvider controller, string relationObjectGuid)
    {
        var itemUniqueIds = new ItemUniqueId[relatedItemIdRange.Length];
        for (var i = 0; i < relatedItemIdRange.Length; i++)
        {
            itemUniqueIds[i] = new ItemUniqueId(relatedItemIdRange[i], actionMenuItem.ActionCallerInfo.RelatedItemBOIDRange[i]);
        }
        
        try
        {
            return controller.GetValueForManageRelationAction(relationObjectGuid, itemUniqueIds);
            
        }
        catch (InvalidDataException)
        {
            // Before an invalid-data error is rethrown, the caller's multi-action answer is set to
            // Cancel.
            actionMenuItem.ActionCallerInfo.MultiActionAnswer = OblaTec.BW2Browser.Forms.MessageBoxButton.Cancel;
            throw;
        }
    }

    /// <summary>
    /// Splits the ids into batches of at most 100 and processes them in order; e.g. 250 ids become
    /// batches of 100, 100 and 50. Each batch is written on its own, so a failure in a later batch
    /// leaves earlier batches applied.
    /// </summary>
    private void SaveRelations(long[] idRange, long[] values, string relationItemGuid, string itemGuid, Dictionary<string, object> additionalProps, bool processWithBusinessItem)
    {
        var singleUpdateLimit = 100;
        while (idRange.Any())
        {
            var batchIds = idRange.Take(singleUpdateLimit).ToArray();
            idRange = idRange.Skip(singleUpdateLimit).ToArray();
            
            ProcessBusinessItemBatch(batchIds, values, relationItemGuid, itemGuid, additionalProps, processWithBusinessItem);
        }
    }

    private void ProcessBusinessItemBatch(long[] batchIds, long[] values, string relationItemGuid, string itemGuid, Dictionary<string, object> additionalProps, bool processWithBusinessItem)
    {
        if (processWithBusinessItem)
        {
            // On the business-item path the relation column names and the table come from the
            // relation object's configuration tag.
            var (firstRelationPropertyName, secondRelationPropertyName, relationTable) = GetRelationInfos(relationItemGuid);
#nullable disable
            // Reads the rows that already link an id of this batch to one of the values and keys
            // them as "id.value" (e.g. "7.3"), so the filter below can drop pairs that exist.
            var notApplicableIds = portal.GetTable(
                $"""

                            SELECT {firstRelationPropertyName}, {secondRelationPropertyName}
                            FROM {relationTable}
                            WHERE {secondRelationPropertyName} IN ({string.Join(", ", values)})
                            AND {firstRelationPropertyName} IN ({string.Join(", ", batchIds)})
                            """)
                .GetTableRows()
                .Select(c => $"{c.AsString(firstRelationPropertyName)}.{c.AsString(secondRelationPropertyName)}")
                .ToHashSet(StringComparer.InvariantCultureIgnoreCase);
#nullable restore
            // Each id gets only the values it still lacks, so existing links are not created again.
            CreateRelationByBusinessItem(batchIds,
                rid => values.Where(val => !notApplicableIds.Contains($"{rid}.{val}")).ToArray(), 
                firstRelationPropertyName, secondRelationPropertyName, relationItemGuid, additionalProps);
        }
        else
        {
            // The provider path passes every value for each id, with no check for existing links.
            CreateRelationViaCPortal(batchIds, values, itemGuid);
        }
    }

    /// <summary>
    /// Parses tag 0 of the relation object's configuration as three names separated by ';' or ',';
    /// e.g. "A;B;T" yields (A, B, T). An empty tag or any other part count throws
    /// ArgumentException.
    /// </summary>
    private (string firstRelationProperty, string secondRelationProperty, string relationTable) GetRelationInfos(string relationItemGuid)
    {
        var info = portal.ConfigurationInfo.BusinessObjectInfos[relationItemGuid];
        if (!info.get_Tags(0).IsEmpty())
        {
            var items = info.get_Tags(0).Replace(";", ",").Split(',');
            if (items.Length == 3)
            {
                return (items[0], items[1], items[2]);
            }
        }

        throw new ArgumentException($"Unable to parse relationItemGuid:{relationItemGuid}");
    }

    /// <summary>
    /// Queues all relation inserts for the batch in one transactional script and runs it once after
    /// the loop. If opening or saving any item throws, Execute is never reached for that batch.
    /// </summary>
    private void CreateRelationByBusinessItem(long[] batchIds, Func<long, long[]> valuesOfId, string firstRelationPropertyName, string secondRelationPropertyName, string relationItemGuid, Dictionary<string, object> propertiesWithValues)
    {
        using var script = portal.CreateTransactionalDBScript();
        foreach (var id in batchIds)
        {
            BusinessItem item = null;
            try
            {
                // Opened for write because both the relation and the save go into the script.
                item = portal.OpenItem(id, BusinessItem.OpenStyle.OpenForWrite);
                item.AddRelationToDBScipt(script, firstRelationPropertyName, secondRelationPropertyName,
                    relationItemGuid, valuesOfId(id), propertiesWithValues);
                item.SaveAndCloseToDBScript(script, false);
            }
            finally
            {
                // Closes the item even when adding or saving fails, so no item is left open.
                BusinessItem.CloseItemIfOpen(item);
            }
        }

        script.Execute();
    }

    /// <summary>
    /// Resolves each record's own provider by its business object GUID and blocks until its add
    /// handler completes.
    /// </summary>
    private void CreateRelationViaCPortal(long[] batchIds, long[] values, string itemGuid)
    {
        foreach (var id in batchIds)
        {
            ContainerFactory.GetItem<IControlDataProviderFactory>()
                .GetControlDataProvider(portal.GetItemBOGUID(id), id)
                .OnAddRelationAction(itemGuid, values)
                .ConfigureAwait(false).GetAwaiter().GetResult();
            
        }
    }

    /// <summary>
    /// Removes the values from each record in turn, without batching. The business-item path uses
    /// the configured names and relation table, and the other path uses each record's provider.
    /// </summary>
    private void RemoveRelation(long[] idRange, IControlDataProvider controller, long[] values, string relationItemGuid, string itemGuid, bool processWithBusinessItem)
    {
        if (processWithBusinessItem)
        {
            var (firstRelationPropertyName, secondRelationPropertyName, relationTable) = GetRelationInfos(relationItemGuid);
            foreach (var id in idRange)
            {
                BusinessItem item = null;
                try
                {
                    // Opened in normal mode; the removal is handed to the item together with the
                    // relation table name rather than queued in a script.
                    item = portal.OpenItem(id, BusinessItem.OpenStyle.Normal);
                    item.RemoveRelation(firstRelationPropertyName, secondRelationPropertyName, relationTable, values);
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(item);
                }
            }
            
        }
        else
        {
            // The provider path removes all values through the provider resolved for each record.
            foreach (var id in idRange)
            {
                ContainerFactory.GetItem<IControlDataProviderFactory>()
                    .GetControlDataProvider(portal.GetItemBOGUID(id), id)
                    .OnRemoveRelationAction(itemGuid, values)
                    .ConfigureAwait(false).GetAwaiter().GetResult();
            }
        }
    }
}
