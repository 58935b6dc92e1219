// Stand-in for DevExpress.Utils.ToolTipController (no registry serves DevExpress): a WinForms
// ToolTip. ShowHint asks OnBeforeShow (and the BeforeShow handlers) for the title and text of the
// object under the mouse and shows them unless a handler sets Show to false; HTML tags in the
// text are dropped, <br> becomes a line break.
using System;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace DevExpress.Utils
{
    public class ToolTipController : ToolTip
    {
        public event ToolTipControllerBeforeShowEventHandler BeforeShow;

        public bool AllowHtmlText { get; set; }

        /// <summary>The object the last hint was asked for.</summary>
        public object ActiveObject { get; private set; }

        public void ShowHint(ToolTipControllerShowEventArgs args, Control control, Point location)
        {
            ActiveObject = args.SelectedObject;
            OnBeforeShow(args);
            if (!args.Show || string.IsNullOrEmpty(args.ToolTip))
            {
                Hide(control);
                return;
            }

            var text = args.ToolTip;
            if (AllowHtmlText || args.AllowHtmlText == DefaultBoolean.True)
            {
                text = Regex.Replace(Regex.Replace(text, "<br\\s*/?>", Environment.NewLine, RegexOptions.IgnoreCase), "<[^>]*>", string.Empty);
            }

            ToolTipTitle = args.Title ?? string.Empty;
            Show(text, control, location);
        }

        protected virtual void OnBeforeShow(ToolTipControllerShowEventArgs e)
        {
            BeforeShow?.Invoke(this, e);
        }
    }

    public delegate void ToolTipControllerBeforeShowEventHandler(object sender, ToolTipControllerShowEventArgs e);
}
