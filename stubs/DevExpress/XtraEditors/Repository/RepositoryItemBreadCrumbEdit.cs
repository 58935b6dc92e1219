// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemBreadCrumbEdit (no registry serves
// DevExpress): the nodes and root glyph of a breadcrumb editor.
using System;
using System.ComponentModel;
using System.Drawing;
using DevExpress.Utils;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemBreadCrumbEdit : RepositoryItemButtonEdit, ISupportInitialize
    {
        public event EventHandler RootGlyphClick;
        public event BreadCrumbShowUserActionMenuEventHandler ShowUserActionMenu;

        public BreadCrumbNodeCollection Nodes { get; } = new BreadCrumbNodeCollection();

        public Image RootGlyph { get; set; }

        public bool ShowRootGlyph { get; set; }

        public bool AllowEdit { get; set; } = true;

        public bool ShowPathSuggestions { get; set; } = true;

        public DefaultBoolean AllowDropDownWhenReadOnly { get; set; }

        public KeyShortcut CloseUpKey { get; set; }

        public void BeginInit()
        {
            BeginUpdate();
        }

        /// <summary>
        /// Ending initialization only closes the update batch, which in this stub refreshes
        /// nothing.
        /// </summary>
        public void EndInit()
        {
            EndUpdate();
        }

        internal void RaiseRootGlyphClick(object sender)
        {
            RootGlyphClick?.Invoke(sender, EventArgs.Empty);
        }

        internal bool RaiseShowUserActionMenu(object sender)
        {
            var args = new BreadCrumbShowUserActionMenuEventArgs();
            ShowUserActionMenu?.Invoke(sender, args);
            return !args.Cancel;
        }
    }
}
