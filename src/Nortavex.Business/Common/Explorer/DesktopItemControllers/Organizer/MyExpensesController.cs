/*
 * Runs the expenses widget on the desk. Init builds a SQL status condition for each
 * ExpensesWidgetFilter, GetDesktopItem passes a MyExpensesViewInfo to the injected desktop item,
 * and the view calls GetItems with the chosen filter. GetItems queries the current user's
 * reimbursable expenditure expenses in that status. It maps each row to a MyExpensesItemInfo that
 * holds the amount and the currency code. Init must run before GetItems, because the
 * status-condition dictionary is created there.
 */
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static Nortavex.Business.Constants.CustomerServices;
using Nortavex.Controls.Explorer.DesktopItemViews.Organizer;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using Nortavex.ObjectModel;
using System;
using System.Drawing;
using BusinessItem = OblaTec.BW2Browser.BusinessObjects.BusinessItem;
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.Organizer
{
    /// <summary>
    /// Represents the controller for the desktop.My Expenses widget
    /// </summary>
    internal class MyExpensesController : MyDeskBaseController<MyExpensesViewInfo, MyExpensesItemInfo>, IMyExpensesController
    {
        private readonly IMyExpensesDesktopItem desktopItem;
        /// <summary>
        /// This maps each filter to a WHERE fragment on Expense_Status_Dimension_ID. It is null
        /// until Init runs, and only Open, Submitted and Closed have entries.
        /// </summary>
        private IDictionary<ExpensesWidgetFilter, string> statusFilterConditions;
        /// <summary>
        /// Both settings callbacks in GetInfo use this key, so reads and saves address the same
        /// stored entry.
        /// </summary>
        private readonly string WidgetSettingsKey = "MyExpenses_WidgetUserSetting";

        protected override long BusinessObjectId => Objects.ExpensesList.Id;

        /// <summary>
        /// GetDesktopItem copies this value into the DesktopItemInfo as ItemGuid.
        /// </summary>
        protected override string ItemBOGuid => Objects.Expense.Guid;

        #region ctor
        public MyExpensesController(IMyExpensesDesktopItem desktopItem)
        {
            this.desktopItem = desktopItem;
        }
        #endregion

        #region Protected metods
        protected override DesktopItemInfo GetDesktopItem(NavigationItemInfo navigationItem)
        {
            // Each request for a desktop item gives the view a new view info whose callbacks are
            // bound to this controller.
            desktopItem.Init(GetInfo());
            return new DesktopItemInfo(desktopItem, navigationItem)
            {
                Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.MyDesk.MyExpensesCaption"),
                ItemGuid = ItemBOGuid
            };
        }

        public override async Task<IDesktopItemController<MyExpensesViewInfo>> Init(OblaTec.BW2Browser.BusinessObjects.BusinessItem businessItem, DesktopItemDataProvider dataProvider)
        {
            // Each fragment starts with a space and is spliced between AND clauses in GetItems.
            // For example, Submitted produces " Expense_Status_Dimension_ID = " followed by the
            // ExpenseStatusSubmitted ID. The dictionary is filled before base.Init runs.
            statusFilterConditions = new Dictionary<ExpensesWidgetFilter, string>
            {
                {ExpensesWidgetFilter.Open, $" Expense_Status_Dimension_ID = {Constants.CustomerServices.Dimensions.ExpenseStatusInProgress.Id}" },
                {ExpensesWidgetFilter.Submitted, $" Expense_Status_Dimension_ID = {Constants.CustomerServices.Dimensions.ExpenseStatusSubmitted.Id}" },
                {ExpensesWidgetFilter.Closed, $" Expense_Status_Dimension_ID = {Constants.CustomerServices.Dimensions.ExpenseStatusProcessed.Id}" }
            };

            return await base.Init(businessItem, dataProvider);
        }

        #endregion

        #region Private metods

        /// <summary>
        /// Builds the view info. This includes the filter captions, column headings, a link font,
        /// the amount formatter and the settings callbacks.
        /// </summary>
        private MyExpensesViewInfo GetInfo()
        {
            // Filter captions take their picture name and medium text from the portal cache entry
            // for a status dimension item. ColLinkFont is a new underlined font, in points, built
            // from the current style's name and size on every call. The amount column formats
            // ExpenseAmount with "N" in the current culture, so 1234.5 shows as 1,234.50 under
            // en-US. Its as cast throws NullReferenceException for any row that is not a
            // MyExpensesItemInfo.
            return new MyExpensesViewInfo
            {
                BusinessItem = this.BusinessItem,
                GetItemsFunc = GetItems,
                FilterStatusCaptions = new Dictionary<ExpensesWidgetFilter, CaptionInfo>()
                {
                    {ExpensesWidgetFilter.Open, new CaptionInfo { Image = BusinessItem.Portal.Images.GetImage(BusinessItem.Portal.Cache.GetItemTextPictureName(Constants.CustomerServices.Dimensions.ExpenseReportStatusInProgress.Id), new Size(16, 16), ImageCache.MatchingRule.BestMatch), Text = BusinessItem.Portal.Cache.GetItemTextMedium(Constants.CustomerServices.Dimensions.ExpenseReportStatusInProgress.Id) } },
                    {ExpensesWidgetFilter.Submitted, new CaptionInfo { Image = BusinessItem.Portal.Images.GetImage(BusinessItem.Portal.Cache.GetItemTextPictureName(Constants.CustomerServices.Dimensions.ExpenseStatusSubmitted.Id), new Size(16, 16), ImageCache.MatchingRule.BestMatch), Text = BusinessItem.Portal.Cache.GetItemTextMedium(Constants.CustomerServices.Dimensions.ExpenseStatusSubmitted.Id) } },
                    {ExpensesWidgetFilter.Closed, new CaptionInfo { Image = BusinessItem.Portal.Images.GetImage(BusinessItem.Portal.Cache.GetItemTextPictureName(Constants.CustomerServices.Dimensions.ExpenseStatusProcessed.Id), new Size(16, 16), ImageCache.MatchingRule.BestMatch), Text = BusinessItem.Portal.Cache.GetItemTextMedium(Constants.CustomerServices.Dimensions.ExpenseStatusProcessed.Id) } }
                },
                FilterIcon = BusinessItem.Portal.Images.GetImage("WidgetFilter", new Size(16, 16), ImageCache.MatchingRule.BestMatch),
                OpenItemAction = OpenItem,
                CreateExpensesAction = CreateItem,
                CreateExpensesCaption = new CaptionInfo { Text = string.Empty, Image = BusinessItem.Portal.Images.GetImage("WidgetAddItem", new Size(16, 16), ImageCache.MatchingRule.BestMatch) },
                ColLinkFont = new Font(BusinessItem.Application.CurrentStyle.FontName, BusinessItem.Application.CurrentStyle.FontSize, FontStyle.Underline, GraphicsUnit.Point),
                ExpenseAmounColDataFunc = (x) => string.Format((x as MyExpensesItemInfo).ExpenseAmount.ToString("N", CultureInfo.CurrentCulture)),
                TextColCaption = BusinessItem.Portal.Translation.GetTranslationText("Widgets.MyDesk.MyExpenses.Grid_TextColCaption"),
                DateColCaption = BusinessItem.Portal.Translation.GetTranslationText("Widgets.MyDesk.MyExpenses.Grid_DateColCaption"),
                AmoutColCaption = BusinessItem.Portal.Translation.GetTranslationText("Widgets.MyDesk.MyExpenses.Grid_AmountColCaption"),
                CurrencyColCaption = BusinessItem.Portal.Translation.GetTranslationText("Widgets.MyDesk.MyExpenses.Grid_CurrencyColCaption"),
                GetWidgetSettingsFunc = () => this.GetWidgetSettings<MyExpensesSettingsInfo>(WidgetSettingsKey),
                SaveWidgetSettingsAction = (settObj) => this.SaveWidgetSettings(settObj, WidgetSettingsKey)
            };
        }

        /// <summary>
        /// The filter picks a status condition from statusFilterConditions. The result is a
        /// materialized list.
        /// </summary>
        private async Task<ICollection<MyExpensesItemInfo>> GetItems(IInteractive interactive, ExpensesWidgetFilter expensesWidgetFilter)
        {
            // Inner joins drop any expense that lacks either a service row whose Service_ID equals
            // its Expense_ID or a means-of-payment row. Only the current user's rows are returned,
            // and only when the payment means is reimbursable, the expense is flagged as
            // expenditure, and the row has the chosen status. The doubled braces keep the
            // private-hiding placeholder literal for ReplaceSQL. There is no TOP or ORDER BY, so
            // every match comes back in whatever order the database returns. A filter with no
            // entry throws KeyNotFoundException.
            string sqlQuery = $@"
                    select 
					       Expense_ID,
					       Expense_BOID,
                           Expense_Name,
                           Expense_CostAmountReimbursementCurrency,
                           Expense_Reimbursement_Currency_ID,
                           Service_DateStart
                    from terpExpenses
                    join terpServices serv on serv.Service_ID = Expense_ID
                    join terpMeansOfPayments on MeansOfPayment_ID = Expense_MeansOfPayment_ID
                    
                    where

                    Service_Personnel_ID = {BusinessItem.Portal.User.ID} AND
					MeansOfPayment_Reimbursable = 1 AND
					Expense_Expenditure = 1 AND
                    {statusFilterConditions[expensesWidgetFilter]} AND
                    [{{SQLTemplate.Services.WhereHidePrivate}}]
                    ";


            // ReplaceSQL processes the finished string, after every interpolated value has been
            // inserted.
            var result = await BusinessItem.Portal.GetTableAsync(BusinessItem.ReplaceSQL(sqlQuery, false, null));

            // The BOID for each item is read from its own row rather than taken from a constant.
            // decimal.Parse reads the amount text in the current culture, which is the same
            // culture that produced the text, and a null amount throws. The currency ID is
            // resolved to its code through the shared CurrencyCalculatorFactory instance.
            return result.GetTableRows().Select((row) =>
                new MyExpensesItemInfo
                {
                    ItemId = new ItemUniqueId(Convert.ToInt64(row["Expense_ID"]), Convert.ToInt64(row["Expense_BOID"])),
                    Date = Convert.ToDateTime(row["Service_DateStart"]),
                    Text = row["Expense_Name"]?.ToString(),
                    ExpenseAmount = decimal.Parse(row["Expense_CostAmountReimbursementCurrency"].ToString()),
                    ExpenseCurrency = CurrencyCalculatorFactory.Instance.GetCurrency(Convert.ToInt64(row["Expense_Reimbursement_Currency_ID"])).Code
                }).ToList();
        }
        #endregion
    }
}
