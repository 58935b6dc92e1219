/*
 * Builds DevExpress layout UI on WinForms controls. AddLayoutControl creates a non-customizable
 * LayoutControl that fills its parent, matches its back color and keeps disabled text black.
 * AddModalButtons appends OK and Cancel buttons below a given item of such a layout. The control
 * returned by the first can be passed to the second.
 */
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Nortavex.Controls.Helpers
{
    public static class LayoutControlHelper
    {
        /// <summary>
        /// Adds a layout control.
        /// </summary>
        /// <param name="parent">The parent.</param>
        /// <returns></returns>
        /// <exception cref="ArgumentNullException">parent</exception>
        public static LayoutControl AddLayoutControl(this Control parent)
        {
            // A disposed parent is reported with the same ArgumentNullException as a null one.
            if (parent == null || parent.IsDisposed)
            {
                throw new ArgumentNullException(nameof(parent));
            }

            // Disabled controls and items get black text instead of the skin's disabled color.
            var layoutControl = new LayoutControl
            {
                AllowCustomization = false,
                Appearance =
                {
                    ControlDisabled =
                    {
                        ForeColor = Color.Black,
                        Options = { UseForeColor = true },
                    },
                    DisabledLayoutItem =
                    {
                        ForeColor = Color.Black,
                        Options = { UseForeColor = true },
                    }
                },
                Dock = DockStyle.Fill,
                OptionsView = { UseDefaultDragAndDropRendering = false }
            };
            // The default look and feel is turned off before BackColor is copied from the parent.
            layoutControl.LookAndFeel.UseDefaultLookAndFeel = false;
            layoutControl.BackColor = parent.BackColor;
            // Setting Parent adds the control to the parent's controls, so Dock Fill takes effect
            // there.
            layoutControl.Parent = parent;

            return layoutControl;
        }

        /// <summary>
        /// Adds the modal buttons.
        /// </summary>
        /// <param name="source">The source.</param>
        /// <param name="baseItem">The base item.</param>
        /// <param name="okCaption">The ok caption.</param>
        /// <param name="cancelCaption">The cancel caption.</param>
        /// <param name="okAction">The ok action.</param>
        /// <param name="cancelAction">The cancel action.</param>
        /// <exception cref="ArgumentNullException">source</exception>
        public static void AddModalButtons(this LayoutControl source, BaseLayoutItem baseItem, string okCaption, string cancelCaption, Action okAction, Action cancelAction = null)
        {
            if (source == null || source.IsDisposed)
            {
                throw new ArgumentNullException(nameof(source));
            }

            // Both buttons get this size.
            var buttonSize = new Size(100, 21);

            // baseItem is reassigned after each step, giving the row [empty space][OK][Cancel]
            // below the original item, with the buttons pushed right.
            baseItem = source.AddItem(new DevExpress.XtraLayout.EmptySpaceItem(), baseItem, InsertType.Bottom);

            baseItem = source.AddItem(string.Empty, ButtonHelper.CreateButton(source, okCaption, buttonSize, DialogResult.OK, okAction), baseItem, InsertType.Right);
            // Hides the layout item's label, since the button carries its own caption.
            baseItem.TextVisible = false;

            baseItem = source.AddItem(string.Empty, ButtonHelper.CreateButton(source, cancelCaption, buttonSize, DialogResult.Cancel, cancelAction), baseItem, InsertType.Right);
            baseItem.TextVisible = false;
        }
    }
}
