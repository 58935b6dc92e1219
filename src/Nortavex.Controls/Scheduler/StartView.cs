/*
 * Modal form that asks for a single start date-time bound to Model.Item.Start. Its layout object
 * carries the editor's bounds, mask and caption, so callers can narrow the allowed range or choose
 * another mask. GetLayoutItem adds the captioned editor with an empty space below it and returns
 * the space item. StartDelayView's model types build on these classes.
 */
using System;
using System.Drawing;
using System.Linq.Expressions;
using System.Windows.Forms;
using Nortavex.Controls.Scheduler;
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using DevExpress.XtraEditors.Repository;

namespace Nortavex.Controls.Scheduler
{
    /// <summary>
    /// Vista per la scelta della data di start
    /// </summary>
    public interface IStartView : IModalView<StartViewModelLayout, StartViewModelItem, StartViewModel> { }

    class StartView : ModalViewBase<StartViewModelLayout, StartViewModelItem, StartViewModel>, IStartView
    {
        private const int ControlsWidth = 128;

        protected override Icon GetFormIcon() => null;

        protected override Size GetFormSize() => new Size(368, 120);

        protected override StartViewModelItem GetItem() => Model.Item;

        protected override BaseLayoutItem GetLayoutItem(LayoutControl layoutControl)
        {
            var item = layoutControl.AddItem(Model.Layout.StartCaption, GetStartControl(), null, InsertType.Bottom);
            item.ControlAlignment = ContentAlignment.MiddleRight;
            item = layoutControl.AddItem(new EmptySpaceItem(), item, InsertType.Bottom);
            return item;
        }

        private BaseEdit GetStartControl()
        {
            var result = new DateEdit();
            // The minimum always comes from the layout. The maximum is set only when MaxValue has
            // a value; otherwise the DateEdit keeps its default upper bound.
            result.Properties.MinValue = Model.Layout.MinValue;
            if (Model.Layout.MaxValue.HasValue)
            {
                result.Properties.MaxValue = Model.Layout.MaxValue.Value;
            }
            // Calendar time editing is turned on only for the exact "G" mask; any other mask,
            // including a date-only one, turns it off.
            result.Properties.CalendarTimeEditing = Model.Layout.EditMask == "G" ? DefaultBoolean.True : DefaultBoolean.False;
            result.Properties.EditMask = Model.Layout.EditMask;
            result.Properties.ShowClear = false;
            result.Properties.Mask.UseMaskAsDisplayFormat = true;
            // Edits go straight into Model.Item, so Model must be set before the layout is built.
            result.DataBindings.Add(nameof(result.EditValue), Model.Item, nameof(Model.Item.Start));
            result.MinimumSize = new Size(ControlsWidth, result.MinimumSize.Height);
            result.MaximumSize = new Size(ControlsWidth, result.MaximumSize.Height);
            return result;
        }
    }

    public class StartViewModel : ModalViewModel<StartViewModelLayout, StartViewModelItem> { }

    public class StartViewModelItem
    {
        public DateTime Start { get; set; }
    }

    public class StartViewModelLayout : ModalViewModelLayout
    {
        /// <summary>
        /// DateTime.Now is read when the layout object is created, not when the form opens. A
        /// layout created five minutes before it is shown therefore still accepts times from those
        /// five minutes.
        /// </summary>
        public DateTime MinValue { get; set; } = DateTime.Now;

        public DateTime? MaxValue { get; set; }

        public string EditMask { get; set; } = "G";

        public string StartCaption { get; set; }
    }
}
