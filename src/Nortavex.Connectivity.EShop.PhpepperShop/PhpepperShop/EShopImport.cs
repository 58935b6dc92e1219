/*
 * Imports customers and orders from the shop into the portal. ImportCustomers and ImportOrders
 * each build a reader from a DataExchangeRecord for the connector and object type. They pull
 * records until Read returns null, pass each record to ImportCustomer or ImportSalesDocument,
 * confirm it with the reader and report progress, then call ImportCompleted with the totals.
 * Customer import resolves an existing account and contact by key, runs the mapping items onto
 * business items and writes them through one transactional DB script. Order import skips keys that
 * already resolve, writes the document and its lines in one script, then checks the saved total
 * against the shop's total.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Nortavex.Connectivity.EShop.PhpepperShop.Mapping;
using Nortavex.Connectivity.EShop.PhpepperShop.Settings;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;

namespace Nortavex.Connectivity.EShop.PhpepperShop;

/// <summary>
/// Every step that writes data goes through m_MappingRepository, m_Portal and Settings, and every
/// step that logs goes through ts. The protected virtual methods are the points where a subclass
/// can change one step without copying the loop.
/// </summary>
public class EShopImport : EShopBase, OblaTec.BusinessSuite.IEShopImport
{
    
    /// <summary>
    /// Test mode is on whenever ImportTestPath is set, even to an empty string. It only changes the
    /// customer reader, and order import still goes through the connector.
    /// </summary>
    protected bool InTestMode
    {
        get { return Settings.ImportTestPath != null; }
    }

    /// <summary>
    /// Raised once at the end of each ImportCustomers or ImportOrders run, before the final
    /// progress report, and only if the run did not throw.
    /// </summary>
    public event EventHandler<OblaTec.BusinessSuite.CompletedEventArgs> OnCompleted;
    /// <summary>
    /// Needed for any account duplicate check at all: with no subscriber, CheckDuplicatedCustomers
    /// returns before it looks for matches, so the non-interactive notification is not sent either.
    /// </summary>
    public event EventHandler<Business.CRM.Accounts.AccountExistsEventArgs> OnDuplicatedAccount;
    /// <summary>
    /// Raised only in interactive mode when contact matches are found. With no subscriber,
    /// interactive contact duplicates are only logged.
    /// </summary>
    public event EventHandler<Business.CRM.Accounts.ContactExistsEventArgs> OnDuplicatedContact;
    /// <summary>
    /// Receives the document id, its number and the difference between the shop total and the saved
    /// total, taken as shop minus saved.
    /// </summary>
    public event EventHandler<OblaTec.BusinessSuite.IEShopImport.OrderValidationEventArgs> OnOrderValidation;
    /// <summary>
    /// A handler that sets Skip turns a failed order creation into a skipped order. Without it, the
    /// exception ends the whole run.
    /// </summary>
    public event EventHandler<OblaTec.BusinessSuite.IEShopImport.OrderErrorEventArgs> OnOrderError;

    public EShopImport(long connectorId)
        : base(connectorId)
    {
    }

    /// <summary>
    /// Any exception from ImportCustomer is logged and rethrown, so the run stops at that record.
    /// That record is never confirmed, and ImportCompleted is not raised.
    /// </summary>
    public void ImportCustomers()
    {
        // count and totalCount are captured by the reader's progress delegate below, so progress
        // the reader reports itself shows the counters as they stand at that moment.
        int count = 0;
        int totalCount = 0;
        int importOfNewCustomerCount = 0;
        int importOfExistingCustomerCount = 0;
        // The exchange record is keyed by connector and customer object type and is handed to the
        // reader as its state.
        DataExchangeRecord readerState = DataExchangeRecord.Create(m_Portal, ConnectorId, (int)ShopObjectType.Customers);
        using (var reader = CreateShopCustomerReader(readerState))
        {
            reader.OnProgressChanged += delegate(object sender, ProgressEventArgs e)
                {
                    ProgressChanged(new ProgressEventArgs(count, totalCount, e.LocalizableMessage));
                };
            reader.Open();
            // TotalCount is taken after Open and becomes the denominator for every progress report
            // and the basis for the skipped count.
            totalCount += reader.TotalCount;

            ts.TraceEvent(TraceEventType.Information, 0, "Importing {0} customers...", reader.TotalCount);

            var importData = reader.Read();
            while (importData != null)
            {
                try
                {
                    var result = ImportCustomer(importData);
                    if (result == ItemImportResult.Created)
                        importOfNewCustomerCount++;
                    else if (result == ItemImportResult.Updated)
                        importOfExistingCustomerCount++;
                    count++;
                }
                catch (Exception ex)
                {
                    ts.Error(ex, "Import failed for a customer");
                    throw;
                }
                // Confirm comes only after a successful import, and before the progress report.
                reader.Confirm();
                ProgressChanged(
                    new ProgressEventArgs(
                        count, totalCount, new LocalizableMessage(null, "Importing customers...")));

                importData = reader.Read();
            }
        }
        // Records that were neither created nor updated count as skipped, such as those with an
        // empty key or ignored existing accounts. For example, 10 read, 6 created and 3 updated
        // gives 1 skipped.
        int skippedCount = totalCount - importOfNewCustomerCount - importOfExistingCustomerCount;
        ImportCompleted(new OblaTec.BusinessSuite.CompletedEventArgs("Customer", totalCount, 0, skippedCount));
    }

    /// <summary>
    /// Works like ImportCustomers, but any result other than Skipped counts as imported. An order
    /// that already exists, or one the OnOrderError handler asked to skip, counts as skipped.
    /// </summary>
    public void ImportOrders()
    {
        int count = 0;
        int totalCount = 0;
        int importOfNewOrderCount = 0;
        DataExchangeRecord readerState = DataExchangeRecord.Create(m_Portal, ConnectorId, (int)ShopObjectType.Orders);
        using (var reader = CreateShopSalesDocumentReader(readerState))
        {
            reader.OnProgressChanged += delegate(object sender, ProgressEventArgs e)
                {
                    ProgressChanged(new ProgressEventArgs(count, totalCount, e.LocalizableMessage));
                };
            reader.Open();
            totalCount += reader.TotalCount;

            ts.Information(string.Format("Importing [{0}] orders", reader.TotalCount));

            XElement importData = reader.Read();
            while (importData != null)
            {
                try
                {
                    // ImportSalesDocument returns Skipped both for existing documents and for
                    // failures a handler chose to skip, so neither case stops the loop.
                    if (ImportSalesDocument(importData) != ItemImportResult.Skipped)
                        importOfNewOrderCount++;
                    count++;
                }
                catch (Exception ex)
                {
                    ts.Error(ex, "Import failed for a sales document");
                    throw;
                }
                ProgressChanged(
                    new ProgressEventArgs(
                        count, totalCount, new LocalizableMessage(null, "Importing orders...")));
                // Unlike the customer loop, progress is reported before Confirm here.
                reader.Confirm();
                importData = reader.Read();
            }
        }
        // For example, 5 orders read with 4 created gives 1 skipped.
        int skippedCount = totalCount - importOfNewOrderCount;
        ImportCompleted(new OblaTec.BusinessSuite.CompletedEventArgs("Orders", totalCount, 0, skippedCount));
    }

    /// <summary>
    /// After notifying OnCompleted, it reports the run as 100% done, using TotalCount as both the
    /// done and the total count. A run with zero records still reports 0 of 0 at 1.0.
    /// </summary>
    protected void ImportCompleted(OblaTec.BusinessSuite.CompletedEventArgs args)
    {
        if (this.OnCompleted != null)
        {
            OnCompleted(this, args);
        }
        var importComplete = new LocalizableMessage("ImportComplete", "Import complete");
        this.ProgressChanged(new ProgressEventArgs(args.TotalCount, args.TotalCount, 1.0, importComplete));
    }

    /// <summary>
    /// A new context is built for every record. Mapping items receive it through Execute, and
    /// import code reads the resolvers back by type with GetValue.
    /// </summary>
    protected Mapping.ExecutionContext CreateMappingContext()
    {
        var result = new Mapping.ExecutionContext();
        var accountMapping = m_MappingRepository.GetIndividualAccountMapping().GetItem<ImportKey>();
        var contactMapping = m_MappingRepository.GetContactMapping().GetItem<ImportKey>();
        // Both prime names are needed to build the account resolver, so a missing ImportKey item
        // in either mapping stops the import here.
        if (accountMapping == null || contactMapping == null)
            throw new InvalidOperationException();
        var accountResolver = new AccountResolver(accountMapping.PrimeName, contactMapping.PrimeName);
        result.SetValue("accountresolver", accountResolver);
        // Only an item whose exact type is ImportKey is taken from the sales document mapping.
        // Subclasses of ImportKey do not match this filter.
        var mapper = new SalesDocumentResolver(
            (m_MappingRepository.GetSalesDocumentMapping().Items.Where(
                x => x.GetType() == typeof(ImportKey)).FirstOrDefault() as ImportKey)
                .PrimeName, Settings.SalesDocumentBoid);
        result.SetValue("salesdocumentresolver", mapper);
        return result;
    }

    /// <summary>
    /// IndividualAccount writes only an account through the individual account mapping.
    /// AccountAndContact writes the account through the company account mapping and then a contact
    /// linked to it.
    /// </summary>
    protected enum AccountImportMode
    {
        IndividualAccount = 0,
        AccountAndContact = 2
    }

    /// <summary>
    /// The import loops use these results only to count created, updated and skipped records.
    /// </summary>
    protected enum ItemImportResult
    {
        Created,
        Updated,
        Skipped
    }

    /// <summary>
    /// Returns Skipped before any write when the key is empty, or when an account already exists
    /// and IgnoreExistingAccounts is on. Otherwise it writes inside one script and returns Created
    /// if no account was found before the import, else Updated. Any failure is logged and rethrown.
    /// </summary>
    protected virtual ItemImportResult ImportCustomer(IShopData data)
    {
        var customerMapping = m_MappingRepository.GetIndividualAccountMapping();
        var key = customerMapping.GetItem<ImportKey>().GetValue(data);
        // The key comes from the ImportKey item of the individual account mapping, whatever mode
        // is chosen later.
        if (string.IsNullOrEmpty(key))
        {
            ts.TraceEvent(TraceEventType.Information, 0, "Skipping a customer with an empty key....");
            return ItemImportResult.Skipped;
        }
        ts.TraceEvent(TraceEventType.Verbose, 0, "Trying to resolve account with key = [{0}]", key);

        var context = CreateMappingContext();
        var accountResolver = context.GetValue<AccountResolver>();
        // An id of 0 in the result means nothing was found: account 0 means a new customer, and
        // contact 0 means no contact is tied to the key.
        AccountResolver.Result resolverResult = accountResolver.Resolve(m_Portal, key);
        long foundAccountId = resolverResult.AccountId;
        long foundContactId = resolverResult.ContactId;

        if (foundAccountId != 0 && Settings.IgnoreExistingAccounts)
        {
            ts.TraceEvent(TraceEventType.Verbose, 0, $"Updating account [{m_Portal.Cache.GetItemTextMedium(foundAccountId)}] is skipped because enabled IgnoreExistingAccounts setting");
            return ItemImportResult.Skipped;
        }

        bool newAccountWillBeCreated = false;
        if(foundAccountId== 0)
        { 
            ts.Verbose("No account found for key [" + key + "]. Creating new one...");
            newAccountWillBeCreated = true;
        }
        else
            ts.Verbose($"Account for key [{key}] alrady exists. AccountId = [{foundAccountId}], contactId = [{foundContactId}]");

        // The mode depends on the mapping and on what already exists, so it has to be chosen after
        // the lookup.
        AccountImportMode mode = GetAccountImportMode(data, customerMapping, foundAccountId, foundContactId, key);
        using (var dbs = m_Portal.CreateDBScript())
        {
            // All writes are queued in this script and run together by Execute below. Cache
            // updates and server events are turned off for that execution.
            dbs.AddCommitAllTransactionsOnExecute();
            dbs.AddBeginTransaction();
            dbs.AutomaticCacheUpdate = false;
            dbs.SuppressServerEvents = true;
            try
            {
                // One match finder serves both the account check and the contact check for this
                // record.
                var matchFinder = ContainerFactory.GetItem<Business.CRM.Accounts.IMatchFinder>();

                var result = new ItemUniqueId();
                switch (mode)
                {
                    case AccountImportMode.IndividualAccount:
                        result = ImportAccount(dbs, data, context, foundAccountId
                            , key, m_MappingRepository.GetIndividualAccountMapping()
                            , matchFinder);
                        break;
                    case AccountImportMode.AccountAndContact:
                        result = ImportAccount(dbs, data, context, foundAccountId
                            , key, m_MappingRepository.GetCompanyAccountMapping()
                            , matchFinder);
                        // An empty unique id, with no id and no guid, leaves no account to attach
                        // a contact to, so the contact step is skipped.
                        if (result.Id != 0 || !string.IsNullOrEmpty(result.Guid))
                        {
                            ImportAccountContact(dbs, data, context, foundContactId
                                , key, result, matchFinder);
                        }
                        break;
                }
                // Nothing reaches the database before this call. ImportAccount and
                // ImportAccountContact only queue their saves into dbs.
                dbs.Execute();
                // A newly created account has only a GUID until the script runs. Afterwards the
                // GUID is looked up to get its database id, which is registered against the key in
                // this record's resolver.
                if(result.Id == 0 && !string.IsNullOrEmpty(result.Guid))
                {
                    accountResolver.Register(m_Portal.GetItemIDbyGUID(result.Guid), 0, key); // to improve performance
                }
            }
            catch (Exception ex)
            {
                // The log message is chosen by what was being attempted: creating an account,
                // creating or updating its contact, or updating an individual account. The
                // exception is then rethrown so ImportCustomers stops.
                if (foundAccountId == 0)
                    ts.Error(ex, "Failed to create account [" + key + "]");
                else if (mode == AccountImportMode.AccountAndContact)
                {
                    if (foundContactId == 0)
                        ts.Error("Failed to create contact [" + key + "] for account [" + m_Portal.Cache.GetItemTextMedium(foundAccountId) + "]");
                    else
                        ts.Error(ex, "Failed to update existing contact [" + m_Portal.Cache.GetItemTextMedium(foundContactId) + "] for account [" + m_Portal.Cache.GetItemTextMedium(foundAccountId) + "]");
                }
                else
                    ts.Error(ex, "Failed to update account [" + m_Portal.Cache.GetItemTextMedium(foundAccountId) + "]");
                throw;
            }
        }
        return newAccountWillBeCreated ? ItemImportResult.Created : ItemImportResult.Updated;
    }

    /// <summary>
    /// Starts from the mapping's ImportIsIndividualAccount value and, for an existing account,
    /// corrects the mode to match how the customer is already stored. For example, the mapping says
    /// individual but account 12 has contact 34, so the mode becomes AccountAndContact. The mapping
    /// says account and contact but the contact id is 0, so the mode becomes IndividualAccount.
    /// </summary>
    protected virtual AccountImportMode GetAccountImportMode(
        IShopData data, Mapping.Mapping customerMapping, long accountId, long contactId, string key)
    {
        var mode = customerMapping.GetItem<ImportIsIndividualAccount>().GetValue(data)
            ? AccountImportMode.IndividualAccount
            : AccountImportMode.AccountAndContact;

        //customers are set to be individual account according to config,
        //but already exists as contact, and vice versa
        if (accountId == 0)
            return mode; //new account will be created exactly according to the setting
        // After this switch the mode is AccountAndContact with a non-zero contact, so the next
        // check cannot switch it back.
        if (mode == AccountImportMode.IndividualAccount && contactId != 0)
        {
            mode = AccountImportMode.AccountAndContact;
            ts.TraceEvent(TraceEventType.Warning, 0,
                          "According to the mapping customer should be imported as individual account. " +
                          "But it already exists as account contact. Account [{0}], Contact [{1}], Key [{2}]",
                          m_Portal.Cache.GetItemTextMedium(accountId), m_Portal.Cache.GetItemTextMedium(contactId), key);
        }
        if (mode == AccountImportMode.AccountAndContact && contactId == 0)
        {
            mode = AccountImportMode.IndividualAccount;
            ts.TraceEvent(TraceEventType.Warning, 0,
                          "According to the mapping customer should be imported as account and contact. " +
                          "But it already exists as individual account. Account [{0}], Key [{1}]",
                          m_Portal.Cache.GetItemTextMedium(accountId), key);
        }
        return mode;
    }

    /// <summary>
    /// Runs every mapping item on the account in order, checks for duplicates and queues the save
    /// into dbs. The item is closed in finally, whether or not it was already closed. The return
    /// value is the unique id to link a contact to, which the duplicate check may replace with the
    /// id a user picked.
    /// </summary>
    protected virtual ItemUniqueId ImportAccount(
        OblaTec.BW2Browser.Database.DBScript dbs, IShopData data, Mapping.ExecutionContext context, long accountId, string key,
        Mapping.Mapping customerMapping, Business.CRM.Accounts.IMatchFinder matchFinder)
    {
        // Returns an empty unique id, which makes ImportCustomer skip the contact step.
        if (Settings.IgnoreExistingAccounts && accountId != 0)
        {
            ts.Verbose("An existing account is not updated according to the IgnoreExistingAccounts setting");
            return new ItemUniqueId();
        }
        // A new account is created from a fixed business object GUID. An existing one is opened
        // for writing.
        var biAccount = accountId == 0
                            ? m_Portal.CreateItem("ac83260e-4585-4df0-bc37-8c90649a4e27", false)
                            : m_Portal.OpenItem(accountId, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite);
        var accountUniqueId = new ItemUniqueId();
        try
        {
            ts.Verbose("Updating account with key [" + key + "]....");
            foreach (var item in customerMapping.Items)
            {
                item.Execute(biAccount, data, context);
            }
            // The check runs after the mapping so the match model sees the mapped values, and
            // before the save so a chosen duplicate can replace the id that is returned.
            accountUniqueId = CheckDuplicatedCustomers(biAccount, matchFinder);
            biAccount.SaveAndCloseToDBScript(dbs, false);
        }
        catch (Exception ex)
        {
            // Logs whether an account was being created or updated, then rethrows to
            // ImportCustomer.
            if (accountId == 0)
                ts.Error(ex, "Failed to create an account [" + key + "]");
            else
                ts.Error("Failed to update an existing account [" + accountId + "], [" + m_Portal.Cache.GetItemTextMedium(accountId) + "]");
            throw;
        }
        finally
        {
            OblaTec.BW2Browser.BusinessObjects.BusinessItem.CloseItemIfOpen(biAccount);
        }
        return accountUniqueId;
    }

    /// <summary>
    /// Fails when an existing contact would be written while IgnoreExistingAccounts is on.
    /// Otherwise it links or checks the contact's account, runs the contact mapping, handles
    /// duplicates and queues the save into dbs.
    /// </summary>
    protected virtual ItemUniqueId ImportAccountContact(
        OblaTec.BW2Browser.Database.DBScript dbs, IShopData data, Mapping.ExecutionContext context, long contactId, string key,
        ItemUniqueId accountUniqueId, Business.CRM.Accounts.IMatchFinder matchFinder)
    {
        if (Settings.IgnoreExistingAccounts && contactId != 0)
            throw new InvalidOperationException("Existing contacts cannot be imported if if the setting IgnoreExistingAccounts is active");

        var biAccountContact = contactId == 0
                                   ? m_Portal.CreateItem("131c25cc-2c4b-4f8a-8783-551db4613042", false)
                                   : m_Portal.OpenItem(contactId, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite);

        // The unique id is captured from the item as created or opened. Only a duplicate selection
        // in interactive mode changes it.
        var contactUniqueId = new ItemUniqueId(biAccountContact.ID, biAccountContact.BusinessObject.ID, biAccountContact.GUID);
        try
        {
            if (contactId == 0)
            {
                // An account created in this same script has no id yet, so the link is given as a
                // ResolveID and is filled in when the script runs. An existing account is linked
                // by its id.
                if (accountUniqueId.Id == 0)
                    biAccountContact.Properties["AccountContact_Account_ID"].Value = new OblaTec.BW2Browser.BusinessObjects.ResolveID(accountUniqueId);
                else
                    biAccountContact.Properties["AccountContact_Account_ID"].Value = accountUniqueId.Id;
            }
            else
            {
                // An existing contact must already belong to the account found for the key. Any
                // other account id stops the import of this customer.
                long actualAccountId = Convert.ToInt64(biAccountContact.Properties["AccountContact_Account_ID"].Value);
                if (actualAccountId != accountUniqueId.Id)
                    throw new InvalidOperationException($"Contact [{contactId}] belongs to a wrong account. Expected [{accountUniqueId.Id}], actual [{actualAccountId}]");
            }
            foreach (var item in m_MappingRepository.GetContactMapping().Items)
            {
                // This message is logged once for each mapping item.
                ts.Verbose("Filling contact fields...");
                item.Execute(biAccountContact, data, context);
            }
            // The match model is built after the mapping so it uses the imported names and the
            // final account link.
            var model = new Business.CRM.Accounts.VerificationContactModel
            {
                AccountId = biAccountContact.Properties["AccountContact_Account_ID"].ValueAsInt64,
                LastName = biAccountContact.Properties["AccountContact_LastName"].ValueAsString,
                FirstName = biAccountContact.Properties["AccountContact_FirstName"].ValueAsString
            };
            var duplicates = matchFinder.FindContactMatch(model);
            if (duplicates != null)
            {
                // Unlike the account check, this runs whatever CheckDuplicateAccounts is set to.
                // In interactive mode a handler may cancel or pick an existing contact. Otherwise
                // the current user gets a notification listing the short text of each match,
                // comma-separated.
                if (m_Portal.Application.Interactive)
                {
                    if (OnDuplicatedContact == null)
                    {
                        ts.Verbose("Skipping duplicate contacts check because OnDuplicatedContact is null");
                    }
                    else
                    {
                        var arg = new Business.CRM.Accounts.ContactExistsEventArgs(
                            biAccountContact.ID, duplicates, model);
                        OnDuplicatedContact(this, arg);
                        if (!arg.Cancel)
                            contactUniqueId = arg.SelectedId;
                    }
                }
                else
                {
                    var msg = new LocalizableMessage(
                        "ShopContactExistsNotificationText",
                        "Contact [{Name}] imported from Shop has been identified as a potential duplicate for contact [{Number}]");
                    msg.SetString("Name", biAccountContact.Properties["AccountContact_LastName"].ValueAsString);
                    msg.SetString("Number", string.Join(",", duplicates.Select(id => m_Portal.Cache.GetItemTextShort(id.Id)).ToArray()));

                    ContainerFactory.GetItem<OblaTec.BW2Browser.Tools.INotificationService>()
                        .TryCreateCurrentUserNotification(new OblaTec.BW2Browser.Tools.NotificationParameters(
                            contactUniqueId,
                            new LocalizableMessage("ShopContactExistsNotificationSubject", "Imported contact duplicate existing contacts"),
                            msg));
                }
            }

            // The contact is saved even when duplicates were found. A duplicate only changes the
            // id that is returned.
            biAccountContact.SaveAndCloseToDBScript(dbs, false);
        }
        finally
        {
            OblaTec.BW2Browser.BusinessObjects.BusinessItem.CloseItemIfOpen(biAccountContact);
        }
        return contactUniqueId;
    }

    /// <summary>
    /// The checks run in this order: an existing account under OnlyNew, no OnDuplicatedAccount
    /// subscriber, then the Off setting. Any of them returns the account's own unique id without a
    /// lookup.
    /// </summary>
    protected virtual ItemUniqueId CheckDuplicatedCustomers(OblaTec.BW2Browser.BusinessObjects.BusinessItem biAccount, Business.CRM.Accounts.IMatchFinder matchFinder)
    {
        var accountUniqueId = new ItemUniqueId(biAccount.ID, biAccount.BusinessObject.ID, biAccount.GUID);

        if (Settings.CheckDuplicateAccounts == CheckDuplicateAccountsMode.OnlyNew
            && biAccount.ID != 0)
        {
            ts.Verbose("Skipping dublicated customers check for an existing account");
            return accountUniqueId;
        }

        if (this.OnDuplicatedAccount == null)
        {
            ts.Verbose("Skipping duplicate customers check because OnDuplicatedCustomer is null");
            return accountUniqueId;
        }

        if (Settings.CheckDuplicateAccounts != CheckDuplicateAccountsMode.Off)
        {
            ts.Verbose("Checking duplicate customers...");
            // Accounts are matched on last name, address line, postal code, street, house number,
            // city and first phone number, all read from the item after the mapping has run.
            var model = new Business.CRM.Accounts.VerificationAccountModel
                {
                    Lastname = biAccount.Properties["Account_LastName"].ValueAsString,
                    AddressLine = biAccount.Properties["Account_AddressLine1"].ValueAsString,
                    PostalCode = biAccount.Properties["Account_PostalCode"].ValueAsString,
                    Street = biAccount.Properties["Account_Street"].ValueAsString,
                    HouseNumber = biAccount.Properties["Account_HouseNumber"].ValueAsString,
                    City = biAccount.Properties["Account_City"].ValueAsString,
                    Phone = biAccount.Properties["Account_Phone1"].ValueAsString
                };
            var duplicates = matchFinder.FindAccountMatch(model);
            if (duplicates != null)
            {
                if (m_Portal.Application.Interactive)
                {
                    // If the handler cancels, the account keeps its own unique id. Otherwise the
                    // id the handler selected is returned and used to link the contact.
                    var arg = new Business.CRM.Accounts.AccountExistsEventArgs(biAccount.ID, duplicates, model);
                    OnDuplicatedAccount(this, arg);
                    if (!arg.Cancel)
                        accountUniqueId = arg.SelectedId;
                }
                else
                {
                    // In non-interactive mode the duplicate is reported to the current user as a
                    // notification, naming the account, its postal code and city and the short
                    // texts of the matches, comma-separated.
                    var msg = new LocalizableMessage("ShopAccountExistsNotificationText", "Account [{Name}], [{Zip}] [{City}] imported from Shop has been identified as a potential duplicate for account [{Number}]");
                    msg.SetString("Name", biAccount.Properties["Account_LastName"].ValueAsString);
                    msg.SetString("Zip", biAccount.Properties["Account_PostalCode"].ValueAsString);
                    msg.SetString("City", biAccount.Properties["Account_City"].ValueAsString);
                    msg.SetString("Number", string.Join(",", duplicates.Select(id => m_Portal.Cache.GetItemTextShort(id.Id)).ToArray()));

                    ContainerFactory.GetItem<OblaTec.BW2Browser.Tools.INotificationService>().TryCreateCurrentUserNotification(new OblaTec.BW2Browser.Tools.NotificationParameters(
                                                                                          accountUniqueId, new LocalizableMessage("ShopAccountExistsNotificationSubject", "Imported account duplicate existing accounts"), msg));
                }
            }
        }
        return accountUniqueId;
    }

    /// <summary>
    /// Returns Skipped when the key already resolves to a document, or when creation fails and a
    /// handler chooses to skip it. Otherwise it returns Created after validation. Validation runs
    /// outside the try blocks, so validation failures always propagate to ImportOrders.
    /// </summary>
    protected virtual ItemImportResult ImportSalesDocument(XElement orderElement)
    {
        var data = new ImportXmlElementShopData(orderElement);
        var context = CreateMappingContext();
        // KUNDEN_NR is copied from the nested KUNDE element to the top level of the record data so
        // mapping items can read it. A missing KUNDE or KUNDEN_NR element throws here, before the
        // try.
        data["KUNDEN_NR"] = orderElement.Element("KUNDE").Element("KUNDEN_NR").Value;
        string key = m_MappingRepository.GetSalesDocumentMapping().GetItem<ImportKey>().GetValue(data);
        long documentId = context.GetValue<SalesDocumentResolver>().Resolve(m_Portal, key);
        if (documentId != 0)
        {
            ts.TraceEvent(TraceEventType.Warning, 1, "Existing sales document with key [{0}] is skipped", key);
            return ItemImportResult.Skipped;
        }
        try
        {
            // LocalizableException is caught first so its message can be translated before it is
            // logged and passed to the handler.
            documentId = CreateSalesDocument(orderElement, data, context);
        }
        catch (LocalizableException ex)
        {
            if (ShouldSkipSalesDocumentOnError(key, OblaTec.BW2Browser.LocalizableMessageTranslator.Translate(ex.LocalizableMessage))) return ItemImportResult.Skipped;
            throw;
        }
        catch (Exception ex)
        {
            if (ShouldSkipSalesDocumentOnError(key, ex.Message)) return ItemImportResult.Skipped;
            throw;
        }
        ValidateSalesDocument(documentId, orderElement);
        return ItemImportResult.Created;
    }

    /// <summary>
    /// Always logs the failure. It returns true only when an OnOrderError subscriber sets Skip.
    /// </summary>
    protected bool ShouldSkipSalesDocumentOnError(string key, string message)
    {
        ts.TraceEvent(TraceEventType.Error, 1, 
            "Failed to import sales document with key [{0}] from e-Shop: {1}", key, message);
        if (OnOrderError != null)
        {
            var arg = new OblaTec.BusinessSuite.IEShopImport.OrderErrorEventArgs(key, message);
            OnOrderError(this, arg);
            if (arg.Skip)
            {
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// Runs the whole document, with its header, item lines and charge lines, as one transactional
    /// script. The new document's database id is then found from the GUID in the result set,
    /// because the id does not exist before Execute.
    /// </summary>
    protected virtual long CreateSalesDocument(XElement orderElement, IShopData orderData, Mapping.ExecutionContext context)
    {
        using (var dbs = m_Portal.CreateDBScript())
        {
            dbs.AddCommitAllTransactionsOnExecute();
            dbs.AddBeginTransaction();
            dbs.AutomaticCacheUpdate = false;
            dbs.SuppressServerEvents = true;

            var itemUniqueId = CreateSalesDocument(dbs, orderElement, orderData, context);
            var resultSet = dbs.Execute();
            return dbs.GetResolvedID(resultSet, itemUniqueId.Guid);
        }
    }

    /// <summary>
    /// Creates the document from the configured business object, fills it through the mapping and
    /// saves it into dbs. It then adds one line per ARTIKEL element and the charge lines, and
    /// closes the document into dbs.
    /// </summary>
    protected virtual ItemUniqueId CreateSalesDocument(OblaTec.BW2Browser.Database.DBScript dbs,
        XElement orderElement, IShopData orderData, Mapping.ExecutionContext context)
    {
        var mapping = m_MappingRepository.GetSalesDocumentMapping();
        var itemMapping = m_MappingRepository.GetSalesDocumentItemMapping();
        OblaTec.BusinessSuite.Sales.Documents.DocumentBase biSalesDocument = (OblaTec.BusinessSuite.Sales.Documents.DocumentBase)
            m_Portal.CreateItem(m_Portal.GetItemGUIDbyID(Settings.SalesDocumentBoid), false);
        // Company and site are set before the mapping runs, so mapping items may still overwrite
        // them.
        biSalesDocument.Properties["SalesDocument_Company_ID"].Value = Settings.CompanyId;
        biSalesDocument.Properties["SalesDocument_CompanySite_ID"].Value = Settings.CompanySiteId;
        foreach (var item in mapping.Items)
        {
            item.Execute(biSalesDocument, orderData, context);
        }

        var currencyId = biSalesDocument.Properties["SalesDocument_Currency_ID"].ValueAsInt64;
        // An order whose mapped currency differs from the configured currency stops here, before
        // anything is queued.
        if (currencyId != Settings.Currency.Id)
            throw new InvalidOperationException("Sales document has been downloaded with currency " + m_Portal.Cache.GetItemTextShort(currencyId) +
                ". Expecting " + m_Portal.Cache.GetItemTextShort(Settings.Currency.Id));

        OnBeforeSaveSalesDocument(dbs, biSalesDocument, orderElement, orderData, context);

        // The document is saved but stays open, so item lines can refer to its UniqueId and hooks
        // can still change it before it is closed.
        biSalesDocument.SaveToDBScript(dbs, false);

        // Lines are numbered from 1 in ARTIKEL order, and the three charge slots follow. For
        // example, three articles take 1 to 3, and the delivery, surcharge and collect-on-delivery
        // slots get 4, 5 and 6, whether or not those lines are created.
        int nodeOrder = 1;
        foreach (var element in orderElement.Element("ARTIKELLISTE").Elements("ARTIKEL"))
        {
            var data = new ImportXmlElementShopData(element);
            var biDocumentItem = biSalesDocument.CreateDocumentItem();
            // The document has no id until the script runs, so each line refers to it through a
            // ResolveID.
            biDocumentItem.Properties["SalesDocumentItem_SalesDocument_ID"].Value = new OblaTec.BW2Browser.BusinessObjects.ResolveID(biSalesDocument.UniqueId);
            biDocumentItem.Properties["SalesDocumentItem_NodeOrder"].Value = nodeOrder++;
            foreach (var item in itemMapping.Items)
            {
                item.Execute(biDocumentItem, data, context);
            }
            biDocumentItem.SaveAndCloseToDBScript(dbs, false);
        }
        ImportDeliveryCharges(dbs, biSalesDocument, orderElement, nodeOrder++);
        ImportMinimumOrderSurcharges(dbs, biSalesDocument, orderElement, nodeOrder++);
        ImportCollectOnDeliveryCharges(dbs, biSalesDocument, orderElement, nodeOrder);

        OnBeforeCloseSalesDocument(dbs, biSalesDocument, orderElement, orderData, context);

        biSalesDocument.CloseToDBScript(dbs);
        // The id is 0 because the document only exists in the queued script. Callers use the GUID
        // to find the id after Execute.
        return new ItemUniqueId(0, Settings.SalesDocumentBoid, biSalesDocument.GUID);
    }

    /// <summary>
    /// Hook for subclasses, called after the mapping and the currency check and before the document
    /// is saved into the script.
    /// </summary>
    protected virtual void OnBeforeSaveSalesDocument(OblaTec.BW2Browser.Database.DBScript dbs, OblaTec.BusinessSuite.Sales.Documents.DocumentBase biSalesDocument, 
        XElement orderElement, IShopData orderData, Mapping.ExecutionContext context)
    { 
    }

    /// <summary>
    /// Hook for subclasses, called after all item and charge lines are queued and before the
    /// document is closed into the script.
    /// </summary>
    protected virtual void OnBeforeCloseSalesDocument(OblaTec.BW2Browser.Database.DBScript dbs, OblaTec.BusinessSuite.Sales.Documents.DocumentBase biSalesDocument,
        XElement orderElement, IShopData orderData, Mapping.ExecutionContext context)
    { 
    }

    protected virtual void ImportDeliveryCharges(OblaTec.BW2Browser.Database.DBScript dbs, OblaTec.BusinessSuite.Sales.Documents.DocumentBase biSalesDocument,
        XElement orderElement, int nodeOrder)
    {
        // Maps the VERSANDKOSTEN element to a line using the shipping costs product from the
        // settings.
        ImportCharges(dbs, biSalesDocument, orderElement, "VERSANDKOSTEN", Settings.ShippingCostsProductId, nodeOrder);
    }

    protected virtual void ImportMinimumOrderSurcharges(OblaTec.BW2Browser.Database.DBScript dbs, OblaTec.BusinessSuite.Sales.Documents.DocumentBase biSalesDocument,
        XElement orderElement, int nodeOrder)
    {
        // Maps the MINDERMENGENZUSCHLAG element to a line using the minimum order surcharge
        // product from the settings.
        ImportCharges(dbs, biSalesDocument, orderElement, "MINDERMENGENZUSCHLAG", Settings.MinOrderSurchargesProductId, nodeOrder);
    }

    protected virtual void ImportCollectOnDeliveryCharges(OblaTec.BW2Browser.Database.DBScript dbs, OblaTec.BusinessSuite.Sales.Documents.DocumentBase biSalesDocument,
        XElement orderElement, int nodeOrder)
    {
        // Maps the NACHNAHMEBETRAG element to a line using the collect-on-delivery fee product
        // from the settings.
        ImportCharges(dbs, biSalesDocument, orderElement, "NACHNAHMEBETRAG", Settings.CollectOnDeliveryFeeProductId, nodeOrder);
    }

    /// <summary>
    /// A missing or empty element, or an amount of zero or less, adds no line. For example, "12.50"
    /// is parsed with the invariant culture to 12.50 and becomes one line with quantity 1 and price
    /// 12.50. A text that cannot be parsed, a product id of 0 or a variant product throws
    /// ArgumentException, which ends creation of the whole document.
    /// </summary>
    protected void ImportCharges(OblaTec.BW2Browser.Database.DBScript dbs, OblaTec.BusinessSuite.Sales.Documents.DocumentBase biSalesDocument,
        XElement orderElement, string elementName, long productId, int nodeOrder)
    {
        var element = orderElement.Element(elementName);
        if (element != null && !string.IsNullOrEmpty(element.Value))
        {
            decimal amount = default(decimal);
            if (!decimal.TryParse(element.Value, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out amount ))
                throw new ArgumentException(string.Format("Cannot convert [{0}] to decimal for [{1}]", element.Value, elementName));
            if (amount > 0)
            {
                if (productId == 0)
                    throw new ArgumentException("Cannot create sales document line for [" + element.Value + "], charges element [" + elementName + "]. Product is not defined.");
                long productBoid = Portal.GetItemBOID(productId);
                if (productBoid == Business.Constants.Products.Objects.VariantProduct.Id)
                    throw new ArgumentException("Cannot create sales document line for [" + element.Value + "], charges element [" + elementName + "]. Variant product cannot be used for charges.");
                var biDocumentItem = biSalesDocument.CreateDocumentItem();
                biDocumentItem.Properties["SalesDocumentItem_SalesDocument_ID"].Value = new OblaTec.BW2Browser.BusinessObjects.ResolveID(biSalesDocument.UniqueId);
                biDocumentItem.Properties["SalesDocumentItem_NodeOrder"].Value = nodeOrder;
                biDocumentItem.Properties["SalesDocumentItem_Product_ID"].Value = productId;
                // The charge product's id is written both as the product and as the variant.
                biDocumentItem.Properties["SalesDocumentItem_ProductVariant_ID"].Value = productId;
                biDocumentItem.Properties["SalesDocumentItem_Quantity"].Value = 1;
                biDocumentItem.Properties["SalesDocumentItem_Prize"].Value = amount;
                biDocumentItem.SaveAndCloseToDBScript(dbs, false);
            }
        }
    }

    /// <summary>
    /// Reopens the saved document and compares its total with the shop's RECHNUNGSBETRAG, after
    /// rounding that amount in the configured currency. Missing or unparseable elements, or a shop
    /// rounding factor different from the currency's, throw. The document has already been
    /// committed at that point, and the run stops. A difference in totals only logs a warning and
    /// raises OnOrderValidation.
    /// </summary>
    protected virtual void ValidateSalesDocument(long salesDocumentId, XElement orderElement)
    {
        if (salesDocumentId == 0)
            throw new ArgumentException("Sales document validation requires a valid id");
        //total amount validation
        decimal totalImportAmount = default(decimal);
        var totalAmountElement = orderElement.Element("RECHNUNGSBETRAG");
        if (!decimal.TryParse(totalAmountElement.Value, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out totalImportAmount))
            throw new ArgumentException(string.Format("Cannot convert [{0}] to decimal for [{1}]", totalAmountElement.Value, totalAmountElement.Name.LocalName));
        var roundingFactorElement = orderElement.Element("WAEHRUNG_RUNDUNGSFAKTOR");
        decimal roundingFactor = 0.05M;
        if (!decimal.TryParse(roundingFactorElement.Value, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out roundingFactor))
            throw new ArgumentException(string.Format("Cannot convert [{0}] to decimal for [{1}]", roundingFactorElement.Value, roundingFactorElement.Name.LocalName));
        // The rounding factors must match exactly before the shop amount is rounded with the
        // currency's own rules.
        if (Settings.Currency.SalesAmountRounding != roundingFactor)
        {
            throw new ArgumentException(String.Format("The shop has a currency rounding factor other than the base currency in Prime. " +
                "Expected: {0:f4}, actual {1:f4}. Order amount validation failed.", Settings.Currency.SalesAmountRounding, roundingFactor));
        }
        totalImportAmount = Business.CurrencyCalculatorFactory.Instance.RoundSalesAmount(totalImportAmount, Settings.Currency.Id).Value;

        var biSalesDocument = m_Portal.OpenItem(salesDocumentId, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal);
        try
        {
            var amountTotal = biSalesDocument.Properties["SalesDocument_AmountTotal"].ValueAsDecimal;
            // Any non-zero difference counts. For example, a shop total of 100.00 against a saved
            // total of 99.95 passes 0.05 to the handler.
            if (totalImportAmount - amountTotal != 0)
            {
                var number = biSalesDocument.Properties["SalesDocument_Number"].ValueAsInt32;
                ts.Warning(string.Format("Sales document [{0}] has been imported with a wrong total amount. Expected {1:f4}, actual {2:f4}",
                    number, totalImportAmount, amountTotal));
                if (OnOrderValidation != null)
                    OnOrderValidation(this, new OblaTec.BusinessSuite.IEShopImport.OrderValidationEventArgs(salesDocumentId, number, totalImportAmount - amountTotal, 0));
            }
        }
        finally
        {
            // The document was opened only for reading, and it is closed even if reading its
            // properties throws.
            OblaTec.BW2Browser.BusinessObjects.BusinessItem.CloseItemIfOpen(biSalesDocument);
        }
    }

    /// <summary>
    /// In test mode customers come from the first CSV file in ImportTestPath, or from a null path
    /// if there is none. Otherwise they are read through the connector with "get_kunden" and the
    /// exchange state.
    /// </summary>
    protected virtual ImportReaders.CsvFileReader CreateShopCustomerReader(DataExchangeRecord readerState)
    {
        if (InTestMode)
        {
            return new ImportReaders.TestShopReader(Directory.GetFiles(Settings.ImportTestPath, "*.csv").FirstOrDefault());
        }

        return new ImportReaders.ShopCustomerReader(GetConnector(), "get_kunden", readerState);
    }

    /// <summary>
    /// Orders are always read through the connector with "get_bestellungen" and the exchange state.
    /// Test mode does not apply here.
    /// </summary>
    protected virtual ImportReaders.ShopSalesDocumentReader CreateShopSalesDocumentReader(DataExchangeRecord readerState)
    {
        return new ImportReaders.ShopSalesDocumentReader(GetConnector(), "get_bestellungen", readerState);
    }
}
