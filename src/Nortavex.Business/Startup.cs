/*
 * Wires the business module's services into ContainerFactory when the host calls Init on this
 * IStartup implementation. Most entries take one of three shapes. The first is a plain mapping of
 * a concrete class to its interface. The second is a keyed mapping, such as the previewers
 * registered by name under IPreviewer. The third is a pair: the concrete class is registered
 * first, then the interface is bound to a lambda that returns a registered ICustom implementation
 * if there is one and the standard class otherwise. Several services are built directly from the
 * container's OblaTec.BW2Browser.Portal, and one picture loader is set as a static outside the
 * container.
 */
using System;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using Nortavex.BW2Client.Extensions.ImportSolution;
using Nortavex.BW2Client.Extensions.ProtocolHandling;
using Nortavex.Business.ApplicationContext;
using Nortavex.Business.Common;
using Nortavex.Business.Common.Explorer;
using Nortavex.Business.Common.Explorer.DesktopItemControllers.Commerce;
using Nortavex.Business.Common.Explorer.DesktopItemControllers.Finances;
using Nortavex.Business.Common.Explorer.DesktopItemControllers.MarketingAndSales;
using Nortavex.Business.Common.Explorer.DesktopItemControllers.Organizer;
using Nortavex.Business.Common.Explorer.DesktopItemControllers.ServiceManagement;
using Nortavex.Business.Common.Explorer.NotificationCenter.Alerts;
using Nortavex.Business.Common.Explorer.NotificationCenter.Reminders;
using Nortavex.Business.Common.Explorer.NotificationCenter.UserNotifications;
using Nortavex.Business.Common.ItemEmails;
using Nortavex.Business.Common.ItemFollowing;
using Nortavex.Business.Common.UserNotifications;
using Nortavex.Business.CRM.Accounts;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.CRM.Activity.Appointments;
using Nortavex.Business.CRM.Activity.Appointments.AttendeeEvents;
using Nortavex.Business.CRM.Activity.Appointments.Booking;
using Nortavex.Business.CRM.Activity.Appointments.BookingMessages;
using Nortavex.Business.CRM.Activity.Appointments.MeetingMessages;
using Nortavex.Business.CRM.Activity.Phone;
using Nortavex.Business.CRM.Cases;
using Nortavex.Business.CRM.Documents;
using Nortavex.Business.CRM.Projects.CampaignTargetGeneration;
using Nortavex.Business.CRM.Projects.Campaigns;
using Nortavex.Business.CRM.Projects.Campaigns.CampaignTargetEvents;
using Nortavex.Business.CRM.Projects.Campaigns.CampaignTargetMessages;
using Nortavex.Business.CustomerServices.MaintenanceRepair;
using Nortavex.Business.CustomerServices.Rental;
using Nortavex.Business.CustomerServices.Scheduling;
using Nortavex.Business.EmailAccount;
using Nortavex.Business.Erp.RoutePlans;
using Nortavex.Business.Erp.Services;
using Nortavex.Business.Erp.Warehouse;
using Nortavex.Business.ERP.Services;
using Nortavex.Business.ERP.Warehouse;
using Nortavex.Business.Finance;
using Nortavex.Business.Finance.Dunning;
using Nortavex.Business.Finance.FixedAssets;
using Nortavex.Business.Finance.GeneralLedgerValidation;
using Nortavex.Business.Finance.Messages;
using Nortavex.Business.Finance.Messages.Iso20022;
using Nortavex.Business.Finance.PaymentOrders;
using Nortavex.Business.Finance.PostingPeriod;
using Nortavex.Business.Finance.Processing;
using Nortavex.Business.Finance.StatusReport;
using Nortavex.Business.ImportSolution.View;
using Nortavex.Business.Job;
using Nortavex.Business.Job.Monitor;
using Nortavex.Business.Connectors.Google;
using Nortavex.Business.License;
using Nortavex.Business.Licensing;
using Nortavex.Business.Map;
using Nortavex.Business.Preview.Activity.Appointment;
using Nortavex.Business.Preview.Activity.Email;
using Nortavex.Business.Preview.Activity.PortalTask;
using Nortavex.Business.Preview.Activity.Product;
using Nortavex.Business.Preview.CRM;
using Nortavex.Business.Preview.CRM.Documents;
using Nortavex.Business.Preview.CustomerService;
using Nortavex.Business.Preview.Finance;
using Nortavex.Business.Preview.Sales;
using Nortavex.Business.Products.PriceCalculator.Purchase;
using Nortavex.Business.Products.PriceCalculator.Sales;
using Nortavex.Business.Products.PriceMigration;
using Nortavex.Business.Products.ServicePriceCalculator;
using Nortavex.Business.ProtocolHandling;
using Nortavex.Business.Purchase.ItemEmails;
using Nortavex.Business.QRCode.Invoice;
using Nortavex.Business.Sales;
using Nortavex.Business.Sales.Contracts;
using Nortavex.Business.Sales.ItemEmails;
using Nortavex.Business.Sales.Rental;
using Nortavex.Business.Sales.SupportRequestConversion;
using Nortavex.Business.SalesPurchase.PurchaseOrderConversion;
using Nortavex.Business.Taxes;
using Nortavex.Business.Warehouse.Planning;
using Nortavex.Controls;
using Nortavex.Previews;

namespace Nortavex.Business
{
	/// <summary>
	/// Implements IStartup with an empty Dispose and an Init that does all the registration. The
	/// class keeps no fields, so nothing registered by Init depends on this instance staying alive.
	/// </summary>
	public class Startup :IStartup
	{
		/// <summary>
		/// Left empty because Init stores nothing on this object; every service it sets up is held
		/// by ContainerFactory or by the static on BusinessSuiteBase, so there is nothing here to
		/// release.
		/// </summary>
		public void Dispose()
		{
			
		}

		/// <summary>
		/// Registers everything in one pass. In each override pair the concrete class is registered
		/// before the interface lambda that falls back to it. The lambdas call IsRegistered and
		/// GetItem only when they run, so an ICustom implementation registered elsewhere is picked
		/// up without changing this method. Services built from Portal fetch it from the container
		/// inside their lambda, so Portal must be resolvable whenever those lambdas run.
		/// </summary>
		public void Init()
		{
			// Registering the validator by its own type makes it resolvable by concrete class,
			// which the fallback branch of the next lambda asks for.
			ContainerFactory.Register<ApplicationContextValidator>();
			// IApplicationContextValidator resolves to the registered
			// ICustomApplicationContextValidator if one exists, otherwise to the standard
			// ApplicationContextValidator. The same prefer-custom-else-default shape recurs for
			// most services below.
			ContainerFactory.Register<IApplicationContextValidator>(c => c.IsRegistered<ICustomApplicationContextValidator>()
				? c.GetItem<ICustomApplicationContextValidator>()
				: c.GetItem<ApplicationContextValidator>());

			// Email-Regeln
			ContainerFactory.Register<EmailRules.EmailRuleService<EmailRules.EmailRuleItem>, EmailRules.EmailRuleService<EmailRules.EmailRuleItem>>();
			// Registers a factory delegate rather than the service itself. The outer lambda
			// resolves the service once. The returned closure then hands back that same captured
			// object on every call, so invoking the Func repeatedly does no further container
			// lookup.
			ContainerFactory.Register<Func<EmailRules.IEmailRuleService>>(c =>
			{
				// Unlike the other overrides, this check is on IEmailRuleService itself rather
				// than an ICustom interface. If nothing registers IEmailRuleService, the generic
				// EmailRuleService over EmailRuleItem registered just above is returned.
				var emailRuleService = c.IsRegistered<EmailRules.IEmailRuleService>()
								? c.GetItem<EmailRules.IEmailRuleService>()
								: c.GetItem<EmailRules.EmailRuleService<EmailRules.EmailRuleItem>>();
				return () => emailRuleService;
			});

			#region Previews

			// Each previewer is registered under IPreviewer with a string key that matches its
			// class name. The key is a literal, so renaming a class leaves its key unchanged, and
			// anything looking a previewer up by name keeps using the old string.
			ContainerFactory.Register<EmailsPreviewer, IPreviewer>("EmailsPreviewer");

			// Activity previewers (appointments, tasks) and the product price previewers follow
			// the same keyed pattern under IPreviewer.
			ContainerFactory.Register<AppointmentsPreviewer, IPreviewer>("AppointmentsPreviewer");
			ContainerFactory.Register<TasksPreviewer, IPreviewer>("TasksPreviewer");
			ContainerFactory.Register<ProductSalesPricePreviewer, IPreviewer>("ProductSalesPricePreviewer");
			ContainerFactory.Register<ProductPurchasePricePreviewer, IPreviewer>("ProductPurchasePricePreviewer");

			// Project, contribution margin and opportunity previewers. All twenty-four keys in
			// this region are distinct, so no two previewers share a name.
			ContainerFactory.Register<ProjectContributionMarginPreviewer, IPreviewer>("ProjectContributionMarginPreviewer");
			ContainerFactory.Register<ProjectsPreviewer, IPreviewer>("ProjectsPreviewer");
			ContainerFactory.Register<OpportunitiesPreviewer, IPreviewer>("OpportunitiesPreviewer");

			// Finance previewers for payment orders and credit/debit notifications are registered
			// with the same keyed pattern as the rest.
			ContainerFactory.Register<PaymentOrderPreviewer, IPreviewer>("PaymentOrderPreviewer");
			ContainerFactory.Register<CreditDebitNotificationPreviewer, IPreviewer>("CreditDebitNotificationPreviewer");

			// The account statement previewer stands alone between the finance and sales groups
			// but is registered the same way.
			ContainerFactory.Register<AccountStatementPreviewer, IPreviewer>("AccountStatementPreviewer");

			// Sales document previewers, including a separate key for versioned contracts next to
			// plain contracts, followed by documents, service orders, time records, product items
			// and contacts.
			ContainerFactory.Register<EditableAccountPreviewer, IPreviewer>("EditableAccountPreviewer");
			ContainerFactory.Register<SalesQuotesPreviewer, IPreviewer>("SalesQuotesPreviewer");
			ContainerFactory.Register<SalesInvoicesPreviewer, IPreviewer>("SalesInvoicesPreviewer");
			ContainerFactory.Register<SalesOrdersPreviewer, IPreviewer>("SalesOrdersPreviewer");
			ContainerFactory.Register<SalesContractsPreviewer, IPreviewer>("SalesContractsPreviewer");
			ContainerFactory.Register<SalesVersionedContractsPreviewer, IPreviewer>("SalesVersionedContractsPreviewer");
			ContainerFactory.Register<SalesCreditNotesPreviewer, IPreviewer>("SalesCreditNotesPreviewer");
			ContainerFactory.Register<SalesDeliveryNotesPreviewer, IPreviewer>("SalesDeliveryNotesPreviewer");
			ContainerFactory.Register<DocumentsPreviewer, IPreviewer>("DocumentsPreviewer");
			ContainerFactory.Register<ServiceOrdersPreviewer, IPreviewer>("ServiceOrdersPreviewer");
			ContainerFactory.Register<TimeRecordsPreviewer, IPreviewer>("TimeRecordsPreviewer");
			ContainerFactory.Register<ProductItemsPreviewer, IPreviewer>("ProductItemsPreviewer");
			ContainerFactory.Register<ContactsPreviewer, IPreviewer>("ContactsPreviewer");

			#endregion Previews

			// Assigned as a static on BusinessSuiteBase instead of through the container. It is
			// shared by every reader of that property and is replaced only by another assignment.
			// Each call of Init creates a new loader and overwrites the previous one.
			BusinessSuiteBase.ObjectPictureLoader = new Nortavex.Business.Helpers.ObjectPictureLoader();

			// Makes ServiceGenerator resolvable by concrete type for the fallback branch below.
			ContainerFactory.Register<ServiceGenerator>();
			// IMaintenanceServiceGenerator prefers an ICustomMaintenanceServiceGenerator; without
			// one it returns ServiceGenerator. Note that the default class name does not mention
			// maintenance.
			ContainerFactory.Register<IMaintenanceServiceGenerator>(
				context =>
					context.IsRegistered<ICustomMaintenanceServiceGenerator>()
					? context.GetItem<ICustomMaintenanceServiceGenerator>()
					: context.GetItem<ServiceGenerator>());

			// ServiceSchedule registered by concrete type for the IServiceSchedule fallback that
			// follows.
			ContainerFactory.Register<ServiceSchedule>();
			// IServiceSchedule uses ICustomServiceSchedule when present, else the standard
			// ServiceSchedule.
			ContainerFactory.Register<IServiceSchedule>(context =>
				context.IsRegistered<ICustomServiceSchedule>()
				? context.GetItem<ICustomServiceSchedule>()
				: context.GetItem<ServiceSchedule>());

			// Standard scheduler made resolvable by concrete type before the interface lambda that
			// may return it.
			ContainerFactory.Register<MaintenanceServiceScheduler>();
			// IMaintenanceServiceScheduler chooses between ICustomMaintenanceServiceScheduler and
			// MaintenanceServiceScheduler at resolution time.
			ContainerFactory.Register<IMaintenanceServiceScheduler>(context =>
				context.IsRegistered<ICustomMaintenanceServiceScheduler>()
				? context.GetItem<ICustomMaintenanceServiceScheduler>()
				: context.GetItem<MaintenanceServiceScheduler>());

			// Invoice QRCode Reader/Controller/Converter
			ContainerFactory.Register<InvoiceQRCodeReader, IInvoiceQRCodeReader>();
			// The QR code reader, controller and converter are plain interface mappings with no
			// ICustom check, so this method offers no override hook for them.
			ContainerFactory.Register<InvoiceQRCodeController, IInvoiceQRCodeController>();
			ContainerFactory.Register<InvoiceQRCodeConverter, IInvoiceQRCodeConverter>();

			// Dokumenten-Service
			ContainerFactory.Register<CRM.Documents.DocumentService, CRM.Documents.IDocumentService>();

			// BusinessItemCountManager
			ContainerFactory.RegisterInstance<IBusinessItemCountManager>(c => new BusinessItemCountManager(c.GetItem<OblaTec.BW2Browser.Portal>()));

			// EmailSendingService
			ContainerFactory.Register<Nortavex.Business.CRM.Email.EmailSendingService, Nortavex.Business.CRM.Email.IEmailSendingService>();

			// Proxy-IBAN
			ContainerFactory.Register<Finance.ProxyIbanValidator, Finance.IProxyIbanValidator>();
			// The IBAN formatter sits next to the proxy-IBAN validator as a plain mapping without
			// an override check.
			ContainerFactory.Register<Finance.IbanFormatter, Finance.IIbanFormatter>();

			// PreviewRemarksConverter
			ContainerFactory.Register<PreviewRemarksConverter, IPreviewRemarksConverter>();

			// RouteValidationService
			ContainerFactory.Register<RoutePlanValidationService, IRoutePlanValidationService>();

			// CampaignTargetService
			ContainerFactory.Register<CampaignTargetService>();
			// ICampaignTargetService returns an ICustomCampaignTargetService if registered,
			// otherwise the CampaignTargetService registered just above.
			ContainerFactory.Register<ICampaignTargetService>(context =>
				context.IsRegistered<ICustomCampaignTargetService>()
				? context.GetItem<ICustomCampaignTargetService>()
				: context.GetItem<CampaignTargetService>());

			// My - Explorer
			ContainerFactory.Register<MyTasksController, IMyTasksController>();
			// Desktop item controllers for the explorer are one-to-one mappings with no custom
			// hook. This includes calls, questions and the OSM map controller.
			ContainerFactory.Register<MyCallsController, IMyCallsController>();
			ContainerFactory.Register<MyQuestionsController, IMyQuestionsController>();
			// The OSM map controller is grouped with the My-Explorer controllers even though its
			// name carries no "My" prefix; it is registered the same plain way.
			ContainerFactory.Register<OsmMapController, IOsmMapController>();
			ContainerFactory.Register<MySalesQuotesController, IMySalesQuotesController>();
			ContainerFactory.Register<MySalesTargetsController, IMySalesTargetsController>();
			ContainerFactory.Register<MyOpportunitiesController, IMyOpportunitiesController>();
			ContainerFactory.Register<MySalesTripsController, IMySalesTripsController>();
			ContainerFactory.Register<MyExpensesController, IMyExpensesController>();
			ContainerFactory.Register<MyOpenSalesQuotesController, IMyOpenSalesQuotesController>();
			ContainerFactory.Register<MySalesOrdersController, IMySalesOrdersController>();
			ContainerFactory.Register<MyTimeRecordsController, IMyTimeRecordsController>();
			ContainerFactory.Register<MyServiceOrdersController, IMyServiceOrdersController>();
			// The three notification-center controllers for alerts, reminders and user
			// notifications are registered among the explorer controllers, each to its own
			// interface.
			ContainerFactory.Register<AlertsNotificationItemController, IAlertsNotificationItemController>();
			ContainerFactory.Register<RemindersNotificationItemController, IRemindersNotificationItemController>();
			ContainerFactory.Register<UserNotificationsNotificationItemController, IUserNotificationsNotificationItemController>();
			ContainerFactory.Register<MyAppointmentsController, IMyAppointmentsController>();
			// Both receivables controllers, overdue and regular, map directly to their interfaces.
			ContainerFactory.Register<OverdueReceivablesPaymentsController, IOverdueReceivablesPaymentsController>();
			ContainerFactory.Register<ReceivablesPaymentsController, IReceivablesPaymentsController>();

			// Service Notification
			ContainerFactory.Register<NotificationCenterService, INotificationCenterService>();

			// User - Notification Repository
			ContainerFactory.Register<UserNotificationRepository, IUserNotificationRepository>();

			// UserNotificationService
			ContainerFactory.Register<UserNotificationService>();

			// Business Notification Service
			ContainerFactory.Register<IBusinessNotificationService>(context =>
				context.IsRegistered<ICustomNotificationService>()
				? context.GetItem<ICustomNotificationService>()
				: context.GetItem<UserNotificationService>()
				);

			// Notification Service
			ContainerFactory.Register<INotificationService>(context => context.GetItem<IBusinessNotificationService>());


			// MainMenuActionsService is registered by concrete type so the fallback below can
			// resolve it.
			ContainerFactory.Register<MainMenuActionsService>();
			// IMainMenuActionsService prefers ICustomMainMenuActionsService; otherwise the
			// standard actions service is returned.
			ContainerFactory.Register<IMainMenuActionsService>(c => c.IsRegistered<ICustomMainMenuActionsService>()
				? c.GetItem<ICustomMainMenuActionsService>()
				: c.GetItem<MainMenuActionsService>());

			// The application service binding that follows uses RegisterInstance rather than
			// Register. Which of the two an entry uses is decided entry by entry in this method,
			// so keep the same call when editing one.
			ContainerFactory.Register<ApplicationService>();
			// The IsRegistered check names Common.ICustomApplicationService while GetItem uses the
			// short name. Both refer to the type brought in through the Nortavex.Business.Common
			// using.
			ContainerFactory.RegisterInstance<IApplicationService>(c => c.IsRegistered<Common.ICustomApplicationService>()
				? c.GetItem<ICustomApplicationService>()
				: c.GetItem<ApplicationService>());

			// Standard explorer starting service registered by its own type for the fallback that
			// follows.
			ContainerFactory.Register<ExplorerStartingService>();
			// IExplorerStartingService resolves to ICustomExplorerStartingService if present, else
			// ExplorerStartingService.
			ContainerFactory.Register<IExplorerStartingService>(c => c.IsRegistered<ICustomExplorerStartingService>()
				? c.GetItem<ICustomExplorerStartingService>()
				: c.GetItem<ExplorerStartingService>());

			// BusinessItemImporter für Ansichten
			ContainerFactory.Register<ViewItemImporter, IBusinessItemImporter>(Constants.Common.Objects.View.Guid);

			// Vertrags-Version-Repository
			ContainerFactory.Register<ContractVersionRepository, IContractVersionRepository>();

			// Warehouse
			ContainerFactory.Register<WarehouseRepository>();
			// IWarehouseRepository returns ICustomWarehouseRepository when one is registered,
			// otherwise the WarehouseRepository registered just above.
			ContainerFactory.Register<IWarehouseRepository>(context => context.IsRegistered<ICustomWarehouseRepository>()
				? context.GetItem<ICustomWarehouseRepository>()
				: context.GetItem<WarehouseRepository>());

			// Payment generation is bound to the ISO 20022 generator and statement processing to
			// FinancialStatementProcessor. Neither has an override hook here.
			ContainerFactory.Register<PaymentIso20022Generator, IPaymentGenerator>();
			ContainerFactory.Register<FinancialStatementProcessor, IFinancialStatementProcessor>();

			// PrimeDataLoader is the IDataLoader mapping. The creditor and debtor confirmation and
			// data provider classes that follow are each bound to their own interface.
			ContainerFactory.Register<PrimeDataLoader, IDataLoader>();
			ContainerFactory.Register<CreditorPaymentOrderConfirmation, ICreditorPaymentOrderConfirmation>();
			ContainerFactory.Register<DebtorPaymentOrderConfirmation, IDebtorPaymentOrderConfirmation>();
			ContainerFactory.Register<CreditorPaymentDataProvider, ICreditorPaymentDataProvider>();
			ContainerFactory.Register<DebtorPaymentDataProvider, IDebtorPaymentDataProvider>();

			// The mailto handler is registered against IMailToHandlingService, which is the type
			// the protocol-handling fallback below asks for; it is never resolved by concrete
			// class here.
			ContainerFactory.Register<MailToHandlingService, IMailToHandlingService>();
			// Binds IProtocolHandlingService to a lambda that returns the mailto handler. It uses
			// an ICustomMailToHandlingService if one is registered and the IMailToHandlingService
			// mapping otherwise.
			ContainerFactory.Register<IProtocolHandlingService>(c =>
			{
				// The custom check runs on every resolution through this lambda, not once at
				// registration.
				if (c.IsRegistered<ICustomMailToHandlingService>())
				{
					var customMailToHandlingService = c.GetItem<ICustomMailToHandlingService>();
					return customMailToHandlingService;
				}
				else
				{
					var mailToHandlingService = c.GetItem<IMailToHandlingService>();
					return mailToHandlingService;
				}
			});

			// DocumentPictureController is a plain interface mapping without a custom check.
			ContainerFactory.Register<DocumentPictureController, IDocumentPictureController>();

			// License
			ContainerFactory.Register<MobileClientVersionService, IMobileClientVersionService>();
			// The mobile module data loader and service are registered next to
			// MobileClientVersionService as plain interface mappings.
			ContainerFactory.Register<LicenseMobileModuleDataLoader, ILicenseMobileModuleDataLoader>();
			ContainerFactory.Register<LicenseMobileModuleService, ILicenseMobileModuleService>();

			// Outlook addin
			ContainerFactory.Register<AppointmentHandlingService, IAppointmentHandlingService>();
			// Another lambda for IProtocolHandlingService, built like the mailto one. It chooses
			// between ICustomAppointmentHandlingService and IAppointmentHandlingService and
			// returns the result as IProtocolHandlingService.
			ContainerFactory.Register<IProtocolHandlingService>(c =>
			{
				if (c.IsRegistered<ICustomAppointmentHandlingService>())
				{
					var service = c.GetItem<ICustomAppointmentHandlingService>();
					return service;
				}
				else
				{
					var service = c.GetItem<IAppointmentHandlingService>();
					return service;
				}
			});

			// PurchaseOrderGenerator
			ContainerFactory.Register<PurchaseOrderGenerator>();
			// IPurchaseOrderGenerator prefers ICustomPurchaseOrderGenerator; otherwise
			// PurchaseOrderGenerator, registered just above, is returned.
			ContainerFactory.Register<IPurchaseOrderGenerator>(context =>
				context.IsRegistered<ICustomPurchaseOrderGenerator>()
				? context.GetItem<ICustomPurchaseOrderGenerator>()
				: context.GetItem<PurchaseOrderGenerator>());

			// PurchaseOrderConversion
			ContainerFactory.Register<PurchaseOrderConversion>();
			// IPurchaseOrderConversion returns ICustomPurchaseOrderConversion if registered, else
			// the standard PurchaseOrderConversion.
			ContainerFactory.Register<IPurchaseOrderConversion>(context =>
				context.IsRegistered<ICustomPurchaseOrderConversion>()
				? context.GetItem<ICustomPurchaseOrderConversion>()
				: context.GetItem<PurchaseOrderConversion>());

			// PurchaseOrderSourceDocumentLoader
			ContainerFactory.Register<PurchaseOrderSourceDocumentLoader>();
			// The override hook for IPurchaseOrderSourceDocumentLoader is
			// ICustomPurchaseOrderConversionDataLoader. A custom implementation must therefore be
			// registered under that interface to replace PurchaseOrderSourceDocumentLoader.
			ContainerFactory.Register<IPurchaseOrderSourceDocumentLoader>(context =>
				context.IsRegistered<ICustomPurchaseOrderConversionDataLoader>()
				? context.GetItem<ICustomPurchaseOrderConversionDataLoader>()
				: context.GetItem<PurchaseOrderSourceDocumentLoader>());

			// PurchasePriceCalculator
			ContainerFactory.Register<PurchasePriceCalculator>();
			// IPurchasePriceCalculator uses ICustomPurchasePriceCalculator when present, else
			// PurchasePriceCalculator.
			ContainerFactory.Register<IPurchasePriceCalculator>(context =>
				context.IsRegistered<ICustomPurchasePriceCalculator>()
				? context.GetItem<ICustomPurchasePriceCalculator>()
				: context.GetItem<PurchasePriceCalculator>());

			// PurchaseDataLoader
			ContainerFactory.Register<PurchaseDataLoader>();
			// IPurchaseDataLoader picks ICustomPurchaseDataLoader if registered, otherwise
			// PurchaseDataLoader.
			ContainerFactory.Register<IPurchaseDataLoader>(context =>
				context.IsRegistered<ICustomPurchaseDataLoader>()
				? context.GetItem<ICustomPurchaseDataLoader>()
				: context.GetItem<PurchaseDataLoader>());

			// SalesPricelCalculator
			ContainerFactory.Register<SalesPriceCalculator>();
			// ISalesPriceCalculator resolves to ICustomSalesPriceCalculator when present, else
			// SalesPriceCalculator.
			ContainerFactory.Register<ISalesPriceCalculator>(context =>
				context.IsRegistered<ICustomSalesPriceCalculator>()
				? context.GetItem<ICustomSalesPriceCalculator>()
				: context.GetItem<SalesPriceCalculator>());

			// SalesDataLoader
			ContainerFactory.Register<SalesDataLoader>();
			// ISalesDataLoader prefers ICustomSalesDataLoader; otherwise the standard
			// SalesDataLoader is returned.
			ContainerFactory.Register<ISalesDataLoader>(context =>
				context.IsRegistered<ICustomSalesDataLoader>()
				? context.GetItem<ICustomSalesDataLoader>()
				: context.GetItem<SalesDataLoader>());

			// ServicePriceCalculator
			ContainerFactory.Register<ServicePriceCalculator>();
			// IServicePriceCalculator uses ICustomServicePriceCalculator if registered, else
			// ServicePriceCalculator.
			ContainerFactory.Register<IServicePriceCalculator>(context =>
				context.IsRegistered<ICustomServicePriceCalculator>()
				? context.GetItem<ICustomServicePriceCalculator>()
				: context.GetItem<ServicePriceCalculator>());

			// ServiceDataLoader
			ContainerFactory.Register<ServiceDataLoader>();
			// IServiceDataLoader returns ICustomServiceDataLoader when one exists, otherwise
			// ServiceDataLoader.
			ContainerFactory.Register<IServiceDataLoader>(context =>
				context.IsRegistered<ICustomServiceDataLoader>()
				? context.GetItem<ICustomServiceDataLoader>()
				: context.GetItem<ServiceDataLoader>());

			// PriceMigrationService
			ContainerFactory.Register<PriceMigrationService, IPriceMigrationService>();

			// FinancialDocumentTextService
			ContainerFactory.Register<FinancialDocumentTextService, IFinancialDocumentTextService>();

			// Commentary-Notification-Service
			ContainerFactory.Register<UserCommentNotificationService, IUserCommentNotificationService>();

			// WarehouseSerialNumberService
			ContainerFactory.Register<WarehouseSerialNumberService, IWarehouseSerialNumberService>();

			// SearchController
			ContainerFactory.Register<Common.Explorer.SearchController, Common.Explorer.ISearchController>();

			// tax calculator
			ContainerFactory.Register<TaxCalculator, ITaxCalculator>();

			// match finder (get accounts / get texts)
			ContainerFactory.Register<MatchFinder>();
			// IMatchFinder prefers ICustomMatchFinder and falls back to MatchFinder, registered by
			// concrete type just above.
			ContainerFactory.Register<IMatchFinder>(context => context.IsRegistered<ICustomMatchFinder>()
																	? context.GetItem<ICustomMatchFinder>()
																	: context.GetItem<MatchFinder>());

			// status report
			ContainerFactory.Register <Business.Finance.StatusReport.StatusReportProcessor,Business.Finance.PaymentOrders.IStatusReportProcessor > ();
			// The report class comes from the usings, while its interface, like the processor's,
			// is taken from the PaymentOrders namespace. The processor class itself is named
			// through StatusReport.
			ContainerFactory.Register<StatusReportProcessingReport,Business.Finance.PaymentOrders.IStatusReportProcessingReport> ();

			// EmployeeAttendanceService
			ContainerFactory.RegisterInstance<IEmployeeAttendanceService>(c =>new EmployeeAttendanceService(c.GetItem<OblaTec.BW2Browser.Portal>()));

			// DocumentDragAndDropService
			ContainerFactory.Register<CRM.Documents.DocumentDragAndDropService>();
			// The drag-and-drop service and its interface come from CRM.Documents, but the
			// override hook ICustomDocumentDragAndDropService is resolved through the usings.
			ContainerFactory.Register<CRM.Documents.IDocumentDragAndDropService>(context =>
				context.IsRegistered<ICustomDocumentDragAndDropService>()
				? context.GetItem<ICustomDocumentDragAndDropService>()
				: context.GetItem<CRM.Documents.DocumentDragAndDropService>());

			// SupportRequestGenerator
			ContainerFactory.Register<Nortavex.Business.Sales.SupportRequestConversion.SupportRequestGenerator>();
			// The generator is written with its full namespace in both registration and fallback,
			// while ICustomSupportRequestGenerator is resolved through the usings.
			ContainerFactory.Register<Nortavex.Business.Sales.SupportRequestConversion.ISupportRequestGenerator>(context =>
				context.IsRegistered<ICustomSupportRequestGenerator>()
				? context.GetItem<ICustomSupportRequestGenerator>()
				: context.GetItem<Nortavex.Business.Sales.SupportRequestConversion.SupportRequestGenerator>());

			// SupportRequestConversion
			ContainerFactory.Register<Nortavex.Business.Sales.SupportRequestConversion.SupportRequestConversion>();
			// The support request conversion uses the same fully qualified pattern. It returns
			// ICustomSupportRequestConversion if registered, else the standard conversion.
			ContainerFactory.Register<Nortavex.Business.Sales.SupportRequestConversion.ISupportRequestConversion>(context =>
				context.IsRegistered<ICustomSupportRequestConversion>()
				? context.GetItem<ICustomSupportRequestConversion>()
				: context.GetItem<Nortavex.Business.Sales.SupportRequestConversion.SupportRequestConversion>());

			// SupportRequestSourceDocumentLoader
			ContainerFactory.Register<SupportRequestSourceDocumentLoader>();
			// ISupportRequestSourceDocumentLoader prefers
			// ICustomSupportRequestSourceDocumentLoader, otherwise
			// SupportRequestSourceDocumentLoader.
			ContainerFactory.Register<ISupportRequestSourceDocumentLoader>(context =>
				context.IsRegistered<ICustomSupportRequestSourceDocumentLoader>()
				? context.GetItem<ICustomSupportRequestSourceDocumentLoader>()
				: context.GetItem<SupportRequestSourceDocumentLoader>());

			// PhoneCallEventsRepository
			ContainerFactory.Register<PhoneCallEventsRepository, IPhoneCallEventsRepository>();

			// PhoneCallTaskPolicyProvider
			ContainerFactory.Register<PhoneCallTaskPolicyProvider>();
			// IPhoneCallTaskPolicyProvider returns ICustomPhoneCallTaskPolicyProvider when
			// present, else the standard PhoneCallTaskPolicyProvider.
			ContainerFactory.Register<IPhoneCallTaskPolicyProvider>(context => context.IsRegistered<ICustomPhoneCallTaskPolicyProvider>()
																				? context.GetItem<ICustomPhoneCallTaskPolicyProvider>()
																				: context.GetItem<PhoneCallTaskPolicyProvider>());

			// Tag Folder StructureProvider
			ContainerFactory.Register<TagFolderStructureProvider>();
			// The interface and its custom hook come from Nortavex.Controls.Explorer, while the
			// standard provider is resolved from the usings.
			ContainerFactory.Register<Nortavex.Controls.Explorer.ITagFolderStructureProvider>(context =>
				context.IsRegistered<Nortavex.Controls.Explorer.ICustomTagFolderStructureProvider>()
					? context.GetItem<Nortavex.Controls.Explorer.ICustomTagFolderStructureProvider>()
					: context.GetItem<TagFolderStructureProvider>());

			// ItemAssignmentEntryProvider
			ContainerFactory.Register<ItemAssignmentEntryProvider>();
			// Uses RegisterInstance for the interface while the concrete provider just above uses
			// Register. The lambda still prefers ICustomItemAssignmentEntryProvider.
			ContainerFactory.RegisterInstance<IItemAssignmentEntryProvider>(context => context.IsRegistered<ICustomItemAssignmentEntryProvider>()
																						? context.GetItem<ICustomItemAssignmentEntryProvider>()
																						: context.GetItem<ItemAssignmentEntryProvider>());

			// ItemSubscriptionBuilderProvider
			ContainerFactory.Register<ItemSubscriptionBuilderProvider>();
			// IItemSubscriptionBuilderProvider follows the same RegisterInstance pattern. It picks
			// ICustomItemSubscriptionBuilderProvider if registered, else
			// ItemSubscriptionBuilderProvider.
			ContainerFactory.RegisterInstance<IItemSubscriptionBuilderProvider>(context => context.IsRegistered<ICustomItemSubscriptionBuilderProvider>()
																						? context.GetItem<ICustomItemSubscriptionBuilderProvider>()
																						: context.GetItem<ItemSubscriptionBuilderProvider>());

			// The subscription cache is constructed directly with the container's Portal rather
			// than resolved by type, so it has no concrete registration and no override hook.
			ContainerFactory.RegisterInstance<IItemStatusSubscriptionCache>(c => new ItemStatusSubscriptionCache(c.GetItem<OblaTec.BW2Browser.Portal>()));

			// CalendarEmailService
			ContainerFactory.Register<CalendarEmailService>();
			// ICalendarEmailService prefers ICustomCalendarEmailService, otherwise
			// CalendarEmailService.
			ContainerFactory.Register<ICalendarEmailService>(context =>
				context.IsRegistered<ICustomCalendarEmailService>()
				? context.GetItem<ICustomCalendarEmailService>()
				: context.GetItem<CalendarEmailService>());
			
			// AppointmentAttendeeEventService
			ContainerFactory.Register<AppointmentAttendeeEventService>();

			// The IsRegistered check names the custom interface by its full namespace while
			// GetItem uses the short name; both refer to the same type from the AttendeeEvents
			// using.
			ContainerFactory.Register<IAppointmentAttendeeEventService>(context =>
				context.IsRegistered<Nortavex.Business.CRM.Activity.Appointments.AttendeeEvents.ICustomAppointmentAttendeeEventService>()
					? context.GetItem<ICustomAppointmentAttendeeEventService>()
					: context.GetItem<AppointmentAttendeeEventService>());
			
			// BookingEventService
			ContainerFactory.Register<Nortavex.Business.CRM.Activity.Appointments.Booking.BookingEventService, Nortavex.Business.CRM.Activity.Appointments.Booking.IBookingEventService>();

			// QueueMeetingMessageStorage
			ContainerFactory.Register<QueueMeetingMessageStorage, IQueueMeetingMessageStorage>();
			
			// AppointmentAttendeeServiceService
			ContainerFactory.Register<AppointmentAttendeeService>();

			// As with attendee events, the custom hook is checked by full name and fetched by
			// short name. The fallback is AppointmentAttendeeService, registered just above.
			ContainerFactory.Register<IAppointmentAttendeeService>(context =>
				context.IsRegistered<Nortavex.Business.CRM.Activity.Appointments.ICustomAppointmentAttendeeService>()
					? context.GetItem<ICustomAppointmentAttendeeService>()
					: context.GetItem<AppointmentAttendeeService>());
			
			// Appointment Resource Service
			ContainerFactory.Register<AppointmentResourceService, IAppointmentResourceService>();

			// Appointment Attendee  ICalUid Resolver
			ContainerFactory.Register<AppointmentAttendeeiCalUidResolver, IAppointmentAttendeeiCalUidResolver>();

			// Recurrence Service
			ContainerFactory.Register<RecurrenceService, IRecurrenceService>();
			
			// Recurrence Translation Service
			ContainerFactory.Register<RecurrenceTranslationService, IRecurrenceTranslationService>();

			// MeetingMessageContentService
			ContainerFactory.Register<MeetingMessageContentService>();

			// IMeetingMessageContentService is bound with RegisterInstance. It returns
			// ICustomMeetingMessageContentService if one is registered, otherwise
			// MeetingMessageContentService.
			ContainerFactory.RegisterInstance<IMeetingMessageContentService>(context =>
				context.IsRegistered<ICustomMeetingMessageContentService>()
					? context.GetItem<ICustomMeetingMessageContentService>()
					: context.GetItem<MeetingMessageContentService>());


			// LanguageService
			ContainerFactory.Register<LanguageService, ILanguageService>();

			// EmailAddressService
			ContainerFactory.Register<EmailAddressService, IEmailAddressService>();
			
			// SalutationService
			ContainerFactory.Register<SalutationService, ISalutationService>();

			// TimeRecordCreator
			ContainerFactory.Register<TimeRecordCreator, ITimeRecordCreator>();

			// CampaignTargetMoveRelationHandler
			ContainerFactory.RegisterInstance<IMoveRelationHandler>(c => new CampaignTargetMoveRelationHandler(c.GetItem<OblaTec.BW2Browser.Portal>()));

			// CampaignTargetMessageContentService
			ContainerFactory.Register<CampaignTargetMessageContentService>();
			
			// ICampaignTargetMessageContentService uses RegisterInstance with the usual
			// custom-else-default choice.
			ContainerFactory.RegisterInstance<ICampaignTargetMessageContentService>(context =>
				context.IsRegistered<ICustomCampaignTargetMessageContentService>()
					? context.GetItem<ICustomCampaignTargetMessageContentService>()
					: context.GetItem<CampaignTargetMessageContentService>());
			
			// CampaignTargetEventService
			ContainerFactory.Register<CampaignTargetEventService, ICampaignTargetEventService>();

			// DepreciationService
			ContainerFactory.Register<DepreciationService, IDepreciationService>();

			// RentalNoteStatusEventService
			ContainerFactory.Register<RentalNoteStatusEventService>();
			// IRentalNoteStatusEventService returns ICustomRentalNoteStatusEventService when
			// present, else RentalNoteStatusEventService.
			ContainerFactory.Register<IRentalNoteStatusEventService>(context =>
				context.IsRegistered<ICustomRentalNoteStatusEventService>()
				? context.GetItem<ICustomRentalNoteStatusEventService>()
				: context.GetItem<RentalNoteStatusEventService>());
			
			// RentalIntervalValidator
			ContainerFactory.Register<RentalIntervalValidator>();
			// IRentalIntervalValidator prefers ICustomRentalIntervalValidator, otherwise the
			// standard validator.
			ContainerFactory.Register<IRentalIntervalValidator>(context => context.IsRegistered<ICustomRentalIntervalValidator>()
																			? context.GetItem<ICustomRentalIntervalValidator>()
																			: context.GetItem<RentalIntervalValidator>());
			// RentalNotePauseController
			ContainerFactory.Register<RentalNotePauseController>();
			// IRentalNotePauseController picks ICustomRentalNotePauseController if registered,
			// else RentalNotePauseController.
			ContainerFactory.Register<IRentalNotePauseController>(context =>
				context.IsRegistered<ICustomRentalNotePauseController>()
				? context.GetItem<ICustomRentalNotePauseController>()
				: context.GetItem<RentalNotePauseController>());
			
			// RentalObjectStatusUpdater
			ContainerFactory.Register<RentalObjectStatusUpdater>();
			// IRentalObjectStatusUpdater resolves to ICustomRentalObjectStatusUpdater when one
			// exists, otherwise RentalObjectStatusUpdater.
			ContainerFactory.Register<IRentalObjectStatusUpdater>(context =>
				context.IsRegistered<ICustomRentalObjectStatusUpdater>()
				? context.GetItem<ICustomRentalObjectStatusUpdater>()
				: context.GetItem<RentalObjectStatusUpdater>());
			
			// RentalObjectDispositionLoader
			ContainerFactory.Register<RentalObjectDispositionLoader>();
			// IRentalObjectDispositionLoader uses ICustomRentalObjectDispositionLoader if
			// registered, else RentalObjectDispositionLoader.
			ContainerFactory.Register<IRentalObjectDispositionLoader>(context =>
				context.IsRegistered<ICustomRentalObjectDispositionLoader>()
				? context.GetItem<ICustomRentalObjectDispositionLoader>()
				: context.GetItem<RentalObjectDispositionLoader>());
			
			// CampaignTargetActivationService
			ContainerFactory.Register<CampaignTargetActivationService, ICampaignTargetActivationService>();
			
			// BookingMessageContentService
			ContainerFactory.Register<BookingMessageContentService>();
			
			// IBookingMessageContentService is bound with RegisterInstance and returns
			// ICustomBookingMessageContentService or BookingMessageContentService.
			ContainerFactory.RegisterInstance<IBookingMessageContentService>(context =>
				context.IsRegistered<ICustomBookingMessageContentService>()
					? context.GetItem<ICustomBookingMessageContentService>()
					: context.GetItem<BookingMessageContentService>());
			
			// BookingNotificationService
			ContainerFactory.Register<BookingNotificationService>();
			
			// IBookingNotificationService follows the same shape, preferring
			// ICustomBookingNotificationService.
			ContainerFactory.RegisterInstance<IBookingNotificationService>(context =>
				context.IsRegistered<ICustomBookingNotificationService>()
					? context.GetItem<ICustomBookingNotificationService>()
					: context.GetItem<BookingNotificationService>());
			
			// SalesDocumentEmailService

			// Offer
			ContainerFactory.Register<SalesOfferEmailService, IBusinessItemEmailService>();

			// Order
			ContainerFactory.Register<SalesOrderEmailService, IBusinessItemEmailService>();

			// Invoice
			ContainerFactory.Register<SalesInvoiceEmailService, IBusinessItemEmailService>();

			// Delivery note
			ContainerFactory.Register<SalesDocumentEmailService, IBusinessItemEmailService>();

			// Dunning notice
			ContainerFactory.Register<SalesDunningNoticeEmailService, IBusinessItemEmailService>();

			// Credit note
			ContainerFactory.Register<SalesCreditNoteEmailService, IBusinessItemEmailService>();

			// Sales Delivery note document
			ContainerFactory.Register<SalesDeliveryNoteEmailService, IBusinessItemEmailService>();

			// Contract
			ContainerFactory.Register<SalesContractEmailService, IBusinessItemEmailService>();

			// PurchaseOrder
			ContainerFactory.Register<PurchaseOrderEmailService, IBusinessItemEmailService>();
			// Ends a run of ten IBusinessItemEmailService registrations, one per sales or purchase
			// document type. Unlike the previewers, none of them carries a key.
			ContainerFactory.Register<PurchaseRequestForQuotationEmailService, IBusinessItemEmailService>();

			// General Ledger Validation

			// Validation step checking transferred fund documents
			ContainerFactory.Register<DocumentTransferValidator, IGeneralLedgerValidationStep>();

			// Validation step checking if bank account balance amount coincides with bank account balance account LedgerBalance
			ContainerFactory.Register<BankAccountBalanceAmountValidator, IGeneralLedgerValidationStep>();

			// Validation step checking if balance income earnings coincides with current balance profit/loss LedgerBalance
			ContainerFactory.Register<BalanceIncomeEarningsValidator, IGeneralLedgerValidationStep>();

			// Validation step that verifies that all documents generating FX rate differences have been processed and exist and that they were posted up to a total of zero
			ContainerFactory.Register<ExchangeRateDifferencePostingValidator, IGeneralLedgerValidationStep>();

			// Validation step that includes checks on exchange rate balances
			ContainerFactory.Register<ExchangeRateBalanceValidator, IGeneralLedgerValidationStep>();

			// Validation step checking wage/payroll payment transitory accounts
			ContainerFactory.Register<WagePaymentTransitoryAccountValidator, IGeneralLedgerValidationStep>();

			// Validation step checking if there are outstanding bills for all trade debtors plus open balances made up of other payment methods.
			ContainerFactory.Register<OutstandingDebtorsValidator, IGeneralLedgerValidationStep>();

			// Validation step that checks the balance on the transitory accounts for input and output VAT
			ContainerFactory.Register<VatAccountsBalanceValidator, IGeneralLedgerValidationStep>();

			// Validation step that checks the balances on the system accounts
			ContainerFactory.Register<SystemAccountsBalanceValidator, IGeneralLedgerValidationStep>();

			// Validation step checking whether there are outstanding invoices for all trade creditors plus open balances made up of other payment methods.
			ContainerFactory.Register<OutstandingCreditorsValidator, IGeneralLedgerValidationStep>();

			//EmailCertificateService
			ContainerFactory.RegisterInstance<IEmailCertificateService>(c => new EmailCertificateService(c.GetItem<OblaTec.BW2Browser.Portal>()));

			// EmailCertificateMetadataService
			ContainerFactory.RegisterInstance<IEmailCertificateMetadataService>(c => new EmailCertificateMetadataService(c.GetItem<IEmailCertificateService>()));

			// EmailAccountCertificateService
			ContainerFactory.RegisterInstance<IEmailAccountCertificateService>(c => new EmailAccountCertificateService(c.GetItem<OblaTec.BW2Browser.Portal>()));

			// MaintenanceTaskToChecklistConverter
			ContainerFactory.Register<MaintenanceTaskToChecklistConverter>();
			// IMaintenanceTaskToChecklistConverter is bound with RegisterInstance. It prefers
			// ICustomMaintenanceTaskToChecklistConverter, else the standard converter.
			ContainerFactory.RegisterInstance<IMaintenanceTaskToChecklistConverter>(context => context.IsRegistered<ICustomMaintenanceTaskToChecklistConverter>()
				? context.GetItem<ICustomMaintenanceTaskToChecklistConverter>()
				: context.GetItem<MaintenanceTaskToChecklistConverter>());

			// LiquidityPlanningCalculationService
			ContainerFactory.Register<LiquidityPlanningCalculationService>();
			// ILiquidityPlanningCalculationService returns
			// ICustomLiquidityPlanningCalculationService when registered, otherwise
			// LiquidityPlanningCalculationService.
			ContainerFactory.RegisterInstance<ILiquidityPlanningCalculationService>(context => context.IsRegistered<ICustomLiquidityPlanningCalculationService>()
				? context.GetItem<ICustomLiquidityPlanningCalculationService>()
				: context.GetItem<LiquidityPlanningCalculationService>());

			// PortalHealthMonitoringServices
			ContainerFactory.Register<CheckFailedJobsService, IPortalHealthMonitoringService>();
			// With the failed-jobs check just above, this starts a run of eleven
			// IPortalHealthMonitoringService checks. All are registered without a key under the
			// same interface.
			ContainerFactory.Register<CheckLicenseService, IPortalHealthMonitoringService>();
			ContainerFactory.Register<CheckDatabaseQuotaService, IPortalHealthMonitoringService>();
			ContainerFactory.Register<CheckOutboxMailsService, IPortalHealthMonitoringService>();
			// The Exchange and Google connector checks each cover export sync state.
			ContainerFactory.Register<CheckExchangeConnectorExportSyncStateService, IPortalHealthMonitoringService>();
			ContainerFactory.Register<CheckGoogleConnectorExportSyncStateService, IPortalHealthMonitoringService>();
			// Orphan document data and orphan attachments are checked by two separate services.
			ContainerFactory.Register<CheckOrphanDocumentData, IPortalHealthMonitoringService>();
			ContainerFactory.Register<CheckOrphanAttachmentsService, IPortalHealthMonitoringService>();
			ContainerFactory.Register<CheckEmailsToSendService, IPortalHealthMonitoringService>();
			ContainerFactory.Register<CheckErrorIconJobsService, IPortalHealthMonitoringService>();
			// The archived-email deletion check ends the health monitoring run.
			ContainerFactory.Register<CheckNeedDeleteArchivedEmails, IPortalHealthMonitoringService>();

			// SalesDocumentReportController
			ContainerFactory.Register<SalesDocumentReportController>();
			// ISalesDocumentReportController prefers ICustomSalesDocumentReportController, else
			// SalesDocumentReportController.
			ContainerFactory.Register<ISalesDocumentReportController>(context => context.IsRegistered<ICustomSalesDocumentReportController>()
																				? context.GetItem<ICustomSalesDocumentReportController>()
																				: context.GetItem<SalesDocumentReportController>());
			
			// EmailRelationServive
			ContainerFactory.Register<EmailRelationService>();
			// The fallback branch constructs a new EmailRelationService from Portal instead of
			// calling GetItem. So the concrete registration just above is not what this lambda
			// returns. The interface and its custom hook are taken from EmailAccountInfos.
			ContainerFactory.Register<EmailAccountInfos.IEmailRelationService>(context =>
				context.IsRegistered<EmailAccountInfos.ICustomEmailRelationService>()
					? context.GetItem<EmailAccountInfos.ICustomEmailRelationService>()
					: new EmailRelationService(context.GetItem<OblaTec.BW2Browser.Portal>()));

			// PostingPeriodPermissionService
			ContainerFactory.Register<PostingPeriodPermissionService>();
			// IPostingPeriodPermissionService uses RegisterInstance, preferring
			// ICustomPostingPeriodPermissionService over the standard service.
			ContainerFactory.RegisterInstance<IPostingPeriodPermissionService>(context =>
				context.IsRegistered<ICustomPostingPeriodPermissionService>()
					? context.GetItem<ICustomPostingPeriodPermissionService>()
					: context.GetItem<PostingPeriodPermissionService>());

			// SerialLetterDocumentService
			ContainerFactory.Register<SerialLetterDocumentService, ISerialLetterDocumentService>();

			// ManageRelationService
			ContainerFactory.Register<ManageRelationService, OblaTec.BW2Browser.IManageRelationService>();
			
			// ReportActionService
			ContainerFactory.RegisterInstance<OblaTec.BW2Browser.IReportActionService>(c => new ReportActionService(c.GetItem<OblaTec.BW2Browser.Portal>()));

			// CreateItemActionService
			ContainerFactory.Register<CreateItemActionService, OblaTec.BW2Browser.ICreateItemActionService>();

			// DunningGrouping
			ContainerFactory.Register<DunningGrouping>();
			// IDunningGrouping returns ICustomDunningGrouping when registered, otherwise
			// DunningGrouping.
			ContainerFactory.RegisterInstance<IDunningGrouping>(context =>
																  context.IsRegistered<ICustomDunningGrouping>() ?
																					context.GetItem<ICustomDunningGrouping>() :
																					context.GetItem<DunningGrouping>()
																);
			// DunningService
			ContainerFactory.Register<DunningService>();
			// IDunningService prefers ICustomDunningService, else the DunningService registered
			// just above.
			ContainerFactory.RegisterInstance<IDunningService>(context =>
																 context.IsRegistered<ICustomDunningService>() ?
																				context.GetItem<ICustomDunningService>() :
																				context.GetItem<DunningService>()
															);

			// CopyObjectLinkActionService
			ContainerFactory.Register<CopyObjectLinkActionService, ICopyObjectLinkActionService>();

			// AttachmentsRelationPolicy
			ContainerFactory.Register<AttachmentsRelationPolicy, IAttachmentsRelationPolicy>();
		}
	}
}
