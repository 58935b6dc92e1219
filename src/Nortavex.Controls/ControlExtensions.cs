using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using DevExpress.XtraLayout;

namespace Nortavex.Controls
{
    /// <summary>
    /// This class contains helper utility campbilities
    /// </summary>
    public static class ControlExtensions
    {
        /// <summary>
        /// This implements safe invoke on a control, preventing the need to call InvokeRequired and restructure methods to accommodate threading concerns
        /// When calling, you can specify whether to execute the call as an asynchronous Invoke or to use BeginInvoke.
        /// </summary>
        /// <typeparam name="TControl">This is a type constraint. All controls derive from the Control class so this will work with any control. TControl informs the method with which control it is being called from.</typeparam>
        /// <param name="source">This is the 'this' parameter of the extension. This informs the caller that this is extendeding the Control class and any child controls.</param>
        /// <param name="action">What action is to be performed. this is a delegate which is specified by the calling code.</param>
        /// <param name="isAsync">Whether to use BeginInvoke or Invoke in the event an Invoke if required.</param>
        public static void SafeInvoke<TControl>(this TControl source, Action<TControl> action, bool isAsync = true) where TControl : Control
        {
            // A missing, disposing or handle-less control makes the call do nothing, since Invoke
            // needs a live handle.
            if (source == null || source.Disposing || source.IsDisposed || !source.IsHandleCreated)
                return;

            if (source.InvokeRequired)
            {
                if (isAsync == true)
                {
                    // BeginInvoke returns at once, and the action runs later on the UI thread.
                    source.BeginInvoke((Action)(() => action(source)));
                }
                else
                {
                    // Invoke blocks until the UI thread has run the action, so this can deadlock
                    // if the UI thread is waiting on the caller.
                    source.Invoke((Action)(() => action(source)));
                }
            }
            else action(source);
        }

        /// <summary>
        /// Gets a result from a safe Invoke, it is recommended that this method does not update the form, or cause any other actions to happen to the form state.
        /// The call always waits for the result, so it is made with Invoke when an Invoke is required.
        /// </summary>
        /// <typeparam name="TControl">This is a type constraint. All controls derive from the Control class so this will work with any control. TControl informs the method with which control it is being called from.</typeparam>
        /// <typeparam name="TResult">The result type is specified by the calling code.</typeparam>
        /// <param name="source">This is the 'this' parameter of the extension. This informs the caller that this is extendeding the Control class and any child controls.</param>
        /// <param name="func">What action is to be performed. this is a delegate which is specified by the calling code.</param>
        /// <param name="isAsync">Kept for compatibility; the result is always awaited.</param>
        /// <returns></returns>
        public static TResult GetWithSafeInvoke<TControl, TResult>(this TControl source, Func<TControl, TResult> func, bool isAsync = true) where TControl : Control
        {
            // If SafeInvoke skips the call because the control is gone, the default of TResult is
            // returned.
            var result = default(TResult);
            // A synchronous call is forced so that result is assigned before it is returned;
            // isAsync is ignored.
            source.SafeInvoke((c) => { result = func(c); }, false);
            return result;
        }

        /// <summary>
        /// This provides a mechanism for hosting this control on a form. The form must not be disposed while this is active.
        /// </summary>
        /// <typeparam name="TControl">The control type this is being called from.</typeparam>
        /// <param name="source">This is the 'this' parameter of the extension. This informs the caller that this is extendeding the Control class and any child controls.</param>
        /// <param name="style">The FormBorderStyle for this form.</param>
        /// <param name="onShown">An optional action that is called when the form has been shown.</param>
        /// <returns></returns>
        public static Form PutOnForm<TControl>(this TControl source, FormBorderStyle style = FormBorderStyle.None, Action<TControl> onShown = null) where TControl : Control
        {
            // The caller owns the returned form and is responsible for showing and disposing it.
            return new HostForm<TControl>(source, style, onShown);
        }

        /// <summary>
        /// This method provides an easy way to reset the content of a control or scrollable container back to the top. This has mainly helped the content of dialogs to be read rather than the need to scroll them.
        /// With scrollable controls, the vertical scroll bar needs to be scrolled to the top to show this. This has been important for some dialog content as well as complex properties of the document editor.
        /// </summary>
        /// <param name="control"></param>
        public static void ResetControlScrollPosition(this Control control)
        {
            foreach (var item in control.Controls)
            {
                // Only the first LayoutControl among the direct children is searched, and only its
                // direct XtraScrollableControl children are reset.
                if (item is LayoutControl layoutControl)
                {
                    foreach (var subItem in layoutControl.Controls)
                    {
                        if (subItem is XtraScrollableControl scrollControl)
                        {
                            scrollControl.VerticalScroll.Value = scrollControl.VerticalScroll.Minimum;
                        }
                    }

                    // The loop stops after the first LayoutControl, even if it holds no scrollable
                    // control.
                    break;
                }
            }
        }

        /// <summary>
        /// This methods being used to adjust the form window location when displayed
        /// If the space available on the screen is less than the form height below points, will pass the specific height (Form.Height value) to move the start point above points
        /// If the space available on the screen is less than the form width right points, will pass the specific width (Form.Width value) below to move the start point to left
        /// The form will use StartPosition.Manual for start position to fixed form appear on mouse clicked
        /// </summary>
        /// <param name="control">Control whose screen is used</param>
        /// <param name="form">Instance of form to display</param>
        public static void SetFormLocation(this Control control, Form form)
        {
            // The popup is anchored at the mouse position in screen coordinates.
            Point point = System.Windows.Forms.Cursor.Position;

            // The screen is chosen from the control rather than from the cursor.
            Screen activeScreen = Screen.FromControl(control);

            //top
            int y = point.Y;

            //insufficient space for form below point
            if (activeScreen.WorkingArea.Height - y - form.Height < 0)
            {
                // For example, with a working area 1040 high, the cursor at y 900 and a form 300
                // high, 1040 - 900 - 300 = -160, so y becomes 600.
                y -= form.Height;
            }
            //right
            int x = point.X;
            //insufficient space for form right of point
            if (activeScreen.WorkingArea.Width - x - form.Width < 0)
            {
                // The check uses the working area's size but not its origin, so on a screen that
                // does not start at 0 the offsets are relative to the wrong edge.
                x -= form.Width;
            }

            // Manual start position is needed, otherwise Location is ignored when the form is
            // shown.
            form.StartPosition = FormStartPosition.Manual;
            form.Location = new Point(x, y);
        }

        /// <summary>
        /// This class assists with putting a control onto a host form.
        /// </summary>
        private class HostForm<TControl> : Form where TControl : Control
        {
            private readonly TControl control;
            private readonly Action<TControl> onShown;

            public HostForm(TControl control, FormBorderStyle style, Action<TControl> onShown)
            {
                this.control = control;
                this.onShown = onShown;
                this.FormBorderStyle = style;

                // A borderless host is made non-top-level so that it can be embedded as a child of
                // another control.
                if (style == FormBorderStyle.None)
                    this.TopLevel = false;

                this.control.Dock = DockStyle.Fill;
                this.control.Visible = true;
                // Setting Parent last removes the control from any previous parent and docks it to
                // fill this form.
                this.control.Parent = this;
            }

            protected override void OnShown(EventArgs e)
            {
                base.OnShown(e);
                // The callback runs after the form is first shown, so the control's handle and
                // size already exist.
                onShown?.Invoke(control);
            }
        }
    }
}
