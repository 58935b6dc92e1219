/*
 * Lists the user's questions as cards, each with a summary line and a two-line bold subject,
 * filtered by a choice the user picks. Init stores the view info and saved settings and defers
 * control setup to the Load event. InitControl builds the card view with CardViewInit as its
 * column callback, then locks the columns and wires up clicks. A single click on the subject or a
 * double click on a card opens the focused question through OpenItemAction. Changing the filter
 * writes into the shared settings object and reloads, and SaveWidgetSettings returns that object
 * to the host.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Skin;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Layout;
using DevExpress.XtraGrid.Views.Layout.Events;
using DevExpress.XtraLayout;
using Nortavex.Controls.Explorer.DesktopItemViews.Helper;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Card;
using Nortavex.Controls.ListOfItems.Grid;

namespace Nortavex.Controls.Explorer.DesktopItemViews.ServiceManagement
{
    internal class MyQuestionsDesktopItem : DesktopBaseItem<MyQuestionsViewInfo>, IMyQuestionsDesktopItem, ISaveSettings
    {
        private readonly CardView cardView;

        private MyQuestionsSettingsInfo widgetSettings;

        public MyQuestionsDesktopItem(ICardView cardView, ISkin skin) : base(skin)
        {
            this.cardView = cardView as CardView;
        }

        public void Init(MyQuestionsViewInfo info)
        {
            this.info = info;
            widgetSettings = this.info.GetWidgetSettingsFunc();
            Load += OnLoad;
        }

        private void InitControl()
        {
            cardView.Init(skin, skin.FormSkin.BackColor, CardViewInit);
            var control = cardView.Control;
            control.Dock = DockStyle.Fill;
            control.Parent = this;
            WidgetsHelper.SetCardViewDefaultSettings(cardView);

            cardView.View.FieldValueClick += View_FieldValueClick;

            // Runs after cardView.Init, which received CardViewInit; every column present is made
            // read-only with its caption hidden.
            foreach (LayoutViewColumn column in cardView.View.Columns)
            {
                column.OptionsColumn.AllowEdit = false;
                column.LayoutViewField.TextVisible = false;
            }

            cardView.View.CardClick += (s, e) =>
            {
                // Single clicks on a card are ignored here, so only double clicks open the item.
                // Single clicks on the subject are handled by View_FieldValueClick.
                if (e.Clicks < 2)
                {
                    return;
                }

                OpenItemInfo();
            };
        }


        private void View_FieldValueClick(object sender, FieldValueClickEventArgs e)
        {
            if (e.Column.FieldName != "Subject")
            {
                return;
            }
            OpenItemInfo();
        }

        /// <summary>
        /// Takes the focused row, which is null when it is not a MyQuestionsItemInfo, and passes it
        /// to OpenItemAction inside the interactive wrapper.
        /// </summary>
        private async void OpenItemInfo()
        {
            var item = cardView.View.GetFocusedRow() as MyQuestionsItemInfo;

            await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
            {
                await info.OpenItemAction(i, item);
            });
        }
        private void OnLoad(object sender, EventArgs e)
        {
            InitControl();
        }

        /// <summary>
        /// Loads with the stored filter in every case; a fresh settings object holds All.
        /// </summary>
        protected override async System.Threading.Tasks.Task LoadData()
        {
            await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
            {
                var model = await info.GetItemsFunc(i, widgetSettings.SelectedQuestions);

                this.SafeInvoke(c => cardView.Model = model);
            });
        }

        private void CardViewInit()
        {
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "ServiceAction",
                CustomUnboundColumnDataFunc = info.QuestionSummaryRowDataFunc
            });

            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "Subject"
            });

            // No focus rectangle is drawn on the focused card.
            cardView.View.OptionsView.FocusRectStyle = FocusRectStyle.None;

            // The subject editor shows two wrapped lines with no scroll bars, so longer text
            // cannot be scrolled inside the card.
            var memoEdit = new RepositoryItemMemoEdit();
            memoEdit.LinesCount = 2;
            memoEdit.Appearance.Options.UseBackColor = true;

            memoEdit.ScrollBars = ScrollBars.None;
            memoEdit.WordWrap = true;

            // Index 1 is the second AddColumn call above, the Subject column.
            var layoutViewColumn = cardView.View.Columns[1];

            layoutViewColumn.ColumnEdit = memoEdit;
            // The invariant-culture parse yields 1.5 whatever the system decimal separator is; an
            // 8.25-point cell font becomes 9.75-point bold.
            layoutViewColumn.AppearanceCell.Font = new Font(
                layoutViewColumn.AppearanceCell.Font.FontFamily,
                layoutViewColumn.AppearanceCell.Font.Size  + float.Parse("1.5", CultureInfo.InvariantCulture.NumberFormat),
                FontStyle.Bold);

            // The editor is asked to take the full width of the field's parent layout group.
            layoutViewColumn.LayoutViewField.EditorPreferredWidth = layoutViewColumn.LayoutViewField.Parent.Size.Width;
        }

        public IEnumerable<DesktopItemActionInfo> GetDesktopItemActions()
        {
            var items = info.FilterCaptions
                .Select(i => new DesktopItemActionSelectionItemInfo<QuestionsWidgetFilter>
                {
                    Value = i.Key,
                    Text = i.Value.Text,
                    Image = i.Value.Image
                }).ToArray();

            yield return new DesktopItemActionSelectionInfo
            {
                Items = items,
                SelectedItem = items.First(i => i.Value == widgetSettings.SelectedQuestions),
                Action = async (s, item) =>
                {
                    // The chosen filter replaces the stored one before reloading, so a later
                    // SaveWidgetSettings keeps it.
                    widgetSettings.SelectedQuestions = (s as DesktopItemActionSelectionItemInfo<QuestionsWidgetFilter>).Value;

                    await LoadData();
                },
                Image = info.FilterIcon
            };

            yield return new DesktopItemActionButtonInfo
            {
                Image = info.CreateQuestionCaption.Image,
                Text = info.CreateQuestionCaption.Text,
                Action = async (s, e) =>
                {
                    await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
                    {
                        await info.CreateQuestionAction(i);
                    });
                }
            };
        }

        public void SaveWidgetSettings()
        {
            info.SaveWidgetSettingsAction(widgetSettings);
        }
    }
}
