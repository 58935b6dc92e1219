/*
 * Fans each export operation out to one EShopExport per active shop connector and merges their
 * events into its own. The connectors are queried once, in the constructor. Initialize and every
 * Export method call the same method on each shop in list order. ExecuteForAll attaches this
 * object's handlers to a shop only while that shop runs, so listeners see events from one shop at
 * a time, with this object as sender.
 */
using System;
using System.Collections.Generic;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.EShop.PhpepperShop
{
    //For every registered shop in Nortavex instance we create EShopExport instance in this class. When export is invoked the method suppported for export is invoked on every EShopExport instance.
    public class EShopsExport : IEShopExport
    {
        /// <summary>
        /// Resolved on every access, so the current portal instance is used rather than one
        /// captured at construction.
        /// </summary>
        protected Portal Portal => Portal.CurrentInstance;

        protected List<IEShopExport> shopExports;

        public event EventHandler<ProgressEventArgs> OnProgressChanged;
        public event EventHandler<CompletedEventArgs> OnExportCompleted;

        public EShopsExport()
        {
            shopExports = new List<IEShopExport>();
            // Inner joins keep only active connectors that have both an e-shop connector row and a
            // shop. The list is fixed at construction, so later changes need a new instance.
            var shopIdTable = Portal.GetTable("SELECT EShopConnector_ID FROM terpExternalConnectors \r\nJOIN terpEShopConnectors ON ExternalConnector_ID = EShopConnector_ID\r\nJOIN terpShops ON Shop_ID = EShopConnector_Shop_ID\r\nWHERE ExternalConnector_Active = 1");
            for (int i = 0; i < shopIdTable.RowCount; i++)
            {
                shopExports.Add(new EShopExport(Convert.ToInt64(shopIdTable.GetValue(i, 0))));
            }
        }

        public void Initialize()
        {
            foreach (var shopExport in shopExports)
            {
                shopExport.Initialize();
            }
        }
        
        public void ExportCategories()
        {
            ExecuteForAll(x => x.ExportCategories());
        }

        public void ExportProductImages()
        {
            ExecuteForAll(x => x.ExportProductImages());
        }
        public void ExportProducts()
        {
            ExecuteForAll(x => x.ExportProducts());
        }
        public void ExportDiscounts()
        {
            ExecuteForAll(x => x.ExportDiscounts());
        }
        public void ExportDebtorPrices()
        {
            ExecuteForAll(x => x.ExportDebtorPrices());
        }
        public void ExportProductOptions()
        {
            ExecuteForAll(x => x.ExportProductOptions());
        }
        public void ExportProductDocumentation()
        {
            ExecuteForAll(x => x.ExportProductDocumentation());
        }

        public void ExportStockQuantities()
        {
            ExecuteForAll(x => x.ExportStockQuantities());
        }
        /// <summary>
        /// If one shop throws, its handlers are still removed in finally. The exception then
        /// propagates, and the shops after it in the list are not processed.
        /// </summary>
        protected void ExecuteForAll(Action<IEShopExport> action)
        {
            foreach (var shopExport in shopExports)
            {
                // Handlers are attached per run and removed afterwards, so repeated calls do not
                // stack subscriptions on the shop objects.
                shopExport.OnProgressChanged += ProgressChanged;
                shopExport.OnExportCompleted += ExportCompleted;
                try
                {
                    action(shopExport);
                }
                finally
                {
                    shopExport.OnProgressChanged -= ProgressChanged;
                    shopExport.OnExportCompleted -= ExportCompleted;
                }
            }
        }

        /// <summary>
        /// Re-raises the event with this object as sender, so listeners cannot tell which shop it
        /// came from.
        /// </summary>
        private void ExportCompleted(object sender, CompletedEventArgs e)
        {
            OnExportCompleted?.Invoke(this, e);
        }

        private void ProgressChanged(object sender, ProgressEventArgs e)
        {
            OnProgressChanged?.Invoke(this, e);
        }
    }
}
