// Stand-in for DevExpress.Utils.VisualEffects.AdornerUIManager (no registry serves DevExpress):
// draws its elements (badges) over their target controls: after Show, each badge whose target is
// a control is painted on that control's surface at its offset, and Refresh repaints them.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;

namespace DevExpress.Utils.VisualEffects
{
    public class AdornerUIManager : Component
    {
        private bool shown;

        public AdornerUIManager()
        {
            Elements = new AdornerElementCollection(this);
        }

        public ContainerControl Owner { get; set; }

        public AdornerElementCollection Elements { get; }

        public void Show()
        {
            shown = true;
            Refresh();
        }

        /// <summary>Repaints the targets of the elements.</summary>
        public void Refresh()
        {
            foreach (var target in Elements.Select(e => e.TargetElement).OfType<Control>().Distinct())
            {
                target.Invalidate();
            }
        }

        internal void Attach(AdornerElement element)
        {
            if (element.TargetElement is Control control)
            {
                control.Paint -= OnTargetPaint;
                control.Paint += OnTargetPaint;
            }
        }

        private void OnTargetPaint(object sender, PaintEventArgs e)
        {
            if (!shown)
            {
                return;
            }

            foreach (var element in Elements.Where(el => el.Visible && ReferenceEquals(el.TargetElement, sender)))
            {
                element.Paint(e.Graphics);
            }
        }
    }

    public class AdornerElementCollection : Collection<AdornerElement>
    {
        private readonly AdornerUIManager owner;

        internal AdornerElementCollection(AdornerUIManager owner)
        {
            this.owner = owner;
        }

        protected override void InsertItem(int index, AdornerElement item)
        {
            base.InsertItem(index, item);
            owner.Attach(item);
        }
    }

    /// <summary>An element drawn by an AdornerUIManager over its target.</summary>
    public abstract class AdornerElement : IDisposable
    {
        public void Dispose()
        {
            (TargetElement as Control)?.Invalidate();
            TargetElement = null;
        }

        public object TargetElement { get; set; }

        public bool Visible { get; set; } = true;

        internal abstract void Paint(System.Drawing.Graphics graphics);
    }
}
