/*
 * Disposable spell checker bound to an editor. Init supplies the editor, the resource manager and
 * the interactive context. LoadDictionary loads a dictionary asynchronously, with cultureCode
 * defaulting to null when omitted. GetContextMenuItems yields DevExpress menu items depending on
 * the read-only flag.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using DevExpress.Utils.Menu;
using DevExpress.XtraSpellChecker;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Controls.SpellChecking
{
    interface IEditorSpellChecker : IDisposable
    {
        void Init(ISpellCheckableEditor editor, IResourceManager resourceManager, IInteractiveContext interactiveContext);
        
        Task LoadDictionary(IInteractive interactive, string cultureCode = null);

        IEnumerable<DXMenuItem> GetContextMenuItems(bool isReadOnly);
    }
}
