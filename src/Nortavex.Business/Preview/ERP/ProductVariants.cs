/*
 * Adds an e-shop export to a customisable product-variant preview for users in the e-commerce
 * role, and sets how its tree grid filters and folders behave. A left click on the menu item runs
 * the export on a background process: seven export steps run in a fixed order, progress and
 * per-step completion results are gathered through events, and a translated summary of counts is
 * shown at the end. The tree-grid filter hook excludes the grid's active-flag column from filter
 * matching, and the folder methods read limits from constants.
 */
using System;
using System.Collections.Generic;

using OblaTec.BusinessSuite;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;

using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Common;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Business.Preview.ERP
{
    public class ProductVariants : CustomizablePreview, IItemFolders
    {
        private const string MenuItemKey = "ExportToEShop";
        private const string MenuItemCaptionKey = "ExportForWebShop";
        private const string MenuItemPictureId = "LogProductsShop";

        protected override void OnCreate()
        {
            base.OnCreate();

            // The menu item is added only for the e-commerce role, so other users never see the
            // export.
            if (this.Portal.User.IsInRole(Constants.Security.Roles.ECommerce.Guid))
                this.Menus.Add(MenuItemKey, MenuItemCaptionKey, MenuItemPictureId)
                    ["RibbonProperties"] = "group=eshop;groupText=eShop";
        }

        /// <summary>
        /// Only filter-matching events from a TreeGrid are handled; for example an IDColumn of
        /// "Product_ID" gives the key "Product_Active", compared case-insensitively.
        /// </summary>
        protected override void OnControlEvent(OblaTec.BW2Browser.Forms.Control sender, OblaTec.BW2Browser.Forms.ControlEventArg e)
        {
            base.OnControlEvent(sender, e);
            var args = e as TreeGrid.OnFilterMatching;
            if (args == null) return;
            var key = ((TreeGrid)sender).IDColumn.Replace("_ID", "_Active");
            if (string.Compare(args.Key, key, true) != 0) return;
            // Marking the event handled with no match takes that column out of filter matching.
            args.Handled = true;
            args.IsMatching = false;
        }

        protected override void OnMenuItemClickInternal(OblaTec.BW2Browser.Tools.MenuItem sender, System.Windows.Forms.MouseButtons Button)
        {
            base.OnMenuItemClickInternal(sender, Button);

            // Right clicks and other menu keys still reach the base handler above but do not start
            // the export.
            if (Button != System.Windows.Forms.MouseButtons.Left) return;
            if (sender.Key != MenuItemKey) return;

            // The process cannot be cancelled and disposes itself, so the export always runs all
            // steps once started.
            this.ExecuteAsBackgroundProcess<IInteractive>(new BackgroundProcessSettings
            {
                KeepOpenOptions = BackgroundProcessKeepOpenOptions.None | BackgroundProcessKeepOpenOptions.None,
                IsAutoDispose = true,
                IsAllowCancel = false
            }, (backgroundProcess, interactive) => ExportShopProducts(backgroundProcess, interactive));
        }

        /// <summary>
        /// Runs on the background process; the exporter's events are wired before any export and
        /// detached after the last one.
        /// </summary>
        private void ExportShopProducts(IBackgroundProcess backgroundProcess, IInteractive interactive)
        {
            var eshopExport = ContainerFactory.GetItem<IEShopExport>(null);
            eshopExport.Initialize();

            System.EventHandler<ProgressEventArgs> onProgress = (s, e) =>
                backgroundProcess.OnProgressChanged(e);

            eshopExport.OnProgressChanged += onProgress;

            // Each result starts as a fresh CompletedEventArgs, so a step that raises no
            // completion event still reports that object's default counts rather than failing on
            // null.
            CompletedEventArgs categoryExportResults = new CompletedEventArgs();
            CompletedEventArgs discountExportResults = new CompletedEventArgs();
            CompletedEventArgs debtorPriceExportResults = new CompletedEventArgs();
            CompletedEventArgs productExportResults = new CompletedEventArgs();
            CompletedEventArgs productOptionExportResults = new CompletedEventArgs();
            CompletedEventArgs productImageExportResults = new CompletedEventArgs();
            CompletedEventArgs productDocumentationExportResults = new CompletedEventArgs();

            // Keys must match the Name on each completion event exactly; the dictionary uses the
            // default case-sensitive comparer.
            Dictionary<string, Action<CompletedEventArgs>> actions = new Dictionary<string, Action<CompletedEventArgs>>
            {
                { "Category", (e) => categoryExportResults = e },
                { "Discount", (e) => discountExportResults = e },
                { "DebtorPrice", (e) => debtorPriceExportResults = e },
                { "Product", (e) => productExportResults = e },
                { "ProductOption", (e) => productOptionExportResults = e },
                { "ProductImage", (e) => productImageExportResults = e },
                { "ProductDocumentation", (e) => productDocumentationExportResults = e }
            };

            System.EventHandler<CompletedEventArgs> onSubfolderExportCompleted = (s, e) =>
            {
                // Completion events with an unknown name are ignored rather than thrown.
                if (!actions.TryGetValue(e.Name, out Action<CompletedEventArgs> value))
                {
                    return;
                }

                value(e);
            };

            eshopExport.OnExportCompleted += onSubfolderExportCompleted;

            // The title is set before each step, so the background process shows the step that is
            // running.
            backgroundProcess.SetTitle("Categories");
            eshopExport.ExportCategories();

            backgroundProcess.SetTitle("Images");
            eshopExport.ExportProductImages();

            backgroundProcess.SetTitle("Products");
            eshopExport.ExportProducts();

            backgroundProcess.SetTitle("Discounts");
            eshopExport.ExportDiscounts();

            backgroundProcess.SetTitle("Prices");
            eshopExport.ExportDebtorPrices();

            backgroundProcess.SetTitle("Options");
            eshopExport.ExportProductOptions();

            backgroundProcess.SetTitle("Documentation");
            eshopExport.ExportProductDocumentation();

            // Detached before the summary is shown, so later exporter events no longer update this
            // run's results.
            eshopExport.OnProgressChanged -= onProgress;
            eshopExport.OnExportCompleted -= onSubfolderExportCompleted;

            const string uploadCompletedMessage = "Upload completed.\r\n" +
                               "Categories - success [{cSuccess}], failed [{cFailed}].\r\n" +
                               "Discounts - success [{dSuccess}], failed [{dFailed}].\r\n" +
                               "Debtor prices - success [{debtorPriceSuccess}], failed [{debtorPriceFailed}].\r\n" +
                               "Products - success [{pSuccess}], failed [{pFailed}].\r\n" +
                               "Product options - success [{oSuccess}], failed [{oFailed}].\r\n" +
                               "Product images - uploaded [{iUploaded}], executed [{iExecuted}].\r\n" +
                               "Product documentation - uploaded [{docUploaded}], executed [{docExecuted}].";
            // Placeholders are filled by name, so their order below need not follow the text.
            var message = new LocalizableMessage("UploadCompletedMessage", uploadCompletedMessage);
            message.SetInt32("cSuccess", categoryExportResults.SuccessCount);
            message.SetInt32("cFailed", categoryExportResults.FailedCount);

            message.SetInt32("dSuccess", discountExportResults.SuccessCount);
            message.SetInt32("dFailed", discountExportResults.FailedCount);

            message.SetInt32("debtorPriceSuccess", debtorPriceExportResults.SuccessCount);
            message.SetInt32("debtorPriceFailed", debtorPriceExportResults.FailedCount);

            message.SetInt32("oSuccess", productOptionExportResults.SuccessCount);
            message.SetInt32("oFailed", productOptionExportResults.FailedCount);

            message.SetInt32("pSuccess", productExportResults.SuccessCount);
            message.SetInt32("pFailed", productExportResults.FailedCount);

            // Images and documentation report TotalCount as "executed" in place of a failure
            // count.
            message.SetInt32("iUploaded", productImageExportResults.SuccessCount);
            message.SetInt32("iExecuted", productImageExportResults.TotalCount);

            message.SetInt32("docUploaded", productDocumentationExportResults.SuccessCount);
            message.SetInt32("docExecuted", productDocumentationExportResults.TotalCount);

            interactive.ShowInformation(new ShowInformationInfo
            {
                Message = LocalizableMessageTranslator.Translate(message)
            });
        }

        /// <summary>
        /// Returns null for a negative registry value; for example 3 gives 3 and -1 gives null.
        /// </summary>
        public uint? GetMaxFolders()
        {
            if (Constants.Products.Registry.ExplorerProductIdentifiersNumber.Value >= 0)
                return Convert.ToUInt32(Constants.Products.Registry.ExplorerProductIdentifiersNumber.Value);

            return null;
        }

        public long GetFolderFilterId()
        {
            return Constants.Common.Filters.ExplorerTagsFilter.Id;
        }
    }
}
