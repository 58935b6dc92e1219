/*
 * Builds the modal dialog for an amount range: calculator editors for Min and Max of the model
 * item, stacked under captions from the model layout, then empty space. Both editors are bound to
 * Model.Item, so the item GetItem returns already holds what was typed.
 */
using DevExpress.XtraEditors;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using System.Drawing;
using System.Windows.Forms;
using Item = Nortavex.Controls.ListOfItems.Grid.AmountsPeriodModelItem;

namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Представление диалогового окна выбора периода сумм 
	/// </summary>
	internal class AmountsPeriodView : ModalViewBase<AmountsPeriodModelLayout, Item, AmountsPeriodModel>
	{
		/// <summary>
		/// Editor width in pixels, used as both minimum and maximum so the layout keeps it fixed.
		/// </summary>
		private const int ControlsWidth = 128;

		/// <summary>
		/// Получить иконку на форму
		/// </summary>
		protected override Icon GetFormIcon()
		{
			return null;
		}

		/// <summary>
		/// Получить размера формы
		/// </summary>
		protected override Size GetFormSize()
		{
			return new Size(370, 150);
		}

		/// <summary>
		/// Получить элемент модели
		/// </summary>
		protected override Item GetItem()
		{
			return Model.Item;
		}

		/// <summary>
		/// Получить базовый элемент компоновки
		/// </summary>
		/// <param name="layoutControl">Контрол компоновки</param>
		protected override BaseLayoutItem GetLayoutItem(LayoutControl layoutControl)
		{
			// A null neighbour puts the Min row first; each later item is inserted under the one
			// before it.
			var layoutControlItem = layoutControl.AddItem(Model.Layout.MinCaption, GetCalcEdit("Min"), null, InsertType.Bottom);
			layoutControlItem.ControlAlignment = ContentAlignment.MiddleRight;

			layoutControlItem = layoutControl.AddItem(Model.Layout.MaxCaption, GetCalcEdit("Max"), layoutControlItem, InsertType.Bottom);
			layoutControlItem.ControlAlignment = ContentAlignment.MiddleRight;

			return layoutControl.AddItem(new EmptySpaceItem(), layoutControlItem, InsertType.Bottom);
		}

		private CalcEdit GetCalcEdit(string propertyName)
		{
			var result = new CalcEdit();

			// The property name must match AmountsPeriodModelItem; OnPropertyChanged writes each
			// edit into the item at once.
			result.DataBindings.Add("EditValue", Model.Item, propertyName, true, DataSourceUpdateMode.OnPropertyChanged);
			result.MinimumSize = new Size(ControlsWidth, result.MinimumSize.Height);
			result.MaximumSize = new Size(ControlsWidth, result.MaximumSize.Height);

			return result;
		}
	}
}
