/*
 * Adds two actions to the accounts preview and runs each one as a background process. Users in the
 * e-commerce role get a menu item that runs the e-shop customer import through an IEShopImport
 * taken from the container. SaaS administrators get a popup item in the search-result grid that
 * runs the house-number migration on the selected accounts. The migration reads the selected
 * accounts in batches and splits the house number out of street values that have none. It saves
 * the results group by group, retries a failed group one account at a time, and writes the
 * failures to a temporary log that is then opened.
 */
using System;
using System.Linq;
using System.IO;
using System.Text;
using System.Collections.Generic;
using System.Threading;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using TreeGrid = OblaTec.BW2Browser.Controls.TreeGrid;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using Nortavex;

using Nortavex.Business.Common;
using Nortavex.Business.CRM;
using Nortavex.ObjectModel;
using Nortavex.BW2Client.Extensions;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Preview.CRM
{
    public class Accounts : CustomizablePreview
    {
        /// <summary>
        /// Keys for the import menu item, its caption and its picture; ProgressTitleKey is the
        /// title of the import's background process.
        /// </summary>
        private const string MenuItemKey = "ImportFromEShop";
        private const string MenuItemCaptionKey = "ImportFromWebShop";
        private const string MenuItemPictureId = "LogProductsShop";
        private const string ProgressTitleKey = "Accounts";
        /// <summary>
        /// Serves as the migration's menu key and caption key, and through GetCaptionByKey as its
        /// background-process title; ErrorTextOnMigrateActionKey is the caption shown when the
        /// error log is produced.
        /// </summary>
        private const string MigrateActionKey = "MigrateHouseNumber";
        private const string ErrorTextOnMigrateActionKey = "ErrorTextOnChangeProperty";

        protected override void OnCreate()
        {
            base.OnCreate();

            if (Portal.User.IsInRole(Constants.Security.Roles.ECommerce.Guid))
            {
                Menus
                    .Add(MenuItemKey, MenuItemCaptionKey, MenuItemPictureId)
                    ["RibbonProperties"] = "group=eshop;groupText=eShop";
            }

            // The migration item is registered for every user, but OnControlEvent puts it into the
            // grid popup only for SaaS administrators.
            Menus.Add(MigrateActionKey, MigrateActionKey, "GenHome");

        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            // Only the popup of the search-result grid is extended, and only for SaaS
            // administrators.
            if (sender.Name == "TreeGridSearchResult" && e is TreeGrid.OnShowPopupMenu && Portal.User.IsPortalSaaSAdministrator)
            {
                var TG = (TreeGrid)sender;
                var eventArgs = (TreeGrid.OnShowPopupMenu)e;
                // A RowIndex of -1 means the popup did not open over a row, so the item is offered
                // only when the popup opens over an existing row of the grid.
                if (eventArgs.RowIndex > -1 && eventArgs.RowIndex < TG.InnerTable.RowCount)
                {
                    eventArgs.MenuBar.Add(Menus[MigrateActionKey]);
                }
            }
        }

        protected override void OnMenuItemClick(string Key, System.Windows.Forms.MouseButtons button)
        {
            base.OnMenuItemClick(Key, button);

            if (Key == MigrateActionKey)
            {
                var TG = (TreeGrid)Host["TreeGridSearchResult"];

                // The selected ids are read inside the lambda, so they are taken when the
                // background process runs the action, not at click time.
                MigrateHouseNumbersWithProgressItem((cancellationToken, progressChange) => { MigrateHouseNumber(TG.GetSelectedUniqueIds(), cancellationToken, progressChange); });
            }
        }

        /// <summary>
        /// Reads the given accounts in queries of up to 2000 ids and handles the rows in groups of
        /// 50. It parses and saves each group, then reports progress and checks for cancellation.
        /// Failures are counted in errorItems and collected in errorLog; the log is written to a
        /// file only after all batches are done.
        /// </summary>
        protected void MigrateHouseNumber(ItemUniqueId[] itemUniqueIds, CancellationToken cancellationToken, Action<ProgressEventArgs> progressChange)
        {
            int numberProcessedItems = 0;
            int errorItems = 0;
            // For 4,500 selected ids, i takes the values 0, 2000 and 4000, which gives queries of
            // 2000, 2000 and 500 ids and at most 40, 40 and 10 save groups.
            const int takeItems = 50;
            const int takeImportAccounts = 2000;
            int itemUniqueIdsCount = itemUniqueIds.Length;
            var errorLog = new StringBuilder();
            PreviewTrace.Information0("Starting migrate house number from street");


            for (int i = 0; i < itemUniqueIdsCount; i += takeImportAccounts)
            {
                // Get each batch of items
                var accountIds = itemUniqueIds.Skip(i).Take(takeImportAccounts).Select(c => c.Id).ToList();
                // The batch ids go into an IN list; an id with no matching row simply produces
                // nothing to process.
                var items = Portal.GetTable($"Select Account_ID, Account_BOID, Account_Street, Account_HouseNumber from terpAccounts where [Account_ID] in ({string.Join(",", accountIds)})").GetTableRows().ToList();

                for (int j = 0; j < items.Count; j += takeItems)
                {
                    // Grab a few to save each time
                    var tempItems = items.Skip(j).Take(takeItems).ToList();
                    var migratedAccounts = new Dictionary<ItemUniqueId, (string Street, string HouseNumber)>();

                    foreach (var item in tempItems)
                    {
                        var accountId = item.AsInt64("Account_ID");
                        var accountBoid = item.AsInt64("Account_BOID");
                        var street = item.AsString("Account_Street");
                        var houseNumber = item.AsString("Account_HouseNumber");
                        // The item text is fetched for every row so that each error line and trace
                        // names the account.
                        var itemText = Portal.Cache.GetItemTextLong(accountId);

                        // If the street is not empty and the house number is empty, we should try to split it
                        if (string.IsNullOrEmpty(street) == false && string.IsNullOrEmpty(houseNumber))
                        {
                            try
                            {
                                var splitStreetAndHouseNumber = StreetAndHouseNameParser.SplitHouseNumber(street);
                                // A split that returns no house number counts as a failure, and
                                // that account is not saved. Rows that already have a house
                                // number, or have no street, are left untouched.
                                if (string.IsNullOrEmpty(splitStreetAndHouseNumber.HouseNumber))
                                {
                                    errorItems++;
                                    errorLog.AppendLine($"Item: {itemText}. Error: couldn't split the house number");
                                    PreviewTrace.Error1($"Migration item: {itemText} with street [{street}] failed.");
                                }
                                else
                                {
                                    // The key is built from the id and the BOID and must equal the
                                    // UniqueId of the opened item, because TrySaveByBatchItems
                                    // looks up the values by it. An exception from Add on a
                                    // repeated key lands in the catch below.
                                    migratedAccounts.Add(new ItemUniqueId(accountId, accountBoid), (splitStreetAndHouseNumber.StreetName, splitStreetAndHouseNumber.HouseNumber));
                                }
                            }
                            catch (Exception ex)
                            {
                                // Log the error
                                errorItems++;
                                errorLog.AppendLine($"Item: {itemText}. Error: {ex.Message}");
                                PreviewTrace.Error1(ex, $"Migration item: {itemText} with street [{street}] failed.");
                            }
                        }
                    }

                    try
                    {
                        TrySaveByBatchItems(migratedAccounts);
                    }
                    catch(Exception ex)
                    {
                        // The batch failure itself is only traced. The group is then retried one
                        // account at a time, so only the accounts that fail again are counted and
                        // logged.
                        PreviewTrace.Error1(ex, "An error occurred while saving batch items");
                        foreach (var account in migratedAccounts)
                        {
                            try
                            {
                                SaveEachItem(account);
                            }
                            catch (Exception ex1)
                            {
                                // Log the error
                                errorItems++;
                                var itemText = Portal.Cache.GetItemTextLong(account.Key.Id);
                                errorLog.AppendLine($"Item: {itemText}. Error: {ex1.Message}");
                            }
                        }
                    }

                    // Update progress
                    numberProcessedItems += tempItems.Count;
                    // Every row of the group counts as processed, including skipped and failed
                    // rows, and is measured against the number of selected ids. For example, after
                    // the first group the report shows 50 of 4,500, with the failure count as its
                    // text.
                    if (progressChange != null)
                    {
                        var progressInfoText = $"{Portal.Translation.GetFieldCurrentCaption("Failed")}: {errorItems}";
                        progressChange.Invoke(new ProgressEventArgs(numberProcessedItems, itemUniqueIdsCount, progressInfoText));
                    }

                    // If the last chunk was cancelled, don't continue
                    if (cancellationToken.IsCancellationRequested)
                    {
                        // Cancellation is checked only after a group has been saved and reported,
                        // so a group that has started always finishes; returning here also skips
                        // writing the error log.
                        PreviewTrace.Information0("The user aborted the migration");
                        return;
                    }
                }
            }

            if (errorLog.Length > 0)
            {
                try
                {
                    // The timestamp runs to milliseconds, so each run writes its own file in the
                    // portal's temp folder.
                    var tempPath = Path.Combine(Portal.TempPath, $"AccountAddressMigrationErrorLog_{DateTime.Now:yyyy-MM-dd--HH-mm-ss-fff}" + ".txt");
                    File.WriteAllText(tempPath, errorLog.ToString(), Encoding.UTF8);
                    ShowInformation(Portal.Translation.GetFieldCurrentCaption(ErrorTextOnMigrateActionKey), "Error");
                    // Opens the log file with the application the shell associates with .txt
                    // files.
                    System.Diagnostics.Process.Start(tempPath);
                    
                }
                catch (Exception ex)
                {
                    // If writing or opening the file fails, the user still sees the same message,
                    // just without the file.
                    PreviewTrace.Error1(ex, "Could not write the file");
                    ShowInformation(Portal.Translation.GetFieldCurrentCaption(ErrorTextOnMigrateActionKey), "Error");
                }
            }
            PreviewTrace.Information0("Completed migrate house number from street");

        }

        /// <summary>
        /// Opens every account of the group for write in one call, sets both fields, queues each
        /// save into one transactional DB script and executes the script once. If an opened item
        /// has no entry in the dictionary, the lookup throws KeyNotFoundException, and the caller
        /// handles it like any other batch failure. The finally block closes every item still open,
        /// whether or not the script ran.
        /// </summary>
        private void TrySaveByBatchItems(Dictionary<ItemUniqueId, (string Street, string HouseNumber)> migratedAccounts)
        {
            BusinessItem[] accountItems = null;
            try
            {
                accountItems = Portal.OpenItems(migratedAccounts.Keys.Select(c => c.Id).ToArray(), migratedAccounts.Keys.Select(c => c.Boid).ToArray(),
                    BusinessItem.OpenStyle.OpenForWrite);
                using (var writer = Portal.CreateTransactionalDBScript())
                {
                    writer.SuppressServerEvents = true;
                    foreach (var accountItem in accountItems)
                    {
                        accountItem.Properties["Account_Street"].Value = migratedAccounts[accountItem.UniqueId].Street;
                        accountItem.Properties["Account_HouseNumber"].Value = migratedAccounts[accountItem.UniqueId].HouseNumber;
                        accountItem.SaveAndCloseToDBScript(writer);
                    }
                    writer.Execute();
                }
            }
            finally
            {
                if (accountItems != null)
                {
                    foreach (var accountItem in accountItems)
                        BusinessItem.CloseItemIfOpen(accountItem);
                }
            }
        }

        /// <summary>
        /// Writes a single account the same way in its own script; the account is opened by id
        /// alone, and this path serves as the per-account fallback after a failed group save.
        /// </summary>
        private void SaveEachItem(KeyValuePair<ItemUniqueId, (string Street, string HouseNumber)> account)
        {
            BusinessItem item = null;
            try
            {
                item = Portal.OpenItem(account.Key.Id, BusinessItem.OpenStyle.OpenForWrite);
                using (var writer = Portal.CreateTransactionalDBScript())
                {
                    writer.SuppressServerEvents = true;
                    item.Properties["Account_Street"].Value = account.Value.Street;
                    item.Properties["Account_HouseNumber"].Value = account.Value.HouseNumber;
                    item.SaveAndCloseToDBScript(writer);
                    writer.Execute();
                }
            }
            finally
            {
                // Closes the item whether the save succeeded or threw.
                BusinessItem.CloseItemIfOpen(item);
            }
        }

        /// <summary>
        /// Runs the migration delegate as a background process that stays open after a failure or a
        /// cancel. The process's OnProgressChanged is wrapped as the Action callback, and its
        /// CancellationToken is passed on so the migration can stop between groups.
        /// </summary>
        protected void MigrateHouseNumbersWithProgressItem(Action<CancellationToken, Action<ProgressEventArgs>> migrateAction)
        {
            var settings = new BackgroundProcessSettings
            {
                KeepOpenOptions = BackgroundProcessKeepOpenOptions.KeepOpenCompletedFailed | BackgroundProcessKeepOpenOptions.KeepOpenAfterCancel,
                Title = GetCaptionByKey(MigrateActionKey)
            };


            Action<IBackgroundProcess> action = backgroundProcess =>
            {
                Action<ProgressEventArgs> updateBackgroundProcessProgressEventHandler = progressEventArgs =>
                {
                    backgroundProcess.OnProgressChanged(progressEventArgs);
                };

                migrateAction(backgroundProcess.CancellationToken, updateBackgroundProcessProgressEventHandler);
            };

            Parent.ExecuteAsBackgroundProcess(settings, action);


        }
        protected override void OnMenuItemClickInternal(MenuItem sender, System.Windows.Forms.MouseButtons Button)
        {
            base.OnMenuItemClickInternal(sender, Button);

            // Only a left click on the import item starts the import.
            if (Button != System.Windows.Forms.MouseButtons.Left || sender.Key != MenuItemKey) return;

            // The import cannot be cancelled, and the process is disposed automatically when it
            // ends.
            this.ExecuteAsBackgroundProcess<IInteractive>(new BackgroundProcessSettings
            {
                Title = ProgressTitleKey,
                KeepOpenOptions = BackgroundProcessKeepOpenOptions.KeepOpenCompletedFailed | BackgroundProcessKeepOpenOptions.KeepOpenAfterCancel, 
                IsAutoDispose = true,
                IsAllowCancel = false
            }, ImportShopCustomers);
        }

        /// <summary>
        /// Initializes the import service, subscribes the progress and duplicate handlers, and runs
        /// ImportCustomers. The finally block removes the handlers even if the import throws, so
        /// the service keeps no reference to them.
        /// </summary>
        private void ImportShopCustomers(IBackgroundProcess backgroundProcess, IInteractive interactive)
        {
            EventHandler<ProgressEventArgs> updateBackgroundProcessProgressEventHandler = (sender_p, e) =>
            {
                backgroundProcess.OnProgressChanged(e);
            };

            // Duplicate accounts and contacts found during the import are handed to this wrapper,
            // which is built on the current Portal.
            var eventWrapper = new Nortavex.Business.CRM.Accounts.ExistsEventWrapper(Portal);
            EventHandler<Nortavex.Business.CRM.Accounts.AccountExistsEventArgs> accountsOnDuplicatedEventHandler = (sender_p, e) =>
            {
                eventWrapper.OnAccountExists(sender_p, e);
            };
            EventHandler<Nortavex.Business.CRM.Accounts.ContactExistsEventArgs> contactsOnDuplicatedEventHandler = (sender_p, e) =>
            {
                eventWrapper.OnContactExists(sender_p, e);
            };

            IEShopImport eShopStore = ContainerFactory.GetItem<IEShopImport>();
            eShopStore.Initialize();
            eShopStore.OnProgressChanged += updateBackgroundProcessProgressEventHandler;
            eShopStore.OnDuplicatedAccount += accountsOnDuplicatedEventHandler;
            eShopStore.OnDuplicatedContact += contactsOnDuplicatedEventHandler;
            try
            {
                eShopStore.ImportCustomers();
            }
            finally
            {
                eShopStore.OnDuplicatedAccount -= accountsOnDuplicatedEventHandler;
                eShopStore.OnDuplicatedContact -= contactsOnDuplicatedEventHandler;
                eShopStore.OnProgressChanged -= updateBackgroundProcessProgressEventHandler;
            }
        }
    }
}
