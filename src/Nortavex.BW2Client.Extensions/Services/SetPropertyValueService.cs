/*
 * Sets one property to one value on one or more business items, starting from an action menu
 * entry. The menu key yields the property name and possibly a fixed value; without one, the value
 * is asked from an item, and a false answer stops the action. A single item is changed at once,
 * through the calling control-data provider, a provider from the factory, or an opened
 * BusinessItem. Several items are handled in a background process in batches of 50. Failures are
 * collected as text, written to a temp file that is then opened, and reported to the user.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.BusinessObjects.SharedActions;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;

namespace Nortavex.BW2Client.Extensions.Services
{
    public class SetPropertyValueService : ISetPropertyValueService
    {
        /// <summary>
        /// Used to trace per-item and per-batch failures.
        /// </summary>
        private static TraceSource ts = new TraceSource("LegacyTraceSource");

        /// <summary>
        /// Translation keys: the first gives the error message shown to the user, the second the
        /// title and progress caption of the background job.
        /// </summary>
        private const string ChangePropertyErrorMessageKey = "ErrorTextOnChangeProperty";
        private const string ChangePropertyActionCaptionKey = "ChangePropertyAction";

        private readonly Portal portal;
        private readonly IBusinessItemTextService businessItemTextService;

        public SetPropertyValueService(Portal portal, IBusinessItemTextService businessItemTextService)
        {
            this.portal = portal;
            this.businessItemTextService = businessItemTextService;
        }

        /// <summary>
        /// An empty list does nothing, and a key that cannot be parsed throws before any item is
        /// touched.
        /// </summary>
        public void ChangePropertyAsBackgroundProcess(IReadOnlyList<ItemUniqueId> uniqueIds, ActionMenuItem actionMenuItem)
        {
            if (!uniqueIds.Any())
            {
                return;
            }

            SetPropertyValueMenuKey menuKey = default;
            if (!SetPropertyValueMenuKey.TryParse(actionMenuItem.Key, ref menuKey))
            {
                throw new ArgumentException("Cannot create " + nameof(SetPropertyValueMenuKey) + " from " + actionMenuItem.Key);
            }

            // Exactly one ID is handled synchronously on the calling thread; two or more go to the
            // background process.
            if (uniqueIds.Count() == 1)
            {
                ProcessItem(uniqueIds.Single(), menuKey, actionMenuItem);
            }
            else
            {
                ProcessItems(uniqueIds, menuKey, actionMenuItem);
            }
        }

        /// <summary>
        /// Tries three targets in order: the calling provider when the ID is 0 or matches it, then
        /// a provider for the first related item, then the item opened for write and saved.
        /// </summary>
        private void ProcessItem(ItemUniqueId uniqueId, SetPropertyValueMenuKey menuKey, ActionMenuItem actionMenuItem)
        {
            void SetProperty(IControlDataProvider item)
            {
                object value = menuKey.Value;
                // The fixed value from the key wins. Otherwise the item supplies the value, and
                // the inverted "NoRestriction" flag is passed on, so that entry must hold a bool.
                // A false result leaves the item unchanged.
                if (!menuKey.HasValue && !item.TryGetValueForSetPropertyValueAction(menuKey.PropertyName, ref value, !(bool)actionMenuItem["NoRestriction"]))
                {
                    return;
                }

                item.OnInvokeActionSetPropertyValue(menuKey.PropertyName, value);
            }

            IControlDataProvider callingControlDataProvider = actionMenuItem.ActionCallerInfo.GetCallingControlDataProvider(false);
            // On the calling provider the value is only set, not saved here.
            if (uniqueId.Id == 0 || callingControlDataProvider.UniqueId == uniqueId)
            {
                SetProperty(callingControlDataProvider);
                return;
            }

            // The provider is looked up from the first related BOID and ID of the caller, not from
            // uniqueId.
            var controlledItem = Nortavex.ContainerFactory.GetItem<IControlDataProviderFactory>().GetControlDataProvider(
                this.portal.GetItemGUIDbyID(actionMenuItem.ActionCallerInfo.RelatedItemBOIDRange.FirstOrDefault()),
                actionMenuItem.ActionCallerInfo.RelatedItemIDRange.FirstOrDefault());

            if (controlledItem != null)
            {
                SetProperty(controlledItem);
                // Save is awaited synchronously, so this call blocks until the save finishes.
                controlledItem.Save().GetAwaiter().GetResult();
                return;
            }

            // In some special cases RelatedItems does not contain the item from CallingBusinessObject
            BusinessItem item = null;
            // Only reached when the factory returns null; the finally block closes the item even
            // when setting or saving throws.
            try
            {
                item = portal.OpenItem(uniqueId, BusinessItem.OpenStyle.OpenForWrite);
                SetProperty(item);
                item.SaveAndClose();
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(item);
            }
        }

        /// <summary>
        /// The value is worked out once, from the first item, and then applied to all of them.
        /// Whether a provider exists for that first item also picks the path for the whole run:
        /// providers when it exists, opened BusinessItems when it does not.
        /// </summary>
        private void ProcessItems(IReadOnlyList<ItemUniqueId> uniqueIds, SetPropertyValueMenuKey menuKey, ActionMenuItem actionMenuItem)
        {
            ItemUniqueId uniqueId = uniqueIds.First();
            var controller = Nortavex.ContainerFactory.GetItem<IControlDataProviderFactory>().GetControlDataProvider(
                this.portal.GetItemGUIDbyID(uniqueId.Boid),
                uniqueId.Id);
            object value = menuKey.Value;
            if (!menuKey.HasValue)
            {
                if (controller != null)
                {
                    if (!controller.TryGetValueForSetPropertyValueAction(menuKey.PropertyName, ref value, !(bool)actionMenuItem["NoRestriction"]))
                    {
                        return;
                    }
                }
                else
                {
                    BusinessItem item = null;
                    try
                    {
                        // Opened read-only just to obtain the value, and closed again before the
                        // background work starts.
                        item = portal.OpenItem(uniqueIds.First(), BusinessItem.OpenStyle.OpenReadOnly);
                        if (!item.TryGetValueForSetPropertyValueAction(menuKey.PropertyName, ref value, !(bool)actionMenuItem["NoRestriction"]))
                        {
                            return;
                        }
                    }
                    finally
                    {
                        BusinessItem.CloseItemIfOpen(item);
                    }
                }
            }

            // The calling business item hosts the background job, and its form is later used to
            // save items.
            BusinessItem owner = actionMenuItem.ActionCallerInfo.GetCallingBusinessItem(true);
            // The job stays open when it failed so the user can see the errors.
            owner.ExecuteAsBackgroundProcess<IInteractive>(
                new BackgroundProcessSettings()
                {
                    KeepOpenOptions = BackgroundProcessKeepOpenOptions.KeepOpenCompletedFailed,
                    Title = ChangePropertyActionCaptionKey,
                },
                (backgroundProcess, interactive) =>
                {
                    if (controller != null)
                    {
                        ProcessItems(uniqueIds, menuKey.PropertyName, value, owner.Host.GetForm, actionMenuItem, backgroundProcess, false);
                    }
                    else
                    {
                        ProcessItems(uniqueIds, menuKey.PropertyName, value, owner.Host.GetForm, actionMenuItem, backgroundProcess, true);
                    }
                });
        }

        /// <summary>
        /// Example: 120 IDs run as batches of 50, 50 and 20. Cancellation is checked before each
        /// batch, and countProcessed carries over between batches through the return value.
        /// </summary>
        private void ProcessItems(IReadOnlyList<ItemUniqueId> uniqueIds, string propertyName, object value, Form form, ActionMenuItem actionMenuItem, IBackgroundProcess backgroundProcess, bool processBusinessItem)
        {
            var errors = new StringBuilder();
            int batchSize = 50;
            int countTotal = uniqueIds.Count;
            int countProcessed = 0;
            int countFailed = 0;
            Action<ProgressEventArgs> progressChange = backgroundProcess.OnProgressChanged;
            while (uniqueIds.Any() && !backgroundProcess.CancellationToken.IsCancellationRequested)
            {
                var batchUniqueIds = uniqueIds.Take(batchSize);
                // The Take above still reads the previous list object, so reassigning the variable
                // does not shift the current batch.
                uniqueIds = uniqueIds.Skip(batchSize).ToList();
                try
                {
                    if (processBusinessItem)
                    {
                        countProcessed = ProcessBusinessItemBatch(batchUniqueIds, propertyName, value, form, backgroundProcess, errors, countProcessed, countFailed, countTotal, progressChange);
                    }
                    else
                    {
                        countProcessed = ProcessBatchViaCPortal(batchUniqueIds, propertyName, value, backgroundProcess, errors, countProcessed, countFailed, countTotal, progressChange);
                    }
                }
                catch (Exception ex)
                {
                    // A batch-level exception marks the job failed and is recorded, and the loop
                    // moves on to the next batch.
                    backgroundProcess.SetFailed();
                    errors.AppendLine("Failed to save batch: " + ex.Message);
                    ts.Error(ex, "Failed to save batch");
                }
            }

            if (errors.Length > 0)
            {
                LoggingErrors(errors, actionMenuItem);
            }
        }

        /// <summary>
        /// Each item is opened for write and given the value. Its save is written into its own
        /// script, which is then added to one transactional script, so the whole batch is written
        /// by the single Execute at the end. A failing item is counted and recorded while the rest
        /// go on.
        /// </summary>
        private int ProcessBusinessItemBatch(IEnumerable<ItemUniqueId> batchUniqueIds, string propertyName, object value, Form form, IBackgroundProcess backgroundProcess, StringBuilder errors, int countProcessed, int countFailed, int countTotal, Action<ProgressEventArgs> progressChange)
        {
            using (var transactionalDbs = this.portal.CreateTransactionalDBScript())
            {
                foreach (var uniqueId in batchUniqueIds)
                {
                    BusinessItem item = null;
                    try
                    {
                        item = portal.OpenItem(uniqueId, BusinessItem.OpenStyle.OpenForWrite);
                        item.OnInvokeActionSetPropertyValue(propertyName, value);

                        using (var itemDbs = this.portal.CreateDBScript())
                        {
                            // The save runs on the form's UI thread via Invoke, which blocks until
                            // the save is done.
                            form.Invoke((Action)delegate { item.SaveAndCloseToDBScript(itemDbs, false); });
                            transactionalDbs.AddScript(itemDbs);
                        }
                    }
                    catch (Exception ex)
                    {
                        countFailed++;
                        HandleError(uniqueId, propertyName, ex, backgroundProcess, errors);
                    }
                    finally
                    {
                        BusinessItem.CloseItemIfOpen(item);
                    }

                    // Failed items count as processed too, so the progress still reaches the
                    // total.
                    countProcessed++;
                    if (progressChange != null)
                    {
                        UpdateProgress(backgroundProcess, countProcessed, countTotal, countFailed);
                    }

                    if (backgroundProcess.CancellationToken.IsCancellationRequested)
                    {
                        // Returning here skips Execute, so the saves queued in this batch are not
                        // run.
                        return countProcessed;
                    }
                }

                transactionalDbs.Execute();
            }

            return countProcessed;
        }

        private int ProcessBatchViaCPortal(IEnumerable<ItemUniqueId> batchUniqueIds, string propertyName, object value, IBackgroundProcess backgroundProcess, StringBuilder errors, int countProcessed, int countFailed, int countTotal, Action<ProgressEventArgs> progressChange)
        {
            // Each item is saved right away, so a cancel keeps the items already saved. The outer
            // loop then starts no further batches.
            foreach (var uniqueId in batchUniqueIds)
            {
                // A fresh provider is fetched for each item; if the factory returns null, the call
                // inside the try throws and the item is counted as failed.
                var controller = Nortavex.ContainerFactory.GetItem<IControlDataProviderFactory>().GetControlDataProvider(
                    this.portal.GetItemGUIDbyID(uniqueId.Boid),
                    uniqueId.Id);
                try
                {
                    controller.OnInvokeActionSetPropertyValue(propertyName, value);
                    controller.Save().GetAwaiter().GetResult();
                }
                catch (Exception ex)
                {
                    countFailed++;
                    HandleError(uniqueId, propertyName, ex, backgroundProcess, errors);
                }

                countProcessed++;
                if (progressChange != null)
                {
                    // Same display as UpdateProgress, written inline.
                    backgroundProcess.SetInfoLine1($"{countProcessed}/{countTotal}");
                    backgroundProcess.SetProgressPercent((double)countProcessed / countTotal * 100);
                    backgroundProcess.SetProgressText($"{portal.Translation.GetTranslationText(ChangePropertyActionCaptionKey)} {countProcessed}/{countTotal}. {portal.Translation.GetTranslationText("Failed")}: {countFailed}");
                }

                if (backgroundProcess.CancellationToken.IsCancellationRequested)
                {
                    return countProcessed;
                }
            }

            return countProcessed;
        }

        /// <summary>
        /// Marks the whole job failed, then adds one line to the error text with the item's long
        /// title and the exception message, and traces the full exception.
        /// </summary>
        private void HandleError(ItemUniqueId uniqueId, string propertyName, Exception ex, IBackgroundProcess backgroundProcess, StringBuilder errors)
        {
            backgroundProcess.SetFailed();
            string itemTitle = businessItemTextService.GetText(uniqueId.Id, ItemCacheFormat.Long);
            errors.AppendLine($"Item: " + itemTitle + ", Error: " + ex.Message);
            ts.Error(ex, $"Failed to set property [{propertyName}] for item [{uniqueId}] {itemTitle}");
        }

        private void LoggingErrors(StringBuilder errors, ActionMenuItem actionMenuItem)
        {
            // The file name in the portal's temp folder is made from the current local time down
            // to milliseconds, so each run writes a new file.
            string path = Path.Combine(this.portal.TempPath, $"Error {System.DateTime.Now:yyyy-MM-dd--HH-mm-ss-fff}" + ".txt");
            try
            {
                File.WriteAllText(path, errors.ToString(), Encoding.UTF8);
                actionMenuItem.ActionCallerInfo.GetCallingBusinessItem(true).ShowInformation<IInteractive>(portal.Translation.GetFieldCurrentCaption(ChangePropertyErrorMessageKey, null), "Error", true, null);
                // Opens the file with whatever program the system associates with .txt.
                Process.Start(path);
            }
            catch(Exception ex) {
                ts.Error(ex, "Could not write the file");

                // When writing or opening the file fails, the user still sees the same error
                // message, just without the file.
                actionMenuItem.ActionCallerInfo.GetCallingBusinessItem(true).ShowInformation<IInteractive>(portal.Translation.GetFieldCurrentCaption(ChangePropertyErrorMessageKey, null), "Error", true, null);
            }
        }

        /// <summary>
        /// Example: 25 of 200 processed with 3 failed shows "25/200", 12.5 percent, and a caption
        /// ending in "25/200. Failed: 3", with the words translated.
        /// </summary>
        private void UpdateProgress(IBackgroundProcess backgroundProcess, int countProcessed, int countTotal, int countFailed)
        {
            backgroundProcess.SetInfoLine1($"{countProcessed}/{countTotal}");
            backgroundProcess.SetProgressPercent((double)countProcessed / countTotal * 100);
            backgroundProcess.SetProgressText($"{portal.Translation.GetTranslationText(ChangePropertyActionCaptionKey)} {countProcessed}/{countTotal}. {portal.Translation.GetTranslationText("Failed")}: {countFailed}");
        }
    }
}
