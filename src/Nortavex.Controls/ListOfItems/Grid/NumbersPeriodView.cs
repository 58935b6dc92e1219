/*
 * Builds the modal dialog for an integer range: text editors for From and To of the model item,
 * stacked under captions from the model layout, then empty space. Binding with formatting on
 * converts typed text into the item's int? properties as it changes.
 */
using DevExpress.XtraEditors;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using System.Drawing;
using System.Windows.Forms;
using Nortavex.Controls.Scheduler;

namespace Nortavex.Controls.ListOfItems.Grid
{
	internal class NumbersPeriodView : ModalViewBase<NumbersPeriodModelLayout, NumbersPeriodModelItem, NumbersPeriodModel>
	{
		/// <summary>
		/// Width in pixels, set as both minimum and maximum so the editors stay fixed.
		/// </summary>
		private const int ControlsWidth = 128;

		protected override Icon GetFormIcon()
		{
			return null;
		}

		protected override Size GetFormSize()
		{
			return new Size(370, 150);
		}

		protected override NumbersPeriodModelItem GetItem()
		{
			return Model.Item;
		}

		protected override BaseLayoutItem GetLayoutItem(LayoutControl layoutControl)
		{
			var layoutControlItem = layoutControl.AddItem(Model.Layout.FromCaption, GetTextEdit("From"), null, InsertType.Bottom);
			layoutControlItem.ControlAlignment = ContentAlignment.MiddleRight;

			layoutControlItem = layoutControl.AddItem(Model.Layout.ToCaption, GetTextEdit("To"), layoutControlItem, InsertType.Bottom);
			layoutControlItem.ControlAlignment = ContentAlignment.MiddleRight;

			return layoutControl.AddItem(new EmptySpaceItem(), layoutControlItem, InsertType.Bottom);
		}

		private TextEdit GetTextEdit(string propertyName)
		{
			var result = new TextEdit();

			// The property name must match NumbersPeriodModelItem; no editor mask is set, so
			// conversion rests on the binding.
			result.DataBindings.Add("EditValue", Model.Item, propertyName, true, DataSourceUpdateMode.OnPropertyChanged);
			result.MinimumSize = new Size(ControlsWidth, result.MinimumSize.Height);
			result.MaximumSize = new Size(ControlsWidth, result.MaximumSize.Height);

			return result;
		}
	}
}
