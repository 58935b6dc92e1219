// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemTextEdit (no registry serves
// DevExpress): the settings of a text editor; those a WinForms TextBox has are applied to the
// editor's TextBox.
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Mask;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemTextEdit : RepositoryItem
    {
        private readonly TextBox owner;
        private bool acceptsTab;
        private ScrollBars scrollBars;
        private bool wordWrap = true;

        public RepositoryItemTextEdit()
        {
        }

        /// <summary>True: the editor may be emptied to a null value.</summary>
        public DefaultBoolean AllowNullInput { get; set; } = DefaultBoolean.Default;

        internal RepositoryItemTextEdit(TextBox owner)
        {
            this.owner = owner;
        }

        /// <summary>
        /// An item made with the public constructor has no TextBox, so here a set is dropped and
        /// the getter gives false, unlike DevExpress, which keeps the setting on the item.
        /// </summary>
        public bool UseSystemPasswordChar
        {
            get => owner?.UseSystemPasswordChar ?? false;
            set
            {
                if (owner != null)
                {
                    owner.UseSystemPasswordChar = value;
                }
            }
        }

        public bool AcceptsTab
        {
            get => acceptsTab;
            set
            {
                acceptsTab = value;
                if (owner != null)
                {
                    owner.AcceptsTab = value;
                }
            }
        }

        public ScrollBars ScrollBars
        {
            get => scrollBars;
            set
            {
                scrollBars = value;
                if (owner != null)
                {
                    owner.ScrollBars = value;
                }
            }
        }

        public bool WordWrap
        {
            get => wordWrap;
            set
            {
                wordWrap = value;
                if (owner != null)
                {
                    owner.WordWrap = value;
                }
            }
        }

        public TextEditStyles TextEditStyle { get; set; }

        public FormatInfo DisplayFormat { get; } = new FormatInfo();

        public FormatInfo EditFormat { get; } = new FormatInfo();

        public MaskProperties Mask { get; } = new MaskProperties();

        /// <summary>The mask the value is edited with (the same as Mask.EditMask).</summary>
        public string EditMask
        {
            get => Mask.EditMask;
            set => Mask.EditMask = value;
        }

        public override string GetDisplayText(FormatInfo format, object editValue)
        {
            return base.GetDisplayText(format ?? DisplayFormat, editValue);
        }
    }
}
