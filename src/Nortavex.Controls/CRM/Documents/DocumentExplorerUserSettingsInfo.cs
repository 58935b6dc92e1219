/*
 * Serializable settings object holding one explorer view style value.
 */
using System;

namespace Nortavex.Controls.CRM.Documents {
    [Serializable]
    public class DocumentExplorerUserSettingsInfo {
        public WinExplorerViewStylesEnum ViewStyle {
            get; set;
        }
    }
}
