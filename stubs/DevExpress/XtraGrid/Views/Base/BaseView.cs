// Stand-in for DevExpress.XtraGrid.Views.Base.BaseView (no registry serves DevExpress): what every
// view of a GridControl shares: its name, the grid that shows it and the mouse and key events the
// grid passes on.
using System;
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.XtraEditors.Controls;

namespace DevExpress.XtraGrid.Views.Base
{
    public abstract class BaseView : Component, ISupportInitialize
    {
        private int updateCount;

        public event MouseEventHandler MouseDown;
        public event MouseEventHandler MouseUp;
        public event MouseEventHandler MouseMove;
        public event EventHandler DoubleClick;
        public event KeyEventHandler KeyDown;

        public GridControl GridControl { get; set; }

        public string Name { get; set; }

        public BorderStyles BorderStyle { get; set; }

        protected bool IsUpdateLocked => updateCount > 0 || (GridControl?.IsUpdateLocked ?? false);

        public virtual void BeginUpdate()
        {
            updateCount++;
        }

        public virtual void EndUpdate()
        {
            if (updateCount > 0 && --updateCount == 0)
            {
                LayoutChanged();
            }
        }

        /// <summary>Designer code's init bracket: holds layout like BeginUpdate.</summary>
        public void BeginInit()
        {
            BeginUpdate();
        }

        public void EndInit()
        {
            EndUpdate();
        }

        public virtual void LayoutChanged()
        {
            GridControl?.Invalidate();
        }

        internal void RaiseMouseDown(MouseEventArgs e) => MouseDown?.Invoke(this, e);

        internal void RaiseMouseUp(MouseEventArgs e) => MouseUp?.Invoke(this, e);

        internal void RaiseMouseMove(MouseEventArgs e) => MouseMove?.Invoke(this, e);

        internal void RaiseDoubleClick(EventArgs e) => DoubleClick?.Invoke(this, e);

        internal void RaiseKeyDown(KeyEventArgs e) => KeyDown?.Invoke(this, e);
    }
}
