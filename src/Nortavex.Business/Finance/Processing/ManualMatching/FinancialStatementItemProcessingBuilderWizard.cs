/*
 * Runs a wizard for manually matching one bank statement row to documents. After layout, the row
 * is loaded off the UI thread. Back on the UI thread, the wizard fills read-only runtime
 * properties, builds the add-builder menus and asks a factory for candidate processing builders.
 * The user picks a builder, attaches or detaches open documents of the chosen account for
 * clearing, and executes it. Three pieces of state tie the methods together: the builder
 * collection, whose Modified event redraws the builder grid and the related-documents grid; the
 * account property, whose change rebuilds the account-specific create builders and the
 * open-documents grid; and the loaded statement item.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.BusinessObjects.BusinessProperty;
using OblaTec.BW2Browser.Forms;
using static OblaTec.BW2Browser.Infos.PropertyInfo;
using OblaTec.BW2Browser.Tools;
using Control = OblaTec.BW2Browser.Forms.Control;
using Nortavex;
using Nortavex.Business;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.Processing;
using Nortavex.Business.Finance.Processing.Builders;
using Nortavex.Business.Finance.Processing.BuilderFactories;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.CommandHandlers;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Business.Finance.Processing.Utils;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using Nortavex.BW2Client.Extensions;

namespace  Nortavex.Business.Finance.Processing.ManualMatching
{
    /// <summary>
    /// Hosted screen holding the matching model and the three tree grids that display it.
    /// </summary>
    [Obsolete]
    public class FinancialStatementItemProcessingBuilderWizard :
        BusinessSuiteBase
    {
        /// <summary>
        /// Keys of the runtime properties registered in OnCreate and read or written through
        /// Properties by name.
        /// </summary>
        const string FinancialStatementItemPropertyName = "Runtime_FinancialStatementItem_ID";
        const string AccountPropertyName = "Runtime_Account_ID";
        const string TransactionAmountPropertyName = "Runtime_TransactionAmount";
        const string TransactionDatePropertyName = "Runtime_TransactionDate";
        const string TransactionCurrencyPropertyName = "Runtime_Transaction_Currency_ID";        
        const string TransactionBankAccountPropertyName = "Runtime_Transaction_BankAccount_ID";        
        const string TransactionCounterPartyNamePropertyName = "Runtime_Transaction_CounterPartyName";
        const string TransactionCounterPartyAddressPropertyName = "Runtime_Transaction_CounterPartyAddress";
        const string TransactionTypePropertyName = "Runtime_Transaction_Type";
        const string TransactionAdditionalInfoPropertyName = "Runtime_Transaction_AdditionalInfo";
        /// <summary>
        /// Receives the balance of the selected builder's documents each time the related-documents
        /// grid is redrawn.
        /// </summary>
        const string RelatedDocumentBalancePropertyName = "Runtime_DocumentProperty_Balance";
        /// <summary>
        /// Host control names resolved with "as TreeGrid", so a missing or differently typed
        /// control gives null.
        /// </summary>
        const string CreateBuildersTreeGridName = "TGBuilders";
        const string AllDocumentsTreeGridName = "TGAccountDocuments";
        const string RelatedDocumentsTreeGridName = "TGRelatedDocuments";
        /// <summary>
        /// Menu keys used both when registering the menus and when dispatching clicks; the match
        /// and create keys are parent menus whose children are rebuilt per transaction.
        /// </summary>
        const string ExecuteSelectedBuilderMenuKey = "ExecuteSelectedBuilder";
        const string AddMatchBuilderMenuKey = "AddMatchBuilder";
        const string AddCreateBuilderMenuKey = "AddCreateBuilder";
        const string AddReleatedDocumentMenuKey = "AddReleatedDocument";
        const string RemoveReleatedDocumentMenuKey = "RemoveReleatedDocument";
        /// <summary>
        /// Shared trace source used to log the failures this wizard catches instead of rethrowing.
        /// </summary>
        private static readonly System.Diagnostics.TraceSource ts = new System.Diagnostics.TraceSource("Business.Financials.Processing");        

        /// <summary>
        /// Document data columns: Openstaande documenten tree-grid --> contains all open documents for that particular account
        /// </summary>
        const string DocumentIdColumnName = "Document_ID";
        /// <summary>
        /// CopyDocumentRow reads each of these from query column prefix + name, e.g. "Sales" +
        /// "Document_ID" gives "SalesDocument_ID"; IsCleared is only filled for the
        /// related-documents grid.
        /// </summary>
        const string DocumentBoidColumnName = "Document_BOID";
        const string DocumentNumberColumnName = "Document_Number";
        const string DocumentAmountColumnName = "Document_Amount";
        const string DocumentCurrencyIdColumnName = "Document_Currency_ID";
        const string DocumentDateColumnName = "Document_Date";
        const string DocumentIsClearedColumnName = "Document_IsCleared";

        //Model
        Structures.FinancialStatementItem FinancialStatementItem { get; set; }
        /// <summary>
        /// Readonly so the Modified subscription made in OnLayout stays attached; contents are
        /// swapped with ReplaceModels rather than by assigning a new collection.
        /// </summary>
        readonly BuilderModelCollection BuilderModels = new BuilderModelCollection();
        /// <summary>
        /// Created in OnCreate and passed to the builder factory, the individual builders and the
        /// menu sets.
        /// </summary>
        IDataLoader Loader;

        //User controls
        TreeGrid BuildersTreeGrid;
        TreeGrid RelatedDocumentsTreeGrid;
        TreeGrid AllDocumentsTreeGrid;
        TransactionAddBuilderMenus TransactionAddBuilderMenus;

        
        /// <summary>
        /// Zero means no account is chosen, which drops the account-specific create builders and
        /// empties the open-documents grid.
        /// </summary>
        long AccountId { get { return Properties[AccountPropertyName].ValueAsInt64; } }
        long FinancialStatementItemId => Properties[FinancialStatementItemPropertyName].ValueAsInt64;

        /// <summary>
        /// The builder behind the current row of the builder grid, looked up by the row's item ID.
        /// </summary>
        BuilderModel SelectedModel
        {
            get
            {
                var builderID = BuildersTreeGrid.SelectedItemID;
                // A selection ID of 0 means no row is selected, so callers get null and do
                // nothing.
                if (builderID == 0)
                    return null;
                return BuilderModels.GetById(builderID);
            }
        }

		/// <summary>
		/// Registers the runtime properties, the five menus and the data loader before layout, so
		/// OnLayout and later steps can look them up by key.
		/// </summary>
		protected override void OnCreate()
		{
            base.OnCreate();
            Properties.Add(FinancialStatementItemPropertyName, BusinessPropertyDataTypeEnum.tInteger, true);
            Properties.Add(TransactionAmountPropertyName, BusinessPropertyDataTypeEnum.tDecimal, true);
            Properties.Add(TransactionDatePropertyName, BusinessPropertyDataTypeEnum.tDate, true);
            Properties.Add(TransactionCurrencyPropertyName, BusinessPropertyDataTypeEnum.tInteger, true);
            Properties.Add(TransactionBankAccountPropertyName, BusinessPropertyDataTypeEnum.tInteger, true);
            Properties.Add(TransactionCounterPartyNamePropertyName, BusinessPropertyDataTypeEnum.tString, true);
            Properties.Add(TransactionCounterPartyAddressPropertyName, BusinessPropertyDataTypeEnum.tString, true);
            Properties.Add(TransactionTypePropertyName, BusinessPropertyDataTypeEnum.tString, true);
            Properties.Add(TransactionAdditionalInfoPropertyName, BusinessPropertyDataTypeEnum.tString, true);
            // The browse GUID lets the user pick the account through the accounts browse.
            Properties.Add(AccountPropertyName, BusinessPropertyDataTypeEnum.tInteger, true).BrowseGUID = Constants.Accounts.Groups.Accounts.Guid;
            Properties.Add(RelatedDocumentBalancePropertyName, BusinessPropertyDataTypeEnum.tDecimal, true);            

			Menus.Add(ExecuteSelectedBuilderMenuKey, "Execute", "Navigate-Forward", "");
			Menus.Add(AddMatchBuilderMenuKey, "Match to ...", "Find", "");			
			Menus.Add(AddCreateBuilderMenuKey, "Create for ...", "AddItem", "");
            Menus.Add(AddReleatedDocumentMenuKey, "Add document", "AddItem", "");
            Menus.Add(RemoveReleatedDocumentMenuKey, "Remove document", "RemoveItem", "");			
			Loader = new PrimeDataLoader(Portal);
		}

		/// <summary>
		/// Binds the named grids and wires the events; runs before OnLayoutComplete, so the grids
		/// exist when builders are first created.
		/// </summary>
		protected override void OnLayout()
		{
			base.OnLayout();
			BuildersTreeGrid = Host[CreateBuildersTreeGridName] as TreeGrid;
            BuildersTreeGrid.SelectedItemIDChanged += BuilderTreeGrid_SelectedItemIDChanged;

            AllDocumentsTreeGrid = Host[AllDocumentsTreeGridName] as TreeGrid;
            RelatedDocumentsTreeGrid = Host[RelatedDocumentsTreeGridName] as TreeGrid;

            // Any change to the builder collection redraws the builder grid, which also redraws
            // the related documents.
            BuilderModels.Modified += BuilderModels_Modified;
			ConfigureTreeGridToolbars();
		}

		/// <summary>
		/// Loads the statement row on a pool thread so the UI does not block, then continues on the
		/// synchronization context captured here, the UI thread, to touch properties, menus and
		/// grids.
		/// </summary>
		protected override void OnLayoutComplete()
		{
			base.OnLayoutComplete();

			Task.Factory.StartNew(() =>
			{
				// With no item ID nothing is loaded, the item stays null and the continuation
				// returns at once.
				if (FinancialStatementItemId == 0)
					return;
				try
				{
                    // A load failure is only logged; the item stays null and the continuation then
                    // skips all setup.
                    FinancialStatementItem = Loader.LoadStatementRow(FinancialStatementItemId);
				}
				catch (Exception e)
				{
                    ts.Error1(e, "Failed to load financial statement item");
				}
			})
			.ContinueWith(task =>
			{
				// The screen may have been closed while the row was loading.
				if (IsClosed || Host == null || FinancialStatementItem == null)
					return;

                // Only rows in status Open may be processed; other statuses throw before any
                // property, menu or builder is set up.
                if (FinancialStatementItem.Status != FinancialStatementItemStatus.Open)
                {
                    throw new InvalidOperationException("Financial statement item should be in status [Open] to run the wizard");
                }
                    
				try
				{
					// Order matters: the properties and menus need the loaded item, and builder
					// creation may change the account and so the create builders.
					SetBankTransactionProperties();
					UpdateAddBuilderMenu();                    
					CreateBuildersAsBackgroundProcess();
				}
				catch (Exception e)
				{
                    ts.Error1(e, "Failed to create builders");
				}
			}, TaskScheduler.FromCurrentSynchronizationContext());
		}

		/// <summary>
		/// A user change of account starts over: all builders are cleared, the create builders for
		/// the new account are added and its open documents are reloaded.
		/// </summary>
		protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
		{
			base.OnPropertyChanged(sender, OldValue);

			var propertyName = sender.Name;
			switch (propertyName)
			{
                // UpdateAccountByBuilderModels suppresses this event, so setting the account from
                // the factory result does not clear the builders just created.
                case AccountPropertyName:
                    BuilderModels.Clear();
                    UpdateCreateNewDocumentBuildersByAccount();
                    RefreshAccountOpenDocumentTable();
                    break;
            }
		}

        /// <summary>
        /// Keeps the related-documents grid in step with the builder selected in the builder grid.
        /// </summary>
        private void BuilderTreeGrid_SelectedItemIDChanged(Control sender, long NewID)
        {
            RefreshRelatedDocumentTable();
        }

        private void BuilderModels_Modified(object sender, EventArgs e)
        {
            RefreshBuilderTable();
        }

        /// <summary>
        /// The Execute button sits in its own toolbar cell, and the match and create menus share a
        /// second cell; each document grid gets its single add or remove button.
        /// </summary>
        void ConfigureTreeGridToolbars()
        {
            try
            {
                {
                    var toolBar = BuildersTreeGrid.ToolBar;
                    var cell = toolBar.AddCell(false);
                    toolBar.Add(Menus[ExecuteSelectedBuilderMenuKey], true, cell);
                    cell = toolBar.AddCell(false);
                    toolBar.Add(Menus[AddMatchBuilderMenuKey], true, cell);
                    toolBar.Add(Menus[AddCreateBuilderMenuKey], true, cell);
                }
                {
                    var toolBar = AllDocumentsTreeGrid.ToolBar;
                    var cell = toolBar.AddCell(false);
                    toolBar.Add(Menus[AddReleatedDocumentMenuKey], true, cell);
                }
                {
                    var toolBar = RelatedDocumentsTreeGrid.ToolBar;
                    var cell = toolBar.AddCell(false);
                    toolBar.Add(Menus[RemoveReleatedDocumentMenuKey], true, cell);
                }
            }
            catch { }
        }

        /// <summary>
        /// Fallback account lookup used when the factory yields no builders: it opens the
        /// active-accounts browse pre-filled with a search string derived from the counterparty
        /// name.
        /// </summary>
        long ResolveAccountFromCounterPartyName()
        {
            Nortavex.Business.Finance.Processing.Utils.CounterPartyNameHelper helper = new CounterPartyNameHelper();
            var counterPartyName = helper.GetSearchString(FinancialStatementItem.GetCounterPartyName());
            // An empty search string returns 0, meaning no account, without showing the browse.
            if (string.IsNullOrEmpty(counterPartyName))
                return 0;

            long id = 0;
            // CreateBuilders runs inside a background process, so the browse is marshalled to the
            // UI thread and its result is written into the captured id.
            Application.Invoke(new Action(() =>
            {
                var defaultButton = OblaTec.BW2Browser.Forms.MessageBoxButton.Cancel;
                id = Browse(Nortavex.Business.Constants.Accounts.Objects.Account.Guid, counterPartyName, string.Empty, "Account_Active = 1", ref defaultButton);                
            }), null);
            return id;
        }

        /// <summary>
        /// Creates the candidate builders inside a non-cancellable background process and applies
        /// the result on return.
        /// </summary>
        private void CreateBuildersAsBackgroundProcess()
        {
            if (IsClosed || Host == null)
                return;

            try
            {
                var settings = new Nortavex.BW2Client.Extensions.BackgroundProcessSettings();
                settings.IsAllowCancel = false;
                Tuple<BuilderModelCollection, long> result = null;
                // The tuple is captured in the closure; it stays null if the process never runs
                // the action.
                Action<IBackgroundProcess> action = backgroundProcess => result = CreateBuilders(backgroundProcess.CancellationToken, args => backgroundProcess.OnProgressChanged(args));
                this.ExecuteAsBackgroundProcess(settings, action);
                if (result != null)
                {
                    // Models are replaced before the account is applied, so the create builders
                    // for that account are appended to the factory list instead of being
                    // overwritten by it.
                    BuilderModels.ReplaceModels(result.Item1);
                    UpdateAccountByBuilderModels(result.Item2);
                }
            }
            catch (Exception e)
            {
                ts.Error1(e, "Failed to create builders");
            }
        }

        /// <returns>Tuple(BuilderModelCollection, AccountId)</returns>
        Tuple<BuilderModelCollection, long> CreateBuilders(System.Threading.CancellationToken cancellationToken, Action<ProgressEventArgs> progressChange)
        {
            // Without a loaded item the result is an empty collection and account 0.
            if (FinancialStatementItem == null)
                return new Tuple<BuilderModelCollection, long>(new BuilderModelCollection(), 0L);

            var builderFactory = new BuilderFactoryManualMatching(Loader);
            var builders = builderFactory.Create(FinancialStatementItem, cancellationToken, progressChange);

            var newBuilderModels = new BuilderModelCollection(builders.ToList());

            long resolvedAccountId = 0;
            // The account comes from the builders when there are any; otherwise the user is asked
            // through the counterparty-name browse.
            if (newBuilderModels.Any())
            {
                resolvedAccountId = newBuilderModels.AccountId;
            }
            else
            {
                resolvedAccountId = ResolveAccountFromCounterPartyName();
            }
            return new Tuple<BuilderModelCollection, long>(newBuilderModels, resolvedAccountId);
        }


        /// <summary>
        /// Applies an account found by the factory, the browse or an added builder without the full
        /// reset that a user change causes.
        /// </summary>
        void UpdateAccountByBuilderModels(long resolvedAccountId)
        {
            // No work when the account is unchanged, e.g. resolved 0 with no account set leaves
            // builders and grids as they are.
            if (resolvedAccountId == AccountId)
                return;
            // Suppression keeps OnPropertyChanged from clearing the builders; the two refresh
            // steps are done here instead, and the finally block restores notification even if
            // they throw.
            SuppressPropertyChanged = true;
            try
            {
                Properties[AccountPropertyName].Value = resolvedAccountId;
                UpdateCreateNewDocumentBuildersByAccount();
                RefreshAccountOpenDocumentTable();
            }
            finally { SuppressPropertyChanged = false; }

        }

        /// <summary>
        /// Keeps the account-specific create builders consistent with AccountId.
        /// </summary>
        void UpdateCreateNewDocumentBuildersByAccount()
        {            
            // With no account, the collection is rebuilt from every builder except the four
            // create-payment and create-refund types, since those need an account.
            if (AccountId == 0)
            {
                var newList = new BuilderModelCollection(BuilderModels
                    .Where(x => 
                    !(x.Builder is CreateCreditorPaymentBuilder) &&
                    !(x.Builder is CreateDebtorRefundBuilder) &&
                    !(x.Builder is CreateDebtorPaymentBuilder) &&
                    !(x.Builder is CreateCreditorRefundBuilder))
                    .Select(x => x.Builder));
                BuilderModels.ReplaceModels(newList);
                return;
            }

            if (FinancialStatementItem == null)
                return;

            var builders = new List<IProcessingBuilder>();

            // A debit row offers a creditor payment and a debtor refund; any other type offers a
            // debtor payment and a creditor refund.
            if (FinancialStatementItem.TransactionType == BankTransactionType.Debit)
            {
                builders.Add(new CreateCreditorPaymentBuilder(Loader, FinancialStatementItem, AccountId));
                builders.Add(new CreateDebtorRefundBuilder(Loader, FinancialStatementItem, AccountId));
            }
            else
            {
                builders.Add(new CreateDebtorPaymentBuilder(Loader, FinancialStatementItem, AccountId));
                builders.Add(new CreateCreditorRefundBuilder(Loader, FinancialStatementItem, AccountId));
            }
            BuilderModels.AddRange(builders);
        }

		/// <summary>
		/// Chooses the credit or debit menu set by transaction type, passing the current AccountId,
		/// and fills the two parent menus from it split by menu type.
		/// </summary>
		void UpdateAddBuilderMenu()
		{

            if (FinancialStatementItem.TransactionType == BankTransactionType.Credit)
            {
                TransactionAddBuilderMenus = new CreditTransactionAddBuilderMenus(this, Loader, FinancialStatementItem, AccountId);
            }
            else
            {
                TransactionAddBuilderMenus = new DebitTransactionAddBuilderMenus(this, Loader, FinancialStatementItem, AccountId);
            }

            UpdateAddBuilderMenu(Menus[AddMatchBuilderMenuKey], this.TransactionAddBuilderMenus?.Menus.Where(x => x.Type == AddBuilderMenuType.MatchToDocument));
            UpdateAddBuilderMenu(Menus[AddCreateBuilderMenuKey], this.TransactionAddBuilderMenus?.Menus.Where(x => x.Type == AddBuilderMenuType.CreateFromDocument));
		}

        /// <summary>
        /// Replaces all children of a parent menu, removing the last child until none remain and
        /// then adding one child per entry.
        /// </summary>
        void UpdateAddBuilderMenu(MenuItem parentMenuItem, IEnumerable<AddBuilderMenu> menus)
        {
            while (parentMenuItem.GetChildren().Any())
            {
                parentMenuItem.GetChildren().Last().Remove();
            }

            // A null sequence leaves the parent menu with no children.
            if (menus == null)
                return;

            foreach (var menu in menus)
            {
                parentMenuItem.Add(menu.MenuKey, menu.CaptionKey, menu.PictureKey, "");
            }
        }

        /// <summary>
        /// Copies the loaded row into the read-only runtime properties shown on the screen.
        /// </summary>
        void SetBankTransactionProperties()
        {            
            Properties[TransactionCurrencyPropertyName].Value = FinancialStatementItem.TransactionCurrencyId;
            Properties[TransactionBankAccountPropertyName].Value = FinancialStatementItem.BankAccount.Id;
            Properties[TransactionDatePropertyName].Value = FinancialStatementItem.ValueDate;
            Properties[TransactionAmountPropertyName].Value = FinancialStatementItem.Amount;
            Properties[TransactionCounterPartyNamePropertyName].Value = FinancialStatementItem.GetCounterPartyName();
            Properties[TransactionCounterPartyAddressPropertyName].Value = FinancialStatementItem.GetCounterPartyAddress();
            // The transaction type is stored as its enum name because the property is a string.
            Properties[TransactionTypePropertyName].Value = FinancialStatementItem.TransactionType.ToString();
            // Joins only non-empty parts with new lines; e.g. info "A", no creditor reference and
            // additional reference "B" gives "A", newline, "B".
            Properties[TransactionAdditionalInfoPropertyName].Value = string.Join(Environment.NewLine,
                new[]
                {
                   FinancialStatementItem.AdditionalInfo,
                   FinancialStatementItem.CreditorReferenceInformation,
                   FinancialStatementItem.AdditionalCreditorReferenceInformation
                }.Where(s => !string.IsNullOrEmpty(s)));
        }

        /// <summary>
        /// Dynamic add-builder child menus are tried first; only when no builder is created are the
        /// fixed menu keys dispatched.
        /// </summary>
        protected override void OnMenuItemClickInternal(MenuItem sender, System.Windows.Forms.MouseButtons Button)
        {
            base.OnMenuItemClickInternal(sender, Button);

			if (AddSelectedBuilder(sender))
				return;

            switch (sender.Key)
            {
                case ExecuteSelectedBuilderMenuKey:
                    ExecuteSelectedBuilder();
                    break;
                case AddReleatedDocumentMenuKey:
                    AddReleatedDocument();
                    break;
                case RemoveReleatedDocumentMenuKey:
                    RemoveReleatedDocument();
                    break;
            }
        }

        /// <summary>
        /// Needs both a selected row in the related-documents grid and a selected builder; the
        /// document is reloaded by ID before it is detached, and the grid is then redrawn.
        /// </summary>
        void RemoveReleatedDocument()
        {
            var documentId = RelatedDocumentsTreeGrid.SelectedItemID;
            if (documentId == 0)
            {
                return;
            }

            var model = SelectedModel;
            if (model == null)
            {
                return;
            }

            var document = Loader.LoadDocumentData(documentId);
            model.RemoveDocumentForClearing(document);
            RefreshRelatedDocumentTable();
        }

        /// <summary>
        /// Same flow as removal, but the document comes from the open-documents grid and is
        /// attached to the selected builder for clearing.
        /// </summary>
        void AddReleatedDocument()
        {
            var documentId = AllDocumentsTreeGrid.SelectedItemID;
            if (documentId == 0)
            {
                return;
            }

            var model = SelectedModel;
            if (model == null)
            {
                return;
            }

            var document = Loader.LoadDocumentData(documentId);            
            model.AddDocumentForClearing(document);
            RefreshRelatedDocumentTable();
        }

        /// <summary>
        /// Asks for confirmation, builds the selected builder's commands, executes them and then
        /// refreshes the statement status.
        /// </summary>
        void ExecuteSelectedBuilder()
        {
            var model = SelectedModel;
            if (model == null)
            {
                return;
            }
            var message = new LocalizableMessage("ExecuteBuilderInWizardConfirmation", "Confirm the following selection action: [{action}]");
            message.SetString("action", LocalizableMessageTranslator.Translate(model.Caption));
            // Any answer other than Yes cancels without building anything.
            if (Ask(YesNoResult.Yes, LocalizableMessageTranslator.Translate(message), "Prime") != YesNoResult.Yes)
                return;

            try
            {
                var commands = model.Builder.Build();
                
                var commandExecutor = new Executor(Portal, true);
                commandExecutor.ExecuteCommands(commands);

                // A status update failure is logged and shown but not rethrown, because the
                // commands have already executed.
                try
                {
                    var processor = ContainerFactory.GetItem<IFinancialStatementProcessor>();
                    processor.UpdateFinancialStatementStatus(FinancialStatementItem.FinancialStatementUniqueId);
                }
                catch (Exception e)
                {
                    ts.Error1(e, "Failed to update financial statement status");
                    ShowInformation($"Updating financial statement status after processing failed: {e.Message}", "Prime");
                }
            }
            catch (LocalizableException)
            {
                throw;
            }
            catch (Exception e)
            {
                var exc = new LocalizableException("ExecuteBuilderInWizardError", "Failed to execute builder: [{error}]");
                exc.LocalizableMessage.SetString("error", e.Message);
                throw exc;
            }
            // Reached only when building and executing succeeded.
            DialogResult = BW2DialogResult.OK;
        }


        /// <summary>
        /// Returns true when the clicked key belongs to the menu set and yields a builder, which is
        /// added and may set the account; unknown keys return false.
        /// </summary>
        bool AddSelectedBuilder(MenuItem sender)
        {
            try
            {
                if (TransactionAddBuilderMenus != null)
                {
                    var builder = TransactionAddBuilderMenus.CreateBuilder(sender.Key);
                    if (builder != null)
                    {
                        // Adding fires Modified, so the builder grid is redrawn before the account
                        // is updated from the collection.
                        BuilderModels.Add(builder);
                        UpdateAccountByBuilderModels(BuilderModels.AccountId);
                        return true;
                    }
                }                
            }
            catch (LocalizableException)
            {
                throw;
            }
            catch (Exception e)
            {
                var exc = new LocalizableException("CreateBuilderInWizardError", "Failed to create builder: [{error}]");
                exc.LocalizableMessage.SetString("error", e.Message);
                throw exc;
            }

            return false;
        }

        /// <summary>
        /// Rebuilds the builder grid with the model ID in column 0 and the translated caption in
        /// column 1, then redraws the related documents because the selection may now point at
        /// another model.
        /// </summary>
        void RefreshBuilderTable()
        {
            if (BuildersTreeGrid == null)
                return;
            var t = BuildersTreeGrid.InnerTable;
            t.DeleteAllRows();
            int index = 0;
            foreach (var model in BuilderModels)
            {
                // Rows are appended one at a time, so index always equals the new row's position.
                t.Rows.Add(1);
                t.SetValue(index, 0, model.Id);
                t.SetValue(index, 1, LocalizableMessageTranslator.Translate(model.Caption));
                index++;
            }

            BuildersTreeGrid.RefreshDataLocal();
            RefreshRelatedDocumentTable();
        }

        /// <summary>
        /// Clears the grid first, so with no selected builder it shows empty.
        /// </summary>
        void RefreshRelatedDocumentTable()
        {
            if (RelatedDocumentsTreeGrid == null)
                return;

            var t = RelatedDocumentsTreeGrid.InnerTable;
            t.DeleteAllRows();

            var builderModel = SelectedModel;
            if (builderModel == null)
            {
                RelatedDocumentsTreeGrid.RefreshDataLocal();
                return;
            }

            var documents = builderModel.Documents;
            // The balance property is set from the selected builder's documents before the rows
            // are written.
            var balance = documents.CalculateBalance();
            Properties[RelatedDocumentBalancePropertyName].Value = balance;

            int index = 0;
            foreach (var document in documents)
            {
                t.Rows.Add(1);
                t.SetValue(index, DocumentIdColumnName, document.UniqueId.Id);
                t.SetValue(index, DocumentBoidColumnName, document.UniqueId.Boid);
                t.SetValue(index, DocumentNumberColumnName, document.DocumentNumber);
                t.SetValue(index, DocumentAmountColumnName, document.Amount);
                t.SetValue(index, DocumentCurrencyIdColumnName, document.CurrencyId);
                t.SetValue(index, DocumentDateColumnName, document.DocumentDate);
                t.SetValue(index, DocumentIsClearedColumnName, document.IsCleared);
                index++;
            }

            RelatedDocumentsTreeGrid.RefreshDataLocal();
        }

        /// <summary>
        /// Reloads and redraws the open documents of the current account.
        /// </summary>
        void RefreshAccountOpenDocumentTable()
        {
            LoadAccountOpenDocuments(AllDocumentsTreeGrid.InnerTable);
            AllDocumentsTreeGrid.RefreshDataLocal();
        }

        /// <summary>
        /// Fills the table with up to 100 active sales documents of the account, followed by up to
        /// 100 active purchase documents, so at most 200 rows.
        /// </summary>
        void LoadAccountOpenDocuments(OblaTec.BW2Browser.Tools.Table allDocumentsTable)
        {
            allDocumentsTable.DeleteAllRows();

            // With no account the table is left empty.
            if (AccountId == 0)
                return;

            // The doubled braces in the interpolated string produce single braces, so ReplaceSQL
            // receives and expands the template placeholder inside the brackets.
            var sql = $@"SELECT TOP 100 SalesDocument_ID, SalesDocument_BOID, SalesDocument_Number
, SalesDocument_AmountTotal, SalesDocument_Currency_ID, SalesDocument_Date
FROM terpSalesDocuments
WHERE SalesDocument_Account_ID = {AccountId}
AND  [{{SQLTemplate.SalesDocuments.WhereStatusDebtorActive}}]";
            sql = base.ReplaceSQL(sql, true, null, false);
            var t = Portal.GetTable(sql);
            CopyDocumentRow(allDocumentsTable, t, "Sales");


            sql = $@"SELECT TOP 100 PurchaseDocument_ID, PurchaseDocument_BOID, PurchaseDocument_Number
, PurchaseDocument_AmountTotal, PurchaseDocument_Currency_ID, PurchaseDocument_Date
FROM terpPurchaseDocuments
WHERE PurchaseDocument_Account_ID = {AccountId}
AND [{{SQLTemplate.PurchaseDocuments.WhereStatusCreditorActive}}]";
            sql = base.ReplaceSQL(sql, true, null, false);
            t = Portal.GetTable(sql);
            CopyDocumentRow(allDocumentsTable, t, "Purchase");
        }

        /// <summary>
        /// Appends rows from a query result, mapping each prefixed query column onto the shared
        /// grid columns.
        /// </summary>
        void CopyDocumentRow(OblaTec.BW2Browser.Tools.Table allDocumentsTable, OblaTec.BW2Browser.Tools.Table t, string prefix)
        {
            // Starts at the current row count so the purchase rows follow the sales rows; e.g.
            // after 3 sales rows the first purchase row goes to index 3.
            int index = allDocumentsTable.RowCount;
            for (int r = 0; r < t.RowCount; r++)
            {
                allDocumentsTable.Rows.Add(1);
                allDocumentsTable.SetValue(index, DocumentIdColumnName, t.GetValue(r, prefix + DocumentIdColumnName));
                allDocumentsTable.SetValue(index, DocumentBoidColumnName, t.GetValue(r, prefix + DocumentBoidColumnName));
                allDocumentsTable.SetValue(index, DocumentNumberColumnName, t.GetValue(r, prefix + DocumentNumberColumnName));
                // Amount is read from the prefixed AmountTotal column, because the queries select
                // the document total rather than a column named Amount.
                allDocumentsTable.SetValue(index, DocumentAmountColumnName, t.GetValue(r, prefix + "Document_AmountTotal"));
                allDocumentsTable.SetValue(index, DocumentCurrencyIdColumnName, t.GetValue(r, prefix + DocumentCurrencyIdColumnName));
                allDocumentsTable.SetValue(index, DocumentDateColumnName, t.GetValue(r, prefix + DocumentDateColumnName));
                index++;
            }
        }
    }
}
