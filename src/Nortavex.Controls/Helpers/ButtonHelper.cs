/*
 * Extension that builds a fixed-size, Style3D DevExpress button with the parent's back colour.
 * MinimumSize and MaximumSize both use the same size, which pins it; the DialogResult is given to
 * the form when clicked, and an optional action runs on Click.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using DevExpress.LookAndFeel;

namespace Nortavex.Controls.Helpers
{
    public static class ButtonHelper
    {
        public static SimpleButton CreateButton(this Control parent, string text, Size size, DialogResult dialogResult, Action action = null)
        {
            var button = new SimpleButton();
            button.Text = text;
            button.MinimumSize = size;
            button.MaximumSize = size;
            button.LookAndFeel.UseDefaultLookAndFeel = false;
            button.LookAndFeel.Style = LookAndFeelStyle.Style3D;
            button.Appearance.BackColor = parent.BackColor;
            button.DialogResult = dialogResult;
            if (action != null)
            {
                button.Click += (s, e) => { action(); };
            }
            return button;
        }
    }
}
