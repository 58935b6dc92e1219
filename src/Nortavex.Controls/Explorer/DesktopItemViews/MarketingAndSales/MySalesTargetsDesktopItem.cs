/*
 * Shows a sales-targets widget as one card with three label/value pairs (targets, actual,
 * percent), whose text comes from delegates in MySalesTargetsViewInfo. Init keeps the view info
 * and the saved settings, Load builds the card view, and LoadData fetches items for the saved
 * company and period. GetDesktopItemActions yields a company picker and a period picker, and both
 * change that settings object in place. The period picker stays disabled until a company is
 * chosen, and SaveWidgetSettings hands the settings back.
 */
using DevExpress.Utils;
using DevExpress.XtraBars;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Card;
using Nortavex.Controls.Explorer.DesktopItemViews.Helper;
using OblaTec;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Skin;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;

namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
	internal class MySalesTargetsDesktopItem : DesktopBaseItem<MySalesTargetsViewInfo>, IMySalesTargetsDesktopItem, IDesktopItem<MySalesTargetsViewInfo>, IDesktopItem, ISaveSettings
	{
        private readonly CardView cardView;
        private MySalesTargetsSettingsInfo widgetSettings;
		/// <summary>
		/// Only a CardView works here, because the as cast leaves the field null for any other
		/// ICardView.
		/// </summary>
		public MySalesTargetsDesktopItem(ICardView cardView, ISkin skin) : base(skin)
		{
			this.cardView = cardView as CardView;
		}

		public void Init(MySalesTargetsViewInfo info)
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
		/// Needs a selected company, and the saved period is always passed along. Without a company
		/// nothing loads and the previous model stays.
		/// </summary>
		protected override async Task LoadData()
		{
			await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
			{
				if (widgetSettings.SelectedCompanyId.HasValue)
				{
					var items = await info.GetItemsFunc(i, widgetSettings.SelectedCompanyId.Value,
						widgetSettings.SelectedDateRangeFilter);
					this.SafeInvoke(c =>
					{
						cardView.Model = items;
					}, true);
				}
			});
		}

		/// <summary>
		/// Columns are added in pairs, label then value, for targets, actual and percent. This
		/// order fixes each column's index in View.Columns.
		/// </summary>
		private void CardViewInit()
		{
			cardView.AddColumn(new AddColumnInfo
			{
				Caption = new ColumnCaptionInfo { Text = String.Empty }, FieldName = "Targets_Label",
				CustomUnboundColumnDataFunc = info.TargetsLabelColDataFunc
			});
			cardView.AddColumn(new AddColumnInfo
			{
				Caption = new ColumnCaptionInfo { Text = String.Empty }, FieldName = "TargetsValue",
				ColumnFont = info.ColCaptionFont, CustomUnboundColumnDataFunc = info.TargetsValueColDataFunc
			});
			cardView.AddColumn(new AddColumnInfo
			{
				Caption = new ColumnCaptionInfo { Text = String.Empty }, FieldName = "Actual_Label",
				CustomUnboundColumnDataFunc = info.ActualLabelColDataFunc
			});
			cardView.AddColumn(new AddColumnInfo
			{
				Caption = new ColumnCaptionInfo { Text = String.Empty }, FieldName = "ActualValue",
				CustomUnboundColumnDataFunc = info.ActualValueColDataFunc, ColumnFont = info.ColCaptionFont
			});
			cardView.AddColumn(new AddColumnInfo
			{
				Caption = new ColumnCaptionInfo { Text = String.Empty }, FieldName = "Persent_Label",
				CustomUnboundColumnDataFunc = info.PercentLabelColDataFunc
			});
			cardView.AddColumn(new AddColumnInfo
			{
				Caption = new ColumnCaptionInfo { Text = String.Empty }, FieldName = "PersentagesValue",
				CustomUnboundColumnDataFunc = info.PercentValueColDataFunc, ColumnFont = info.ColCaptionFont
			});
			// Index 1 is TargetsValue, so the padding lands on that value field alone.
			cardView.View.Columns[1].LayoutViewField.Padding =
				new DevExpress.XtraLayout.Utils.Padding(info.ValueColumnsPaddings.Left, info.ValueColumnsPaddings.Right,
					info.ValueColumnsPaddings.Top, info.ValueColumnsPaddings.Bottom);
		}

		public IEnumerable<DesktopItemActionInfo> GetDesktopItemActions()
		{
			var companyFilters = info.CompanyFilter.Where(w => !String.IsNullOrEmpty(w.Value.Name))
				.Select(i => new DesktopItemActionSelectionItemInfo<int>() { Value  = i.Key, Text = i.Value.Name }).ToArray();
            yield return new DesktopItemActionSelectionInfo()
			{
				Items = companyFilters,
                SelectedItem = widgetSettings.SelectedCompanyId.HasValue ? companyFilters.FirstOrDefault(i => i.Value == widgetSettings.SelectedCompanyId.Value) : null,
				Action = async (s, item) =>
				{
                    // After the new company is stored and loaded, the period picker is looked up
                    // in the action manager by the Name given below and enabled, so the two
                    // strings must match.
                    widgetSettings.SelectedCompanyId = ((DesktopItemActionSelectionItemInfo<int>)s).Value;
                    await this.LoadData();
					item.Manager.Items["PeriodFilterItem"].Enabled = true;
				},
				Image = info.FilterIcon,
				Name = "CompanyFilterItem"
			};

			// Every PeriodFilter entry becomes a choice, with the key as value and the caption
			// text as label.
			var periodFilters = info.PeriodFilter
				   .Select(i => new DesktopItemActionSelectionItemInfo<SalesTagetDateRangeWidgetFilter>()
				   {
					   Value = i.Key,
					   Text = i.Value.Text
				   }).ToArray();
			// SelectedItem uses First, so the saved SelectedDateRangeFilter must be one of the
			// PeriodFilter keys. Enabled starts false when no company is saved, which keeps this
			// action from reading SelectedCompanyId.Value while it is empty.
			yield return new DesktopItemActionSelectionInfo
			{
				Items = periodFilters,
                SelectedItem = periodFilters.First(i => i.Value == widgetSettings.SelectedDateRangeFilter),
				Action = async (s, item) =>
				{
					// Unlike the company picker, this reloads inside its own interactive call
					// rather than through LoadData. It reuses the saved company with the new
					// period.
					await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
					{
                        widgetSettings.SelectedDateRangeFilter = ((DesktopItemActionSelectionItemInfo<SalesTagetDateRangeWidgetFilter>)s).Value;
						var items = await info.GetItemsFunc(i, widgetSettings.SelectedCompanyId.Value,
                            widgetSettings.SelectedDateRangeFilter);
						this.SafeInvoke(c =>
						{
							cardView.Model = items;
						}, true);
					});
				},
				Image = info.FilterIcon,
				Name = "PeriodFilterItem",
				Enabled = widgetSettings.SelectedCompanyId.HasValue
			};
		}

        public void SaveWidgetSettings()
        {
            info.SaveWidgetSettingsAction(widgetSettings);
        }
	}
}
