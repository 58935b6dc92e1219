/*
 * Modal form that asks for a start date-time and a whole-number delay, both edited on the model's
 * Item through data bindings. The overrides supply the icon, size, item and layout to
 * ModalViewBase. The model types extend the start-only ones with Delay on the item, and with
 * DelayCaption and MaxDelay on the layout. Model must already hold both Layout and Item when the
 * layout is built, since the captions, the delay bound and the bindings all read them.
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
    /// Vista per la scelta di start e ritardo
    /// </summary>
    public interface IStartDelayView : IModalView<StartDelayViewModelLayout, StartDelayViewModelItem, StartDelayViewModel> { }

    class StartDelayView : ModalViewBase<StartDelayViewModelLayout, StartDelayViewModelItem, StartDelayViewModel>, IStartDelayView
    {
        private const int ControlsWidth = 128;

        protected override Icon GetFormIcon() => null;

        /// <summary>
        /// The form is 30 pixels taller than the start-only form at 368x120, which has one row
        /// fewer.
        /// </summary>
        protected override Size GetFormSize() => new Size(368, 150);

        protected override StartDelayViewModelItem GetItem() => Model.Item;

        /// <summary>
        /// Each AddItem goes below the previous item, giving the order start, delay, empty space.
        /// The returned item is the last of the three.
        /// </summary>
        protected override BaseLayoutItem GetLayoutItem(LayoutControl layoutControl)
        {
            var item = layoutControl.AddItem(Model.Layout.StartCaption, GetStartControl(), null, InsertType.Bottom);
            item.ControlAlignment = System.Drawing.ContentAlignment.MiddleRight;
            item = layoutControl.AddItem(Model.Layout.DelayCaption, GetDelayControl(), item, InsertType.Bottom);
            item.ControlAlignment = System.Drawing.ContentAlignment.MiddleRight;
            var spaceItem = layoutControl.AddItem(new EmptySpaceItem(), item, InsertType.Bottom);
            return spaceItem;
        }

        private BaseEdit GetStartControl()
        {
            var result = new DateEdit();
            // The lower bound is the clock time at the moment this editor is built. The mask is
            // fixed to G with calendar time editing off.
            result.Properties.MinValue = DateTime.Now;
            result.Properties.CalendarTimeEditing = DefaultBoolean.False;
            result.Properties.EditMask = "G";
            result.Properties.ShowClear = false;
            result.Properties.Mask.UseMaskAsDisplayFormat = true;
            result.DataBindings.Add(nameof(result.EditValue), Model.Item, nameof(Model.Item.Start));
            // Setting the minimum and maximum widths to the same value pins the editor at 128
            // pixels while its height stays free.
            result.MinimumSize = new Size(ControlsWidth, result.MinimumSize.Height);
            result.MaximumSize = new Size(ControlsWidth, result.MaximumSize.Height);
            return result;
        }
        private BaseEdit GetDelayControl()
        {
            var result = new SpinEdit();
            // Accepts whole numbers only, from 0 to MaxDelay. MaxDelay is a ushort, so the upper
            // bound is at most 65535, and a MaxDelay of 0 allows only 0.
            result.Properties.IsFloatValue = false;
            result.Properties.MinValue = 0;
            result.Properties.MaxValue = Model.Layout.MaxDelay;
            result.DataBindings.Add(nameof(result.EditValue), Model.Item, nameof(Model.Item.Delay));
            result.MinimumSize = new Size(ControlsWidth, result.MinimumSize.Height);
            result.MaximumSize = new Size(ControlsWidth, result.MaximumSize.Height);
            return result;
        }
    }

    public class StartDelayViewModel : ModalViewModel<StartDelayViewModelLayout, StartDelayViewModelItem> { }

    public class StartDelayViewModelItem : StartViewModelItem
    {
        public int Delay { get; set; }
    }

    public class StartDelayViewModelLayout : StartViewModelLayout
    {
        public string DelayCaption { get; set; }

        public ushort MaxDelay { get; set; }
    }
}
