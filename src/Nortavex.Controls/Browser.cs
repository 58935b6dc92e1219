/*
 * Wires the browser's controls into the shared container at startup. Init pairs style managers,
 * list views, a message box, scheduler, explorer, desktop item and notification views, map,
 * preview widgets and other UI pieces with the interfaces code resolves them by. Most lines
 * register a concrete type against an interface. Two lines register factories that build or return
 * an instance, and the explorer skin is chosen inside a factory. Code that resolves these
 * interfaces depends on Init having run first. A small model with a title string and a body string
 * sits alongside.
 */
using OblaTec.BW2Browser.Skin;
using DevExpress.CodeParser;
using DevExpress.Utils;
using DevExpress.Utils.Menu;
using DevExpress.XtraBars;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Grid;
using DevExpress.XtraGrid.Views.Layout;
using DevExpress.XtraTreeList;
using System;
namespace Nortavex.Controls
{
	/// <summary>
	/// Startup hook that holds no fields, so all of its effect is the container entries Init adds.
	/// </summary>
	public class Startup : IStartup, IDisposable
	{
		public void Dispose()
		{
		}

		/// <summary>
		/// Registers everything in one pass. Only two entries rely on others: the ResourceManager
		/// factory needs its three services to be resolvable, and the explorer skin factory at the
		/// end falls back to the ExplorerSkin entry registered just before it.
		/// </summary>
		public void Init()
		{
			// Style managers come first, one per DevExpress view kind: GridView for grids,
			// LayoutView for cards and TreeList for trees. ListOfItems.Grid.GridView below is
			// fully qualified to keep it apart from the DevExpress GridView used here as a type
			// argument.
			ContainerFactory.Register<Style.GridStyleManager, Style.IViewStyleManager<GridView>>();
			ContainerFactory.Register<Style.CardStyleManager, Style.IViewStyleManager<LayoutView>>();
			ContainerFactory.Register<Style.TreeStyleManager, Style.IViewStyleManager<TreeList>>();
			ContainerFactory.Register<ListOfItems.Grid.GridView, ListOfItems.Grid.IGridView>();
			ContainerFactory.Register<ListOfItems.Card.CardView, ListOfItems.Card.ICardView>();
			ContainerFactory.Register<ListOfItems.Tree.TreeView, ListOfItems.Tree.ITreeView>();
			// CustomMessageBox is registered against an interface from the
			// OblaTec.BW2Browser.Controls.ui namespace rather than one declared alongside it.
			ContainerFactory.Register<CustomMessageBox, OblaTec.BW2Browser.Controls.ui.ICustomMessageBox>();
            ContainerFactory.Register<QRCode.Invoice.InvoiceQRCodeView, QRCode.Invoice.IInvoiceQRCodeView>();
            ContainerFactory.Register<Scheduler.StartDelayView, Scheduler.IStartDelayView>();
			ContainerFactory.Register<Scheduler.StartView, Scheduler.IStartView>();
			ContainerFactory.Register<Explorer.ExplorerForm, Explorer.IExplorerView>();
			ContainerFactory.Register<Explorer.DesktopItemViews.Organizer.MyTasksDesktopItem, Explorer.DesktopItemViews.Organizer.IMyTasksDesktopItem>();
			ContainerFactory.Register<Explorer.DesktopItemViews.Organizer.MyCallsDesktopItem, Explorer.DesktopItemViews.Organizer.IMyCallsDesktopItem>();
			ContainerFactory.Register<Explorer.DesktopItemViews.ServiceManagement.MyQuestionsDesktopItem, Explorer.DesktopItemViews.ServiceManagement.IMyQuestionsDesktopItem>();
			// The factory ignores its context argument and returns the shared BW2Skin.Instance, so
			// every request for ISkin gets that one object instead of a new one.
			ContainerFactory.RegisterInstance<OblaTec.BW2Browser.Skin.ISkin>((x) => BW2Skin.Instance);
            ContainerFactory.Register<Explorer.DesktopItemViews.MarketingAndSales.MySalesQuotesDesktopItem, Explorer.DesktopItemViews.MarketingAndSales.IMySalesQuotesDesktopItem>();
            ContainerFactory.Register<Explorer.DesktopItemViews.MarketingAndSales.MySalesTargetsDesktopItem, Explorer.DesktopItemViews.MarketingAndSales.IMySalesTargetsDesktopItem>();
            ContainerFactory.Register<Explorer.DesktopItemViews.MarketingAndSales.MyOpportunitiesDesktopItem, Explorer.DesktopItemViews.MarketingAndSales.IMyOpportunitiesDesktopItem>();
            ContainerFactory.Register<Explorer.DesktopItemViews.MarketingAndSales.MySalesTripsDesktopItem, Explorer.DesktopItemViews.MarketingAndSales.IMySalesTripsDesktopItem>();
            ContainerFactory.Register<Explorer.DesktopItemViews.Organizer.MyExpensesDesktopItem, Explorer.DesktopItemViews.Organizer.IMyExpensesDesktopItem>();
            ContainerFactory.Register<Explorer.DesktopItemViews.MarketingAndSales.MyOpenSalesQuotesDesktopItem, Explorer.DesktopItemViews.MarketingAndSales.IMyOpenSalesQuotesDesktopItem>();
            ContainerFactory.Register<Explorer.DesktopItemViews.Commerce.MySalesOrdersDesktopItem, Explorer.DesktopItemViews.Commerce.IMySalesOrdersDesktopItem>();
            ContainerFactory.Register<Explorer.DesktopItemViews.Organizer.MyTimeRecordsDesktopItem, Explorer.DesktopItemViews.Organizer.IMyTimeRecordsDesktopItem>();
            ContainerFactory.Register<Explorer.DesktopItemViews.Organizer.MyAppointmentsDesktopItem, Explorer.DesktopItemViews.Organizer.IMyAppointmentsDesktopItem>();
            ContainerFactory.Register<Explorer.DesktopItemViews.Finances.OverdueReceivablesPaymentsDesktopItem, Explorer.DesktopItemViews.Finances.IOverdueReceivablesPaymentsDesktopItem>();
            ContainerFactory.Register<Explorer.DesktopItemViews.Finances.ReceivablesPaymentsDesktopItem, Explorer.DesktopItemViews.Finances.IReceivablesPaymentsDesktopItem>();
            ContainerFactory.Register<Explorer.DesktopItemViews.ServiceManagement.MyServiceOrdersDesktopItem, Explorer.DesktopItemViews.ServiceManagement.IMyServiceOrdersDesktopItem>();
            ContainerFactory.Register<Explorer.NotificationCenter.Alerts.AlertsNotificationView, Explorer.NotificationCenter.Alerts.IAlertsNotificationView>();
            ContainerFactory.Register<Explorer.NotificationCenter.Reminders.RemindersNotificationView, Explorer.NotificationCenter.Reminders.IRemindersNotificationView>();
            ContainerFactory.Register<Explorer.NotificationCenter.UserNotifications.UserNotificationsNotificationView, Explorer.NotificationCenter.UserNotifications.IUserNotificationsNotificationView>();
            ContainerFactory.Register<Map.OsmMapView, Map.IOsmMapView>();
            ContainerFactory.Register<CompanySite.CompanySiteView, CompanySite.ICompanySiteView>();
            ContainerFactory.Register<PortalAdministration.StatisticsOverview.StatisticsView, PortalAdministration.StatisticsOverview.IStatisticsView>();
            ContainerFactory.Register<PortalAdministration.CurrentActivitiesOverview.CurrentActivitiesView, PortalAdministration.CurrentActivitiesOverview.ICurrentActivitiesView>();
            ContainerFactory.Register<Preview.HtmlPrintPreview, Preview.IHtmlPrintPreview>();
            ContainerFactory.Register<Preview.Account.EditableAccountWidget, Preview.Account.IEditableAccountWidget>();
            ContainerFactory.Register<Preview.Activity.ActivitiesWidget, Preview.Activity.IActivitiesWidget>();
            ContainerFactory.Register<Preview.Activity.GridWidget, Preview.Activity.IGridWidget>();
			ContainerFactory.Register<Explorer.NotificationCenter.NotificationCardViewStyleManager, Explorer.NotificationCenter.INotificationCardViewStyleManager>();
			ContainerFactory.Register<Explorer.NotificationCenter.NotificationCardView, Explorer.NotificationCenter.INotificationCardView>();
			ContainerFactory.Register<Activities.MyTasksKanbanView, Activities.IMyTasksKanbanView>();
            ContainerFactory.Register<CRM.Documents.DocumentExplorerView, CRM.Documents.IDocumentExplorerView>();
			// ResourceManager is registered as a factory because it needs constructor arguments.
			// The localization service, picture service and document picture controller are taken
			// from the container c passed to the lambda, so each must be registered there when the
			// factory runs.
			ContainerFactory.RegisterInstance<IResourceManager>(c =>
				new ResourceManager(
						c.GetItem<Nortavex.BW2Client.Extensions.ILocalizationService>(),
						c.GetItem<Nortavex.BW2Client.Extensions.IPictureService>(),
						c.GetItem<IDocumentPictureController>()
						)
				);
			// Unlike the lines around it, this is a direct call rather than a pairing of a type
			// with an interface.
			ListOfItems.CustomFunction.RegisterGetItemID();
            ContainerFactory.Register<Explorer.SingleView.SingleForm, Explorer.ISingleView>();
            ContainerFactory.Register<SpellChecking.EditorSpellChecker, SpellChecking.IEditorSpellChecker>();
            ContainerFactory.Register<Explorer.SearchView, Explorer.ISearchView>();
            // ExplorerSkin is registered under its own type so the IExplorerSkin factory below can
            // fall back to it.
            ContainerFactory.Register<Explorer.ExplorerSkin>();
            ContainerFactory.Register<Explorer.IExplorerSkin>((context) =>
            {
                // The check runs inside the factory, not at registration time. An
                // ICustomExplorerSkin registered after Init still wins if it is present when the
                // factory runs. Otherwise the default ExplorerSkin is returned.
                if (context.IsRegistered<Explorer.ICustomExplorerSkin>())
                    return context.GetItem<Explorer.ICustomExplorerSkin>();
                else
                    return context.GetItem<Explorer.ExplorerSkin>();
            });
		}
	}
    /// <summary>
    /// Plain data holder with separate title and body content. Both properties start as null, and
    /// nothing here validates them.
    /// </summary>
    public class TitleContenHtmlViewerModel
    {
        public string TitleContent { get; set; }
        public string BodyContent { get; set; }
    }

}
