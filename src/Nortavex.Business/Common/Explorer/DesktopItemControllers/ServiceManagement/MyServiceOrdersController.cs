/*
 * Drives the "my service orders" desk widget. GetDesktopItem fills a view-info object with
 * translated captions, icons, status filters and delegates, and passes it to the injected view
 * through Init. The view later calls back through those delegates. GetItems lists the cases
 * assigned to the current user that have a chosen status. Open, create and settings calls go to
 * the inherited base methods, with the settings stored under one fixed key.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.CustomerServices;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Explorer.DesktopItemViews;
using Nortavex.Controls.Explorer.DesktopItemViews.ServiceManagement;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.ServiceManagement
{
    internal class MyServiceOrdersController : MyDeskBaseController<MyServiceOrdersViewInfo, MyServiceOrdersItemInfo>, IMyServiceOrdersController
    {
        private readonly IMyServiceOrdersDesktopItem desktopItem;

        /// <summary>
        /// Points the base controller at the support-request list object, while ItemBOGuid names
        /// the single support-request type used for creating items.
        /// </summary>
        protected override long BusinessObjectId { get { return Constants.CustomerServices.Objects.SupportRequestList.Id; } }
        protected override string ItemBOGuid { get { return Constants.CustomerServices.Objects.SupportRequest.Guid; } }
        /// <summary>
        /// The same key is captured by both settings delegates in GetInfo, so saved settings are
        /// read back from where they were written.
        /// </summary>
        private readonly string WidgetSettingsKey = "ServiceOrders_WidgetUserSetting";
        public MyServiceOrdersController(IMyServiceOrdersDesktopItem desktopItem)
        {
            this.desktopItem = desktopItem;
        }

        protected override DesktopItemInfo GetDesktopItem(NavigationItemInfo navigationItem)
        {
            // Every call rebuilds the view info, so captions, status filters and settings
            // delegates are fetched again and re-initialize the same view instance.
            desktopItem.Init(GetInfo());
            return new DesktopItemInfo(desktopItem, navigationItem)
            {
                Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.ServiceManagement.MyServiceOrdersCaption"),
                ItemGuid = ItemBOGuid
            };
        }

        IDictionary<long, CaptionInfo> GetServiceOrderStatusFilters()
        {
            var filters = new Dictionary<long, CaptionInfo>();
            // One filter entry is made for each active status dimension id, with its icon name and
            // text looked up in the portal cache. Dictionary.Add throws if the provider returns
            // the same id twice.
            var activeMessageStates = BusinessItem.DimensionDataProvider.GetActiveDimensionIds(Constants.CustomerServices.Objects.SupportRequestStatus.Id);
            foreach (var activeMessageState in activeMessageStates)
            {
                filters.Add(activeMessageState, new CaptionInfo
                {
                    Image = BusinessItem.Portal.Images.GetImage(BusinessItem.Portal.Cache.GetItemTextPictureName(activeMessageState), new System.Drawing.Size(16, 16)),
                    Text = BusinessItem.Portal.Cache.GetItemTextMedium(activeMessageState)
                });
            }
            return filters;
        }
        private MyServiceOrdersViewInfo GetInfo()
        {
            var info = new MyServiceOrdersViewInfo();
            info.BusinessItem = BusinessItem;
            // These delegates are the only route by which the view reaches the controller. The
            // view supplies the status id to GetItems and a desk entry to OpenItem.
            info.GetItemsFunc = GetItems;
            info.FilterStatusCaptions = GetServiceOrderStatusFilters();
            info.FilterIcon = BusinessItem.Portal.Images.GetImage("WidgetFilter", new System.Drawing.Size(16, 16));
            info.OpenItemAction = OpenItem;
            info.CreateServiceOrdersAction = CreateItem;
            // This caption carries only an image. Its text is empty.
            info.CreateServiceOrdersCaption = new CaptionInfo
            {
                Text = string.Empty,
                Image = BusinessItem.Portal.Images.GetImage("WidgetAddItem", new System.Drawing.Size(16, 16)),
            };
            // The font takes its name and size from the application's current style, adds an
            // underline and is measured in points.
            info.ColLinkFont = new System.Drawing.Font(BusinessItem.Application.CurrentStyle.FontName, BusinessItem.Application.CurrentStyle.FontSize, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point);
            info.DateColCaption = BusinessItem.Portal.Translation.GetTranslationText("Widgets.ServiceManagement.MyServiceOrders.Grid_DateColCaption");
            info.AddressColCaption = BusinessItem.Portal.Translation.GetTranslationText("Widgets.ServiceManagement.MyServiceOrders.Grid_AddressColCaption");
            info.ContactColCaption = BusinessItem.Portal.Translation.GetTranslationText("Widgets.ServiceManagement.MyServiceOrders.Grid_ContactColCaption");
            info.ServiceOrderNumberColCaption = BusinessItem.Portal.Translation.GetTranslationText("Widgets.ServiceManagement.MyServiceOrders.Grid_ServiceOrderNumberColCaption");
            info.SubjectColCaption = BusinessItem.Portal.Translation.GetTranslationText("Widgets.ServiceManagement.MyServiceOrders.Grid_SubjectColCaption");

            info.GetWidgetSettingsFunc = () => GetWidgetSettings<MyServiceOrdersSettingsInfo>(WidgetSettingsKey);
            // Both delegates are typed to MyServiceOrdersSettingsInfo, so a settings object saved
            // by the view is read back as the same type.
            info.SaveWidgetSettingsAction = (settObj) => SaveWidgetSettings<MyServiceOrdersSettingsInfo>(settObj, WidgetSettingsKey);
            return info;
        }
        private async Task<ICollection<MyServiceOrdersItemInfo>> GetItems(IInteractive interactive, long serviceOrdersWidgetFilterId)
        {
            // In an interpolated string the doubled braces yield a literal [{CurrentUserID}] token
            // for ReplaceSQL. The long filter id is embedded directly, so an id of 42 becomes
            // "Case_Status_Dimension_Id = 42". Rows with Case_RecycleBin = 1 are excluded.
            var sql = $@"
                        SELECT Case_ID, Case_BOID, Case_ReportedDate, Case_Number, Case_Account_ID, Case_AccountContact_ID, Case_Subject

                        FROM terpCases
                        Where 

                        Case_AssignedTo_Personnel_ID = [{{CurrentUserID}}]
                        AND
                        Case_Status_Dimension_Id = {serviceOrdersWidgetFilterId}
                        AND
                        Case_RecycleBin = 0
                    ";
            var tbl = await BusinessItem.Portal.GetTableAsync(BusinessItem.ReplaceSQL(sql));
            var dtRows = tbl.GetTableRows();
            return dtRows
                   .Select(row =>
                   {

                       return new MyServiceOrdersItemInfo
                       {
                           ItemId = new ItemUniqueId(Convert.ToInt64(row["Case_ID"]), Convert.ToInt64(row["Case_BOID"])),
                           Date = Convert.ToDateTime(row["Case_ReportedDate"]),
                           ServiceOrderNumber = Convert.ToInt64(row["Case_Number"]),
                           Address = BusinessItem.Portal.Cache.GetItemTextMedium(Convert.ToInt64(row["Case_Account_ID"])),
                           Contact = BusinessItem.Portal.Cache.GetItemTextMedium(Convert.ToInt64(row["Case_AccountContact_ID"])),
                           Subject = (row["Case_Subject"])?.ToString(),
                       };
                   })
                   .ToList();
        }
    }
}
