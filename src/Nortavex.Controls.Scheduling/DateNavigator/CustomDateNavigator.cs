/*
 * Subclasses the DevExpress date navigator so that it builds a CustomDateNavigatorControllerWin as
 * its controller and hands that controller out already typed. The painter subclass only calls the
 * base constructor.
 */
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.Drawing;
using DevExpress.XtraScheduler.Native;
using System.Windows.Forms;

namespace Nortavex.Controls.DateNavigator
{
    public class CustomDateNavigatorPainter : DateNavigatorObjectPainter
    {
        public CustomDateNavigatorPainter() : base() { }
    }

    public class CustomDateNavigator : DevExpress.XtraScheduler.DateNavigator
    {
        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
        }

        /// <summary>
        /// The cast depends on CreateController below being the source of Controller.
        /// </summary>
        public CustomDateNavigatorControllerWin GetController()
        {
            return (CustomDateNavigatorControllerWin)Controller;
        }

        protected override DateNavigatorControllerBase CreateController()
        {
            return new CustomDateNavigatorControllerWin(this);
        }
    }
}
