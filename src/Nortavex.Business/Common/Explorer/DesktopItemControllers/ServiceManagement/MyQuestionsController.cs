/*
 * Supplies the desktop widget that lists the questions assigned to the current user. Init fills
 * filterConditions before delegating to the base class. GetDesktopItem then hands the view a
 * MyQuestionsViewInfo from GetInfo, which bundles captions, icons and callbacks. When the view
 * asks for rows, it calls GetItems with a filter; GetItems looks up that filter's condition in
 * filterConditions, runs the expanded query and maps each row to a MyQuestionsItemInfo.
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
using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.ServiceManagement
{
    /// <summary>
    /// Widget listing questions assigned to the current user, filtered either to unanswered or to
    /// all questions not deleted.
    /// </summary>
    internal class MyQuestionsController : MyDeskBaseController<MyQuestionsViewInfo, MyQuestionsItemInfo>, IMyQuestionsController
    {
        /// <summary>
        /// Injected view; it is re-initialised with a freshly built view info on every
        /// GetDesktopItem call.
        /// </summary>
        private readonly IMyQuestionsDesktopItem desktopItem;

        protected override long BusinessObjectId { get { return Constants.Activities.Objects.QuestionsAnswers.Id; } }
        /// <summary>
        /// CreateItem in the base class creates items of this guid, so the add button makes a new
        /// Question. GetDesktopItem also sets it as the desktop item's ItemGuid.
        /// </summary>
        protected override string ItemBOGuid { get { return Constants.Activities.Objects.Question.Guid; } }

        private IDictionary<QuestionsWidgetFilter, string> filterConditions;

        /// <summary>
        /// The same key is passed to both the load and the save callback, so they read and write
        /// one stored setting per user for this widget type.
        /// </summary>
        private readonly string WidgetSettingsKey = "MyQuestions_WidgetUserSetting";

        public MyQuestionsController(IMyQuestionsDesktopItem desktopItem)
        {
            this.desktopItem = desktopItem;
        }

        protected override DesktopItemInfo GetDesktopItem(NavigationItemInfo navigationItem)
        {
            // Captions, icons and translations are read from the Portal at this point, so GetInfo
            // needs BusinessItem to be available here.
            desktopItem.Init(GetInfo());
            return new DesktopItemInfo(desktopItem, navigationItem)
            {
                Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.ServiceManagement.MyQuestionsCaption"),
                ItemGuid = ItemBOGuid
            };
        }

        public async override Task<IDesktopItemController<MyQuestionsViewInfo>> Init(BusinessItem businessItem, DesktopItemDataProvider dataProvider)
        {
            // Built here, not in the constructor; GetItems relies on this having run and on every
            // filter value having an entry, or the lookup throws.
            filterConditions = new Dictionary<QuestionsWidgetFilter, string>
            {
                { QuestionsWidgetFilter.NoAnswers, "Question_IsDeleted = 0 and Question_AnswersCount = 0" },
                { QuestionsWidgetFilter.All, "Question_IsDeleted = 0" }
            };

            return await base.Init(businessItem, dataProvider);
        }

        private MyQuestionsViewInfo GetInfo()
        {
            var info = new MyQuestionsViewInfo();
            info.BusinessItem = BusinessItem;
            // The view supplies the filter value when it calls GetItems; that value must be a key
            // of filterConditions.
            info.GetItemsFunc = GetItems;
            info.FilterCaptions = new Dictionary<QuestionsWidgetFilter, CaptionInfo>
            {
                {
                    QuestionsWidgetFilter.NoAnswers,
                    new CaptionInfo
                    {
                        Image = BusinessItem.Portal.Images.GetImage("ClbCalendarDayOne",new System.Drawing.Size(16, 16)),
                        Text = BusinessItem.Portal.Translation.GetTranslationText("QuestionsWidgetFilter.NoAnswers")
                    }
                },
                {
                    QuestionsWidgetFilter.All,
                    new CaptionInfo
                    {
                        Image = BusinessItem.Portal.Images.GetImage("ClbCalendarDayWeek",new System.Drawing.Size(16, 16)),
                        Text = BusinessItem.Portal.Translation.GetTranslationText("QuestionsWidgetFilter.All")
                    }
                }
            };
            info.FilterIcon = BusinessItem.Portal.Images.GetImage("WidgetFilter", new System.Drawing.Size(16, 16));
            // OpenItem and CreateItem come from MyDeskBaseController; both show the opened or new
            // item, and both finish synchronously.
            info.OpenItemAction = OpenItem;
            info.CreateQuestionAction = CreateItem;
            // The create caption has no text, so only its image labels the button.
            info.CreateQuestionCaption = new CaptionInfo
            {
                Text = string.Empty,
                Image = BusinessItem.Portal.Images.GetImage("WidgetAddItem", new System.Drawing.Size(16, 16)),
            };
            // Once the business item is closed, an empty summary is returned rather than reaching
            // Portal resources.
            info.QuestionSummaryRowDataFunc = row =>
            {
                if (BusinessItem.IsClosed)
                {
                    return "";
                }
                // The row is assumed to be a MyQuestionsItemInfo; any other type makes rowAll null
                // and the next line throws.
                var rowAll = row as MyQuestionsItemInfo;
                // Example: 3 answers submitted on 5 March 2024 gives "3 Answers  05.03.2024", with
                // a translated word and two spaces before the date.
                return rowAll.AnswersCount.ToString() + " " + BusinessItem.Portal.Translation.GetTranslationText("Answers") + "  " + rowAll.Date.ToString("dd.MM.yyyy");
            };
            // Loading falls back to a new MyQuestionsSettingsInfo on any failure. Saving skips
            // null, so the stored value stays as it was.
            info.GetWidgetSettingsFunc = () => GetWidgetSettings<MyQuestionsSettingsInfo>(WidgetSettingsKey);
            info.SaveWidgetSettingsAction = (settObj) => SaveWidgetSettings<MyQuestionsSettingsInfo>(settObj, WidgetSettingsKey);
            return info;
        }

        private async Task<ICollection<MyQuestionsItemInfo>> GetItems(IInteractive interactive, QuestionsWidgetFilter filterKind)
        {
            // The only text spliced in is one of the two fixed conditions from filterConditions.
            // The bracketed parts are left for ReplaceSQL. For example, NoAnswers yields
            // "Question_IsDeleted = 0 and Question_AnswersCount = 0 AND
            // Question_Assignee_Personnel_ID = [{CurrentUserID}] AND ..." before expansion.
            var sql = @"
                        SELECT 
                        [Question_ID],
                              [Question_Subject],
                              [Question_AnswersCount],
                              [Question_SubmissionDate],
                              [Question_BOID]
                        FROM terpQuestions quest
                        WHERE     
                            " + filterConditions[filterKind] + @" AND 
                            Question_Assignee_Personnel_ID = [{CurrentUserID}] AND
                            [{SQLTemplate.Questions.Where}]";

            var tbl = await BusinessItem.Portal.GetTableAsync(BusinessItem.ReplaceSQL(sql));

            var dtRows = tbl.GetTableRows();
            // ToList runs every conversion now, so a bad row fails this call rather than failing
            // later enumeration in the view.
            return dtRows.Select(row =>
            {
                var itemInfo = new MyQuestionsItemInfo();
                // The id and BOID together form the key that OpenItem uses to reopen the question.
                itemInfo.ItemId = new ItemUniqueId(Convert.ToInt64(row["Question_ID"]), Convert.ToInt64(row["Question_BOID"]));
                // DBNull turns into an empty string here rather than null.
                itemInfo.Subject = (row["Question_Subject"])?.ToString();
                // Answer count and submission date must not be DBNull, or conversion throws and no
                // items are returned.
                itemInfo.AnswersCount = Convert.ToInt32(row["Question_AnswersCount"]);
                // This date feeds the dd.MM.yyyy part of the summary line built in GetInfo.
                itemInfo.Date = Convert.ToDateTime(row["Question_SubmissionDate"]);
                return itemInfo;
            }).ToList();
        }
    }
}
