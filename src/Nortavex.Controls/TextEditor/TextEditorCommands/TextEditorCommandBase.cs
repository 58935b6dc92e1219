/*
 * Gives editor commands a shared base that derived classes extend by overriding Execute. The
 * owning TextEditorControl is handed to the constructor and kept for subclasses. One static trace
 * source is shared by all of them.
 */
using System.Diagnostics;
using OblaTec.BW2Browser.Forms;

using DevExpress;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraBars;
using DevExpress.XtraLayout;
using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.Utils.Commands;

using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.XtraRichEdit.Export;
using DevExpress.XtraRichEdit.Export.Html;
using DevExpress.XtraRichEdit.Services;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    /// <summary>
    /// Base for editor commands that always run on ForceExecute and never update their UI state,
    /// with no localized caption or description.
    /// </summary>
    class TextEditorCommandBase : RichEditCommand
    {
        /// <summary>
        /// Kept for derived commands; this base never reads it, and the constructor stores whatever
        /// is passed, null included.
        /// </summary>
        protected TextEditorControl m_Owner;

        public TextEditorCommandBase(RichEditControl control, TextEditorControl owner)
            : base(control)
        {
            m_Owner = owner;
        }

        /// <summary>
        /// The state argument is not passed on, so Execute runs regardless of what the UI state
        /// holds.
        /// </summary>
        public override void ForceExecute(ICommandUIState state)
        {
            Execute();
        }

        /// <summary>
        /// Empty, so this class writes nothing to the state it is given.
        /// </summary>
        protected override void UpdateUIStateCore(ICommandUIState state)
        {
        }

        public override DevExpress.XtraRichEdit.Localization.XtraRichEditStringId DescriptionStringId
        {
            get
            {
                return DevExpress.XtraRichEdit.Localization.XtraRichEditStringId.None;
            }
        }

        public override DevExpress.XtraRichEdit.Localization.XtraRichEditStringId MenuCaptionStringId
        {
            get
            {
                return DevExpress.XtraRichEdit.Localization.XtraRichEditStringId.None;
            }
        }

        /// <summary>
        /// Static, so every instance of this class and its subclasses shares one trace source named
        /// Client.Controls.
        /// </summary>
        protected static TraceSource tsControls = new TraceSource("Client.Controls");
    }
}
