/*
 * Spell-checker wrapper for a MemoEdit-based editor. The static constructor registers MemoEdit
 * with the spell checker's text-controller and text-box-finder managers before any instance is
 * created. Corrections go back through the owning MemoTextEditorControl's ReplaceText, wrapped in
 * BeginUpdate/EndUpdate on the memo's properties.
 */
using System.Collections.Generic;
using OblaTec.BW2Browser;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraSpellChecker;
using DevExpress.XtraSpellChecker.Native;
using Nortavex.Controls.SpellChecking;

namespace Nortavex.Controls.TextEditor
{
    public class MemoSpellCheckerWrapper : SpellCheckerWrapperBase
    {
        static MemoSpellCheckerWrapper()
        {
            SpellCheckTextControllersManager.Default.RegisterClass(typeof(MemoEdit), typeof(SimpleTextEditTextController));
            SpellCheckTextBoxBaseFinderManager.Default.RegisterClass(typeof(MemoEdit), typeof(MemoEditTextBoxFinder));
        }
        public MemoSpellCheckerWrapper(MemoTextEditorControl ownerEditorControl, Portal portal, Dictionary<string, string> localization)
            : base(ownerEditorControl, ownerEditorControl.TextEditor, portal, localization)
        {
        }

        public void EnableSpellChecking(System.Windows.Forms.Control control, bool canCheckText)
        {
            // The flag is written only when it differs from the current value.
            if (spellChecker.GetCanCheckText(control) != canCheckText)
            {
                spellChecker.SetCanCheckText(control, canCheckText);
            }
        }

        protected override void FixWord(string word)
        {
            var memoEdit = textEditor as MemoEdit;
            var ownerControl = ownerEditorControl as MemoTextEditorControl;
            // If the editor is not a MemoEdit or the owner is not a MemoTextEditorControl, the
            // correction is silently dropped.
            if (memoEdit == null || ownerControl == null)
            {
                return;
            }
            memoEdit.Properties.BeginUpdate();
            try
            {
                // Replaces the span recorded in currentWord (start and length) with the chosen
                // suggestion.
                ownerControl.ReplaceText(currentWord.Start, currentWord.Length, word);
            }
            finally
            {
                // Runs even if the replacement throws, so the memo never stays in update mode.
                memoEdit.Properties.EndUpdate();
            }
        }
    }
}
