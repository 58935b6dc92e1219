/*
 * Dock manager whose created panels are PrimeDockPanel instances. Those panels expose Name to
 * DevExpress layout serialization, so panel names are stored with a saved dock layout and applied
 * when it is restored.
 */
using DevExpress.Utils.Serializing;
using DevExpress.XtraBars.Docking;
using System.ComponentModel;
using System.Windows.Forms;

namespace Nortavex.Controls.Docking {
    public class PrimeDockManager : DevExpress.XtraBars.Docking.DockManager {
        public PrimeDockManager() : base() { }
        public PrimeDockManager(ContainerControl form) : base(form) { }
        public PrimeDockManager(IContainer container) : base(container) { }

        /// <summary>
        /// Panels the manager builds itself go through this override, so each one gets the
        /// serializable Name.
        /// </summary>
        protected override DockPanel CreateDockPanel(DockingStyle dock, bool createControlContainer) {
            return new PrimeDockPanel(createControlContainer, dock, this);
        }
    }

    public class PrimeDockPanel : DevExpress.XtraBars.Docking.DockPanel {
        public PrimeDockPanel() : base() { }
        public PrimeDockPanel(bool createControlContainer, DockingStyle dock, DockManager dockManager) : base(createControlContainer, dock, dockManager) { }

        /// <summary>
        /// Name is redeclared with new only to carry the serialization attribute; get and set
        /// forward to the base Name.
        /// </summary>
        [XtraSerializableProperty]
        public new string Name
        {
            get { return base.Name; }
            set { base.Name = value; }
        }
    }
}
