/*
 * Wraps a ribbon date editor whose changes run a configured interactive action through a business
 * item. Init must run first: it creates the date repository item with a today button and Vista
 * calendar, registers it with the ribbon when there is one, attaches it as the editor, wires the
 * change handler and sets the width.
 */
using OblaTec.BW2Browser.BusinessObjects;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon;
using DevExpress.XtraEditors.Repository;
using System;
using System.Drawing;
using System.Threading.Tasks;

namespace Nortavex.Controls.ResourceDisposition
{
    class ViewDateEditActoin : BarEditItem, IViewDateEditAction, IResourceDispositionAction
    {
        public void Init(RibbonControl ribbon, BusinessItem businessItem)
        {
            var edit = new RepositoryItemDateEdit();
            edit.ShowToday = true;
            edit.CalendarView = DevExpress.XtraEditors.Repository.CalendarView.Vista;

            if (ribbon != null)
            {
                ribbon.RepositoryItems.Add(edit);
            }

            Edit = edit;

            // Action is looked up on each change, so a null Action at that moment skips the call
            // rather than failing.
            EditValueChanged += async (s, e) =>
            {
                if (Action == null)
                {
                    return;
                }

                await businessItem.ExecuteAsInteractiveAsync(Action);
            };

            ribbon?.Items.Add(this);

            EditWidth = 100;
        }

        public DateTime? Value
        {
            get
            {
                // The cast needs EditValue to be null or a DateTime.
                return (DateTime?)EditValue;
            }

            set
            {
                EditValue = value;
            }
        }

        public new Image Image { get { return ImageOptions.Image; } set { ImageOptions.Image = value; } }

        public new Image LargeImage { get { return ImageOptions.LargeImage; } set { ImageOptions.LargeImage = value; } }

        public new Func<OblaTec.BW2Browser.IInteractive, Task> Action { get; set; }

        public BarItem Item { get { return this; } }

        public bool IsAllowNull
        {
            get
            {
                // This reads back as true only for DefaultBoolean.True, so Default counts as not
                // allowing null.
                var edit = Edit as RepositoryItemDateEdit;
                return edit.AllowNullInput == DevExpress.Utils.DefaultBoolean.True;
            }

            set
            {
                var edit = Edit as RepositoryItemDateEdit;
                edit.AllowNullInput = value ? DevExpress.Utils.DefaultBoolean.True : DevExpress.Utils.DefaultBoolean.False;
                edit.ShowClear = value;
            }
        }
    }
}
