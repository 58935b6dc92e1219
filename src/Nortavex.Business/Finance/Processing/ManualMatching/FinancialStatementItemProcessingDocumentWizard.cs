/*
 * Runs a wizard that processes one open bank statement line, either by matching it to existing
 * documents or by creating new ones. OnCreate registers the runtime properties, menus and data
 * loader. OnLayout picks up the two document grids. OnLayoutComplete then loads the statement line
 * in the background and, on the UI thread, fills the transaction properties, builds the
 * add-builder menus and computes builder models, which fill the related-documents grid and may set
 * the account. Double-clicks move documents between the grids. A clicked menu yields a builder
 * model that, once confirmed, has its clearing documents synced with the related grid; it is then
 * built, executed and the statement status is updated.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Accounts;
using static Nortavex.Business.Constants.Accounts.Objects;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.Processing.BuilderFactories;
using Nortavex.Business.Finance.Processing.Builders;
using Nortavex.Business.Finance.Processing.CommandHandlers;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Business.Finance.Processing.Utils;
using Nortavex.Diagnostics.Extensions;
using ContentType = OblaTec.BW2Browser.Infos.PropertyInfo.ContentType;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;


namespace Nortavex.Business.Finance.Processing.ManualMatching
{
	public class FinancialStatementItemProcessingDocumentWizard : BusinessSuiteBase
	{
		/// <summary>
		/// Load and build failures are logged through this source rather than thrown, so the wizard
		/// stays open with whatever state it reached.
		/// </summary>
		private static readonly TraceSource ts = new TraceSource("Business.Financials.Processing");

		/// <summary>
		/// Keys into Properties, all registered in OnCreate; the account key is the one
		/// OnPropertyChanged reacts to.
		/// </summary>
		private const string FinancialStatementItemPropertyName = "Runtime_FinancialStatementItem_ID";
		private const string AccountPropertyName = "Runtime_Account_ID";
		private const string TransactionAmountPropertyName = "Runtime_TransactionAmount";
		private const string TransactionDatePropertyName = "Runtime_TransactionDate";
		private const string TransactionCurrencyPropertyName = "Runtime_Transaction_Currency_ID";
		private const string TransactionBankAccountPropertyName = "Runtime_Transaction_BankAccount_ID";
		private const string TransactionCounterPartyNamePropertyName = "Runtime_Transaction_CounterPartyName";
		private const string TransactionCounterPartyAddressPropertyName = "Runtime_Transaction_CounterPartyAddress";
		private const string TransactionTypePropertyName = "Runtime_Transaction_Type";
		private const string TransactionAdditionalInfoPropertyName = "Runtime_Transaction_AdditionalInfo";
		private const string RelatedDocumentBalancePropertyName = "Runtime_DocumentProperty_Balance";
		/// <summary>
		/// Host control names; OnLayout looks the grids up by them, and OnControlEvent routes
		/// double-clicks by comparing sender.Name against them.
		/// </summary>
		private const string AllDocumentsTreeGridName = "TGAccountDocuments";
		private const string RelatedDocumentsTreeGridName = "TGRelatedDocuments";

		/// <summary>
		/// The first two keys become toolbar buttons on the related grid, with children rebuilt by
		/// UpdateAddBuilderMenu; the third is a single item reused in the related grid's context
		/// menu for rows that already have a builder model.
		/// </summary>
		private const string AddMatchBuilderMenuKey = "AddMatchBuilder";
		private const string AddCreateBuilderMenuKey = "AddCreateBuilder";
		private const string ExecuteSelectedDocumentBuilderMenuKey = "ExecuteSelectedDocumentBuilder";

		/// <summary>
		/// Column names shared by both grid tables; AddDocumentToGrid writes them, and
		/// UpdateClearingDocuments reads the id column back.
		/// </summary>
		private const string DocumentIdColumnName = "Document_ID";
		private const string DocumentBoidColumnName = "Document_BOID";
		private const string DocumentNumberColumnName = "Document_Number";
		private const string DocumentAmountColumnName = "Document_Amount";
		private const string DocumentCurrencyIdColumnName = "Document_Currency_ID";
		private const string DocumentDateColumnName = "Document_Date";
		private const string DocumentIsClearedColumnName = "Document_IsCleared";

		/// <summary>
		/// Custom-data key under which create-from-document context items carry their BuilderModel
		/// to OnMenuItemClickInternal.
		/// </summary>
		private const string RelatedDocumentsTreeGridContextActionName = "RelatedDocumentsTreeGridContextAction";

		/// <summary>
		/// Models computed for the statement line; only the first one fills the related grid, and
		/// the collection is cleared whenever the user changes the account.
		/// </summary>
		private readonly BuilderModelCollection builderModels = new BuilderModelCollection();

		/// <summary>
		/// Created in OnCreate; supplies the statement row, single documents and an account's open
		/// documents.
		/// </summary>
		private IDataLoader loader;

		private TreeGrid relatedDocumentsTreeGrid;
		private TreeGrid allDocumentsTreeGrid;
		private TransactionAddBuilderMenus transactionAddBuilderMenus;
		private ExistingDocumentAddBuilderMenus existingDocumentAddBuilderMenus;

		/// <summary>
		/// Stays null until the background load in OnLayoutComplete succeeds; menu building and
		/// builder creation return early while it is null.
		/// </summary>
		private Structures.FinancialStatementItem FinancialStatementItem { get; set; }
		
		/// <summary>
		/// Read from the property on every access, so it is 0 until an account is chosen or
		/// resolved.
		/// </summary>
		private long AccountId => Properties[AccountPropertyName].ValueAsInt64;

		private long FinancialStatementItemId => Properties[FinancialStatementItemPropertyName].ValueAsInt64;

		/// <summary>
		/// Appends one row at the end: the index is RowCount taken before the add, so a table with
		/// 3 rows gets the new row at index 3.
		/// </summary>
		private static void AddDocumentToGrid(Table documentTable, DocumentData document)
		{
			var newIndex = documentTable.RowCount;
			documentTable.Rows.Add(1);
			documentTable.SetValue(newIndex, DocumentIdColumnName, document.UniqueId.Id);
			documentTable.SetValue(newIndex, DocumentBoidColumnName, document.UniqueId.Boid);
			documentTable.SetValue(newIndex, DocumentNumberColumnName, document.DocumentNumber);
			documentTable.SetValue(newIndex, DocumentAmountColumnName, document.Amount);
			documentTable.SetValue(newIndex, DocumentCurrencyIdColumnName, document.CurrencyId);
			documentTable.SetValue(newIndex, DocumentDateColumnName, document.DocumentDate);

			// The cleared flag is written only when the target table has that column, so the same
			// method serves both grids.
			if (documentTable.Columns[DocumentIsClearedColumnName])
			{
				documentTable.SetValue(newIndex, DocumentIsClearedColumnName, document.IsCleared);
			}
		}

		/// <summary>
		/// Everything later indexes Properties and Menus by these keys, so the registrations here
		/// must exist before layout and menu events.
		/// </summary>
		protected override void OnCreate()
		{
			base.OnCreate();

			Properties.Add(FinancialStatementItemPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, ContentType.ctNormal, 0);
			Properties.Add(TransactionAmountPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, true);
			Properties.Add(TransactionDatePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tDate, true);
			Properties.Add(TransactionCurrencyPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true);
			Properties.Add(TransactionBankAccountPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true);
			Properties.Add(TransactionCounterPartyNamePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tString, true);
			Properties.Add(TransactionCounterPartyAddressPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tString, true);
			Properties.Add(TransactionTypePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tString, true);
			Properties.Add(TransactionAdditionalInfoPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tString, true);

			// The account property gets a browse GUID for the accounts group, and its changes
			// drive the reload in OnPropertyChanged.
			Properties.Add(AccountPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true)
			          .BrowseGUID = Nortavex.Business.Constants.Accounts.Groups.Accounts.Guid;

			// Holds the balance of the related grid's documents, set by
			// RefreshRelatedDocumentTable.
			Properties.Add(RelatedDocumentBalancePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, true);
			
			Menus.Add(AddMatchBuilderMenuKey, "FinancialMatchingWizard.Action.MatchTo", "Find");
			Menus.Add(AddCreateBuilderMenuKey, "FinancialMatchingWizard.Action.Create", "AddItem");
			Menus.Add(ExecuteSelectedDocumentBuilderMenuKey, "Execute", "Navigate-Forward");

			loader = new PrimeDataLoader(Portal);
		}

		protected override void OnLayout()
		{
			base.OnLayout();

			// The as-casts leave a field null when the control is missing or is not a TreeGrid;
			// only the related grid is null-checked here.
			allDocumentsTreeGrid = Host[AllDocumentsTreeGridName] as TreeGrid;
			relatedDocumentsTreeGrid = Host[RelatedDocumentsTreeGridName] as TreeGrid;

			if (relatedDocumentsTreeGrid != null)
			{
				relatedDocumentsTreeGrid.ShowPopupMenu += RelatedDocumentsTreeGrid_ShowPopupMenu;
			}

			// Runs after the grid lookup because it adds the match and create buttons to the
			// related grid's toolbar.
			ConfigureTreeGridToolbars();
		}

		protected override void OnControlEvent(OblaTec.BW2Browser.Forms.Control sender, ControlEventArg e)
		{
			// A double-click in the all-documents grid moves the selected document into the
			// related grid; one in the related grid moves it back. Either way, the toolbar actions
			// are re-evaluated afterwards.
			if (sender.Name == AllDocumentsTreeGridName && e is TreeGrid.DoubleClickRow)
			{
				AddRelatedDocument();
				UpdateTreeGridToolbarActions();
				e.Handled = true;
			}
			else if (sender.Name == RelatedDocumentsTreeGridName && e is TreeGrid.DoubleClickRow)
			{
				RemoveRelatedDocument();
				UpdateTreeGridToolbarActions();
				e.Handled = true;
			}

			base.OnControlEvent(sender, e);
		}

		private void RelatedDocumentsTreeGrid_ShowPopupMenu(TreeGrid sender, TreeGrid.OnShowPopupMenu args)
		{
			// Link clicks and row indexes outside the table keep the default menu untouched.
			if (args.IsLink ||
				args.RowIndex < 0 ||
				args.RowIndex >= sender.InnerTable.RowCount)
			{
				return;
			}

			var menuBar = args.MenuBar;
			// From here the default menu is replaced, and the event counts as handled even if no
			// item ends up being added.
			menuBar.Clear();
			args.Handled = true;

			var documentId = sender.InnerTable.GetValueAsInt64(args.RowIndex, DocumentIdColumnName);
			var documentBoid = sender.InnerTable.GetValueAsInt64(args.RowIndex, DocumentBoidColumnName);

			// A row that is the main document of an existing model offers only that model's
			// execute item; other rows offer the create-from-document builders.
			if (!AddSelectedDocumentBuilder(documentId, menuBar))
			{
				AddCreateFromDocumentBuilders(new Nortavex.ObjectModel.ItemUniqueId(documentId, documentBoid), menuBar);
			}
		}

		private bool AddSelectedDocumentBuilder(long selectedDocumentId, MenuBar menuBar)
		{
			// Matches on the main document id only, and the first matching model wins.
			var builderModel = builderModels.FirstOrDefault(model => model.MainDocument?.DocumentId == selectedDocumentId);
			if (builderModel == null)
			{
				return false;
			}

			// The one shared menu item is recaptioned and its custom data replaced on every popup,
			// so it always carries the model of the last row clicked.
			var menuItem = Menus[ExecuteSelectedDocumentBuilderMenuKey];
			menuItem.CurrentCaption = LocalizableMessageTranslator.Translate(builderModel.Caption);
			menuItem.ClearCustomData();
			menuItem[ExecuteSelectedDocumentBuilderMenuKey] = builderModel;
			menuBar.Add(menuItem);

			return true;
		}

		private void AddCreateFromDocumentBuilders(Nortavex.ObjectModel.ItemUniqueId selectedDocumentId, MenuBar menuBar)
		{
			// Null until UpdateAddBuilderMenu has run with a loaded statement line, so no create
			// items are offered before that.
			if (existingDocumentAddBuilderMenus == null)
			{
				return;
			}

			var menus = existingDocumentAddBuilderMenus.GetBuilderModels(selectedDocumentId);
			if (menus == null)
			{
				return;
			}

			foreach (var (builderMenu, model) in menus)
			{
				// Menu items are created once per key and then reused; caption, picture and custom
				// data are reset on each popup so a stale model is never carried over.
				if (!Menus.KeyExists(builderMenu.MenuKey))
				{
					Menus.Add(builderMenu.MenuKey, builderMenu.CaptionKey, builderMenu.PictureKey);
				}

				var builderMenuItem = Menus[builderMenu.MenuKey];
				builderMenuItem.SetCaptionKey(builderMenu.CaptionKey);
				builderMenuItem.PictureID = builderMenu.PictureKey;

				builderMenuItem.ClearCustomData();
				builderMenuItem[RelatedDocumentsTreeGridContextActionName] = model;
				menuBar.Add(builderMenuItem);
			}
		}

		protected override void OnLayoutComplete()
		{
			base.OnLayoutComplete();

			// First stage, on the thread pool: an id of 0 means there is nothing to load, and a
			// failed load is logged and leaves FinancialStatementItem null.
			Task.Factory.StartNew(() =>
			{
				if (FinancialStatementItemId == 0)
				{
					return;
				}

				try
				{
					FinancialStatementItem = loader.LoadStatementRow(FinancialStatementItemId);
				}
				catch (Exception ex)
				{
					ts.Error1(ex, "Failed to load financial statement item");
				}
			}).
			ContinueWith(task =>
			{
				// This continuation runs on the UI synchronization context even after a failed
				// load, so it bails when the wizard is closed or nothing was loaded.
				if (IsClosed || Host == null || FinancialStatementItem == null)
				{
					return;
				}

				// Only lines in status Open proceed; other statuses are logged and the wizard
				// stays without builders.
				if (FinancialStatementItem.Status != FinancialStatementItemStatus.Open)
				{
					ts.Error1("Financial statement item should be in status [Open] to run the wizard");
					return;
				}

				try
				{
					// The order matters: properties first, then menus built for the current
					// AccountId, then builders, which may resolve a different account and rebuild
					// the menus again.
					SetBankTransactionProperties();
					UpdateAddBuilderMenu();
					CreateBuildersAsBackgroundProcess();
				}
				catch (Exception ex)
				{
					ts.Error1(ex, "Failed to create builders");
				}
			}, TaskScheduler.FromCurrentSynchronizationContext());
		}

		protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
		{
			base.OnPropertyChanged(sender, OldValue);

			var name = sender.Name;
			// A user-chosen account invalidates the computed models: the menus are rebuilt for the
			// new account, the related grid is emptied and the open documents are reloaded.
			// UpdateAccountByBuilderModels suppresses this path.
			if (name == AccountPropertyName)
			{
				builderModels.Clear();
				UpdateAddBuilderMenu();
				RefreshRelatedDocumentTable();
				RefreshAccountOpenDocumentTable();
			}
		}

		private void ConfigureTreeGridToolbars()
		{
			try
			{
				// The buttons are added only when the related grid starts empty; any exception
				// here, such as a missing grid, is swallowed.
				if (relatedDocumentsTreeGrid.InnerTable.RowCount > 0)
				{
					return;
				}

				var toolBar = relatedDocumentsTreeGrid.ToolBar;
				var cellIndex = toolBar.AddCell(false);

				toolBar.Add(Menus[AddMatchBuilderMenuKey], true, cellIndex);
				toolBar.Add(Menus[AddCreateBuilderMenuKey], true, cellIndex);
			}
			catch { }
		}

		private void UpdateTreeGridToolbarActions()
		{
			if (relatedDocumentsTreeGrid?.InnerTable == null)
			{
				return;
			}

			// Match and create stay enabled only while no document is related, so moving one
			// document in disables both, and moving it back enables them again.
			var isEmpty = relatedDocumentsTreeGrid.InnerTable.RowCount == 0;

			Menus[AddMatchBuilderMenuKey].Enabled = isEmpty;
			Menus[AddCreateBuilderMenuKey].Enabled = isEmpty;
		}

		private long ResolveAccountFromCounterPartyName()
		{
			var counterPartyNameHelper = new CounterPartyNameHelper();
			// An empty search string derived from the counterparty name returns account 0 without
			// asking the user.
			var counterPartyName = counterPartyNameHelper.GetSearchString(FinancialStatementItem.GetCounterPartyName());
			if (string.IsNullOrEmpty(counterPartyName))
			{
				return 0;
			}

			var id = 0L;

			// Runs from the background process, so the account browse is marshalled to the UI
			// thread; it is prefilled with the search string and restricted to active accounts,
			// and its result goes into id.
			Application.Invoke(
				new Action(() =>
				{
					var button = MessageBoxButton.Cancel;
					id = Browse(Nortavex.Business.Constants.Accounts.Objects.Account.Guid, counterPartyName, string.Empty, "Account_Active = 1", ref button);
				}), null);

			return id;
		}

		private void CreateBuildersAsBackgroundProcess()
		{
			if (IsClosed || Host == null)
			{
				return;
			}

			try
			{
				(BuilderModelCollection Builders, long AccountId)? result = null;
				// The process cannot be cancelled, and result stays null unless the delegate
				// assigned it, in which case the models, related grid and account are updated in
				// that order.
				this.ExecuteAsBackgroundProcess(new BackgroundProcessSettings { IsAllowCancel = false },
											backgroundProcess =>
											{
												result = CreateBuilders(backgroundProcess.CancellationToken, backgroundProcess.OnProgressChanged);
											});

				if (result != null)
				{
					builderModels.ReplaceModels(result.Value.Builders);
					RefreshRelatedDocumentTable();
					UpdateAccountByBuilderModels(result.Value.AccountId);
				}
			}
			catch (Exception ex)
			{
				ts.Error1(ex, "Failed to create builders");
			}
		}

		private (BuilderModelCollection Builders, long AccountId) CreateBuilders(CancellationToken cancellationToken, Action<ProgressEventArgs> progressChange)
		{
			// Without a loaded line there are no models and account 0;
			// UpdateAccountByBuilderModels then sets account 0 if another account is currently
			// set.
			if (FinancialStatementItem == null)
			{
				return (new BuilderModelCollection(), 0);
			}

			var processBuilders = new BuilderFactoryManualMatching(loader).Create(FinancialStatementItem, cancellationToken, progressChange).ToList();

			var builders = new BuilderModelCollection(processBuilders);
			// The account comes from the builders when there are any; otherwise the user is asked
			// to pick one from the counterparty name.
			var accountId = builders.Any() ? builders.AccountId : ResolveAccountFromCounterPartyName();
			return (builders, accountId);
		}

		private void UpdateAccountByBuilderModels(long resolvedAccountId)
		{
			// An unchanged account keeps the current menus and open-document grid as they are.
			if (resolvedAccountId == AccountId)
			{
				return;
			}

			// Change notifications are suppressed so OnPropertyChanged does not clear the models
			// just computed; the menu and open-document refresh it would do is done here by hand,
			// and finally resets the flag even on failure.
			SuppressPropertyChanged = true;
			try
			{
				Properties[AccountPropertyName].Value = resolvedAccountId;
				UpdateAddBuilderMenu();
				RefreshAccountOpenDocumentTable();
			}
			finally
			{
				SuppressPropertyChanged = false;
			}
		}

		private void UpdateAddBuilderMenu()
		{
			// Without a loaded statement line (no id given, or the load failed) there is nothing
			// to build menus for, and the menus are left as they are.
			if (FinancialStatementItem == null)
			{
				return;
			}

			// Credit lines get credit menus, and every other type gets debit menus; both take
			// AccountId at construction, which is why an account change rebuilds them.
			if (FinancialStatementItem.TransactionType == BankTransactionType.Credit)
			{
				transactionAddBuilderMenus = new CreditTransactionAddBuilderMenus(this, loader, FinancialStatementItem, AccountId);
			}
			else
			{
				transactionAddBuilderMenus = new DebitTransactionAddBuilderMenus(this, loader, FinancialStatementItem, AccountId);
			}

			existingDocumentAddBuilderMenus = new ExistingDocumentAddBuilderMenus(loader, FinancialStatementItem);

			// The transaction menus are split by type: match-to-document entries go under the
			// match button, and create-document entries under the create button.
			UpdateAddBuilderMenu(Menus[AddMatchBuilderMenuKey], transactionAddBuilderMenus?.Menus.Where(x => x.Type == AddBuilderMenuType.MatchToDocument));
			UpdateAddBuilderMenu(Menus[AddCreateBuilderMenuKey], transactionAddBuilderMenus?.Menus.Where(x => x.Type == AddBuilderMenuType.CreateDocument));
		}

		private void UpdateAddBuilderMenu(MenuItem parentMenuItem, IEnumerable<AddBuilderMenu> menus)
		{
			// All existing children are removed, last first, before the new ones are added, so
			// repeated calls do not duplicate entries; a null list leaves the parent empty.
			while (parentMenuItem.GetChildren().Any())
			{
				parentMenuItem.GetChildren().Last().Remove();
			}

			if (menus == null)
			{
				return;
			}

			foreach (var builderMenu in menus)
			{
				parentMenuItem.Add(builderMenu.MenuKey, builderMenu.CaptionKey, builderMenu.PictureKey);
			}
		}

		private void SetBankTransactionProperties()
		{
			Properties[TransactionCurrencyPropertyName].Value = FinancialStatementItem.TransactionCurrencyId;
			Properties[TransactionBankAccountPropertyName].Value = FinancialStatementItem.BankAccount.Id;
			Properties[TransactionDatePropertyName].Value = FinancialStatementItem.ValueDate;
			Properties[TransactionAmountPropertyName].Value = FinancialStatementItem.Amount;
			Properties[TransactionCounterPartyNamePropertyName].Value = FinancialStatementItem.GetCounterPartyName();
			Properties[TransactionCounterPartyAddressPropertyName].Value = FinancialStatementItem.GetCounterPartyAddress();
			Properties[TransactionTypePropertyName].Value = FinancialStatementItem.TransactionType.ToString();
			// Joins the three reference texts with newlines, skipping null and empty ones, so "A",
			// "" and "C" become "A" and "C" on two lines.
			Properties[TransactionAdditionalInfoPropertyName].Value = string.Join(Environment.NewLine,
				new[] { FinancialStatementItem.AdditionalInfo, FinancialStatementItem.CreditorReferenceInformation, FinancialStatementItem.AdditionalCreditorReferenceInformation }
					.Where(s => !string.IsNullOrEmpty(s)));
		}

		protected override void OnMenuItemClickInternal(MenuItem sender, MouseButtons Button)
		{
			base.OnMenuItemClickInternal(sender, Button);

			BuilderModel selectedModel = null;
			// The execute key is checked first because that item keeps its model under its own
			// key; create-from-document items use the context key, and any other menu key goes to
			// TryCreateBuilder.
			if (sender.Key == ExecuteSelectedDocumentBuilderMenuKey)
			{
				selectedModel = sender[ExecuteSelectedDocumentBuilderMenuKey] as BuilderModel;
			}
			else if (sender[RelatedDocumentsTreeGridContextActionName] != null)
			{
				selectedModel = sender[RelatedDocumentsTreeGridContextActionName] as BuilderModel;
			}
			else
			{
				selectedModel = TryCreateBuilder(sender);
			}

			// Menus that yield no model, such as parent buttons or keys unknown to the builder
			// menus, do nothing.
			if (selectedModel != null)
			{
				ExecuteBuilder(selectedModel);
			}
		}

		private void RemoveRelatedDocument()
		{
			MoveDocument(relatedDocumentsTreeGrid, allDocumentsTreeGrid);
		}

		private void AddRelatedDocument()
		{
			MoveDocument(allDocumentsTreeGrid, relatedDocumentsTreeGrid);
		}

		private void MoveDocument(TreeGrid fromGrid, TreeGrid toGrid)
		{
			// SelectedItemID 0 means nothing is selected, and the move is skipped.
			var selectedItemId = fromGrid.SelectedItemID;
			if (selectedItemId == 0)
			{
				return;
			}

			// The document is reloaded from the loader instead of copied from the source row, then
			// appended to the target and deleted from the source, and both grids are redrawn.
			var document = loader.LoadDocumentData(selectedItemId);
			AddDocumentToGrid(toGrid.InnerTable, document);
			fromGrid.InnerTable.DeleteRow(fromGrid.GetRowIndex(selectedItemId));

			toGrid.RefreshDataLocal();
			fromGrid.RefreshDataLocal();
		}

		private void ExecuteBuilder(BuilderModel selectedModel)
		{
			var confirmation = new LocalizableMessage("FinancialMatchingWizard.ExecuteBuilderConfirmation",	"Confirm the following selection action: [{action}]");
			confirmation.SetString("action", LocalizableMessageTranslator.Translate(selectedModel.Caption));

			// The question defaults to Yes, and any answer other than Yes aborts before anything
			// is built.
			if (Ask<IInteractive>(YesNoResult.Yes, LocalizableMessageTranslator.Translate(confirmation)) != YesNoResult.Yes)
			{
				return;
			}

			var builder = selectedModel.Builder;
			// Clearing builders take their document list from the related grid as it is at this
			// moment, so the user's moves are honoured.
			UpdateClearingDocuments(builder);

			try
			{
				var commands = builder.Build();
				var executor = new Executor(Portal, true);

				// Only commands with status Fail are kept as errors; the other results are
				// discarded.
				var errors = executor.ExecuteCommands(commands)
				                     .Where(r => r.Status == CommandStatus.Fail)
				                     .ToList();

				try
				{
					// The statement status is updated even when commands failed; a failure here is
					// logged and shown but does not stop the error check below.
					ContainerFactory.GetItem<IFinancialStatementProcessor>().UpdateFinancialStatementStatus(FinancialStatementItem.FinancialStatementUniqueId);
				}
				catch (Exception ex)
				{
					ts.Error1(ex, "Failed to update financial statement status");
					ShowInformation<IInteractive>($"Updating financial statement status after processing failed: {ex.Message}");
				}

				if (errors.Any())
				{
					// Command failures surface as one cancelled exception, with the messages
					// joined by commas; the dialog result is set to OK only when none failed.
					throw new BW2CancelledException(string.Join(",", errors.Select(x => x.Message)));
				}

				DialogResult = BW2DialogResult.OK;
			}
			catch (LocalizableException)
			{
				throw;
			}
			catch (Exception ex)
			{
				// Exceptions that are not localizable are wrapped with their message; localizable
				// ones pass through unchanged.
				var localizable = new LocalizableException("FinancialMatchingWizard.ExecuteBuilderError", "Failed to execute builder: [{error}]");
				localizable.LocalizableMessage.SetString("error", ex.Message);
				throw localizable;
			}
		}

		private void UpdateClearingDocuments(IProcessingBuilder builder)
		{
			// Only clearing builders are synced; other builders keep the documents they were
			// created with.
			if (!(builder is IClearingBuilder clearingBuilder))
			{
				return;
			}

			// Makes DocumentsForClearing equal to the related grid's ids: a builder with {1,2} and
			// a grid with {2,3} loses 1 and gains 3, loaded fresh from the loader.
			var documentIds = relatedDocumentsTreeGrid.InnerTable.GetTableRows().Select(r => Convert.ToInt64(r[DocumentIdColumnName])).ToList();

			// Iterates over a copied id list because the loop removes entries from
			// DocumentsForClearing.
			foreach (var document in clearingBuilder.DocumentsForClearing.Select(d => d.DocumentId).ToList())
			{
				if (!documentIds.Contains(document))
				{
					clearingBuilder.DocumentsForClearing.Remove(document);
				}
			}

			foreach (var documentId in documentIds)
			{
				if (clearingBuilder.DocumentsForClearing.All(d => d.DocumentId != documentId))
				{
					clearingBuilder.DocumentsForClearing.Add(loader.LoadDocumentData(documentId));
				}
			}
		}

		private BuilderModel TryCreateBuilder(MenuItem sender)
		{
			if (transactionAddBuilderMenus == null)
			{
				return null;
			}

			try
			{
				// A key that the builder menus do not recognise yields a null builder and so no
				// model; exceptions are wrapped the same way as in ExecuteBuilder.
				var builder = transactionAddBuilderMenus.CreateBuilder(sender.Key);
				return builder == null ? null : new BuilderModel(builder);
			}
			catch (LocalizableException)
			{
				throw;
			}
			catch (Exception ex)
			{
				var localizable = new LocalizableException("FinancialMatchingWizard.CreateBuilderError", "Failed to create builder: [{error}]");
				localizable.LocalizableMessage.SetString("error", ex.Message);
				throw localizable;
			}
		}

		private void RefreshRelatedDocumentTable()
		{
			if (relatedDocumentsTreeGrid == null)
			{
				return;
			}

			var documentTable = relatedDocumentsTreeGrid.InnerTable;
			// The grid is rebuilt from the first model's documents only; with no model it is just
			// emptied, and the balance property keeps its previous value.
			documentTable.DeleteAllRows();

			var builderModel = builderModels.FirstOrDefault();
			if (builderModel == null)
			{
				relatedDocumentsTreeGrid.RefreshDataLocal();
				return;
			}

			var documents = builderModel.Documents.ToList();
			// The balance is computed from the same documents that are listed, so the property and
			// the grid always agree.
			var balance = documents.CalculateBalance();
			Properties[RelatedDocumentBalancePropertyName].Value = balance;

			foreach (var document in documents)
			{
				AddDocumentToGrid(documentTable, document);
			}

			relatedDocumentsTreeGrid.RefreshDataLocal();
			UpdateTreeGridToolbarActions();
		}

		private void RefreshAccountOpenDocumentTable()
		{
			// Documents already in the related grid are skipped, since a negative row index means
			// absent, so each open document appears in only one of the two grids.
			var documentTable = allDocumentsTreeGrid.InnerTable;
			documentTable.DeleteAllRows();

			if (AccountId == 0)
			{
				return;
			}

			var accountDocuments = loader.FindAccountOpenDocuments(AccountId);
			foreach (var document in accountDocuments)
			{
				if (relatedDocumentsTreeGrid.GetRowIndex(document.DocumentId) < 0)
				{
					AddDocumentToGrid(documentTable, document);
				}
			}

			allDocumentsTreeGrid.RefreshDataLocal();
		}
	}
}
