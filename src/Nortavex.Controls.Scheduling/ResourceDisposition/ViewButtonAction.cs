/*
 * Wraps a ribbon button that runs a configured interactive action through a business item when
 * clicked. Init wires the click and adds the button to the ribbon, and the image properties
 * forward to ImageOptions.
 */
using OblaTec.BW2Browser.BusinessObjects;
using DevExpress.Utils;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon;
using System;
using System.Drawing;
using System.Threading.Tasks;

namespace Nortavex.Controls.ResourceDisposition
{
    class ViewButtonAction : BarButtonItem, IViewButtonAction, IResourceDispositionAction
    {
        public void Init(RibbonControl ribbon, BusinessItem businessItem)
        {
            // Action is read at click time, so it can be set after Init. While it is null, a click
            // does nothing.
            ItemClick += async (s, e) =>
            {
                if (Action == null)
                {
                    return;
                }

                await businessItem.ExecuteAsInteractiveAsync(Action);
            };

            ribbon?.Items.Add(this);
        }

        public new Image Image { get { return ImageOptions.Image; } set { ImageOptions.Image = value; } }

        public new Image LargeImage { get { return ImageOptions.LargeImage; } set { ImageOptions.LargeImage = value; } }

        public new Func<OblaTec.BW2Browser.IInteractive, Task> Action { get; set; }

        public BarItem Item { get { return this; } }

        public ViewPopupActionInfo PopupAction { get; set; }

        public Func<OblaTec.BW2Browser.IInteractive, long, DateTimeInterval, Task> CalendarAction { get; set; }

        public Func<long, DateTimeInterval, bool> CalendarActionEnabled { get; set; }
    }
}
