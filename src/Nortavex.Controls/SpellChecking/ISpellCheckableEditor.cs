/*
 * Editor side of spell checking: it exposes its control, a settable DevExpress spell checker and
 * the current word info, and it replaces text by start and length.
 */
using System.Windows.Forms;
using DevExpress.XtraSpellChecker;
using Nortavex.Controls.TextEditor;

namespace Nortavex.Controls.SpellChecking
{
    interface ISpellCheckableEditor
    {
        Control GetControl();
    
        ISpellChecker SpellChecker { get; set; }

        TextEditorWord GetWordInfo();
        
        void ReplaceText(int start, int length, string value);
    }
}
