/*
 * Shows a sales-quotes widget as one card whose label and value text come from delegates in
 * MySalesQuotesViewInfo. Init stores the view info and pulls the saved widget settings, and the
 * Load event then builds the card view. LoadData fetches items for the selected company. The
 * company picker from GetDesktopItemActions changes that same settings object, which
 * SaveWidgetSettings hands back.
 */
using OblaTec;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Skin;
using DevExpress.XtraBars;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Card;
using Nortavex.Controls.Explorer.DesktopItemViews.Helper;
using System.Drawing;
using DevExpress.Utils;
using Nortavex.Controls.CompanySite;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;

namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
	internal class MySalesQuotesDesktopItem : DesktopBaseItem<MySalesQuotesViewInfo>, IMySalesQuotesDesktopItem, IDesktopItem<MySalesQuotesViewInfo>, IDesktopItem, ISaveSettings
	{
        private readonly CardView cardView;
        private MySalesQuotesSettingsInfo widgetSettings;
        /// <summary>
        /// Only a CardView works here, because the as cast leaves the field null for any other
        /// ICardView.
        /// </summary>
        public MySalesQuotesDesktopItem(ICardView cardView, ISkin skin) : base(skin)
		{
			this.cardView = cardView as CardView;
		}

		/// <summary>
		/// Call this before the control loads, because OnLoad builds the columns from info. The
		/// settings fetched here are kept and changed in place by the company picker.
		/// </summary>
		public void Init(MySalesQuotesViewInfo info)
		{
			base.info = info;
            widgetSettings = this.info.GetWidgetSettingsFunc();
            Load += this.OnLoad;
		}

		private void InitControl()
		{
			cardView.Init(skin, skin.FormSkin.BackColor, CardViewInit);
			var control = cardView.Control;
			control.Dock = DockStyle.Fill;
            control.Parent = this;
            Helper.WidgetsHelper.SetCardViewSingleCardModeSettings(cardView);
		}

		private void OnLoad(Object sender, EventArgs e)
		{
			InitControl();
		}

		/// <summary>
		/// With no company chosen, nothing is fetched and the card view keeps its previous model.
		/// The items come from GetItemsFunc inside ExecuteAsInteractiveAsync, which supplies the
		/// IInteractive it needs.
		/// </summary>
		protected override async Task LoadData()
		{
			await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
			{
				if (widgetSettings.SelectedCompanyId.HasValue)
				{
					var items = await info.GetItemsFunc(i, widgetSettings.SelectedCompanyId.Value);
					this.SafeInvoke(c =>
					{
						cardView.Model = items;
					}, true);
				}
			});
		}

		private void CardViewInit()
		{
			cardView.AddColumn(new AddColumnInfo
			{
				Caption = new ColumnCaptionInfo { Text = String.Empty }, FieldName = "QuotesVolume_Label",
				CustomUnboundColumnDataFunc = info.QuotesLabelColDataFunc
			});
			cardView.AddColumn(new AddColumnInfo
			{
				Caption = new ColumnCaptionInfo { Text = String.Empty }, FieldName = "QuotesVolumeValue",
				ColumnFont = info.ColCaptionFont, CustomUnboundColumnDataFunc = info.QuotesValueColDataFunc
			});
			// Columns[1] is QuotesVolumeValue, the second column added above, so only the value
			// field gets the configured padding, copied side by side into the layout library's
			// Padding.
			cardView.View.Columns[1].LayoutViewField.Padding =
				new DevExpress.XtraLayout.Utils.Padding(info.ValueColumnsPaddings.Left, info.ValueColumnsPaddings.Right,
					info.ValueColumnsPaddings.Top, info.ValueColumnsPaddings.Bottom);
		}

		public IEnumerable<DesktopItemActionInfo> GetDesktopItemActions()
		{
			// Companies with a null or empty name are left out: with CompanyFilter {1: "North", 2:
			// ""}, the picker offers only company 1.
			var companyFilters = info.CompanyFilter.Where(w => !String.IsNullOrEmpty(w.Value.Name))
				.Select(i => new DesktopItemActionSelectionItemInfo<int>() { Value = i.Key, Text = i.Value.Name }).ToArray();
			// The saved company is preselected. If it is unset or missing from the filtered list,
			// FirstOrDefault leaves nothing selected.
			yield return new DesktopItemActionSelectionInfo()
			{
				Items = companyFilters,
                SelectedItem = widgetSettings.SelectedCompanyId.HasValue ? companyFilters.FirstOrDefault(i => i.Value == widgetSettings.SelectedCompanyId.Value) : null,
				Action = async (s, item) =>
				{
                    // The choice reloads at once, but it reaches SaveWidgetSettingsAction only
                    // when SaveWidgetSettings runs.
                    widgetSettings.SelectedCompanyId = ((DesktopItemActionSelectionItemInfo<int>)s).Value;
                    await this.LoadData();
				},
				Image = info.FilterIcon
			};

			yield return new DesktopItemActionButtonInfo()
			{
				Image = info.CreateQuoteCaption.Image,
				Text = info.CreateQuoteCaption.Text,
				Action = async (s, e) =>
				   {
					   await info.BusinessItem.ExecuteAsInteractiveAsync(async i => await info.CreateQuoteAction(i));
				   }
			};
		}

        public void SaveWidgetSettings()
        {
            info.SaveWidgetSettingsAction(widgetSettings);
        }
	}
}
