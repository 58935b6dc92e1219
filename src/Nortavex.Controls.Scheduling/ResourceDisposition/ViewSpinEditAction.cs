/*
 * Wraps a ribbon spin editor for whole numbers whose changes run a configured interactive action
 * through a business item. Init creates the spin repository item with null input and float values
 * turned off, registers and attaches it, wires the change handler and sets the width.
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
    class ViewSpinEditAction : BarEditItem, IViewSpinEditAction, IResourceDispositionAction
    {
        public new BarItem Item { get { return this; } }

        public new Image Image { get { return ImageOptions.Image; } set { ImageOptions.Image = value; } }

        public new Image LargeImage { get { return ImageOptions.LargeImage; } set { ImageOptions.LargeImage = value; } }

        public new Func<OblaTec.BW2Browser.IInteractive, Task> Action { get; set; }

        /// <summary>
        /// Min and Max forward to the repository item's decimal bounds and need Init to have set
        /// Edit first. Ints written here convert back exactly.
        /// </summary>
        public int Min
        {
            get { return Convert.ToInt32((Edit as RepositoryItemSpinEdit).MinValue); }
            set { (Edit as RepositoryItemSpinEdit).MinValue = value; }
        }

        public int Max
        {
            get { return Convert.ToInt32((Edit as RepositoryItemSpinEdit).MaxValue); }
            set { (Edit as RepositoryItemSpinEdit).MaxValue = value; }
        }

        public int Value
        {
            // Convert.ToInt32 turns a null EditValue into 0 and rounds a fractional value to the
            // nearest even number on ties, so 2.5 gives 2.
            get { return Convert.ToInt32(EditValue); }
            set { EditValue = value; }
        }

        public void Init(RibbonControl ribbon, BusinessItem businessItem)
        {
            var edit = new RepositoryItemSpinEdit();
            edit.AllowNullInput = DevExpress.Utils.DefaultBoolean.False;
            edit.IsFloatValue = false;

            if (ribbon != null)
            {
                ribbon.RepositoryItems.Add(edit);
            }

            Edit = edit;

            EditValueChanged += async (s, e) =>
            {
                if (Action == null)
                {
                    return;
                }

                await businessItem.ExecuteAsInteractiveAsync(Action);
            };

            ribbon?.Items.Add(this);

            EditWidth = 50;
        }
    }
}
