// Stand-in for DevExpress.XtraEditors.XtraPanel and the split container's panels (no registry
// serves DevExpress): WinForms Panels. SplitContainerControl is a WinForms SplitContainer whose
// two sides each hold one of these panels.
using System;
using System.Windows.Forms;
using DevExpress.LookAndFeel;

namespace DevExpress.XtraEditors
{
    public class XtraPanel : Panel
    {
    }

    /// <summary>One side of a SplitContainerControl.</summary>
    public class SplitGroupPanel : XtraPanel, System.ComponentModel.ISupportInitialize
    {
        public void BeginInit()
        {
            SuspendLayout();
        }

        public void EndInit()
        {
            ResumeLayout();
        }
    }

    public enum SplitPanelVisibility
    {
        Both,
        Panel1,
        Panel2,
    }

    /// <summary>Two panels beside each other; SplitterPosition is the width of the first.</summary>
    public class SplitContainerControl : SplitContainer, System.ComponentModel.ISupportInitialize
    {
        private SplitPanelVisibility panelVisibility;

        public SplitContainerControl()
        {
            Panel1 = new SplitGroupPanel { Dock = DockStyle.Fill };
            Panel2 = new SplitGroupPanel { Dock = DockStyle.Fill };
            base.Panel1.Controls.Add(Panel1);
            base.Panel2.Controls.Add(Panel2);
            SplitterMoved += (s, e) => OnSplitterMovedCore();
        }

        public event EventHandler SplitterPositionChanged;

        /// <summary>Holds layout until EndInit (Mono's SplitContainer has no BeginInit of its own).</summary>
        public new void BeginInit()
        {
            SuspendLayout();
        }

        public new void EndInit()
        {
            ResumeLayout();
        }

        public new SplitGroupPanel Panel1 { get; }

        public new SplitGroupPanel Panel2 { get; }

        public UserLookAndFeel LookAndFeel { get; } = new UserLookAndFeel();

        public int SplitterPosition
        {
            get => SplitterDistance;
            set
            {
                SplitterDistance = value;
                OnSplitterMovedCore();
            }
        }

        private int reported = -1;

        /// <summary>Raises SplitterPositionChanged once per new position (setting it may move the splitter too).</summary>
        private void OnSplitterMovedCore()
        {
            if (SplitterDistance != reported)
            {
                reported = SplitterDistance;
                SplitterPositionChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        /// <summary>Panel1 or Panel2: only that panel is shown, over the whole control.</summary>
        public SplitPanelVisibility PanelVisibility
        {
            get => panelVisibility;
            set
            {
                panelVisibility = value;
                Panel1Collapsed = value == SplitPanelVisibility.Panel2;
                Panel2Collapsed = value == SplitPanelVisibility.Panel1;
            }
        }
    }
}
