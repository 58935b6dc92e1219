/*
 * A modal list for picking several SelectableItemInfo entries at once. It is a read-only grid with
 * a check box selector column, an optional icon column and a Name column, bound to the model's
 * item collection. GetItem returns the list of checked rows, which is empty when none are checked.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid;
using DevExpress.XtraLayout;
using Nortavex.BW2Client.Extensions;
using Nortavex.Utils;

namespace Nortavex.Controls.SelectionItem
{
	internal class SelectionItemsControl : ModalViewBase<ModalViewModelLayout, 
		System.Collections.Generic.ICollection<SelectableItemInfo>, SelectionItemsModel>
	{
		private readonly GridView gridView;
		private readonly IResourceManager resourceManager;

		public SelectionItemsControl(IResourceManager resourceManager)
		{
			this.resourceManager = resourceManager;
			var gridControl = new GridControl();
			// The grid control and view are created once here and configured later in
			// GetLayoutItem.
			gridView = gridControl.CreateView("GridView") as GridView;
			gridControl.MainView = gridView;
		}

		private readonly Size formSize = new Size(500, 330);
		/// <summary>
		/// Used for both the check box selector column and the icon column.
		/// </summary>
		private const int IconColumnMaxWidth = 27;

		protected override Icon GetFormIcon()
		{
			return null;
		}

		protected override Size GetFormSize()
		{
			return formSize;
		}

		protected override System.Collections.Generic.ICollection<SelectableItemInfo> GetItem()
		{
			// Each selected row handle is turned back into its item by unboxing the row object.
			return gridView.GetSelectedRows()
				.Select(r => (SelectableItemInfo) gridView.GetRow(r))
				.ToList();
		}

		protected override BaseLayoutItem GetLayoutItem(LayoutControl layoutControl)
		{
			var bindingSource = new BindingSource
			{
				DataSource = Model.Item
			};
			Disposed += (s, e) =>
				{
					bindingSource.Dispose();
				};
			gridView.OptionsBehavior.AllowAddRows = DefaultBoolean.False;
			gridView.OptionsBehavior.AllowDeleteRows = DefaultBoolean.False;
			gridView.OptionsBehavior.Editable = false;
			gridView.OptionsBehavior.AutoPopulateColumns = false;
			gridView.OptionsFind.AllowFindPanel = false;
			gridView.OptionsMenu.EnableColumnMenu = false;
			gridView.OptionsView.ShowGroupPanel = false;
			gridView.OptionsView.ShowAutoFilterRow = false;
			gridView.OptionsView.ShowIndicator = false;
			gridView.OptionsView.ShowHorizontalLines = DefaultBoolean.False;
			gridView.OptionsView.ShowVerticalLines = DefaultBoolean.False;
			// Rows are chosen by check boxes, so several can be selected while editing stays off.
			gridView.OptionsSelection.MultiSelect = true;
			gridView.OptionsSelection.EnableAppearanceFocusedCell = false;
			gridView.OptionsSelection.EnableAppearanceFocusedRow = true;
			gridView.OptionsSelection.MultiSelectMode = GridMultiSelectMode.CheckBoxRowSelect;
			gridView.OptionsSelection.CheckBoxSelectorColumnWidth = IconColumnMaxWidth;
			// The icon column is added only when at least one item has a picture key.
			var hasImages = Model.Item.Any(i=> !i.PictureKey.IsEmpty());
			GridColumn column = null;
			if (hasImages)
			{
				column = gridView.Columns.AddField("PictureKey");
				column.OptionsFilter.AllowFilter = false;
				column.Caption = " ";
				column.ImageOptions.Image = resourceManager.GetPicture("picture", new Size(16, 16));
				column.Visible = true;
				// Sorting and grouping keep using PictureKey, while the renamed field, for example
				// "UnboundType0" for absolute index 0, makes the column unbound so its images come
				// from the handler below.
				column.FieldNameSortGroup = column.FieldName;
				column.SortMode = ColumnSortMode.DisplayText;
				column.FieldName = $"{nameof(GridColumn.UnboundType)}{column.AbsoluteIndex}";
				column.UnboundType = UnboundColumnType.Object;
				column.MaxWidth = IconColumnMaxWidth;
				var edit = new RepositoryItemPictureEdit
				{
					NullText = " "
				};
				gridView.GridControl.RepositoryItems.Add(edit);
				column.ColumnEdit = edit;
				gridView.CustomUnboundColumnData += (s, e) =>
					{
						// The check skips any other unbound column, so only the icon column is
						// filled here.
						if (e.Column.ColumnEdit != edit)
						{
							return;
						}
						var info = (SelectableItemInfo)e.Row;
						// Rows without a key keep a null value and show the blank NullText.
						if (info.PictureKey.IsEmpty())
						{
							return;
						}
						// The 16×16 picture is supplied as bytes, which the picture editor
						// displays.
						e.Value = resourceManager.GetPicture(info.PictureKey, new Size(16, 16)).ConvertToBytes();
					};
			}
			column = gridView.Columns.AddVisible(nameof(SelectableItemInfo.Name));
			column.Caption = resourceManager.GetLocalizableText("Name");
			column.OptionsFilter.AllowFilter = false;
			gridView.GridControl.DataSource = bindingSource;
			var item = layoutControl.AddItem(string.Empty, gridView.GridControl);
			item.TextVisible = false;
			return item;
		}
	}
}
