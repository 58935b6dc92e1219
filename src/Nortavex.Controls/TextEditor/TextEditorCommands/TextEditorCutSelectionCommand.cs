/*
 * Cuts the selection like the built-in cut command, except that its first sub-command is swapped
 * for TextEditorCopySelectionCommand when that sub-command is the stock copy command.
 */
using System.ComponentModel.Design;
using System.Diagnostics;
using System.Resources;
using System.Windows.Forms;

using DevExpress;
using DevExpress.Data;
using DevExpress.Data.Filtering;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraBars;
using DevExpress.XtraLayout;
using DevExpress.Utils;
using DevExpress.Utils.Commands;

using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Export;
using DevExpress.XtraRichEdit.Export.Html;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;

using Nortavex.Controls.TextEditor;
using Nortavex.Controls.TextEditor.Dialogs;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    public class TextEditorCutSelectionCommand : CutSelectionCommand
    {
        private RichEditControl m_Control;

        public TextEditorCutSelectionCommand(RichEditControl control) : base(control)
        {
            this.m_Control = control;
            // m_Control is assigned only after the base constructor returns, so any CreateCommands
            // call made during base construction sees null and skips the swap; calling it again
            // here performs the swap.
            this.CreateCommands();
        }

        protected override void CreateCommands()
        {
            base.CreateCommands();

            // The exact type is compared, so a copy command that is already a subclass is left as
            // it is.
            if (m_Control != null && Commands != null && Commands.Count > 0 && Commands[0].GetType() == typeof(CopySelectionCommand))
            {
                Commands[0] = new TextEditorCopySelectionCommand(m_Control);
            }
        }

        private static TraceSource tsControls = new TraceSource("Client.Controls");
    }
}
