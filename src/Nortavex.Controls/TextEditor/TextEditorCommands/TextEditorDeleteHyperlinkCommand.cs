/*
 * Removes the hyperlink under the caret or in the selection, first setting its text to black with
 * no underline so that it no longer looks like a link. The base-class lookup also drives
 * CanExecute, so the command is enabled only when a hyperlink is found.
 */
using System;
using System.Collections.Generic;
using System.Drawing;


using DevExpress;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraBars;
using DevExpress.XtraLayout;
using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.Utils.Commands;

using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.XtraRichEdit.Export;
using DevExpress.XtraRichEdit.Export.Html;

using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Controls.TextEditor;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    public class TextEditorDeleteHyperlinkCommand : TextEditorHyperlinkCommandBase
    {
        public TextEditorDeleteHyperlinkCommand(RichEditControl control, ITextEditControl owner) : base(control, owner)
        {
        }

        public override void Execute()
        {
            DocumentRange range = null;
            // Looked up again here instead of relying on CanExecute; when no hyperlink is found,
            // the command does nothing.
            Hyperlink hyperlink = GetHyperlinkUnderCaretOrInSelection();

            if (hyperlink == null)
            {
                return;
            }

            range = hyperlink.Range;
            // Character changes made between BeginUpdateCharacters and EndUpdateCharacters are
            // applied when EndUpdateCharacters runs, and this happens before the hyperlink is
            // removed.
            CharacterProperties formatting = Control.Document.BeginUpdateCharacters(range);

            formatting.ForeColor = Color.Black;
            formatting.Underline = DevExpress.XtraRichEdit.API.Native.UnderlineType.None;

            Control.Document.EndUpdateCharacters(formatting);

            Control.Document.Hyperlinks.Remove(hyperlink);
        }

        public override bool CanExecute()
        {
            return (GetHyperlinkUnderCaretOrInSelection() != null);
        }
    }
}
