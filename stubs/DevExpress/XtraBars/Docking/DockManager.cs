// Stand-in for DevExpress.XtraBars.Docking.DockManager (no registry serves DevExpress): the dock
// panels of a form. A panel is a WinForms Panel docked to a side of the form (the form's other
// controls keep the rest); its layout (id, name, caption, side, size, visibility) is saved to and
// restored from an XML stream. Floating and auto-hide are not offered.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;

namespace DevExpress.XtraBars.Docking
{
    public class DockManager : Component, ISupportInitialize
    {
        private readonly List<DockPanel> panels = new List<DockPanel>();
        private ContainerControl form;

        public DockManager()
        {
        }

        public DockManager(ContainerControl form)
        {
            Form = form;
        }

        public DockManager(IContainer container)
        {
            container?.Add(this);
        }

        /// <summary>Raised before a panel is moved by the user; Cancel keeps it where it is.</summary>
        public event DockPanelCancelEventHandler StartDocking;

        public ContainerControl Form
        {
            get => form;
            set
            {
                form = value;
                foreach (var panel in panels)
                {
                    Place(panel);
                }
            }
        }

        public DockPanelCollection Panels => new DockPanelCollection(panels);

        public int Count => panels.Count;

        public RootPanelCollection RootPanels => new RootPanelCollection(this);

        public StringCollection TopZIndexControls { get; } = new StringCollection();

        public DockingOptions DockingOptions { get; } = new DockingOptions();

        public object MenuManager { get; set; }

        public DockPanel AddPanel(DockingStyle dock)
        {
            var panel = CreateDockPanel(dock, true);
            AddPanel(panel);
            return panel;
        }

        /// <summary>Removes and disposes every panel.</summary>
        public void Clear()
        {
            foreach (var panel in panels.ToArray())
            {
                panel.Dispose();
            }

            panels.Clear();
        }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        /// <summary>Writes each panel's id, name, caption, side, size and visibility.</summary>
        public void SaveLayoutToStream(Stream stream)
        {
            var root = new XElement("DockLayout", panels.Select(p => new XElement(
                "Panel",
                new XAttribute("ID", p.ID),
                new XAttribute("Name", p.Name ?? string.Empty),
                new XAttribute("Text", p.Text ?? string.Empty),
                new XAttribute("Dock", p.Dock),
                new XAttribute("Width", p.Width),
                new XAttribute("Height", p.Height),
                new XAttribute("Visibility", p.Visibility))));
            root.Save(stream);
        }

        /// <summary>Applies a saved layout: a panel of the same id takes the saved values, one that
        /// does not exist yet is created.</summary>
        public void RestoreLayoutFromStream(Stream stream)
        {
            var root = XElement.Load(stream);
            foreach (var element in root.Elements("Panel"))
            {
                var id = Guid.Parse((string)element.Attribute("ID"));
                var dock = (DockingStyle)Enum.Parse(typeof(DockingStyle), (string)element.Attribute("Dock"));
                var panel = panels.FirstOrDefault(p => p.ID == id);
                if (panel == null)
                {
                    panel = AddPanel(dock);
                    panel.ID = id;
                }

                panel.Name = (string)element.Attribute("Name");
                panel.Text = (string)element.Attribute("Text");
                panel.Dock = dock;
                panel.Width = (int)element.Attribute("Width");
                panel.Height = (int)element.Attribute("Height");
                panel.Visibility = (DockVisibility)Enum.Parse(typeof(DockVisibility), (string)element.Attribute("Visibility"));
            }
        }

        protected virtual DockPanel CreateDockPanel(DockingStyle dock, bool createControlContainer)
        {
            return new DockPanel(createControlContainer, dock, this);
        }

        internal void AddPanel(DockPanel panel)
        {
            if (!panels.Contains(panel))
            {
                panels.Add(panel);
                panel.Manager = this;
                Place(panel);
            }
        }

        internal bool CanStartDocking(DockPanel panel)
        {
            var e = new DockPanelCancelEventArgs(panel);
            StartDocking?.Invoke(this, e);
            return !e.Cancel;
        }

        private void Place(DockPanel panel)
        {
            if (form != null && panel.Parent == null)
            {
                form.Controls.Add(panel);
                panel.SendToBack();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                foreach (var panel in panels.ToArray())
                {
                    panel.Dispose();
                }

                panels.Clear();
            }

            base.Dispose(disposing);
        }

        /// <summary>The panels docked directly to the form, as the designer writes them.</summary>
        public class RootPanelCollection
        {
            private readonly DockManager manager;

            internal RootPanelCollection(DockManager manager)
            {
                this.manager = manager;
            }

            public void AddRange(DockPanel[] panels)
            {
                foreach (var panel in panels)
                {
                    manager.AddPanel(panel);
                }
            }
        }
    }

    /// <summary>The panels of a dock manager, by position or by id.</summary>
    public class DockPanelCollection : IReadOnlyList<DockPanel>
    {
        private readonly List<DockPanel> panels;

        internal DockPanelCollection(List<DockPanel> panels)
        {
            this.panels = panels;
        }

        public int Count => panels.Count;

        public DockPanel this[int index] => panels[index];

        /// <summary>The panel with that id, or null.</summary>
        public DockPanel this[Guid id] => panels.FirstOrDefault(p => p.ID == id);

        public IEnumerator<DockPanel> GetEnumerator()
        {
            return panels.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public class DockingOptions
    {
        public bool ShowCaptionImage { get; set; }
    }

    public delegate void DockPanelCancelEventHandler(object sender, DockPanelCancelEventArgs e);

    public class DockPanelCancelEventArgs : CancelEventArgs
    {
        public DockPanelCancelEventArgs(DockPanel panel)
        {
            Panel = panel;
        }

        public DockPanel Panel { get; }
    }

    public enum DockingStyle
    {
        Float,
        Top,
        Bottom,
        Left,
        Right,
        Fill,
    }

    public enum DockVisibility
    {
        Visible,
        Hidden,
        AutoHide,
    }
}
