/*
 * Fans each import operation out to one EShopImport per active shop connector of one business
 * object type and forwards six kinds of events as its own. The constructor fixes the shop list.
 * Initialize, ImportCustomers and ImportOrders call the same method on each shop in list order.
 * ExecuteForAll subscribes to a shop only for the duration of its call, so events arrive from one
 * shop at a time with this object as sender.
 */
using System;
using System.Collections.Generic;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser;
using Nortavex.Business.CRM.Accounts;

namespace Nortavex.Connectivity.EShop.PhpepperShop
{
    //For every registered shop in Nortavex instance we create EShopImport instance in this class. When import is invoked the method suppported for import is invoked on every EShopImport instance.
    public class EShopsImport : IEShopImport
    {
        /// <summary>
        /// Resolved on every access, so the current portal instance is used rather than one
        /// captured at construction.
        /// </summary>
        protected Portal Portal => Portal.CurrentInstance;

        protected List<IEShopImport> shopImports;
        public event EventHandler<ProgressEventArgs> OnProgressChanged;
        public event EventHandler<CompletedEventArgs> OnCompleted;
        public event EventHandler<AccountExistsEventArgs> OnDuplicatedAccount;
        public event EventHandler<ContactExistsEventArgs> OnDuplicatedContact;
        public event EventHandler<IEShopImport.OrderValidationEventArgs> OnOrderValidation;
        public event EventHandler<IEShopImport.OrderErrorEventArgs> OnOrderError;

        public EShopsImport()
        {
            shopImports = new List<IEShopImport>();
            // Besides being active and joined to a shop, connectors are limited to the business
            // object whose item id is resolved from the fixed GUID. Connectors of other types are
            // not imported through this class.
            var shopIdTable = Portal.GetTable(string.Format("SELECT EShopConnector_ID FROM terpExternalConnectors \r\nJOIN terpEShopConnectors ON ExternalConnector_ID = EShopConnector_ID\r\nJOIN terpShops ON Shop_ID = EShopConnector_Shop_ID\r\nWHERE ExternalConnector_Active = 1 AND ExternalConnector_BOID = {0}", Portal.GetItemIDbyGUID("a73a2d87-61ff-4886-a785-3a0fbb248ebd")));
            for (int i = 0; i < shopIdTable.RowCount; i++)
            {
                shopImports.Add(new EShopImport(Convert.ToInt64(shopIdTable.GetValue(i, 0))));
            }
        }
        /// <summary>
        /// Initializes shops one after another; an exception from one shop stops the rest.
        /// </summary>
        public void Initialize()
        {
            foreach (var shopImport in shopImports)
            {
                shopImport.Initialize();
            }
        }
        public void ImportCustomers()
        {
            ExecuteForAll(x => x.ImportCustomers());
        }

        public void ImportOrders()
        {
            ExecuteForAll(x => x.ImportOrders());
        }

        /// <summary>
        /// An exception from one shop leaves the loop after finally has detached the handlers, so
        /// later shops in the list are skipped for that call.
        /// </summary>
        protected void ExecuteForAll(Action<IEShopImport> action)
        {
            foreach (var shopImport in shopImports)
            {
                // Handlers for all six events are attached here and detached in finally, so
                // repeated imports do not add duplicate subscriptions.
                shopImport.OnProgressChanged += ProgressChanged;
                shopImport.OnCompleted += ImportCompleted;
                shopImport.OnDuplicatedAccount += DuplicatedAccount;
                shopImport.OnDuplicatedContact += DuplicatedContact;
                shopImport.OnOrderValidation += OrderValidation;
                shopImport.OnOrderError += OrderError;
                try
                {
                    action(shopImport);
                }
                finally
                {
                    shopImport.OnProgressChanged -= ProgressChanged;
                    shopImport.OnCompleted -= ImportCompleted;
                    shopImport.OnDuplicatedAccount -= DuplicatedAccount;
                    shopImport.OnDuplicatedContact -= DuplicatedContact;
                    shopImport.OnOrderValidation -= OrderValidation;
                    shopImport.OnOrderError -= OrderError;
                }
            }
        }

        /// <summary>
        /// Duplicate account and contact notices are passed on unchanged with this object as
        /// sender; the shop that raised them is not reported.
        /// </summary>
        private void DuplicatedAccount(object sender, AccountExistsEventArgs e)
        {
            OnDuplicatedAccount?.Invoke(this, e);
        }

        private void DuplicatedContact(object sender, ContactExistsEventArgs e)
        {
            OnDuplicatedContact?.Invoke(this, e);
        }
        /// <summary>
        /// Order validation and order error events keep their event args, so any data set by a
        /// listener reaches the shop's own args object.
        /// </summary>
        private void OrderValidation(object sender, IEShopImport.OrderValidationEventArgs e)
        {
            OnOrderValidation?.Invoke(this, e);
        }
        private void OrderError(object sender, IEShopImport.OrderErrorEventArgs e)
        {
            OnOrderError?.Invoke(this, e);
        }

        private void ImportCompleted(object sender, CompletedEventArgs e)
        {
            OnCompleted?.Invoke(this, e);
        }

        private void ProgressChanged(object sender, ProgressEventArgs e)
        {
            OnProgressChanged?.Invoke(this, e);
        }
    }
}
